Namespace Global.ElnetoShared

    ''' <summary>
    ''' Folder picker preloaded with the folder history. The history folders are listed with a
    ''' check box each; "Other folder..." adds any folder of the mailbox through the session's
    ''' folder dialog. On OK, folderList is replaced by the checked folders and FoldersChosen is
    ''' raised; Cancel leaves folderList as it was and raises nothing.
    ''' </summary>
    Public Class frmChooseOutlookFoldersWithHistory
        Inherits Form

        ''' <summary>
        ''' FoldersChosen passes folderList ByRef, and cmdOk_Click raises it only after folderList
        ''' has been replaced, so handlers receive the new dictionary of checked folders.
        ''' </summary>
        Public Event FoldersChosen(ByRef foldersSelected As Dictionary(Of String, CFolder))

        Public Application As Microsoft.Office.Interop.Outlook.Application
        Public SingleFolderOnly As Boolean
        ' Keyed "EntryId:StoreId".
        Public folderList As Dictionary(Of String, CFolder)
        ''' <summary>
        ''' RDOSession must be set before "Other folder..." is clicked, because cmdOtherFolder_Click
        ''' asks it for the folder dialog.
        ''' </summary>
        Public RDOSession As Redemption.RDOSession
        Public MainLabel As String

        Public WithEvents lblMain As Label
        Public WithEvents lstFolders As CheckedListBox
        Public WithEvents cmdOtherFolder As Button
        Public WithEvents cmdOk As Button
        Public WithEvents cmdCancel As Button

        ' The folders behind the list's lines, in the same order.
        Private ReadOnly m_folders As New List(Of CFolder)

        ''' <summary>
        ''' cmdCancel carries DialogResult.Cancel and closes the dialog by itself. cmdOk has none,
        ''' so cmdOk_Click sets DialogResult only after it has built the result.
        ''' </summary>
        Public Sub New()
            Text = "Choose folders"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(380, 330)
            lblMain = New Label With {.Location = New Point(10, 10), .Size = New Size(360, 90)}
            lstFolders = New CheckedListBox With {.Location = New Point(10, 105), .Size = New Size(360, 175), .CheckOnClick = True}
            cmdOtherFolder = New Button With {.Text = "Other folder...", .Location = New Point(10, 292), .Size = New Size(110, 26)}
            cmdOk = New Button With {.Text = "OK", .Location = New Point(210, 292), .Size = New Size(75, 26)}
            cmdCancel = New Button With {.Text = "Cancel", .Location = New Point(295, 292), .Size = New Size(75, 26), .DialogResult = DialogResult.Cancel}
            Controls.AddRange(New Control() {lblMain, lstFolders, cmdOtherFolder, cmdOk, cmdCancel})
            AcceptButton = cmdOk
            CancelButton = cmdCancel
        End Sub

        ''' <summary>
        ''' Lists the history folders and shows the form modally.
        ''' </summary>
        Public Sub ShowIt()
            lblMain.Text = MainLabel
            ' Both lists are cleared together so that index i of lstFolders always refers to
            ' m_folders(i), which cmdOk_Click depends on.
            lstFolders.Items.Clear()
            m_folders.Clear()
            If folderList IsNot Nothing Then
                For Each aFolder As CFolder In folderList.Values
                    ' History folders start unchecked. For example, with three history folders and
                    ' nothing checked, OK leaves folderList as an empty dictionary.
                    AddFolder(aFolder, False)
                Next
            End If
            ' The call blocks until OK or Cancel closes the form, and the caller then reads
            ' folderList.
            ShowDialog()
        End Sub

        Public Sub Terminate()
            Dispose()
        End Sub

        Private Sub AddFolder(ByVal aFolder As CFolder, ByVal checkIt As Boolean)
            ' A folder counts as already listed only when both EntryId and StoreId match. Picking
            ' a listed folder again just checks its existing line.
            Dim index As Integer = m_folders.FindIndex(Function(f) f.EntryId = aFolder.EntryId AndAlso f.StoreId = aFolder.StoreId)
            If index < 0 Then
                m_folders.Add(aFolder)
                ' Items.Add returns the new line's index, which equals the position just appended
                ' to m_folders because both lists grow together.
                index = lstFolders.Items.Add(aFolder.Name)
            End If
            If checkIt Then lstFolders.SetItemChecked(index, True)
        End Sub

        ' With SingleFolderOnly, checking one folder unchecks the others.
        Private Sub lstFolders_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles lstFolders.ItemCheck
            ' ItemCheck fires before the change is applied, so the new state is read from
            ' e.NewValue. Each SetItemChecked(False) below raises ItemCheck again with Unchecked,
            ' which exits here at once.
            If Not SingleFolderOnly OrElse e.NewValue <> CheckState.Checked Then Exit Sub
            For i As Integer = 0 To lstFolders.Items.Count - 1
                If i <> e.Index AndAlso lstFolders.GetItemChecked(i) Then lstFolders.SetItemChecked(i, False)
            Next
        End Sub

        Private Sub cmdOtherFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOtherFolder.Click
            Dim dlg As Redemption.RDOSelectFoldersDialog = RDOSession.GetSelectFoldersDialog
            dlg.AllowMultipleSelection = False
            dlg.Caption = "Choose a folder"
            If dlg.Display Then
                Dim rdoFolder As Redemption.RDOFolder = dlg.SelectedFolder
                ' The chosen folder is added checked. With SingleFolderOnly set, the ItemCheck
                ' handler then unchecks every other line.
                AddFolder(New CFolder With {.Name = rdoFolder.Name, .EntryId = rdoFolder.EntryID, .StoreId = rdoFolder.StoreID}, True)
            End If
        End Sub

        Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOk.Click
            Dim chosen As New Dictionary(Of String, CFolder)
            ' Keys are built as "EntryId:StoreId", matching the documented key of folderList.
            For Each index As Integer In lstFolders.CheckedIndices
                Dim aFolder As CFolder = m_folders(index)
                chosen(aFolder.EntryId & ":" & aFolder.StoreId) = aFolder
            Next
            folderList = chosen
            RaiseEvent FoldersChosen(folderList)
            ' Setting DialogResult closes the modal dialog, which happens only after the
            ' FoldersChosen handlers have returned.
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
