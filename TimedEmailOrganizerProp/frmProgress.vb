''' <summary>
''' Progress window of the rule imports on the settings page. The caller sets the bar and the
''' status text; the user closes the window.
''' </summary>
Public Class frmProgress
    Inherits Form

    Public ProgressBar1 As ProgressBar
    Public lblStatus As Label

    Public Sub New()
        Text = "Importing rules"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(320, 70)
        ProgressBar1 = New ProgressBar With {.Location = New Point(10, 10), .Size = New Size(300, 20)}
        lblStatus = New Label With {.Location = New Point(10, 40), .Size = New Size(300, 20)}
        Controls.AddRange(New Control() {ProgressBar1, lblStatus})
    End Sub

End Class
