' Stand-in for the Redemption library (outside code that cannot be had here): the folder picker
' (RDOSelectFoldersDialog), a plain modal WinForms window with the store's folder tree.
Namespace Redemption

    Public Class RDOSelectFoldersDialog
        ''' <summary>Raised when a folder is selected; EnableOkButton = False keeps OK disabled.</summary>
        Public Event OnSelectFolder(Folder As RDOFolder, ByRef EnableOkButton As Boolean)
        ''' <summary>Raised when OK is pressed; Cancel = True keeps the dialog open.</summary>
        Public Event OnBeforeClose(ByRef Cancel As Boolean)

        Public Property AllowMultipleSelection As Boolean
        Public Property AllowSizing As Boolean = True
        Public Property Caption As String = "Select Folder"
        Public Property OkCaption As String = "OK"
        Public Property NewCaption As String = "New..."
        Public Property CancelCaption As String = "Cancel"
        Public Property LabelCaption As String = ""
        Public Property ShowParentFolders As Boolean = True
        Public Property CloseOnDoubleClick As Boolean = True
        ''' <summary>
        ''' Read nowhere in this stub, so public folders never appear in the tree; in Redemption,
        ''' True adds the public folders to the folders offered.
        ''' </summary>
        Public Property ShowPublicFolders As Boolean
        Public Property ShowNewButton As Boolean
        Public Property ShowStoresOnly As Boolean
        ''' <summary>
        ''' Never handed to ShowDialog or the form here; in Redemption it is the window used as the
        ''' dialog's parent.
        ''' </summary>
        Public Property ParentWindow As Object
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property SelectedFolder As RDOFolder
        Public ReadOnly Property SelectedEntryIds As New Strings()

        ''' <summary>Shows the dialog modally; True on OK. Geometry is read back either way.</summary>
        Public Function Display() As Boolean
            Using form As New Form(), tree As New TreeView(), buttons As New FlowLayoutPanel(), label As New Label(),
                  ok As New Button(), cancel As New Button(), create As New Button()
                form.Text = Caption
                form.FormBorderStyle = If(AllowSizing, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
                form.MinimizeBox = False
                form.MaximizeBox = False
                form.ShowInTaskbar = False
                If Width > 0 AndAlso Height > 0 Then
                    form.StartPosition = FormStartPosition.Manual
                    form.Bounds = New Rectangle(Left, Top, Width, Height)
                Else
                    form.StartPosition = FormStartPosition.CenterScreen
                    form.Size = New Size(360, 440)
                End If
                tree.Dock = DockStyle.Fill
                tree.HideSelection = False
                tree.CheckBoxes = AllowMultipleSelection
                label.Dock = DockStyle.Top
                label.Text = LabelCaption
                label.Visible = LabelCaption <> ""
                buttons.Dock = DockStyle.Bottom
                buttons.FlowDirection = FlowDirection.RightToLeft
                buttons.AutoSize = True
                ok.Text = OkCaption
                ok.DialogResult = DialogResult.OK
                cancel.Text = CancelCaption
                cancel.DialogResult = DialogResult.Cancel
                create.Text = NewCaption
                create.Visible = ShowNewButton AndAlso Not ShowStoresOnly
                buttons.Controls.AddRange(New Control() {cancel, ok, create})
                form.Controls.AddRange(New Control() {tree, label, buttons})
                form.AcceptButton = ok
                form.CancelButton = cancel

                ' Only this one store's folder tree is built; Redemption's dialog offers the
                ' folders of every store open in the session.
                Dim root As TreeNode = AddNode(tree.Nodes, MailDb.Store.RootFolder)
                root.Expand()
                Dim first As RDOFolder = If(SelectedFolder, If(SelectedEntryIds.Count > 0, New RDOSession().GetFolderFromID(SelectedEntryIds(1)), Nothing))
                tree.SelectedNode = If(FindNode(root, first), root)
                Dim chosen As RDOFolder = CType(tree.SelectedNode.Tag, RDOFolder)
                ok.Enabled = CanSelect(chosen)

                AddHandler tree.AfterSelect,
                    Sub(s, e)
                        chosen = CType(e.Node.Tag, RDOFolder)
                        ok.Enabled = CanSelect(chosen)
                    End Sub
                AddHandler tree.NodeMouseDoubleClick,
                    Sub(s, e)
                        If CloseOnDoubleClick AndAlso ok.Enabled Then ok.PerformClick()
                    End Sub
                AddHandler create.Click,
                    Sub(s, e)
                        Dim name As String = InputBox("Folder name:", NewCaption)
                        If name = "" OrElse tree.SelectedNode Is Nothing Then Return
                        Dim folder As RDOFolder = CType(tree.SelectedNode.Tag, RDOFolder).Folders.Add(name)
                        tree.SelectedNode = AddNode(tree.SelectedNode.Nodes, folder)
                    End Sub
                AddHandler form.FormClosing,
                    Sub(s, e)
                        ReadGeometry(form)
                        If form.DialogResult = DialogResult.OK Then e.Cancel = AskClose()
                    End Sub

                Dim result As DialogResult = form.ShowDialog()
                ReadGeometry(form)
                If result <> DialogResult.OK Then Return False
                SelectedFolder = chosen
                Dim checkedIds = New List(Of String)
                If AllowMultipleSelection Then CollectChecked(tree.Nodes, checkedIds)
                SelectedEntryIds.Clear()
                If AllowMultipleSelection Then
                    checkedIds.ForEach(AddressOf SelectedEntryIds.Add)
                ElseIf SelectedFolder IsNot Nothing Then
                    SelectedEntryIds.Add(SelectedFolder.EntryID)
                End If
                Return True
            End Using
        End Function

        Private Function AddNode(nodes As TreeNodeCollection, folder As RDOFolder) As TreeNode
            Dim node As TreeNode = nodes.Add(folder.Name)
            node.Tag = folder
            node.Checked = SelectedEntryIds.Cast(Of String)().Contains(folder.EntryID)
            If Not ShowStoresOnly Then
                For Each child As RDOFolder In folder.Folders
                    AddNode(node.Nodes, child)
                Next
            End If
            If node.Checked AndAlso node.Parent IsNot Nothing Then node.Parent.Expand()
            Return node
        End Function

        Private Shared Function FindNode(node As TreeNode, folder As RDOFolder) As TreeNode
            If folder Is Nothing Then Return Nothing
            If node.Tag Is folder Then Return node
            For Each child As TreeNode In node.Nodes
                Dim found As TreeNode = FindNode(child, folder)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Private Shared Sub CollectChecked(nodes As TreeNodeCollection, ids As List(Of String))
            For Each node As TreeNode In nodes
                If node.Checked Then ids.Add(CType(node.Tag, RDOFolder).EntryID)
                CollectChecked(node.Nodes, ids)
            Next
        End Sub

        Private Function CanSelect(folder As RDOFolder) As Boolean
            Dim enable As Boolean = True
            RaiseEvent OnSelectFolder(folder, enable)
            Return enable
        End Function

        Private Function AskClose() As Boolean
            Dim cancel As Boolean = False
            RaiseEvent OnBeforeClose(cancel)
            Return cancel
        End Function

        Private Sub ReadGeometry(form As Form)
            Dim b As Rectangle = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
            Left = b.Left
            Top = b.Top
            Width = b.Width
            Height = b.Height
        End Sub
    End Class

End Namespace
