Imports System.ComponentModel
Imports TEOShared
Imports TEOShared.SharedGlobals

''' <summary>
''' Edits one timed rule in place: its name, enabled state, folder events and monitored folders on
''' the Rule tab, and its Condition, Action and Exception objects in a PropertyGrid each. Recipient
''' lists show as "a; b" text; folder lists are chosen with the folder picker. OK raises
''' AllDone(Ok); Cancel (or closing the window) puts the rule back as it was given and raises
''' AllDone(Cancel).
''' </summary>
Public Class frmEditTimedRule
    Inherits Form

    ''' <summary>
    ''' Raised once per edit session, through Finish. The listener gets Ok or Cancel, and on Cancel
    ''' the rule has already been put back.
    ''' </summary>
    Public Event AllDone(ByVal results As MsgBoxResult)

    Public WithEvents tabRule As TabControl
    Public WithEvents txtName As TextBox
    Public WithEvents chkEnabled As CheckBox
    Public WithEvents chkUseEmailFolderEvents As CheckBox
    Public WithEvents lstFolders As ListBox
    Public WithEvents cmdChooseFolders As Button
    Public WithEvents pgCondition As PropertyGrid
    Public WithEvents pgAction As PropertyGrid
    Public WithEvents cmdMoveFolders As Button
    Public WithEvents cmdCopyFolders As Button
    Public WithEvents pgException As PropertyGrid
    Public WithEvents cmdOk As Button
    Public WithEvents cmdCancel As Button

    ''' <summary>
    ''' Given through RDOSession, or else created in PickFolders the first time folders are picked.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    Private m_rule As CTimedRule
    ' A copy of the rule as it was given, put back on Cancel.
    Private m_saved As CTimedRule
    ''' <summary>
    ''' Set by the first Finish call. Later calls, such as the FormClosing that follows an OK or
    ''' Cancel click, do nothing, so AllDone is never raised twice.
    ''' </summary>
    Private m_finished As Boolean
    ''' <summary>
    ''' Declared WithEvents so m_picker_FoldersChosen receives the picker's choice. It holds an
    ''' object only while PickFolders is showing the picker.
    ''' </summary>
    Private WithEvents m_picker As ElnetoShared.frmChooseOutlookFoldersWithHistory
    ''' <summary>
    ''' Filled by m_picker_FoldersChosen while the picker is shown. If it is still Nothing
    ''' afterwards, PickFolders treats the pick as cancelled.
    ''' </summary>
    Private m_chosen As Dictionary(Of String, ElnetoShared.CFolder)

    ''' <summary>
    ''' Runs once, before the first form is created. It attaches the converters to the two list
    ''' types for the whole process, so every PropertyGrid shows those properties as text.
    ''' </summary>
    Shared Sub New()
        TypeDescriptor.AddAttributes(GetType(CRDORecipients), New TypeConverterAttribute(GetType(RecipientsConverter)))
        TypeDescriptor.AddAttributes(GetType(CRDOFolders), New TypeConverterAttribute(GetType(FoldersConverter)))
    End Sub

    ''' <summary>
    ''' Builds every control in code. AcceptButton and CancelButton let Enter act as OK and Escape
    ''' act as Cancel.
    ''' </summary>
    Public Sub New()
        Text = "Timed rule"
        ClientSize = New Size(560, 520)
        StartPosition = FormStartPosition.CenterScreen
        tabRule = New TabControl With {.Name = "tabRule", .Location = New Point(8, 8), .Size = New Size(544, 466), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim pageRule As New TabPage("Rule"), pageCondition As New TabPage("Conditions"), pageAction As New TabPage("Actions"), pageException As New TabPage("Exceptions")
        tabRule.TabPages.AddRange(New TabPage() {pageRule, pageCondition, pageAction, pageException})
        txtName = New TextBox With {.Name = "txtName", .Location = New Point(80, 12), .Size = New Size(440, 20)}
        chkEnabled = New CheckBox With {.Name = "chkEnabled", .Text = "Enabled", .Location = New Point(80, 40), .Size = New Size(120, 22)}
        chkUseEmailFolderEvents = New CheckBox With {.Name = "chkUseEmailFolderEvents", .Text = "Run on arrival in the monitored folders", .Location = New Point(200, 40), .Size = New Size(320, 22)}
        lstFolders = New ListBox With {.Name = "lstFolders", .Location = New Point(80, 92), .Size = New Size(440, 280)}
        cmdChooseFolders = New Button With {.Name = "cmdChooseFolders", .Text = "Choose folders...", .Location = New Point(80, 380), .Size = New Size(130, 26)}
        pageRule.Controls.AddRange(New Control() {New Label With {.Text = "Name", .Location = New Point(10, 15), .AutoSize = True}, txtName, chkEnabled, chkUseEmailFolderEvents,
                                                  New Label With {.Text = "Monitored folders", .Location = New Point(80, 72), .AutoSize = True}, lstFolders, cmdChooseFolders})
        pgCondition = New PropertyGrid With {.Name = "pgCondition", .Dock = DockStyle.Fill, .PropertySort = PropertySort.Alphabetical, .ToolbarVisible = False}
        pageCondition.Controls.Add(pgCondition)
        pgAction = New PropertyGrid With {.Name = "pgAction", .Dock = DockStyle.Fill, .PropertySort = PropertySort.Alphabetical, .ToolbarVisible = False}
        cmdMoveFolders = New Button With {.Name = "cmdMoveFolders", .Text = "Move to folders...", .Dock = DockStyle.Bottom}
        cmdCopyFolders = New Button With {.Name = "cmdCopyFolders", .Text = "Copy to folders...", .Dock = DockStyle.Bottom}
        pageAction.Controls.AddRange(New Control() {pgAction, cmdMoveFolders, cmdCopyFolders})
        pgException = New PropertyGrid With {.Name = "pgException", .Dock = DockStyle.Fill, .PropertySort = PropertySort.Alphabetical, .ToolbarVisible = False}
        pageException.Controls.Add(pgException)
        cmdOk = New Button With {.Name = "cmdOk", .Text = "OK", .Location = New Point(390, 484), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        cmdCancel = New Button With {.Name = "cmdCancel", .Text = "Cancel", .Location = New Point(475, 484), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange(New Control() {tabRule, cmdOk, cmdCancel})
        AcceptButton = cmdOk
        CancelButton = cmdCancel
    End Sub

    Public WriteOnly Property RDOSession As Redemption.RDOSession
        Set(value As Redemption.RDOSession)
            m_rdoSession = value
        End Set
    End Property

    ''' <summary>
    ''' Changes only the window caption; the rule is not touched.
    ''' </summary>
    Public WriteOnly Property NewRulePromptWanted As Boolean
        Set(value As Boolean)
            Text = If(value, "New timed rule", "Timed rule")
        End Set
    End Property

    ''' <summary>
    ''' Changes only the OK button's caption; the button still runs cmdOk_Click.
    ''' </summary>
    Public WriteOnly Property CreateRuleButton As Boolean
        Set(value As Boolean)
            cmdOk.Text = If(value, "Create rule", "OK")
        End Set
    End Property

    ''' <summary>
    ''' The rule to edit; the controls show it at once and edit it in place.
    ''' </summary>
    Public Property TimedRule As CTimedRule
        Get
            Return m_rule
        End Get
        Set(value As CTimedRule)
            ' m_rule is set first, so the change handlers fired by the control updates below write
            ' into this rule.
            m_rule = value
            ' CopyProps copies only references, so this snapshot would still point at the live
            ' Condition, Action and Exception objects. The next three lines swap in separate
            ' copies, because the grids edit the live ones in place.
            m_saved = CopyProps(value, New CTimedRule)
            m_saved.Condition = CopyProps(value.Condition, New CTimedRuleCondition)
            m_saved.Action = CopyProps(value.Action, New CTimedRuleAction)
            m_saved.Exception = CopyProps(value.Exception, New CTimedRuleCondition)
            ' Setting these controls fires their change handlers. Those handlers write the same
            ' values back to m_rule. The folder-events handler also sets each monitored folder's
            ' flag to the rule's value whenever the check state changes.
            txtName.Text = value.Name
            chkEnabled.Checked = value.Enabled
            chkUseEmailFolderEvents.Checked = value.UseEmailFolderEvents
            ShowFolders()
            pgCondition.SelectedObject = value.Condition
            pgAction.SelectedObject = value.Action
            pgException.SelectedObject = value.Exception
        End Set
    End Property

    ' Copies every public read/write property; lists are shared, since the editing replaces them.
    Private Shared Function CopyProps(ByVal source As Object, ByVal target As Object) As Object
        For Each p As Reflection.PropertyInfo In source.GetType().GetProperties()
            ' Only readable, writable, non-indexed properties are copied, since GetValue with no
            ' index arguments cannot read an indexer. Properties are read from the source's type,
            ' so both objects are expected to share those properties.
            If p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then p.SetValue(target, p.GetValue(source, Nothing), Nothing)
        Next
        Return target
    End Function

    Private Sub ShowFolders()
        lstFolders.Items.Clear()
        For i As Integer = 0 To m_rule.MonitoredFolderList.Count - 1
            With m_rule.MonitoredFolderList(i)
                ' Shows the full path when it has one; otherwise it falls back to the folder's
                ' name.
                lstFolders.Items.Add(If(.FullPathName <> "", .FullPathName, .Name))
            End With
        Next
    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        ' The Nothing test ignores control changes made before any rule has been given.
        If m_rule IsNot Nothing Then m_rule.Name = txtName.Text
    End Sub

    Private Sub chkEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnabled.CheckedChanged
        If m_rule IsNot Nothing Then m_rule.Enabled = chkEnabled.Checked
    End Sub

    Private Sub chkUseEmailFolderEvents_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseEmailFolderEvents.CheckedChanged
        If m_rule Is Nothing Then Exit Sub
        m_rule.UseEmailFolderEvents = chkUseEmailFolderEvents.Checked
        ' Keeps each monitored folder's flag equal to the rule's flag.
        For i As Integer = 0 To m_rule.MonitoredFolderList.Count - 1
            m_rule.MonitoredFolderList(i).UseEmailFolderEvents = chkUseEmailFolderEvents.Checked
        Next
    End Sub

    Private Sub cmdChooseFolders_Click(sender As Object, e As EventArgs) Handles cmdChooseFolders.Click
        Dim folders As CRDOFolders = PickFolders(m_rule.MonitoredFolderList, "Folders this rule watches")
        If folders Is Nothing Then Exit Sub
        For i As Integer = 0 To folders.Count - 1
            ' PickFolders builds new folder objects, so they take the rule's current flag here
            ' before replacing the list.
            folders(i).UseEmailFolderEvents = m_rule.UseEmailFolderEvents
        Next
        ' Assigns a new list instead of editing the old one, so m_saved still holds the original
        ' list for Cancel.
        m_rule.MonitoredFolderList = folders
        ShowFolders()
    End Sub

    Private Sub cmdMoveFolders_Click(sender As Object, e As EventArgs) Handles cmdMoveFolders.Click
        Dim folders As CRDOFolders = PickFolders(m_rule.Action.MoveToFolders, "Folders to move the email to")
        If folders Is Nothing Then Exit Sub
        m_rule.Action.MoveToFolders = folders
        ' Makes the grid read the property again, so FoldersConverter shows the new folder names.
        pgAction.Refresh()
    End Sub

    Private Sub cmdCopyFolders_Click(sender As Object, e As EventArgs) Handles cmdCopyFolders.Click
        Dim folders As CRDOFolders = PickFolders(m_rule.Action.CopyToFolders, "Folders to copy the email to")
        If folders Is Nothing Then Exit Sub
        m_rule.Action.CopyToFolders = folders
        pgAction.Refresh()
    End Sub

    ''' <summary>
    ''' Shows the folder picker with the given folders and the incoming folder history; returns the
    ''' checked folders (with their full paths filled in), or Nothing when the user cancelled.
    ''' </summary>
    Private Function PickFolders(ByVal current As CRDOFolders, ByVal caption As String) As CRDOFolders
        ' Any error shows a message box and returns Nothing, which callers treat the same as a
        ' cancelled pick.
        On Error GoTo E_Handler
        If m_rdoSession Is Nothing Then
            ' Creates the session only once, then logs it on to the MAPI session of
            ' m_engine.olApp.
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = m_engine.olApp.GetNamespace("MAPI").MAPIOBJECT
        End If
        Dim history As New CRDOFolders
        history.LoadFromLastTime(False)
        Dim folderList As New Dictionary(Of String, ElnetoShared.CFolder)
        ' Current folders are entered first, then history. A folder in both lists has the same
        ' EntryId:StoreId key, so it appears once, holding the history entry's name. A Nothing
        ' list makes the bound -1, so its loop is skipped.
        For Each list As CRDOFolders In New CRDOFolders() {current, history}
            For i As Integer = 0 To If(list Is Nothing, 0, list.Count) - 1
                folderList(list(i).EntryId & ":" & list(i).StoreId) = New ElnetoShared.CFolder With {.Name = list(i).Name, .EntryId = list(i).EntryId, .StoreId = list(i).StoreId}
            Next
        Next
        ' Cleared so that a choice from an earlier pick cannot be mistaken for this one.
        m_chosen = Nothing
        m_picker = New ElnetoShared.frmChooseOutlookFoldersWithHistory
        If m_engine IsNot Nothing Then m_picker.Application = m_engine.olApp
        m_picker.SingleFolderOnly = False
        m_picker.folderList = folderList
        m_picker.RDOSession = m_rdoSession
        m_picker.MainLabel = caption
        ' m_chosen is read only after ShowIt and Terminate return, so only a FoldersChosen raised
        ' before then counts.
        m_picker.ShowIt()
        m_picker.Terminate()
        ' Releasing the reference also detaches the WithEvents handler from this picker.
        m_picker = Nothing
        ' An empty but non-Nothing choice gives an empty list, not Nothing, so the caller replaces
        ' the list with an empty one.
        If m_chosen Is Nothing Then Return Nothing
        Dim result As New CRDOFolders
        For Each aFolder As ElnetoShared.CFolder In m_chosen.Values
            Dim rdoFolder As New CRDOFolder With {.Name = aFolder.Name, .EntryId = aFolder.EntryId, .StoreId = aFolder.StoreId}
            ' Looks up each chosen folder through the session, which fills in the full path that
            ' ShowFolders and the grid display.
            rdoFolder.FetchRDOFolder(m_rdoSession)
            result.Add(rdoFolder)
        Next
        Return result
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.frmEditTimedRule.PickFolders")
        Return Nothing
    End Function

    Private Sub m_picker_FoldersChosen(ByRef foldersSelected As Dictionary(Of String, ElnetoShared.CFolder)) Handles m_picker.FoldersChosen
        ' Keeps the picker's dictionary itself; PickFolders only reads its Values.
        m_chosen = foldersSelected
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' The modification time is stamped only on OK; Cancel leaves it as restored from m_saved.
        m_rule.DateModified = Now
        Finish(MsgBoxResult.Ok)
        ' Close fires FormClosing, but m_finished is already set, so AllDone is not raised again.
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Finish(MsgBoxResult.Cancel)
        Close()
    End Sub

    Private Sub frmEditTimedRule_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing the window any other way, such as from the title bar, counts as Cancel and
        ' restores the rule.
        If Not m_finished Then Finish(MsgBoxResult.Cancel)
    End Sub

    Private Sub Finish(ByVal results As MsgBoxResult)
        If m_finished Then Exit Sub
        m_finished = True
        ' Copies the snapshot's properties back onto the rule the caller holds. The rule's
        ' Condition, Action and Exception then point at the saved copies, and its folder lists at
        ' the lists it had before. With no rule given, only AllDone is raised.
        If results <> MsgBoxResult.Ok AndAlso m_rule IsNot Nothing Then CopyProps(m_saved, m_rule)
        RaiseEvent AllDone(results)
    End Sub

    ''' <summary>
    ''' Shows a recipient list as "a; b" and turns such text back into a new list; each entry is
    ''' both the display name and the (SMTP) address.
    ''' </summary>
    Public Class RecipientsConverter
        Inherits TypeConverter
        ''' <summary>
        ''' Accepting strings is what lets the grid edit the recipient list as text.
        ''' </summary>
        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(String)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            Dim recipients As New CRDORecipients
            ' Blank pieces are skipped, so "a;;b;" splits into "a", "", "b", "" and yields two
            ' recipients.
            For Each entry As String In CStr(value).Split(";"c)
                If entry.Trim <> "" Then recipients.Add(New CRDORecipient With {.DisplayName = entry, .EmailAddress = entry, .RecipAddressType = "SMTP"})
            Next
            ' A new list is always returned, so the grid replaces the property value rather than
            ' changing the old list.
            Return recipients
        End Function
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            ' A missing list shows as empty text.
            If destinationType Is GetType(String) Then Return If(value Is Nothing, "", DirectCast(value, CRDORecipients).AsAList())
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    ''' <summary>
    ''' Shows a folder list as "a; b" (read-only; the folder buttons change it).
    ''' </summary>
    Public Class FoldersConverter
        Inherits TypeConverter
        ''' <summary>
        ''' Only ConvertTo is overridden, with no conversion from string, so the grid cannot parse
        ''' typed text into a folder list.
        ''' </summary>
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) Then Return If(value Is Nothing, "", DirectCast(value, CRDOFolders).AsAList())
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Class
