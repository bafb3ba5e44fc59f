Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports ElnetoShared.CYSUtil

Partial Public Class CPowerRule
    Implements Outlook.Rule

#Region "Class Variables"
    'The wrapped Outlook Rule
    'Allowable ACE "lists"
    'Rule Action/Condition/Exceptions List
#End Region    'Class Variables

#Region "Class Functions"

    ''' <summary>
    ''' Returns the condition type at index in m_allowableConditions, or olConditionUnknown when
    ''' that list is Nothing. The index is not range-checked here, so a bad index fails inside the
    ''' list's own Item lookup, and that error reaches the caller because this function has no
    ''' handler.
    ''' </summary>
    Public Function GetAllowableConditionByIndex(index As Integer) As Outlook.OlRuleConditionType
        Dim olrct As Outlook.OlRuleConditionType = Outlook.OlRuleConditionType.olConditionUnknown

        If Not m_allowableConditions Is Nothing Then
            olrct = m_allowableConditions.Item(index)
        End If
        Return olrct
    End Function
    ''' <summary>
    ''' Same lookup as GetAllowableConditionByIndex, over m_allowableActions, with
    ''' olRuleActionUnknown as the fallback when the list is Nothing.
    ''' </summary>
    Public Function GetAllowableActionByIndex(index As Integer) As Outlook.OlRuleActionType
        Dim olrat As Outlook.OlRuleActionType = Outlook.OlRuleActionType.olRuleActionUnknown

        If Not m_allowableActions Is Nothing Then
            olrat = m_allowableActions.Item(index)
        End If
        Return olrat
    End Function
    ''' <summary>
    ''' Same lookup over m_allowableExceptions. Exceptions share the condition enum, so the fallback
    ''' is olConditionUnknown.
    ''' </summary>
    Public Function GetAllowableExceptionByIndex(index As Integer) As Outlook.OlRuleConditionType
        Dim olrct As Outlook.OlRuleConditionType = Outlook.OlRuleConditionType.olConditionUnknown

        If Not m_allowableExceptions Is Nothing Then
            olrct = m_allowableExceptions.Item(index)
        End If
        Return olrct
    End Function
    ''' <summary>
    ''' Builds a typed list of the condition types whose Enabled flag is set, in the order the
    ''' rule's collection holds them.
    ''' </summary>
    Public Function EnabledConditionsList(Optional theGivenConditions As Outlook.RuleConditions = Nothing) As Collection(Of Outlook.OlRuleConditionType)
        On Error GoTo EH
        'r u l e   c o n d i t i o n s
        Dim ruleConditions As Outlook.RuleConditions
        Dim ruleCondition As Outlook.RuleCondition
        Dim olrct As Outlook.OlRuleConditionType
        Dim numConditions As Integer
        Dim i As Integer

        Dim lOlRuleConditionTypes As Collection(Of Outlook.OlRuleConditionType) = New Collection(Of Outlook.OlRuleConditionType)

        ' With no argument the rule's own Conditions are read. Rule exceptions are also a
        ' RuleConditions collection, so a caller can pass them here to get enabled exception types
        ' in this typed form.
        If theGivenConditions Is Nothing Then
            ruleConditions = Me.m_olRule.Conditions
        Else
            ruleConditions = theGivenConditions
        End If

        ' Outlook rule collections are 1-based, so the loop runs from 1 through Count. A Count of
        ' zero skips the loop and yields an empty collection rather than Nothing.
        numConditions = ruleConditions.Count
        'Gather all enabled conditions into a collection
        For i = 1 To numConditions
            ruleCondition = ruleConditions.Item(i)
            ' Disabled entries stay on the rule but are left out of the result. Each enabled entry
            ' adds one item, so the result holds one item per enabled entry.
            If (ruleCondition.Enabled) Then
                olrct = ruleCondition.ConditionType
                lOlRuleConditionTypes.Add(olrct)
            End If
        Next i

        ' Assigning to the function name sets the return value. Exit Function then keeps the
        ' success path from running into the handler below.
        EnabledConditionsList = lOlRuleConditionTypes

        Exit Function
' On any error the reason is shown in a message box and the function ends with its default value,
' Nothing. Callers therefore need to handle a Nothing result as well as an empty collection.
EH:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "TimedEmailOrganizer.CPowerRule.EnabledConditionsList")
    End Function
    ''' <summary>
    ''' Collects the types of the rule's enabled actions, in collection order. It follows the same
    ''' 1-based walk as EnabledConditionsList but always reads m_olRule.Actions.
    ''' </summary>
    Public Function EnabledActionsList() As Collection(Of Outlook.OlRuleActionType)
        On Error GoTo EH
        Dim ruleActions As Outlook.RuleActions
        Dim ruleAction As Outlook.RuleAction
        Dim olrat As Outlook.OlRuleActionType
        Dim numActions As Integer
        Dim i As Integer

        Dim lOlRuleActionTypes As Collection(Of Outlook.OlRuleActionType) = New Collection(Of Outlook.OlRuleActionType)

        'Gather all enabled actions into a collection
        ruleActions = Me.m_olRule.Actions
        numActions = ruleActions.Count
        For i = 1 To numActions
            ruleAction = ruleActions.Item(i)
            If (ruleAction.Enabled) Then
                olrat = ruleAction.ActionType
                lOlRuleActionTypes.Add(olrat)
            End If
        Next i

        ' Return leaves the function here, so the handler below runs only after an error.
        Return lOlRuleActionTypes
' On error the reason is reported in a message box and the caller receives Nothing.
EH:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "TimedEmailOrganizer.CPowerRule.EnabledActionsList")
    End Function
    ''' <summary>
    ''' Collects enabled exception types into a non-generic Collection, so each item comes back as
    ''' an Object and callers must convert it to OlRuleConditionType. EnabledConditionsList, given
    ''' m_olRule.Exceptions, returns the same data in typed form.
    ''' </summary>
    Public Function EnabledExceptionsList() As Collection
        On Error GoTo EH
        Dim ruleExceptions As Outlook.RuleConditions
        Dim ruleException As Outlook.RuleCondition
        Dim olrct As Outlook.OlRuleConditionType
        Dim numExceptions As Integer
        Dim i As Integer

        Dim enabledExceptions As Collection = New Collection

        'Gather all enabled exceptions into a collection
        ruleExceptions = Me.m_olRule.Exceptions
        numExceptions = ruleExceptions.Count
        For i = 1 To numExceptions
            ruleException = ruleExceptions.Item(i)
            If (ruleException.Enabled) Then
                olrct = ruleException.ConditionType
                ' Items are added without a key, so repeated types are kept and items are read
                ' back by position.
                enabledExceptions.Add(Item:=olrct)
            End If
        Next i

        ' Return skips the handler. After an error the message box is shown and the result is
        ' Nothing.
        Return enabledExceptions
EH:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "TimedEmailOrganizer.CPowerRule.EnabledExceptionsList")
    End Function

    ''' <summary>
    ''' Sets Enabled to True on the rule condition property that matches the given type. It has no
    ''' error handler, so a failing property access reaches the caller as an exception.
    ''' </summary>
    Public Function EnableCondition(conditionToEnable As Outlook.OlRuleConditionType) As Boolean
        Select Case conditionToEnable
            Case Outlook.OlRuleConditionType.olConditionAccount : Me.m_olRule.Conditions.Account.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionAnyCategory : Me.m_olRule.Conditions.AnyCategory.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionBody : Me.m_olRule.Conditions.Body.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionBodyOrSubject : Me.m_olRule.Conditions.BodyOrSubject.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionCategory : Me.m_olRule.Conditions.Category.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionCc : Me.m_olRule.Conditions.CC.Enabled = True
            ' This case and the other empty cases (flagged for action, OOF, property, sensitivity,
            ' size range, unknown) change nothing. A value matching no case also changes nothing.
            ' In every one of these the function still returns True.
            Case Outlook.OlRuleConditionType.olConditionDateRange
            Case Outlook.OlRuleConditionType.olConditionFlaggedForAction
            Case Outlook.OlRuleConditionType.olConditionFormName : Me.m_olRule.Conditions.FormName.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionFrom : Me.m_olRule.Conditions.From.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionFromAnyRssFeed : Me.m_olRule.Conditions.FromAnyRSSFeed.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionHasAttachment : Me.m_olRule.Conditions.HasAttachment.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionImportance : Me.m_olRule.Conditions.Importance.Enabled = True
            ' The enum name and the property name differ for some types: LocalMachineOnly maps to
            ' OnLocalMachine, OtherMachine to OnOtherMachine, SenderInAddressBook to
            ' SenderInAddressList and olConditionTo to ToMe.
            Case Outlook.OlRuleConditionType.olConditionLocalMachineOnly : Me.m_olRule.Conditions.OnLocalMachine.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate : Me.m_olRule.Conditions.MeetingInviteOrUpdate.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionMessageHeader : Me.m_olRule.Conditions.MessageHeader.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionNotTo : Me.m_olRule.Conditions.NotTo.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionOnlyToMe : Me.m_olRule.Conditions.OnlyToMe.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionOOF
            Case Outlook.OlRuleConditionType.olConditionOtherMachine : Me.m_olRule.Conditions.OnOtherMachine.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionProperty
            Case Outlook.OlRuleConditionType.olConditionRecipientAddress : Me.m_olRule.Conditions.RecipientAddress.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSenderAddress : Me.m_olRule.Conditions.SenderAddress.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSenderInAddressBook : Me.m_olRule.Conditions.SenderInAddressList.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSensitivity
            Case Outlook.OlRuleConditionType.olConditionSentTo : Me.m_olRule.Conditions.SentTo.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSizeRange
            Case Outlook.OlRuleConditionType.olConditionSubject : Me.m_olRule.Conditions.Subject.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionTo : Me.m_olRule.Conditions.ToMe.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionToOrCc : Me.m_olRule.Conditions.ToOrCc.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionUnknown
        End Select
        ' True comes back whether or not a property was changed, so the result does not show that
        ' anything was enabled.
        Return True
    End Function
    ''' <summary>
    ''' Sets Enabled to True on the rule action property that matches the given type. Any error from
    ''' the property access reaches the caller.
    ''' </summary>
    Public Function EnableAction(actionToEnable As Outlook.OlRuleActionType) As Boolean
        Select Case actionToEnable
            Case Outlook.OlRuleActionType.olRuleActionAssignToCategory : Me.m_olRule.Actions.AssignToCategory.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionCcMessage : Me.m_olRule.Actions.CC.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionClearCategories : Me.m_olRule.Actions.ClearCategories.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionCopyToFolder : Me.m_olRule.Actions.CopyToFolder.Enabled = True
            ' Empty action cases, and any value matching no case, leave the rule unchanged. The
            ' function still returns True for them.
            Case Outlook.OlRuleActionType.olRuleActionCustomAction
            Case Outlook.OlRuleActionType.olRuleActionDefer
            Case Outlook.OlRuleActionType.olRuleActionDelete : Me.m_olRule.Actions.Delete.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionDeletePermanently : Me.m_olRule.Actions.DeletePermanently.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionDesktopAlert : Me.m_olRule.Actions.DesktopAlert.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionFlagClear
            Case Outlook.OlRuleActionType.olRuleActionFlagColor
            Case Outlook.OlRuleActionType.olRuleActionFlagForActionInDays
            Case Outlook.OlRuleActionType.olRuleActionForward : Me.m_olRule.Actions.Forward.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionForwardAsAttachment : Me.m_olRule.Actions.ForwardAsAttachment.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionImportance
            Case Outlook.OlRuleActionType.olRuleActionMarkAsTask : Me.m_olRule.Actions.MarkAsTask.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionMarkRead
            Case Outlook.OlRuleActionType.olRuleActionMoveToFolder : Me.m_olRule.Actions.MoveToFolder.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionNewItemAlert : Me.m_olRule.Actions.NewItemAlert.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionNotifyDelivery : Me.m_olRule.Actions.NotifyDelivery.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionNotifyRead : Me.m_olRule.Actions.NotifyRead.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionPlaySound : Me.m_olRule.Actions.PlaySound.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionPrint
            Case Outlook.OlRuleActionType.olRuleActionRedirect : Me.m_olRule.Actions.Redirect.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionRunScript
            Case Outlook.OlRuleActionType.olRuleActionSensitivity
            Case Outlook.OlRuleActionType.olRuleActionServerReply
            Case Outlook.OlRuleActionType.olRuleActionStartApplication
            Case Outlook.OlRuleActionType.olRuleActionStop : Me.m_olRule.Actions.Stop.Enabled = True
            Case Outlook.OlRuleActionType.olRuleActionTemplate
            Case Outlook.OlRuleActionType.olRuleActionUnknown
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Mirrors EnableCondition case by case, with the same property-name mapping, but on
    ''' m_olRule.Exceptions. The same type can therefore be enabled as an exception independently of
    ''' the condition.
    ''' </summary>
    Public Function EnableException(exceptionToEnable As Outlook.OlRuleConditionType) As Boolean
        Select Case exceptionToEnable
            Case Outlook.OlRuleConditionType.olConditionAccount : Me.m_olRule.Exceptions.Account.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionAnyCategory : Me.m_olRule.Exceptions.AnyCategory.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionBody : Me.m_olRule.Exceptions.Body.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionBodyOrSubject : Me.m_olRule.Exceptions.BodyOrSubject.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionCategory : Me.m_olRule.Exceptions.Category.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionCc : Me.m_olRule.Exceptions.CC.Enabled = True
            ' As in EnableCondition, these empty cases change nothing and the function still
            ' returns True.
            Case Outlook.OlRuleConditionType.olConditionDateRange
            Case Outlook.OlRuleConditionType.olConditionFlaggedForAction
            Case Outlook.OlRuleConditionType.olConditionFormName : Me.m_olRule.Exceptions.FormName.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionFrom : Me.m_olRule.Exceptions.From.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionFromAnyRssFeed : Me.m_olRule.Exceptions.FromAnyRSSFeed.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionHasAttachment : Me.m_olRule.Exceptions.HasAttachment.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionImportance : Me.m_olRule.Exceptions.Importance.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionLocalMachineOnly : Me.m_olRule.Exceptions.OnLocalMachine.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate : Me.m_olRule.Exceptions.MeetingInviteOrUpdate.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionMessageHeader : Me.m_olRule.Exceptions.MessageHeader.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionNotTo : Me.m_olRule.Exceptions.NotTo.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionOnlyToMe : Me.m_olRule.Exceptions.OnlyToMe.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionOOF
            Case Outlook.OlRuleConditionType.olConditionOtherMachine : Me.m_olRule.Exceptions.OnOtherMachine.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionProperty
            Case Outlook.OlRuleConditionType.olConditionRecipientAddress : Me.m_olRule.Exceptions.RecipientAddress.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSenderAddress : Me.m_olRule.Exceptions.SenderAddress.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSenderInAddressBook : Me.m_olRule.Exceptions.SenderInAddressList.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSensitivity
            Case Outlook.OlRuleConditionType.olConditionSentTo : Me.m_olRule.Exceptions.SentTo.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionSizeRange
            Case Outlook.OlRuleConditionType.olConditionSubject : Me.m_olRule.Exceptions.Subject.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionTo : Me.m_olRule.Exceptions.ToMe.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionToOrCc : Me.m_olRule.Exceptions.ToOrCc.Enabled = True
            Case Outlook.OlRuleConditionType.olConditionUnknown
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Disables one ACE, chosen by its position in m_ruleACEList. Each entry there is a string made
    ''' of a kind prefix, "::", and the enum value written as digits.
    ''' </summary>
    Public Function DisableACEByLineNumber(lineNumber As Integer) As Boolean
        On Error GoTo EH
        Dim sLine As String
        Dim iACE As Integer
        Dim olrct As Outlook.OlRuleConditionType
        Dim olrat As Outlook.OlRuleActionType

        ' The position is passed straight to the list's Item. A position the list cannot resolve
        ' raises an error that the handler below catches.
        sLine = m_ruleACEList.Item(lineNumber)
        If sLine.StartsWith("Condition") Then
            ' Skipping the prefix length leaves only the number. With "Condition::5",
            ' Len("Condition::") is 11, so Substring(11) gives "5". Assigning that to the Integer
            ' converts it to 5, and the value is then cast to the condition enum.
            iACE = sLine.Substring(Len("Condition::"))
            olrct = CType(iACE, Outlook.OlRuleConditionType)
            Me.DisableCondition(olrct)
        ElseIf sLine.StartsWith("Action") Then
            ' "Action::" is 8 characters, so "Action::12" leaves "12", which becomes action type
            ' 12 before it goes to DisableAction.
            iACE = sLine.Substring(Len("Action::"))
            olrat = CType(iACE, Outlook.OlRuleActionType)
            Me.DisableAction(olrat)
        ElseIf sLine.StartsWith("Exception") Then
            ' The prefix is 11 characters, as for conditions. The number is cast to the condition
            ' enum because exceptions use condition types.
            iACE = sLine.Substring(Len("Exception::"))
            olrct = CType(iACE, Outlook.OlRuleConditionType)
            Me.DisableException(olrct)
        End If
        ' A line that starts with none of the three prefixes disables nothing and still returns
        ' True.
        Return True
EH:
        ' A suffix that is not a number, a bad position or a failing disable call ends here. The
        ' reason is shown and the function returns its default value, False.
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "TimedEmailOrganizer.CPowerRule.DisableACEByLineNumber")
    End Function
    ''' <summary>
    ''' Sets Enabled to False on the rule condition property that matches the given type, using the
    ''' same property mapping as EnableCondition. It has no error handler of its own; when it is
    ''' called from DisableACEByLineNumber, that function's handler catches its errors.
    ''' </summary>
    Public Function DisableCondition(conditionToDisable As Outlook.OlRuleConditionType) As Boolean
        Select Case conditionToDisable
            Case Outlook.OlRuleConditionType.olConditionAccount : Me.m_olRule.Conditions.Account.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionAnyCategory : Me.m_olRule.Conditions.AnyCategory.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionBody : Me.m_olRule.Conditions.Body.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionBodyOrSubject : Me.m_olRule.Conditions.BodyOrSubject.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionCategory : Me.m_olRule.Conditions.Category.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionCc : Me.m_olRule.Conditions.CC.Enabled = False
            ' These empty cases, and any value matching no case, leave the rule unchanged. The
            ' function still returns True for them.
            Case Outlook.OlRuleConditionType.olConditionDateRange
            Case Outlook.OlRuleConditionType.olConditionFlaggedForAction
            Case Outlook.OlRuleConditionType.olConditionFormName : Me.m_olRule.Conditions.FormName.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionFrom : Me.m_olRule.Conditions.From.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionFromAnyRssFeed : Me.m_olRule.Conditions.FromAnyRSSFeed.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionHasAttachment : Me.m_olRule.Conditions.HasAttachment.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionImportance : Me.m_olRule.Conditions.Importance.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionLocalMachineOnly : Me.m_olRule.Conditions.OnLocalMachine.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate : Me.m_olRule.Conditions.MeetingInviteOrUpdate.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionMessageHeader : Me.m_olRule.Conditions.MessageHeader.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionNotTo : Me.m_olRule.Conditions.NotTo.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionOnlyToMe : Me.m_olRule.Conditions.OnlyToMe.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionOOF
            Case Outlook.OlRuleConditionType.olConditionOtherMachine : Me.m_olRule.Conditions.OnOtherMachine.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionProperty
            Case Outlook.OlRuleConditionType.olConditionRecipientAddress : Me.m_olRule.Conditions.RecipientAddress.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionSenderAddress : Me.m_olRule.Conditions.SenderAddress.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionSenderInAddressBook : Me.m_olRule.Conditions.SenderInAddressList.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionSensitivity
            Case Outlook.OlRuleConditionType.olConditionSentTo : Me.m_olRule.Conditions.SentTo.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionSizeRange
            Case Outlook.OlRuleConditionType.olConditionSubject : Me.m_olRule.Conditions.Subject.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionTo : Me.m_olRule.Conditions.ToMe.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionToOrCc : Me.m_olRule.Conditions.ToOrCc.Enabled = False
            Case Outlook.OlRuleConditionType.olConditionUnknown
        End Select
        ' Always returns True, so a caller cannot tell a no-op type from one that was actually
        ' disabled.
        Return True
    End Function

#End Region    'class functions

End Class
