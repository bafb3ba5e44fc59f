''' <summary>
''' The notification shown by a rule's notification action. OK runs the rule's actions on the
''' message and Cancel skips them; "Repeat for this rule" makes the choice stand for the rest of
''' the run. The caller reads DialogResult and RepeatActionForRule after ShowDialog.
''' </summary>
Public Class frmNotification
    Inherits Form

    Public WithEvents rtbMessage As RichTextBox
    Public WithEvents chkRepeat As CheckBox
    Public WithEvents cmdOk As Button
    Public WithEvents cmdCancel As Button

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 270)
        rtbMessage = New RichTextBox With {.Location = New Point(10, 10), .Size = New Size(400, 210), .ReadOnly = True}
        chkRepeat = New CheckBox With {.Text = "Repeat for this rule", .Location = New Point(10, 234), .Size = New Size(200, 24)}
        cmdOk = New Button With {.Text = "OK", .Location = New Point(250, 233), .Size = New Size(75, 26), .DialogResult = DialogResult.OK}
        cmdCancel = New Button With {.Text = "Cancel", .Location = New Point(335, 233), .Size = New Size(75, 26), .DialogResult = DialogResult.Cancel}
        Controls.AddRange(New Control() {rtbMessage, chkRepeat, cmdOk, cmdCancel})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
    End Sub

    Public Property Title As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    ' RTF text (starting "{\rtf") is shown formatted, anything else as plain text.
    Public Property RTFMessage As String
        Get
            Return rtbMessage.Text
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso value.StartsWith("{\rtf") Then
                rtbMessage.Rtf = value
            Else
                rtbMessage.Text = value
            End If
        End Set
    End Property

    Public ReadOnly Property RepeatActionForRule As Boolean
        Get
            Return chkRepeat.Checked
        End Get
    End Property

End Class
