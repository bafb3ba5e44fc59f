' The example host: it does the host engine's part and no more. It builds the mailbox in the
' stand-in store, loads the module by ProgId, adds no user interface of its own, and reads commands
' one a line (see README.md beside this file).
Imports System.IO
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports Microsoft.Office.Interop
Imports Redemption

''' <summary>
''' Plays the engine towards the module through IEngineAPI and also supplies the members the
''' settings page calls on its host. Commands read by Main drive both, and Pump runs the message
''' loop between commands.
''' </summary>
Public Class Host
    Implements IEngineAPI

    Private ReadOnly m_app As New Outlook.ApplicationClass()
    ''' <summary>
    ''' m_session builds folders and mail and looks items up. ClientItem turns those items into the
    ''' mail client's items through m_app by entry ID.
    ''' </summary>
    Private ReadOnly m_session As New RDOSession()
    Private m_module As IModuleAPI
    Private m_settingsPage As Object
    Private m_settingsWindow As Form
    ''' <summary>
    ''' Holds folder entry IDs. OnItemAdded and YSSubscribeToItemEvent both take the m_arrivals lock
    ''' before touching it.
    ''' </summary>
    Private ReadOnly m_subscribed As New List(Of String)
    Private ReadOnly m_arrivals As New Queue(Of RDOMail)
    ''' <summary>
    ''' Answers queued by "choose". They are used in order by the answer timer or by ChooseHotkey,
    ''' whichever asks first.
    ''' </summary>
    Private ReadOnly m_answers As New Queue(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, and only while messages are pumped: inside
    ''' Pump or inside a modal window's own loop. That is how it reaches dialogs a command left
    ''' open.
    ''' </summary>
    Private WithEvents m_answerTimer As New Timer With {.Interval = 200}

    ' Every button the module added, and every message it sent, in order.
    Public ReadOnly Buttons As New List(Of String)
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Can be replaced by any TextWriter to capture everything the host prints.
    ''' </summary>
    Public Output As TextWriter = Console.Out

    Public Sub New(Optional profileName As String = "Mailbox")
        RDOSession.StoreName = profileName
        ' Registered in the constructor so mail added by any later command is seen. OnItemAdded
        ' keeps only mail in subscribed folders.
        AddHandler RDOSession.ItemAdded, AddressOf OnItemAdded
        ' Started at once, so a modal window opened by any later command can be answered.
        m_answerTimer.Start()
    End Sub

    Public Shared Sub Main(args As String())
        ' The first argument, if given, is a script file of commands; otherwise commands are read
        ' from the console.
        Dim reader As TextReader = If(args.Length > 0, New StreamReader(args(0)), Console.In)
        Dim theHost As New Host()
        Dim line As String = reader.ReadLine()
        ' Stops at end of input, or when Execute returns False after "quit".
        While line IsNot Nothing AndAlso theHost.Execute(line)
            line = reader.ReadLine()
        End While
    End Sub

    ' Runs one command; False after quit.
    Public Function Execute(commandLine As String) As Boolean
        ' Appending a space guarantees IndexOf finds a separator. For "list", pos is 4, word is
        ' "list" and rest is empty.
        Dim pos As Integer = (commandLine & " ").IndexOf(" "c)
        Dim word As String = commandLine.Substring(0, pos).ToLowerInvariant()
        ' Math.Min keeps Substring in range when there is no argument. For "list", pos+1 is 5, the
        ' length is 4, and Substring(4) gives "".
        Dim rest As String = commandLine.Substring(Math.Min(pos + 1, commandLine.Length)).Trim()
        Try
            Select Case word
                ' A blank line and a lone "#" do nothing. A comment line therefore needs a space
                ' after "#", since "#text" becomes an unknown command.
                Case "", "#"
                Case "folder" : MakeFolder(rest)
                Case "deletefolder" : m_session.GetFolderFromPath(rest).Delete()
                Case "mail" : PutMail(rest.Split("|"c))
                Case "start"
                    ' Until "start" has run, m_module is Nothing, so "open", "click", "hotkey" and
                    ' mail delivery fail. Each failure is caught below and printed.
                    m_module = CreateObject("CTimedEmailOrganizer_NET.CTimedEmailOrganizer")
                    m_module.YSStartup(Me)
                    m_module.YSExplorerOpen(m_app.ActiveExplorer)
                Case "select"
                    Dim explorer As Outlook.ExplorerClass = m_app.ActiveExplorer
                    explorer.ClearSelection()
                    ' The RDO mail is turned into the client's item by entry ID, so the explorer
                    ' selection holds exactly that one mail.
                    explorer.AddToSelection(ClientItem(FindMail(rest)))
                Case "open"
                    ClientItem(FindMail(rest)).Display()
                    ' Display opens an inspector for the mail, which then becomes ActiveInspector;
                    ' that inspector is passed to the module.
                    m_module.YSInspectorOpen(m_app.ActiveInspector)
                Case "click" : m_module.YSButtonAction(CInt(rest), False)
                Case "hotkey" : m_module.YSHotkeyAction(New HookLibrary.KeyStroke)
                ' Only queues the answer. It is used when a modal window appears or when
                ' ChooseHotkey is called.
                Case "choose" : m_answers.Enqueue(rest)
                Case "settings"
                    m_settingsPage = CreateObject("UC1_NET.UC1")
                    m_settingsPage.SetHost(Me)
                    m_settingsWindow = New Form With {.Text = "Settings", .Size = New Size(720, 560)}
                    ' The page is hosted in a plain, non-modal form, and LoadValues is called
                    ' after Show so the page is on screen when it fills itself.
                    m_settingsWindow.Controls.Add(m_settingsPage)
                    m_settingsWindow.Show()
                    m_settingsPage.LoadValues()
                Case "set" : SetControl(rest)
                ' A control that is not a Button makes CType throw; the error is printed and the
                ' script goes on.
                Case "press" : CType(FindControl(rest), Button).PerformClick()
                Case "apply" : m_settingsPage.Apply()
                Case "clientrule" : MakeClientRule(rest.Split("|"c))
                ' CDbl parses the seconds using the current culture's decimal separator.
                Case "wait" : Pump(CDbl(rest))
                Case "list" : ListMailbox()
                Case "quit"
                    ' YSShutdown is called only if "start" created the module.
                    If m_module IsNot Nothing Then m_module.YSShutdown()
                    Return False
                Case Else : Output.WriteLine("unknown command: " & word)
            End Select
        Catch ex As Exception
            ' Every failure becomes one output line and the script continues with the next
            ' command.
            Output.WriteLine("error in '" & commandLine & "': " & ex.Message)
        End Try
        ' After each command, one pass of messages and mail delivery runs, so the command's
        ' effects are handled before the next line is read.
        Pump(0)
        Return True
    End Function

    ' Runs the message loop for that many seconds, delivering new mail between messages.
    Public Sub Pump(seconds As Double)
        ' With zero seconds the loop runs once: DoEvents, delivery, then exit before any sleep.
        Dim endTime As Date = Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            DeliverArrivals()
            If Now >= endTime Then Exit Do
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub MakeFolder(path As String)
        ' The recursion stops at the first folder that already exists. For "\\Mailbox\Inbox\A\B"
        ' when only Inbox exists, A is added first and then B. A path without a backslash gives
        ' cut -1, and Substring throws.
        If m_session.GetFolderFromPath(path) IsNot Nothing Then Return
        Dim cut As Integer = path.LastIndexOf("\"c)
        MakeFolder(path.Substring(0, cut))
        ' The parent is looked up again by path because the recursive call may have just created
        ' it.
        m_session.GetFolderFromPath(path.Substring(0, cut)).Folders.Add(path.Substring(cut + 1))
    End Sub

    ' mail <folder path>|<subject>|<sender name>|<sender address>|<to>|<received>|<body>
    Private Sub PutMail(fields As String())
        MakeFolder(fields(0))
        Dim mail As RDOMail = m_session.GetFolderFromPath(fields(0)).Items.Add()
        mail.Subject = fields(1)
        mail.SenderName = fields(2)
        mail.SenderEmailAddress = fields(3)
        ' An empty fifth field means the mail has no recipient. Otherwise the address serves as
        ' both display name and SMTP address.
        If fields(4) <> "" Then mail.Recipients.AddEx(fields(4), fields(4), "SMTP", rdoMailRecipientType.olTo)
        ' An empty received field means now; otherwise Date.Parse reads it with the current
        ' culture.
        mail.ReceivedTime = If(fields(5) = "", Now, Date.Parse(fields(5)))
        mail.SentOn = mail.ReceivedTime
        ' The body is optional. The first six fields are required, and a shorter line throws
        ' IndexOutOfRangeException.
        mail.Body = If(fields.Length > 6, fields(6), "")
        mail.UnRead = True
        mail.Save()
    End Sub

    ' clientrule <name>|<subject word>|<move to folder path>[|<exception subject word>]: a rule of
    ' the mail client's own.
    Private Sub MakeClientRule(fields As String())
        Dim rules As Outlook.Rules = m_app.GetNamespace("MAPI").DefaultStore.GetRules
        ' A receive rule that matches one subject word and moves the mail. The target folder is
        ' created first so the move action can point at it.
        Dim rule As Outlook.Rule = rules.Create(fields(0), Outlook.OlRuleType.olRuleReceive)
        rule.Conditions.Subject.Enabled = True
        rule.Conditions.Subject.Text = {fields(1)}
        MakeFolder(fields(2))
        rule.Actions.MoveToFolder.Enabled = True
        rule.Actions.MoveToFolder.Folder = New Outlook.MAPIFolderClass(m_app.GetNamespace("MAPI"), m_session.GetFolderFromPath(fields(2)))
        If fields.Length > 3 Then
            rule.Exceptions.Subject.Enabled = True
            rule.Exceptions.Subject.Text = {fields(3)}
        End If
        ' Until Save runs, the new rule exists only in memory and the client does not store it.
        rules.Save()
    End Sub

    Private Function FindMail(subject As String) As RDOMail
        ' Folders are searched parent-first in AllFolders order, and the first mail whose subject
        ' matches exactly wins.
        For Each folder As RDOFolder In AllFolders(m_session.DefaultStore.RootFolder)
            For i As Integer = 1 To folder.Items.Count
                If folder.Items.Item(i).Subject = subject Then Return folder.Items.Item(i)
            Next
        Next
        Throw New ArgumentException("no mail with subject " & subject)
    End Function

    Private Function ClientItem(mail As RDOMail) As Outlook.MailItem
        Return m_app.GetNamespace("MAPI").GetItemFromID(mail.EntryID)
    End Function

    Private Shared Function AllFolders(folder As RDOFolder) As List(Of RDOFolder)
        ' Pre-order: each folder comes before its subfolders, so output and searches start at the
        ' root.
        Dim result As New List(Of RDOFolder) From {folder}
        For i As Integer = 1 To folder.Folders.Count
            result.AddRange(AllFolders(folder.Folders.Item(i)))
        Next
        Return result
    End Function

    Private Sub ListMailbox()
        For Each folder As RDOFolder In AllFolders(m_session.DefaultStore.RootFolder)
            Output.WriteLine(folder.FolderPath)
            For i As Integer = 1 To folder.Items.Count
                Dim mail As RDOMail = folder.Items.Item(i)
                ' CR is removed and LF becomes a space, so every mail stays on one output line.
                Output.WriteLine("    " & mail.Subject & " | unread " & mail.UnRead & " | categories " & mail.Categories &
                                 " | importance " & CInt(mail.Importance) & " | flag " & mail.FlagStatus &
                                 " | to " & mail.To & " | body " & mail.Body.Replace(vbCr, "").Replace(vbLf, " "))
            Next
        Next
        Dim rules As Outlook.Rules = m_app.GetNamespace("MAPI").DefaultStore.GetRules
        For i As Integer = 1 To rules.Count
            Output.WriteLine("client rule " & rules.Item(i).Name)
        Next
    End Sub

    ' set <control name> <value>: a value typed or ticked in an open window (the settings page, the
    ' rules grid or the rule editor), a row or tab selected by its text.
    Private Sub SetControl(rest As String)
        ' Splits the control name from the value the same way Execute splits the command word.
        Dim pos As Integer = (rest & " ").IndexOf(" "c)
        Dim theControl As Control = FindControl(rest.Substring(0, pos))
        Dim value As String = rest.Substring(Math.Min(pos + 1, rest.Length))
        If TypeOf theControl Is CheckBox Then
            CType(theControl, CheckBox).Checked = CBool(value)
        ElseIf TypeOf theControl Is ListView Then
            For Each row As ListViewItem In CType(theControl, ListView).Items
                ' Every row is set: a row is selected if any of its cells equals the value, and
                ' deselected otherwise.
                row.Selected = row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Any(Function(cell) cell.Text = value)
            Next
        ElseIf TypeOf theControl Is TabControl Then
            ' First throws InvalidOperationException when no tab has that text.
            CType(theControl, TabControl).SelectedTab = CType(theControl, TabControl).TabPages.Cast(Of TabPage)().First(Function(page) page.Text = value)
        ElseIf TypeOf theControl Is PropertyGrid Then
            ' set <grid> <property> <value>: a value entered in a property grid.
            Dim grid As PropertyGrid = theControl
            Dim cut As Integer = (value & " ").IndexOf(" "c)
            ' The first word of the value is the property name. An unknown name makes the indexer
            ' return Nothing, and the next line then throws.
            Dim prop As ComponentModel.PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject)(value.Substring(0, cut))
            prop.SetValue(grid.SelectedObject, prop.Converter.ConvertFromString(value.Substring(Math.Min(cut + 1, value.Length))))
            grid.Refresh()
        Else
            ' Any other control, such as a TextBox or ComboBox, simply gets its Text set.
            theControl.Text = value
        End If
    End Sub

    ' The named control of the newest open window that has one.
    Private Shared Function FindControl(name As String) As Control
        ' OpenForms lists windows in the order they opened. Reversing it searches the newest
        ' first, including nested controls.
        For Each window As Form In Application.OpenForms.Cast(Of Form)().Reverse()
            Dim found As Control() = window.Controls.Find(name, True)
            If found.Length > 0 Then Return found(0)
        Next
        Throw New ArgumentException("no control " & name)
    End Function

    ' Answers the topmost modal window with the next "choose" answer: ticks or selects the items whose
    ' text holds one of its ";"-separated parts, then presses OK (or the button a part names).
    Private Sub m_answerTimer_Tick(sender As Object, e As EventArgs) Handles m_answerTimer.Tick
        If m_answers.Count = 0 Then Return
        ' The last visible modal form is the one most recently opened, which is the one blocking
        ' the caller.
        Dim window As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If window Is Nothing Then Return
        ' An answer is dequeued only once such a window exists, so answers wait for their window.
        Dim parts As String() = m_answers.Dequeue().Split(";"c)
        Dim okText As String = "OK"
        For Each part As String In parts
            ' Each part either names a button in the window, and the last such part wins, or is
            ' applied as a choice.
            If AllControls(window).OfType(Of Button)().Any(Function(b) b.Text = part.Trim()) Then okText = part.Trim() Else Choose(window, part.Trim())
        Next
        ' A button named in the answer (one that opens another window) is pressed instead of OK,
        ' after this tick, so that the next answer can reach the window it opens.
        For Each theButton As Button In AllControls(window).OfType(Of Button)()
            ' The comparison ignores "&" mnemonics and case, so "open" matches "&Open". If no
            ' button matches, nothing is pressed.
            If theButton.Text.Replace("&", "").ToUpperInvariant() = okText.ToUpperInvariant() Then window.BeginInvoke(New MethodInvoker(AddressOf theButton.PerformClick)) : Exit For
        Next
    End Sub

    Private Shared Sub Choose(window As Form, part As String)
        For Each theControl As Control In AllControls(window)
            If TypeOf theControl Is CheckedListBox Then
                Dim list As CheckedListBox = theControl
                For i As Integer = 0 To list.Items.Count - 1
                    ' Matches by substring and checks every matching item. It never unchecks an
                    ' item.
                    If list.Items(i).ToString().Contains(part) Then list.SetItemChecked(i, True)
                Next
            ElseIf TypeOf theControl Is ComboBox AndAlso CType(theControl, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then
                theControl.Text = part    ' a file dialog's file name
            ElseIf TypeOf theControl Is TreeView Then
                For Each node As TreeNode In AllNodes(CType(theControl, TreeView).Nodes)
                    ' Each match overwrites the selection, so the last matching node in pre-order
                    ' ends up selected.
                    If node.FullPath.EndsWith(part) OrElse node.Text = part Then CType(theControl, TreeView).SelectedNode = node
                Next
            End If
        Next
    End Sub

    Private Shared Function AllControls(parent As Control) As List(Of Control)
        Dim result As New List(Of Control)
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(AllControls(child))
        Next
        Return result
    End Function

    Private Shared Function AllNodes(nodes As TreeNodeCollection) As List(Of TreeNode)
        Dim result As New List(Of TreeNode)
        For Each node As TreeNode In nodes
            result.Add(node)
            result.AddRange(AllNodes(node.Nodes))
        Next
        Return result
    End Function

    ' New mail in a subscribed folder is queued and handed to the module from the host's own loop.
    Private Sub OnItemAdded(folder As RDOFolder, item As RDOMail)
        SyncLock m_arrivals
            ' Mail in folders nobody subscribed to is dropped here rather than queued.
            If m_subscribed.Contains(folder.EntryID) Then m_arrivals.Enqueue(item)
        End SyncLock
    End Sub

    Private m_delivering As Boolean

    Private Sub DeliverArrivals()
        ' The flag makes a nested call return at once, leaving the outer loop to drain the queue
        ' in order.
        If m_delivering Then Return
        m_delivering = True
        Do
            Dim mail As RDOMail
            SyncLock m_arrivals
                If m_arrivals.Count = 0 Then Exit Do
                mail = m_arrivals.Dequeue()
            End SyncLock
            ' Skips mail deleted since it was queued, or mail whose current folder is no longer a
            ' subscribed one.
            If m_session.GetMessageFromID(mail.EntryID) Is Nothing OrElse Not m_subscribed.Contains(mail.Parent.EntryID) Then Continue Do
            Dim item As Object = ClientItem(mail)
            ' Arrival is reported with the mail's current folder entry ID and store ID.
            m_module.YSItemEvent(EventSelectorType.MyTypeEmailArrived, item, False, mail.Parent.EntryID, mail.Parent.StoreID)
        Loop
        m_delivering = False
    End Sub

#Region "IEngineAPI"
    Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
        Get
            Return m_app
        End Get
    End Property

    Public Sub YSAddButtonExplorer(theModule As IModuleAPI, buttonId As Integer, faceId As Integer, tooltip As String, isToolbarButton As Boolean, explorer As Outlook.Explorer, tag As String, caption As String) Implements IEngineAPI.YSAddButtonExplorer
        ' No real button is created. The id and caption are recorded and printed, and "click <id>"
        ' passes that id back to YSButtonAction.
        Buttons.Add(buttonId & " " & caption)
        Output.WriteLine("button " & buttonId & ": " & caption)
    End Sub

    Public Sub YSAddButtonInspector(theModule As IModuleAPI, buttonId As Integer, faceId As Integer, tooltip As String, isToolbarButton As Boolean, inspector As Outlook.Inspector, tag As String, caption As String) Implements IEngineAPI.YSAddButtonInspector
        Buttons.Add(buttonId & " " & caption)
        Output.WriteLine("button " & buttonId & ": " & caption)
    End Sub

    Public Function YSSendMessageToModule(moduleName As String, message As String) As String Implements IEngineAPI.YSSendMessageToModule
        Messages.Add(moduleName & ": " & message)
        Output.WriteLine("message to " & moduleName & ": " & message)
        ' Every message receives an empty reply.
        Return ""
    End Function

    Public Function YSSubscribeToItemEvent(theModule As IModuleAPI, selector As EventSelectorType, folderEntryId As String, folderStoreId As String) As Integer Implements IEngineAPI.YSSubscribeToItemEvent
        SyncLock m_arrivals
            ' The ID is recorded before the folder is looked up, so even an ID the store cannot
            ' resolve is subscribed.
            m_subscribed.Add(folderEntryId)
        End SyncLock
        ' A folder the store does not hold is named by its id; nothing is thrown back into the module.
        Dim folder As RDOFolder = m_session.GetFolderFromID(folderEntryId, folderStoreId)
        Output.WriteLine("subscribed " & If(folder Is Nothing, folderEntryId, folder.FolderPath))
        Return 0
    End Function
#End Region

#Region "What the settings page calls on its host"
    Public ReadOnly Property engine As IEngineAPI
        Get
            ' The settings page gets the host itself as its engine.
            Return Me
        End Get
    End Property

    Public Sub OnStatusChange()
    End Sub

    Public Sub SetHotHelp(helpText As String, errorState As String)
        Output.WriteLine("help: " & helpText)
    End Sub

    ' Answers with the next "choose" answer, a key such as "Ctrl+Shift+R".
    Public Function ChooseHotkey(section As String, ByRef key As HookLibrary.KeyStroke) As MsgBoxResult
        ' With no queued answer the result is Cancel and key is left unchanged.
        If m_answers.Count = 0 Then Return MsgBoxResult.Cancel
        ' The next queued answer is converted into the keystroke returned through key.
        key = ElnetoShared.CYSUtil.YSUtil_ConvertToHotkey(m_answers.Dequeue())
        Return MsgBoxResult.Ok
    End Function
#End Region

End Class
