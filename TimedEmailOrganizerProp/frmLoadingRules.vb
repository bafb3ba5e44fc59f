''' <summary>
''' Progress window of CRulesCleaner.DeleteInvalidRules, which sets the bar and the label and
''' closes it.
''' </summary>
Public Class frmLoadingRules
    Inherits Form

    Public ProgressBar1 As ProgressBar
    Public lblLoadingRules As Label

    Public Sub New()
        Text = "Checking rules"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(320, 70)
        ProgressBar1 = New ProgressBar With {.Location = New Point(10, 10), .Size = New Size(300, 20)}
        lblLoadingRules = New Label With {.Location = New Point(10, 40), .Size = New Size(300, 20)}
        Controls.AddRange(New Control() {ProgressBar1, lblLoadingRules})
    End Sub

End Class
