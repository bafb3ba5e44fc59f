' Finds and removes broken Outlook rules, and offers switches that turn off parts of one rule. The
' CPowerRule part wraps the Outlook rule in m_olRule and sets Enabled to False on its actions and
' exceptions, either one at a time by enum value or all of a kind at once. CRulesCleaner first
' calls GetStore, which fills the shared m_olStore and m_olRules fields from the default store. If
' that store will not give its rules, GetStore lets the user pick a store through a Redemption
' dialog. DeleteInvalidRules then reads those fields and wraps each rule in a CPowerRule to test
' it. It writes each invalid rule to a dated XML backup file through WriteToXMLFile, then removes
' the rules from the highest index down and saves the collection once.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Collections.ObjectModel
Imports ElnetoShared.CYSUtil
Imports TEOShared.SharedGlobals
Imports System.IO

Partial Public Class CPowerRule
    Implements Rule

#Region "Class Members"
#End Region
    ''' <summary>
    ''' Maps the enum value to the matching Actions property and clears its Enabled flag, changing
    ''' the in-memory rule only. Outlook keeps the change only after the owning Rules collection is
    ''' saved. The function returns True whenever it finishes, including for types it ignores, so a
    ''' True result does not show that anything was turned off.
    ''' </summary>
    Public Function DisableAction(ByVal actionToDisable As OlRuleActionType) As Boolean
        Select Case actionToDisable
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionAssignToCategory
                m_olRule.Actions.AssignToCategory.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionCcMessage
                m_olRule.Actions.CC.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionClearCategories
                m_olRule.Actions.ClearCategories.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionCopyToFolder
                m_olRule.Actions.CopyToFolder.Enabled = False
            ' Visual Basic Select Case does not fall through, so an empty Case such as this one
            ' matches its type and does nothing. CustomAction does not carry on into the Defer or
            ' Delete branches. Give a type a body here to make it take effect.
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionCustomAction
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionDefer
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionDelete
                m_olRule.Actions.Delete.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionDeletePermanently
                m_olRule.Actions.DeletePermanently.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionDesktopAlert
                m_olRule.Actions.DesktopAlert.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionFlagClear
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionFlagColor
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionFlagForActionInDays
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionForward
                m_olRule.Actions.Forward.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionForwardAsAttachment
                m_olRule.Actions.ForwardAsAttachment.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionImportance
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionMarkAsTask
                m_olRule.Actions.MarkAsTask.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionMarkRead
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionMoveToFolder
                m_olRule.Actions.MoveToFolder.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionNewItemAlert
                m_olRule.Actions.NewItemAlert.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionNotifyDelivery
                m_olRule.Actions.NotifyDelivery.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionNotifyRead
                m_olRule.Actions.NotifyRead.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionPlaySound
                m_olRule.Actions.PlaySound.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionPrint
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionRedirect
                m_olRule.Actions.Redirect.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionRunScript
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionSensitivity
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionServerReply
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionStartApplication
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionStop
                m_olRule.Actions.Stop.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionTemplate
            Case Microsoft.Office.Interop.Outlook.OlRuleActionType.olRuleActionUnknown
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Works like DisableAction but on the rule's Exceptions. Some enum names differ from the
    ''' property they set: olConditionTo turns off ToMe, LocalMachineOnly turns off OnLocalMachine,
    ''' OtherMachine turns off OnOtherMachine, and SenderInAddressBook turns off
    ''' SenderInAddressList. The empty cases, such as DateRange, OOF, Property, SizeRange and
    ''' Unknown, leave the rule unchanged.
    ''' </summary>
    Public Function DisableException(ByVal exceptionToDisable As OlRuleConditionType) As Boolean
        Select Case exceptionToDisable
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionAccount
                m_olRule.Exceptions.Account.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionAnyCategory
                m_olRule.Exceptions.AnyCategory.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionBody
                m_olRule.Exceptions.Body.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionBodyOrSubject
                m_olRule.Exceptions.BodyOrSubject.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionCategory
                m_olRule.Exceptions.Category.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionCc
                m_olRule.Exceptions.CC.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionDateRange
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFlaggedForAction
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFormName
                m_olRule.Exceptions.FormName.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFrom
                m_olRule.Exceptions.From.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFromAnyRssFeed
                m_olRule.Exceptions.FromAnyRSSFeed.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionHasAttachment
                m_olRule.Exceptions.HasAttachment.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionImportance
                m_olRule.Exceptions.Importance.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionLocalMachineOnly
                m_olRule.Exceptions.OnLocalMachine.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate
                m_olRule.Exceptions.MeetingInviteOrUpdate.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionMessageHeader
                m_olRule.Exceptions.MessageHeader.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionNotTo
                m_olRule.Exceptions.NotTo.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionOnlyToMe
                m_olRule.Exceptions.OnlyToMe.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionOOF
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionOtherMachine
                m_olRule.Exceptions.OnOtherMachine.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionProperty
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionRecipientAddress
                m_olRule.Exceptions.RecipientAddress.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSenderAddress
                m_olRule.Exceptions.SenderAddress.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSenderInAddressBook
                m_olRule.Exceptions.SenderInAddressList.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSensitivity
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSentTo
                m_olRule.Exceptions.SentTo.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSizeRange
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSubject
                m_olRule.Exceptions.Subject.Enabled = False
            ' The olConditionTo value lines up with the ToMe property rather than a property named
            ' To.
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionTo
                m_olRule.Exceptions.ToMe.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionToOrCc
                m_olRule.Exceptions.ToOrCc.Enabled = False
            Case Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionUnknown
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Disable all conditions for a conditions object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisableAllConditions()
        ' Sets the same 24 condition properties that DisableException handles for exceptions, in
        ' the same order. A property added to one list should be added to the other so the two
        ' stay matched.
        m_olRule.Conditions.Account.Enabled = False
        m_olRule.Conditions.AnyCategory.Enabled = False
        m_olRule.Conditions.Body.Enabled = False
        m_olRule.Conditions.BodyOrSubject.Enabled = False
        m_olRule.Conditions.Category.Enabled = False
        m_olRule.Conditions.CC.Enabled = False
        m_olRule.Conditions.FormName.Enabled = False
        m_olRule.Conditions.From.Enabled = False
        m_olRule.Conditions.FromAnyRSSFeed.Enabled = False
        m_olRule.Conditions.HasAttachment.Enabled = False
        m_olRule.Conditions.Importance.Enabled = False
        m_olRule.Conditions.OnLocalMachine.Enabled = False
        m_olRule.Conditions.MeetingInviteOrUpdate.Enabled = False
        m_olRule.Conditions.MessageHeader.Enabled = False
        m_olRule.Conditions.NotTo.Enabled = False
        m_olRule.Conditions.OnlyToMe.Enabled = False
        m_olRule.Conditions.OnOtherMachine.Enabled = False
        m_olRule.Conditions.RecipientAddress.Enabled = False
        m_olRule.Conditions.SenderAddress.Enabled = False
        m_olRule.Conditions.SenderInAddressList.Enabled = False
        m_olRule.Conditions.SentTo.Enabled = False
        m_olRule.Conditions.Subject.Enabled = False
        m_olRule.Conditions.ToMe.Enabled = False
        m_olRule.Conditions.ToOrCc.Enabled = False
    End Sub
    ''' <summary>
    ''' Disable all actions from an actions object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisableAllActions()
        ' Covers the 17 action types that have a body in DisableAction. Types with no property
        ' switch there, such as RunScript or Print, are not touched here either.
        m_olRule.Actions.AssignToCategory.Enabled = False
        m_olRule.Actions.CC.Enabled = False
        m_olRule.Actions.ClearCategories.Enabled = False
        m_olRule.Actions.CopyToFolder.Enabled = False
        m_olRule.Actions.Delete.Enabled = False
        m_olRule.Actions.DeletePermanently.Enabled = False
        m_olRule.Actions.DesktopAlert.Enabled = False
        m_olRule.Actions.Forward.Enabled = False
        m_olRule.Actions.ForwardAsAttachment.Enabled = False
        m_olRule.Actions.MarkAsTask.Enabled = False
        m_olRule.Actions.MoveToFolder.Enabled = False
        m_olRule.Actions.NewItemAlert.Enabled = False
        m_olRule.Actions.NotifyDelivery.Enabled = False
        m_olRule.Actions.NotifyRead.Enabled = False
        m_olRule.Actions.PlaySound.Enabled = False
        m_olRule.Actions.Redirect.Enabled = False
        m_olRule.Actions.Stop.Enabled = False
    End Sub
    ''' <summary>
    ''' Disable all exceptions from an exceptions object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisableAllExceptions()
        ' Mirrors DisableAllConditions property for property, but works on the rule's Exceptions
        ' object instead of its Conditions.
        m_olRule.Exceptions.Account.Enabled = False
        m_olRule.Exceptions.AnyCategory.Enabled = False
        m_olRule.Exceptions.Body.Enabled = False
        m_olRule.Exceptions.BodyOrSubject.Enabled = False
        m_olRule.Exceptions.Category.Enabled = False
        m_olRule.Exceptions.CC.Enabled = False
        m_olRule.Exceptions.FormName.Enabled = False
        m_olRule.Exceptions.From.Enabled = False
        m_olRule.Exceptions.FromAnyRSSFeed.Enabled = False
        m_olRule.Exceptions.HasAttachment.Enabled = False
        m_olRule.Exceptions.Importance.Enabled = False
        m_olRule.Exceptions.OnLocalMachine.Enabled = False
        m_olRule.Exceptions.MeetingInviteOrUpdate.Enabled = False
        m_olRule.Exceptions.MessageHeader.Enabled = False
        m_olRule.Exceptions.NotTo.Enabled = False
        m_olRule.Exceptions.OnlyToMe.Enabled = False
        m_olRule.Exceptions.OnOtherMachine.Enabled = False
        m_olRule.Exceptions.RecipientAddress.Enabled = False
        m_olRule.Exceptions.SenderAddress.Enabled = False
        m_olRule.Exceptions.SenderInAddressList.Enabled = False
        m_olRule.Exceptions.SentTo.Enabled = False
        m_olRule.Exceptions.Subject.Enabled = False
        m_olRule.Exceptions.ToMe.Enabled = False
        m_olRule.Exceptions.ToOrCc.Enabled = False
    End Sub
End Class
''' <summary>
''' Class to remove invalid rules from a selected store.
''' </summary>
''' <remarks></remarks>
Public Class CRulesCleaner
    ''' <summary>
    ''' The rules from the selected store.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_olRules As Outlook.Rules
    ''' <summary>
    ''' Holds the Rules collection that GetStore sets and DeleteInvalidRules edits and saves.
    ''' Setting it from outside replaces what GetStore found.
    ''' </summary>
    Public Property olRules() As Outlook.Rules
        Get
            Return m_olRules
        End Get
        Set(ByVal Value As Outlook.Rules)
            m_olRules = Value
        End Set
    End Property
    ''' <summary>
    ''' The store for which rules will be cleaned.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_olStore As Outlook.Store
    ''' <summary>
    ''' Holds the store whose rules are in m_olRules. GetStore keeps it in step with m_olRules,
    ''' except when the user rejects a store that has no rules, as noted further down.
    ''' </summary>
    Public Property olStore() As Outlook.Store
        Get
            Return m_olStore
        End Get
        Set(ByVal Value As Outlook.Store)
            m_olStore = Value
        End Set
    End Property
    ''' <summary>
    ''' Get the store selected by the user.
    ''' </summary>
    ''' <param name="olNamespace">The Outlook namespace containing the store.</param>
    ''' <returns>True if a store was selected, false if they canceled out.</returns>
    ''' <remarks></remarks>
    Public Function GetStore(ByVal olNamespace As Outlook.NameSpace) As Boolean
        ' Any error on the default-store path jumps to ErrorHandler, which turns the failure into
        ' the interactive store picker instead of an error message.
        On Error GoTo ErrorHandler

        ' The result stays False unless a store returns its rules. Every exit that leaves it False
        ' also leaves m_olRules as Nothing.
        GetStore = False
        Dim rdoSession As Redemption.RDOSession
        Dim rdoSelectFldDlg As Redemption.RDOSelectFoldersDialog
        Dim rdoSelectedFolder As Redemption.RDOFolder
        Dim rdoSelectedStore As Redemption.RDOStore

        'reset the rules collection
        m_olRules = Nothing
        'get all rules in the default store, if there are any. if the default store doesn't allow rules, get them some other way.
        m_olStore = olNamespace.DefaultStore     'the default store is always guaranteed to exist
        m_olRules = m_olStore.GetRules 'this may have a problem in a cached mode profile where the Everything folder was not downloaded
        ' Exit Function is needed here so that a successful default-store lookup does not run on
        ' into the handler labels below.
        GetStore = True
        Exit Function

ErrorHandler:
        ' The loop never ends by its own test. It only stops through Exit Do, when the user
        ' cancels, refuses to retry, or gets a store that returns rules.
        Do Until False
            ' Ends the handler's hold on the error, so the On Error lines below take effect.
            On Error GoTo -1
            Err.Clear()
            ' This is re-armed on every pass because the previous pass switched to Resume Next at
            ' the GetRules call. Errors while building the session or dialog go to CreateError.
            On Error GoTo CreateError

            rdoSession = CreateObject("SSOutlook.SSRDOSession")
            ' Handing Outlook's MAPI object to the Redemption session makes it use the already
            ' logged-on profile, so no second logon is needed.
            rdoSession.MAPIOBJECT = olNamespace.MAPIOBJECT
            rdoSelectFldDlg = rdoSession.GetSelectFoldersDialog
            rdoSelectFldDlg.AllowMultipleSelection = False
            rdoSelectFldDlg.AllowSizing = True
            rdoSelectFldDlg.Caption = "Choose the set of rules to modify"
            rdoSelectFldDlg.ShowNewButton = False
            rdoSelectFldDlg.ShowPublicFolders = False
            ' Store-only, single selection means the chosen folder's Store is the one the user
            ' meant.
            rdoSelectFldDlg.ShowStoresOnly = True
            ' Display returns False when the user cancels. That exits the loop with GetStore still
            ' False.
            If rdoSelectFldDlg.Display Then
                rdoSelectedFolder = rdoSelectFldDlg.SelectedFolder
                rdoSelectedStore = rdoSelectedFolder.Store
                WriteToLog("GetStore", "Selected: " & rdoSelectedFolder.Name & " in " & rdoSelectedStore.Name)
                ' Converts the Redemption store back into an Outlook Store by its EntryID, so the
                ' rest of the class only uses Outlook interop objects.
                m_olStore = olNamespace.GetStoreFromID(rdoSelectedStore.EntryID)
                ' Resume Next lets a GetRules failure be checked through Err.Number right below,
                ' instead of jumping to a handler.
                On Error Resume Next
                m_olRules = m_olStore.GetRules
                ' A nonzero error means the chosen store gave no rules. Choosing Yes drops the
                ' dialog and session so the next pass builds fresh ones. Choosing No leaves
                ' m_olStore pointing at the rejected store and m_olRules as Nothing.
                If Err.Number <> 0 Then
                    Dim userChoice As MsgBoxResult
                    userChoice = MsgBox("This store does not support rules.  Would you like to choose another?", MsgBoxStyle.YesNo, "Timed Email Organizer")
                    If userChoice = MsgBoxResult.Yes Then
                        rdoSelectFldDlg = Nothing
                        rdoSession = Nothing
                    Else
                        Exit Do
                    End If
                Else
                    GetStore = True
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop
        ' Both the success exit and the cancel exit of the loop pass through the cleanup block
        ' below.
        GoTo ExitFunction

ExitFunction:
        ' Clears any error left over from the Resume Next section so that it does not reach the
        ' caller.
        Err.Clear()
        rdoSelectFldDlg = Nothing
        rdoSession = Nothing
        Exit Function

CreateError:
        ' Errors during Redemption setup end here with GetStore still False. This path skips the
        ' cleanup under ExitFunction.
        YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.CRulesCleaner.GetStore")
        Exit Function

    End Function
    ''' <summary>
    ''' Delete the invalid rules from the rules collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DeleteInvalidRules(ByVal olNamespace As Outlook.NameSpace)
        ' Any error jumps to ErrorHandler, which closes the progress form if it is open. Rules
        ' already removed but not yet saved are not committed on that path.
        On Error GoTo ErrorHandler
        Dim rulesDeleted As Boolean

        'set up the documentation file
        Dim deletedRulesFile As String = "Deleted Rules - "
        Dim today As Date = System.DateTime.Today
        ' The backup file sits in the app data folder and its name ends in today's date, written
        ' as year-month-day. Two runs on the same day use the same file, and the first write of a
        ' run replaces the old file.
        deletedRulesFile = YSUtil_GetAppDataFolder(False) & deletedRulesFile & today.ToString("yyyy-MM-dd") & ".xml"
        Dim errorLocation As Integer = 2
        Dim result As Boolean

        ' Whether to go on is decided by the field checks below rather than by the returned value.
        result = GetStore(olNamespace)
        If m_olStore Is Nothing Then
            Exit Sub
        End If
        ' Whenever GetStore returns False, m_olRules is Nothing, so cancel, refusal and setup
        ' failure all end here quietly.
        If m_olRules Is Nothing Then
            Exit Sub
        End If
        '  there should be something in this rules collection
        'load the progress bar
        Dim frmLoading As frmLoadingRules = New frmLoadingRules
        With frmLoading
            .ProgressBar1.Minimum = 1
            ' With zero rules the loop below never runs and nothing is saved. With five rules the
            ' bar runs from 1 to 5, following the 1-based rule index.
            .ProgressBar1.Maximum = m_olRules.Count
        End With
        frmLoading.Show()
        'get all invalid rules and store in a collection, along with the rule index so they can be backward iterated and deleted
        Dim invalidRulesCollection As Collection(Of Integer) = New Collection(Of Integer)
        errorLocation = 4
        ' Outlook's Rules collection is 1-based, so the loop runs from 1 to Count inclusive.
        For i As Integer = 1 To m_olRules.Count
            'update the progress bar
            frmLoading.lblLoadingRules.Text = "Rule " & i & " of " & m_olRules.Count
            frmLoading.ProgressBar1.Value = i
            frmLoading.Refresh()
            errorLocation = 6
            Dim olRule As Rule = m_olRules.Item(i)
            errorLocation = 8
            ' Deciding whether a rule is invalid, and building its description and XML, is left to
            ' CPowerRule.
            Dim myRule As CPowerRule = New CPowerRule(olRule)
            errorLocation = 10
            'look for issues with rule
            If myRule.Invalid() Then
                'document the rule that will be deleted
                If Not rulesDeleted Then
                    ' Append is False here, so this write creates the file or replaces an earlier
                    ' one with the same name.
                    WriteToXMLFile(deletedRulesFile, ("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?>"), False)
                    WriteToXMLFile(deletedRulesFile, "<DeletedRules>", True)
                    rulesDeleted = True
                End If
                WriteToLog("DeleteInvalidRules", "Deleting rule " & i & ": " & myRule.Name & "; Reason: " & myRule.InvalidDescription)
                ' Each rule's XML is appended before its index is queued, so the backup is written
                ' before any removal takes place.
                WriteToXMLFile(deletedRulesFile, myRule.XMLText, True)
                invalidRulesCollection.Add(i)
            End If
            ' Dropping both references on each pass releases the COM rule wrapper before the next
            ' rule is fetched.
            myRule = Nothing
            olRule = Nothing
        Next i
        'document the deleted rules
        If rulesDeleted Then
            ' The root element is closed only when the header block opened it, which keeps the
            ' backup well-formed.
            WriteToXMLFile(deletedRulesFile, "</DeletedRules>", True)
        End If
        errorLocation = 12
        ' The flag now means that at least one rule was actually removed, which decides whether to
        ' save.
        rulesDeleted = False
        ' Removes rules from the highest index down so that earlier removals do not shift the
        ' indices still waiting. For example, with invalid rules 2 and 5, rule 5 is removed first
        ' and then rule 2. Removing 2 first would turn the old rule 5 into rule 4, and Remove(5)
        ' would then delete the wrong rule.
        For k As Integer = invalidRulesCollection.Count - 1 To 0 Step -1
            Dim ruleIndex As Integer = invalidRulesCollection.Item(k)
            m_olRules.Remove(ruleIndex)
            rulesDeleted = True
        Next k
        frmLoading.Close()
        frmLoading = Nothing
        errorLocation = 14
        'only commit the update if rules were deleted
        If rulesDeleted Then
            ' The Remove calls only change the in-memory collection, and Save writes them back to
            ' the store. Passing True asks Outlook to show its save progress.
            m_olRules.Save(True) 'commit the update
        End If

        Exit Sub

ErrorHandler:
        ' The form may not exist yet if the error came before it was created, so it is only closed
        ' when it is set.
        If frmLoading IsNot Nothing Then
            frmLoading.Close()
            frmLoading = Nothing
        End If
        YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), MsgBoxResult.Ok, "TimedEmailOrganizer.DeleteInvalidRules")
        Exit Sub

    End Sub
    ''' <summary>
    ''' Opens a new writer on every call and flushes and closes it straight away. Many small appends
    ''' therefore each reopen the file. The function returns True after a clean write and False
    ''' after the warning.
    ''' </summary>
    Private Function WriteToXMLFile(ByRef fullPathName As String, ByRef xmlContent As String, Optional ByVal append As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        WriteToXMLFile = False

        Dim fileWriter As StreamWriter
        ' With append False an existing file is overwritten, and with append True the text is
        ' added to its end.
        fileWriter = My.Computer.FileSystem.OpenTextFileWriter( _
                    fullPathName, _
                    append)
        fileWriter.Write(xmlContent)
        fileWriter.Flush()
        fileWriter.Close()

        ' Returning here keeps a successful write from dropping into the warning handler below.
        Return True

ErrorHandler:
        ' The failure is only shown to the user. DeleteInvalidRules does not read the result, so
        ' it keeps going and removes rules whether or not the backup text was written.
        MsgBox("Warning: Could not write to file '" & fullPathName & "'.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "TimedEmailOrganizer.WriteToXMLFile")
        Err.Clear()
        Exit Function
    End Function
End Class
