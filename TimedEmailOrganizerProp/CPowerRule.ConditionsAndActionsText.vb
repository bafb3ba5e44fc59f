' Turns the Outlook rule held in m_olRule into readable English, with one method for its
' conditions and one for its actions. Each method walks its COM collection in index order and
' joins a phrase for each enabled entry with " and ". The phrase is chosen by the entry's type.
' While building the text, both methods also fill shared state on the class: every From, SentTo,
' CC, forward and redirect recipient's SMTP address is added to m_contactsList, and copy or move
' actions set m_folderLongName and m_folderShortName. Callers that read those fields must call the
' methods first. Option Compare Text makes string comparisons in this file case-insensitive, and
' Option Strict forces the explicit CType casts on the Variant-typed rule properties.
Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports ElnetoShared
Imports ElnetoInterfaceEngine.O365Engine
Imports ElnetoShared.StringFunctions
Imports ElnetoInterfaceEngine.DaylightEngine
Imports ElnetoInterfaceEngine.EmailEngine
Imports System.ComponentModel

Partial Public Class CPowerRule
    Implements Outlook.Rule

#Region "Private variables"

#End Region

#Region "Public conditions and actions functions"

    ''' <summary>
    ''' Returns the rule's enabled conditions as one sentence fragment, for example "subject
    ''' contains X and sender is A or B" for a rule with an enabled subject condition followed by an
    ''' enabled From condition. Recipients of From and SentTo conditions are added to m_contactsList
    ''' on every call, so calling this twice adds them twice to that list.
    ''' </summary>
    Public Overloads Function ConditionsAsText() As String
        ' Any COM or cast failure anywhere below jumps to Error_Handler, which discards the text
        ' built so far and returns an empty string rather than a partial description.
        On Error GoTo Error_Handler

        Dim strTemp As String = ""

        Dim olConditions As Outlook.RuleConditions
        ' The loop uses two views of this collection: the numbered items give the type and outer
        ' Enabled flag, and the typed properties (Account, Body, From and so on) give the details
        ' for that type.
        olConditions = m_olRule.Conditions

        Dim sConditionsCount As String
        ' The count is read once before the loop, so the loop runs over the collection as it was
        ' at this moment.
        sConditionsCount = CStr(olConditions.Count)

        Dim strConjunction As String
        ' Empty until the first phrase has been written, so the first phrase gets no leading " and
        ' ".
        strConjunction = ""

        Dim condLoop As Integer

        ' Outlook rule collections are 1-based, so the loop runs 1 through Count; a count of 0
        ' skips the loop and returns "".
        For condLoop = 1 To CInt(sConditionsCount)
            Dim olCondition As Outlook.RuleCondition = olConditions.Item(condLoop)

            ' Disabled conditions add nothing to the text and do not change the conjunction.
            If olCondition.Enabled = True Then
                ' Once anything has been written the conjunction stays " and " for every later
                ' phrase. For example, with enabled HasAttachment then Importance, the second pass
                ' sees "message has an attachment" already written and prepends " and ". A type
                ' with no branch below still passes this line but appends nothing.
                If strTemp <> "" Then strConjunction = " and "

                If olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAccount Then
                    ' The typed condition is fetched again from the collection and its own Enabled
                    ' flag is checked before its details are read. The same pattern repeats in
                    ' every branch that reads details.
                    Dim olAccount As Outlook.AccountRuleCondition = olConditions.Account
                    If olAccount.Enabled = True Then
                        strTemp = strTemp & strConjunction & "account name is " & olAccount.Account.DisplayName
                    End If
                    olAccount = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAnyCategory Then
                    Dim olAnyCategory As Outlook.RuleCondition = olConditions.AnyCategory
                    If olAnyCategory.Enabled = True Then
                        strTemp = strTemp & strConjunction & "has a category"
                    End If
                    olAnyCategory = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBody Then
                    Dim olBody As Outlook.TextRuleCondition = olConditions.Body
                    If olBody.Enabled = True Then
                        Dim olArray() As String
                        ' Text is exposed as an Object holding an array of strings; Option Strict
                        ' requires this explicit cast, and a value that is not a String() raises
                        ' an error that goes to Error_Handler.
                        olArray = CType(olBody.Text, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "body contains " & fullList
                    End If
                    olBody = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBodyOrSubject Then
                    Dim olBodyOrSubject As Outlook.TextRuleCondition = olConditions.BodyOrSubject
                    If olBodyOrSubject.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olBodyOrSubject.Text, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "body or subject contains " & fullList
                    End If
                    olBodyOrSubject = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCategory Then
                    Dim olCategory As Outlook.CategoryRuleCondition = olConditions.Category
                    If olCategory.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olCategory.Categories, String())
                        Dim olNames As String
                        olNames = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "has these categories: " & olNames
                    End If
                    olCategory = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCc Then
                    Dim olCC As Outlook.RuleCondition = olConditions.CC
                    If olCC.Enabled = True Then
                        strTemp = strTemp & strConjunction & "has my name in the CC field"
                    End If
                    olCC = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionDateRange Then
                    ' Date range, flagged-for-action, local-machine, out-of-office, other-machine,
                    ' property, sensitivity and size conditions get a fixed phrase, with none of
                    ' their parameters read, and without the inner Enabled recheck used by other
                    ' branches.
                    strTemp = strTemp & strConjunction & "message was received in a specified time period"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFlaggedForAction Then
                    strTemp = strTemp & strConjunction & "message is flagged for the specified action"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFormName Then
                    Dim olFormName As Outlook.FormNameRuleCondition = olConditions.FormName
                    If olFormName.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olFormName.FormName, String())
                        Dim olNames As String
                        olNames = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "message uses the form " & olNames
                    End If
                    olFormName = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFrom Then
                    ' From and SentTo share the same recipient walk: names are joined with " or ",
                    ' so senders A and B give "sender is A or B".
                    Dim olFrom As Outlook.ToOrFromRuleCondition = olConditions.From

                    If olFrom.Enabled = True Then
                        Dim strSenderList As String
                        Dim olRecipients As Outlook.Recipients
                        strSenderList = ""
                        olRecipients = olFrom.Recipients

                        Dim iRecip As Integer
                        ' Recipients is also 1-based; an empty recipient list leaves the name list
                        ' empty, and the phrase still appears with nothing after "sender is ".
                        For iRecip = 1 To olRecipients.Count
                            If iRecip > 1 Then strSenderList = strSenderList & " or "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strSenderList = strSenderList & olRecip.Name

                            ' Along with building the text, each recipient's resolved SMTP address
                            ' is recorded in the class-level m_contactsList, once per recipient
                            ' per call.
                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "sender is " & strSenderList


                    End If
                    olFrom = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromAnyRssFeed Then
                    Dim olFromAnyRSSFeed As Outlook.RuleCondition = olConditions.FromAnyRSSFeed
                    If olFromAnyRSSFeed.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message is from any RSS feed"
                    End If
                    olFromAnyRSSFeed = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromRssFeed Then
                    Dim olFromRSSFeed As Outlook.FromRssFeedRuleCondition = olConditions.FromRssFeed
                    If olFromRSSFeed.Enabled = True Then
                        ' Unlike the other list branches, this call relies on FetchTextFromList's
                        ' default for its second argument instead of passing False.
                        strTemp = strTemp & strConjunction & "message is from these RSS feeds: " & FetchTextFromList(CType(olFromRSSFeed.FromRssFeed, String()))
                    End If
                    olFromRSSFeed = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionHasAttachment Then
                    Dim olHasAttachment As Outlook.RuleCondition = olConditions.HasAttachment
                    If olHasAttachment.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message has an attachment"
                    End If
                    olHasAttachment = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionImportance Then
                    Dim olImportance As Outlook.ImportanceRuleCondition = olConditions.Importance
                    If olImportance.Enabled = True Then
                        ' ToString on the interop enum yields the member name rather than a word,
                        ' for example "message has olImportanceHigh level of importance".
                        strTemp = strTemp & strConjunction & "message has " & olImportance.Importance.ToString & " level of importance"
                    End If
                    olImportance = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionLocalMachineOnly Then
                    strTemp = strTemp & strConjunction & "rule can only run on this machine"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    Dim olMeetingRequest As Outlook.RuleCondition = olConditions.MeetingInviteOrUpdate
                    If olMeetingRequest.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message is a meeting item or update"
                    End If
                    olMeetingRequest = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionMessageHeader Then
                    Dim olMessageHeader As Outlook.TextRuleCondition = olConditions.MessageHeader
                    If olMessageHeader.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olMessageHeader.Text, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "message header contains " & fullList
                    End If
                    olMessageHeader = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionNotTo Then
                    Dim olNotTo As Outlook.RuleCondition = olConditions.NotTo
                    If olNotTo.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message does not have my name in the To field"
                    End If
                    olNotTo = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOnlyToMe Then
                    Dim olOnlyToMe As Outlook.RuleCondition = olConditions.OnlyToMe
                    If olOnlyToMe.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message is only to me"
                    End If
                    olOnlyToMe = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOOF Then
                    strTemp = strTemp & strConjunction & "message is an out of office message"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOtherMachine Then
                    strTemp = strTemp & strConjunction & "this rule can only run on a specific machine that is not this one"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionProperty Then
                    strTemp = strTemp & strConjunction & "document property is exactly, contains, or does not contain specified properties"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionRecipientAddress Then
                    Dim olRecipientAddress As Outlook.AddressRuleCondition = olConditions.RecipientAddress
                    If olRecipientAddress.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olRecipientAddress.Address, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "recipient address contains " & fullList
                    End If
                    olRecipientAddress = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSenderAddress Then
                    Dim olSenderAddress As Outlook.AddressRuleCondition = olConditions.SenderAddress
                    If olSenderAddress.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olSenderAddress.Address, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "sender address contains " & fullList
                    End If
                    olSenderAddress = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSenderInAddressBook Then
                    Dim olSenderInAB As Outlook.SenderInAddressListRuleCondition = olConditions.SenderInAddressList
                    If olSenderInAB.Enabled = True Then
                        ' AddressList comes back as a plain Object and is cast to
                        ' Outlook.AddressList before its names are formatted; a failed cast goes
                        ' to Error_Handler.
                        Dim olAddressLists As Object
                        olAddressLists = olSenderInAB.AddressList

                        Dim fullList As String
                        fullList = FetchAddressListNamesFromList(CType(olAddressLists, Outlook.AddressList))

                        strTemp = strTemp & strConjunction & "sender is in the address list specified by " & fullList
                    End If
                    olSenderInAB = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSensitivity Then
                    strTemp = strTemp & strConjunction & "message is marked with the specified level of sensitivity"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSentTo Then
                    Dim olSentTo As Outlook.ToOrFromRuleCondition = olConditions.SentTo
                    ' Mirrors the From branch, including the " or " separator and adding each
                    ' recipient's SMTP address to m_contactsList.
                    If olSentTo.Enabled = True Then
                        Dim strSenderList As String
                        Dim olRecipients As Outlook.Recipients
                        strSenderList = ""
                        olRecipients = olSentTo.Recipients

                        Dim iRecip As Integer
                        For iRecip = 1 To olRecipients.Count
                            If iRecip > 1 Then strSenderList = strSenderList & " or "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strSenderList = strSenderList & olRecip.Name

                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "sent to recipients (To or CC): " & strSenderList


                    End If
                    olSentTo = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSizeRange Then
                    strTemp = strTemp & strConjunction & "message has a certain size"
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSubject Then
                    Dim olSubject As Outlook.TextRuleCondition = olConditions.Subject
                    If olSubject.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olSubject.Text, String())
                        Dim fullList As String
                        fullList = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "subject contains " & fullList
                    End If
                    olSubject = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionTo Then
                    Dim olToMe As Outlook.RuleCondition = olConditions.ToMe
                    If olToMe.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message is sent to me"
                    End If
                    olToMe = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionToOrCc Then
                    Dim olToOrCC As Outlook.RuleCondition = olConditions.ToOrCc
                    If olToOrCC.Enabled = True Then
                        strTemp = strTemp & strConjunction & "message has my name in the To or CC field"
                    End If
                    olToOrCC = Nothing
                ElseIf olCondition.ConditionType = Outlook.OlRuleConditionType.olConditionUnknown Then
                    ' Only the explicit Unknown type gets this phrase; any condition type not
                    ' matched by a branch above contributes no text.
                    strTemp = strTemp & strConjunction & "unrecognized rule"
                End If
            End If
        Next

        ' Returns before reaching the handler label; without this return, normal completion would
        ' fall into the error code and show a message box.
        Return strTemp

' Reports the failure to the user with the method name as caption and returns "", so callers
' cannot tell an error from a rule with no enabled conditions.
Error_Handler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ConditionsAsText")
        Return ""

    End Function

    ''' <summary>
    ''' Returns the rule's enabled actions as one fragment joined with " and ", following the same
    ''' pattern as ConditionsAsText. As side effects, it adds CC, forward, forward-as-attachment and
    ''' redirect recipients to m_contactsList and sets the folder name fields from copy or move
    ''' actions.
    ''' </summary>
    Public Overloads Function ActionsAsText() As String
        On Error GoTo Error_Handler

        Dim strTemp As String = ""

        ' start with actions for a rule, only
        Dim olActions As Outlook.RuleActions
        ' The numbered items give each action's type and outer Enabled flag; the typed properties
        ' (CC, Forward, MoveToFolder and so on) give the details.
        olActions = m_olRule.Actions

        Dim actionsCount As String
        actionsCount = CStr(olActions.Count)

        Dim strConjunction As String
        strConjunction = ""

        Dim actionLoop As Integer

        ' Runs 1 through Count in collection order; with no actions the loop is skipped and "" is
        ' returned.
        For actionLoop = 1 To CInt(actionsCount)
            Dim olAction As Outlook.RuleAction

            olAction = olActions.Item(actionLoop)

            If olAction.Enabled = True Then
                ' Same conjunction rule as for conditions: after the first written phrase, every
                ' later phrase starts with " and ".
                If strTemp <> "" Then strConjunction = " and "
                If olAction.ActionType = Outlook.OlRuleActionType.olRuleActionAssignToCategory Then
                    Dim olCategory As Outlook.AssignToCategoryRuleAction
                    ' Categories, like the condition text lists, is a Variant array cast to
                    ' String() and formatted with FetchTextFromList.
                    olCategory = olActions.AssignToCategory
                    If olCategory.Enabled = True Then
                        Dim olArray() As String
                        olArray = CType(olCategory.Categories, String())
                        Dim olNames As String
                        olNames = FetchTextFromList(olArray, False)

                        strTemp = strTemp & strConjunction & "assign the message the categories: " & olNames
                    End If
                    olCategory = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionCcMessage Then
                    Dim olCC As Outlook.SendRuleAction
                    ' The send-type actions (CC, Forward, ForwardAsAttachment, Redirect) join
                    ' recipient names with " and " rather than the " or " used for conditions. For
                    ' example, CC to A and B gives "CC the message to: A and B".
                    olCC = olActions.CC
                    If olCC.Enabled = True Then
                        Dim strCCList As String
                        Dim olRecipients As Outlook.Recipients
                        strCCList = ""
                        olRecipients = olCC.Recipients

                        Dim iRecip As Integer
                        For iRecip = 1 To olRecipients.Count
                            If iRecip > 1 Then strCCList = strCCList & " and "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strCCList = strCCList & olRecip.Name

                            ' Each CC recipient's SMTP address is added to m_contactsList, as in
                            ' the other recipient walks.
                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "CC the message to: " & strCCList
                    End If

                    olCC = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionClearCategories Then
                    Dim olClearCategories As Outlook.RuleAction
                    olClearCategories = olActions.ClearCategories
                    If olClearCategories.Enabled = True Then
                        strTemp = strTemp & strConjunction & "clear all categories for the message"
                    End If
                    olClearCategories = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionCopyToFolder Then
                    Dim olCopyTo As Outlook.MoveOrCopyRuleAction = olActions.CopyToFolder
                    If olCopyTo.Enabled = True Then
                        ' Folder is Nothing when the rule's target folder cannot be resolved, so
                        ' that case is handled before any folder property is read.
                        Dim olFolder As Outlook.MAPIFolder = olCopyTo.Folder
                        ' The unresolved case still sets both folder fields, to "Unknown Folder",
                        ' so the fields never keep a value from an earlier call. If a rule has
                        ' both a copy and a move action, whichever comes later in the collection
                        ' sets the fields.
                        If olFolder Is Nothing Then
                            ' the target of the rule is not available
                            m_folderLongName = "Unknown Folder"
                            m_folderShortName = "Unknown Folder"
                            strTemp = strTemp & strConjunction & "copy the message to an unknown folder"
                        Else
                            m_folderLongName = olFolder.FolderPath
                            m_folderShortName = olFolder.Name
                            ' m_useFolderShortNames picks the display form: the folder's Name
                            ' alone, or its full FolderPath. Both fields are stored either way.
                            If m_useFolderShortNames = True Then
                                strTemp = strTemp & strConjunction & "copy the message to folder " & olFolder.Name
                            Else
                                strTemp = strTemp & strConjunction & "copy the message to folder " & olFolder.FolderPath
                            End If
                        End If
                        olFolder = Nothing
                    End If
                    olCopyTo = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionCustomAction Then
                    ' Custom action, defer, flag, importance, mark-read, print, script,
                    ' sensitivity, server-reply, start-application and template actions get fixed
                    ' phrases, with no parameters read.
                    strTemp = strTemp & strConjunction & "run a custom action"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionDefer Then
                    strTemp = strTemp & strConjunction & "defer the delivery for the specified number of minutes"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionDelete Then
                    Dim olDelete As Outlook.RuleAction
                    olDelete = olActions.Delete
                    If olDelete.Enabled = True Then
                        strTemp = strTemp & strConjunction & "delete the message"
                    End If
                    olDelete = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionDeletePermanently Then
                    Dim olDeletePermanently As Outlook.RuleAction
                    olDeletePermanently = olActions.DeletePermanently
                    If olDeletePermanently.Enabled = True Then
                        strTemp = strTemp & strConjunction & "delete the message permanently"
                    End If
                    olDeletePermanently = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionDesktopAlert Then
                    Dim olDesktopAlert As Outlook.RuleAction
                    olDesktopAlert = olActions.DesktopAlert
                    If olDesktopAlert.Enabled = True Then
                        strTemp = strTemp & strConjunction & "display a desktop alert"
                    End If
                    olDesktopAlert = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionFlagClear Then
                    strTemp = strTemp & strConjunction & "clear the message flag"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionFlagColor Then
                    strTemp = strTemp & strConjunction & "flag the message with a color"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionFlagForActionInDays Then
                    strTemp = strTemp & strConjunction & "flag the message for action in a specified number of days"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionForward Then
                    Dim olFwd As Outlook.SendRuleAction
                    olFwd = olActions.Forward
                    If olFwd.Enabled = True Then
                        Dim strFwdList As String
                        Dim olRecipients As Outlook.Recipients
                        strFwdList = ""
                        olRecipients = olFwd.Recipients

                        Dim iRecip As Integer
                        For iRecip = 1 To olRecipients.Count
                            ' Forwarding recipients are joined with " and " and their SMTP
                            ' addresses recorded in m_contactsList, the same walk used for CC and
                            ' redirect.
                            If iRecip > 1 Then strFwdList = strFwdList & " and "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strFwdList = strFwdList & olRecip.Name

                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "forward the message to " & strFwdList

                    End If
                    olFwd = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionForwardAsAttachment Then
                    Dim olFwdAsAttachment As Outlook.SendRuleAction
                    olFwdAsAttachment = olActions.ForwardAsAttachment
                    If olFwdAsAttachment.Enabled = True Then
                        Dim strFwdAsAttachList As String
                        Dim olRecipients As Outlook.Recipients
                        strFwdAsAttachList = ""
                        olRecipients = olFwdAsAttachment.Recipients

                        Dim iRecip As Integer
                        For iRecip = 1 To olRecipients.Count
                            If iRecip > 1 Then strFwdAsAttachList = strFwdAsAttachList & " and "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strFwdAsAttachList = strFwdAsAttachList & olRecip.Name

                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "forward the message as an attachment to " & strFwdAsAttachList

                    End If
                    olFwdAsAttachment = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionImportance Then
                    strTemp = strTemp & strConjunction & "mark the message with the specified importance"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionMarkAsTask Then
                    Dim olMarkAsTask As Outlook.MarkAsTaskRuleAction
                    olMarkAsTask = olActions.MarkAsTask
                    If olMarkAsTask.Enabled = True Then
                        ' MarkInterval is an enum, so ToString yields its member name, for example
                        ' "due olMarkToday", and FlagTo is inserted as written.
                        strTemp = strTemp & strConjunction & "mark the message as a task to " & olMarkAsTask.FlagTo & " due " & olMarkAsTask.MarkInterval.ToString
                    End If
                    olMarkAsTask = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionMarkRead Then
                    strTemp = strTemp & strConjunction & "mark the message as read"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionMoveToFolder Then
                    Dim olMoveTo As Outlook.MoveOrCopyRuleAction = olActions.MoveToFolder
                    If olMoveTo.Enabled = True Then
                        ' Same folder handling as the copy branch; if both actions are present,
                        ' this branch and the copy branch overwrite each other's folder fields, in
                        ' collection order.
                        Dim olFolder As Outlook.MAPIFolder = olMoveTo.Folder
                        If olFolder Is Nothing Then
                            ' the target of the rule is not available
                            m_folderLongName = "Unknown Folder"
                            m_folderShortName = "Unknown Folder"
                            strTemp = strTemp & strConjunction & "move the message to an unknown folder"
                        Else
                            m_folderLongName = olFolder.FolderPath
                            m_folderShortName = olFolder.Name
                            If m_useFolderShortNames = True Then
                                strTemp = strTemp & strConjunction & "move the message to folder " & olFolder.Name
                            Else
                                strTemp = strTemp & strConjunction & "move the message to folder " & olFolder.FolderPath
                            End If
                        End If
                        olFolder = Nothing
                    End If
                    olMoveTo = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionNewItemAlert Then
                    Dim olNewAlert As Outlook.NewItemAlertRuleAction
                    olNewAlert = olActions.NewItemAlert
                    If olNewAlert.Enabled = True Then
                        ' The alert's own text is quoted in single quotes.
                        strTemp = strTemp & strConjunction & "display '" & olNewAlert.Text & "'"
                    End If
                    olNewAlert = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionNotifyDelivery Then
                    Dim olNotifyDelivery As Outlook.RuleAction
                    olNotifyDelivery = olActions.NotifyDelivery
                    If olNotifyDelivery.Enabled = True Then
                        strTemp = strTemp & strConjunction & "notify that the message has been delivered"
                    End If
                    olNotifyDelivery = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionNotifyRead Then
                    Dim olNotifyRead As Outlook.RuleAction
                    olNotifyRead = olActions.NotifyRead
                    If olNotifyRead.Enabled = True Then
                        strTemp = strTemp & strConjunction & "notify that the message has been read"
                    End If
                    olNotifyRead = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionPlaySound Then
                    Dim olPlaySound As Outlook.PlaySoundRuleAction
                    olPlaySound = olActions.PlaySound
                    If olPlaySound.Enabled = True Then
                        ' FilePath is inserted as stored in the rule, with no check that the file
                        ' exists.
                        strTemp = strTemp & strConjunction & "play the sound at " & olPlaySound.FilePath
                    End If
                    olPlaySound = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionPrint Then
                    strTemp = strTemp & strConjunction & "print the message"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionRedirect Then
                    Dim olRedirectTo As Outlook.SendRuleAction
                    olRedirectTo = olActions.Redirect
                    If olRedirectTo.Enabled = True Then
                        Dim strRedirectList As String
                        Dim olRecipients As Outlook.Recipients
                        strRedirectList = ""
                        olRecipients = olRedirectTo.Recipients

                        Dim iRecip As Integer
                        For iRecip = 1 To olRecipients.Count
                            If iRecip > 1 Then strRedirectList = strRedirectList & " and "
                            Dim olRecip As Outlook.Recipient
                            olRecip = olRecipients.Item(iRecip)
                            strRedirectList = strRedirectList & olRecip.Name

                            Dim smtpEmailAddress As String = GetRecipientSMTPAddress(olRecip)
                            m_contactsList.Add(smtpEmailAddress)
                        Next

                        strTemp = strTemp & strConjunction & "redirect the message to " & strRedirectList

                    End If
                    olRedirectTo = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionRunScript Then
                    strTemp = strTemp & strConjunction & "run a script"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionSensitivity Then
                    strTemp = strTemp & strConjunction & "mark the message with the specified sensitivity"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionServerReply Then
                    strTemp = strTemp & strConjunction & "have server reply using the specified message"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionStartApplication Then
                    strTemp = strTemp & strConjunction & "start an application"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionStop Then
                    Dim olStop As Outlook.RuleAction
                    olStop = olActions.Stop
                    If olStop.Enabled = True Then
                        strTemp = strTemp & strConjunction & "stop processing more rules on this message"
                    End If
                    olStop = Nothing
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionTemplate Then
                    strTemp = strTemp & strConjunction & "reply using the specified template"
                ElseIf olAction.ActionType = Outlook.OlRuleActionType.olRuleActionUnknown Then
                    ' Uses the same wording as the unknown condition; action types with no branch
                    ' here add no text.
                    strTemp = strTemp & strConjunction & "unrecognized rule"
                End If
            End If
        Next

        ' Exits before the handler label so a successful run returns the built text without
        ' showing a message box.
        Return strTemp

' Reports the failure with this method's name as caption and returns "". Recipients and folder
' fields already set during this call stay set.
Error_Handler:
        Dim msg As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(msg, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ActionsAsText")
        Return ""

    End Function

#End Region

End Class
