' Decides whether an Outlook rule can be restored, and turns stored text names back into Outlook
' objects and enum values. Each Are…Restorable check walks one of the rule's collections
' (conditions, actions or exceptions) in the rule held in m_olRule, stopping at the first enabled
' entry of a rejected kind. The Fetch helpers take the session NameSpace and a name and return the
' matching account, address list, folder path, importance or mark interval. Every routine reports
' a runtime error in a message box and then returns whatever result it held at that moment. Option
' Compare Text makes the plain = string tests below case-insensitive.
Option Compare Text

Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElnetoShared


Partial Public Class CPowerRule
    Implements Outlook.Rule


    ' CPowerRule
    '--------------------------------------------------------------------------------------------


    ' AreConditionsRestorable
    '--------------------------------------------------------------------------------------------
    Private Function AreConditionsRestorable(Optional ByVal theGivenConditions As RuleConditions = Nothing) As Boolean
        ' Returns True unless some enabled condition is of a rejected kind: DateRange,
        ' FlaggedForAction, LocalMachineOnly, OOF, Property, Sensitivity, SizeRange or Unknown.
        ' Disabled conditions are skipped whatever their type, kinds absent from the chain leave
        ' the result untouched, and an empty collection yields True. For example, an enabled
        ' Subject followed by an enabled SizeRange gives True, then False, and the loop stops at
        ' the second entry.
        On Error GoTo ProcError

        Dim bConditionsValid As Boolean
        Dim i As Integer
        Dim olCondition As RuleCondition
        Dim olConditions As RuleConditions

        bConditionsValid = True

        ' With no argument the rule's own Conditions are tested; a caller may instead pass any
        ' RuleConditions collection to run the same test on it.
        If theGivenConditions Is Nothing Then
            olConditions = Me.m_olRule.Conditions
        Else
            olConditions = theGivenConditions
        End If
        ' Outlook collections are indexed from 1, so the loop runs 1 to Count and does nothing
        ' when Count is 0.
        For i = 1 To olConditions.Count
            olCondition = olConditions.Item(i)
            If olCondition.Enabled Then

                ' Accepting branches assign True, which never changes the outcome: every rejecting
                ' branch leaves the loop at once, so the flag is always True here. A new rejecting
                ' branch needs its own Exit For, or a later accepted condition would set the flag
                ' back to True.
                If olCondition.ConditionType = OlRuleConditionType.olConditionAccount Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionAnyCategory Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionBody Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionBodyOrSubject Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionCategory Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionCc Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionDateRange Then
                    ' First rejected kind. The False result is final because Exit For skips every
                    ' remaining condition.
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFlaggedForAction Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFormName Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFrom Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFromAnyRssFeed Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionHasAttachment Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionImportance Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionLocalMachineOnly Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionMessageHeader Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionNotTo Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOnlyToMe Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOOF Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOtherMachine Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionProperty Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionRecipientAddress Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSenderAddress Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSenderInAddressBook Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSensitivity Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSentTo Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSizeRange Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSubject Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionTo Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionToOrCc Then
                    bConditionsValid = True
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionUnknown Then
                    bConditionsValid = False
                    olCondition = Nothing
                    Exit For
                End If
            End If
            ' Drops the local reference to this pass's condition before the next Item call
            ' replaces it.
            olCondition = Nothing
        Next i
        olConditions = Nothing

        ' Returning here keeps the normal path from running on into the error handler below.
        Return bConditionsValid

ProcError:
        ' Reached on any runtime error, such as failing to read the collection. Because the flag
        ' is True at every point where an error can occur inside the loop, this path returns True
        ' after showing the message.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.AreConditionsRestorable")
        Return bConditionsValid
    End Function

    ' AreActionsRestorable
    '--------------------------------------------------------------------------------------------
    Private Function AreActionsRestorable() As Boolean
        ' Applies the same stop-at-first-rejection scan to the rule's Actions. It takes no
        ' argument. Rejected kinds are CustomAction, Defer, FlagClear, FlagColor,
        ' FlagForActionInDays, Importance, MarkRead, Print, RunScript, Sensitivity, ServerReply,
        ' StartApplication, Template and Unknown. For example, enabled MoveToFolder then MarkRead
        ' gives False, while MoveToFolder then Stop gives True.
        On Error GoTo ProcError

        Dim bActionsValid As Boolean
        Dim i As Integer
        Dim olAction As RuleAction
        Dim olActions As RuleActions

        bActionsValid = True

        olActions = Me.m_olRule.Actions
        For i = 1 To olActions.Count
            olAction = olActions.Item(i)
            If olAction.Enabled Then

                ' As with conditions, accepting branches only restate True. Disabled actions and
                ' kinds outside the chain cannot affect the result.
                If olAction.ActionType = OlRuleActionType.olRuleActionAssignToCategory Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionCcMessage Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionClearCategories Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionCopyToFolder Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionCustomAction Then
                    ' Each rejecting branch ends the scan at once, so the first enabled rejected
                    ' action decides the result regardless of its position.
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionDefer Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionDelete Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionDeletePermanently Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionDesktopAlert Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionFlagClear Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionFlagColor Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionFlagForActionInDays Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionForward Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionForwardAsAttachment Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionImportance Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionMarkAsTask Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionMarkRead Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionMoveToFolder Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionNewItemAlert Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionNotifyDelivery Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionNotifyRead Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionPlaySound Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionPrint Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionRedirect Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionRunScript Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionSensitivity Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionServerReply Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionStartApplication Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionStop Then
                    bActionsValid = True
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionTemplate Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                ElseIf olAction.ActionType = OlRuleActionType.olRuleActionUnknown Then
                    bActionsValid = False
                    olAction = Nothing
                    Exit For
                End If
            End If
            ' Drops the local reference to this pass's action before moving to the next index.
            olAction = Nothing
        Next i
        olActions = Nothing

        Return bActionsValid

ProcError:
        ' Any error reports a message and returns True, since a False result always leaves the
        ' loop before anything else can fail.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.AreActionsRestorable")
        Return bActionsValid
    End Function

    ' AreExceptionsRestorable
    '--------------------------------------------------------------------------------------------
    Private Function AreExceptionsRestorable() As Boolean
        ' Runs the same scan over the rule's Exceptions, which are RuleCondition objects. It
        ' repeats the condition chain kind for kind, so the two rejection lists must be changed
        ' together to stay matching. An enabled DateRange exception, for instance, makes the
        ' result False even when every condition passes.
        On Error GoTo ProcError

        Dim bExceptionsValid As Boolean
        Dim i As Integer
        Dim olException As RuleCondition
        Dim olExceptions As RuleConditions

        bExceptionsValid = True

        olExceptions = Me.m_olRule.Exceptions
        For i = 1 To olExceptions.Count
            olException = olExceptions.Item(i)
            If olException.Enabled Then

                If olException.ConditionType = OlRuleConditionType.olConditionAccount Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionAnyCategory Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionBody Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionBodyOrSubject Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionCategory Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionCc Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionDateRange Then
                    ' Rejection ends the scan. Later exceptions are never examined, even if they
                    ' would also be rejected.
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionFlaggedForAction Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionFormName Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionFrom Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionFromAnyRssFeed Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionHasAttachment Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionImportance Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionLocalMachineOnly Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionMessageHeader Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionNotTo Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionOnlyToMe Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionOOF Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionOtherMachine Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionProperty Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionRecipientAddress Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSenderAddress Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSenderInAddressBook Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSensitivity Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSentTo Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSizeRange Then
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionSubject Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionTo Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionToOrCc Then
                    bExceptionsValid = True
                ElseIf olException.ConditionType = OlRuleConditionType.olConditionUnknown Then
                    ' An Unknown exception type is rejected like the other blocked kinds.
                    bExceptionsValid = False
                    olException = Nothing
                    Exit For
                End If
            End If
            ' Drops the local reference to this pass's exception before the next index.
            olException = Nothing
        Next i
        olExceptions = Nothing

        Return bExceptionsValid

ProcError:
        ' On error the message names this routine and the result is the flag as it stood, which is
        ' True inside the loop.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.AreExceptionsRestorable")
        Return bExceptionsValid
    End Function

    ' FetchAccount: From the given Namespace get the specified named Account
    '--------------------------------------------------------------------------------------------
    Private Function FetchAccount(ByVal olNamespace As Outlook.NameSpace, ByVal accountName As String) As Account
        ' Scans the NameSpace's Accounts in index order and returns the first whose DisplayName
        ' equals accountName ignoring case. Duplicate names resolve to the lowest index, and no
        ' match returns Nothing.
        On Error GoTo ProcError

        Dim anAccounts As Accounts
        Dim compareResult, i As Integer
        Dim olAccount As Account

        ' Preset so that an empty account list, no match, or an early error returns Nothing.
        FetchAccount = Nothing

        anAccounts = olNamespace.Accounts
        For i = 1 To anAccounts.Count
            olAccount = anAccounts.Item(i)

            ' With ignoreCase True, String.Compare returns 0 for "Work" against "WORK", so that
            ' pair counts as a match.
            compareResult = String.Compare(olAccount.DisplayName, accountName, True)
            If compareResult = 0 Then
                ' Exit For skips the clearing step below, so the matched account survives as the
                ' return value.
                FetchAccount = olAccount
                Exit For
            End If
            olAccount = Nothing
        Next i
        anAccounts = Nothing

        Exit Function

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.FetchAccount")
        ' Returns whatever the function value already holds, which is Nothing unless a match was
        ' assigned before the failure.
        Exit Function
    End Function

    ' FetchAddressList: From the given Namespace get the specified named AddressList
    '--------------------------------------------------------------------------------------------
    Private Function FetchAddressList(ByVal olNamespace As Outlook.NameSpace, ByVal addressListName As String) As AddressList
        ' Works like FetchAccount but compares each AddressList's Name, again ignoring case. The
        ' first match in index order wins, and Nothing means not found.
        On Error GoTo ProcError

        Dim anAddressLists As AddressLists
        Dim compareResult, i As Integer
        Dim olAddressList As AddressList

        FetchAddressList = Nothing

        anAddressLists = olNamespace.AddressLists
        For i = 1 To anAddressLists.Count
            olAddressList = anAddressLists.Item(i)

            ' A Nothing Name or a Nothing addressListName is ordered by String.Compare rather than
            ' raising, so such entries simply never match a non-empty name.
            compareResult = String.Compare(olAddressList.Name, addressListName, True)
            If compareResult = 0 Then
                ' Exit For bypasses the clear below, so the found list is the value returned.
                FetchAddressList = olAddressList
                Exit For
            End If
            olAddressList = Nothing
        Next i
        anAddressLists = Nothing

        Exit Function

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.FetchAddressList")
        Exit Function
    End Function

    ' FetchFolder: From the given Namespace get the folder at the end of the specified name
    '--------------------------------------------------------------------------------------------
    Private Function FetchFolder(ByVal olNamespace As Outlook.NameSpace, ByVal folderName As String) As Outlook.Folder
        ' Walks a backslash-separated folder path one level at a time from the NameSpace's
        ' top-level folders, creating any missing level on the way. Looking a folder up can
        ' therefore add folders to the user's stores.
        On Error GoTo ProcError

        Dim aFolders As Folders
        Dim folderParts() As String
        Dim inboxFolder As MAPIFolder
        Dim j As Integer
        Dim outlookFolder As MAPIFolder
        Dim subFolder As String

        inboxFolder = Nothing
        FetchFolder = Nothing
        outlookFolder = Nothing

        ' A path such as "\\Mailbox\Inbox\Reports" splits into "", "", "Mailbox", "Inbox",
        ' "Reports". Index 2 is the top-level store and each later part is one level deeper.
        folderParts = Split(folderName, "\", , CompareMethod.Text)

        aFolders = olNamespace.Folders

        'Some folders may not exist, 
        'so ignore errors here to allow the calling method to flag the condition
        On Error Resume Next

        ' Starts at 2 to skip the two empty parts before the store name. A name with fewer than
        ' three parts, such as "Inbox", runs no iterations and returns Nothing.
        For j = 2 To folderParts.Length - 1

            outlookFolder = Nothing
            ' For example, a part "A%2FB" becomes the folder name "A/B" after the replacement
            ' below.
            subFolder = folderParts(j)

            'Replacing "%2F" with "/" is needed for folders having '/' in their names
            subFolder = subFolder.Replace("%2F", "/")

            ' Under Resume Next, a failed lookup leaves outlookFolder as Nothing from the reset
            ' above. That Nothing value is what triggers the creation branch.
            outlookFolder = aFolders.Item(subFolder)

            If outlookFolder Is Nothing Then

                ' Creates the missing folder under the current level. If Add also fails,
                ' outlookFolder stays Nothing.
                outlookFolder = aFolders.Add(subFolder)

                ' The Inbox fallback applies only at the top level (j = 2). A failure deeper in
                ' the path is not retried.
                If outlookFolder Is Nothing And j = 2 Then

                    'Allow for where the Outlook emails are not saved on the same drive as the Outlook program
                    If inboxFolder Is Nothing Then
                        ' The default Inbox is fetched once and reused if the fallback is needed
                        ' again.
                        inboxFolder = olNamespace.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                    End If

                    ' The name is looked up among the Inbox's subfolders and created there if
                    ' absent, so later parts are resolved below that folder.
                    outlookFolder = inboxFolder.Folders.Item(subFolder)
                    If outlookFolder Is Nothing Then
                        outlookFolder = inboxFolder.Folders.Add(subFolder)
                    End If
                End If
            End If
            aFolders = Nothing
            ' If outlookFolder is Nothing, this assignment fails silently and aFolders stays
            ' Nothing from the line above. Every later level then fails too, so the method ends up
            ' returning Nothing.
            aFolders = outlookFolder.Folders
        Next j
        aFolders = Nothing

        ' CType of Nothing yields Nothing. The caller therefore sees a missing or uncreatable path
        ' as a Nothing result rather than an error.
        FetchFolder = CType(outlookFolder, Outlook.Folder)

        Exit Function

ProcError:
        ' Since Resume Next is active from the loop onward, this handler catches errors only from
        ' the Split and the read of olNamespace.Folders.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.FetchAddressList")
        Exit Function
    End Function

    ' FetchImportance: Get the specified named importance items
    '--------------------------------------------------------------------------------------------
    Private Function FetchImportance(ByVal olNamespace As Outlook.NameSpace, ByVal importanceName As String) As Outlook.OlImportance
        ' Maps a stored name to an importance by comparing it with enum member names such as
        ' "olImportanceLow". Under Option Compare Text, "OLIMPORTANCEHIGH" also gives High. Any
        ' other text, including "olImportanceNormal", empty or Nothing, gives Normal.
        On Error GoTo ProcError

        ' Preset so that the error path also returns Normal.
        FetchImportance = OlImportance.olImportanceNormal

        If importanceName = OlImportance.olImportanceLow.ToString Then
            FetchImportance = OlImportance.olImportanceLow
        ElseIf importanceName = OlImportance.olImportanceHigh.ToString Then
            FetchImportance = OlImportance.olImportanceHigh
        Else
            FetchImportance = OlImportance.olImportanceNormal
        End If

        Exit Function

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.FetchImportance")
        Exit Function
    End Function

    'FetchMarkInterval: Get the specified named mark interval items 
    '--------------------------------------------------------------------------------------------
    Private Function FetchMarkInterval(ByVal olNamespace As Outlook.NameSpace, ByVal markIntervalName As String) As Outlook.OlMarkInterval
        ' Maps a stored name to a mark interval by comparing it with member names such as
        ' "olMarkToday", ignoring case under Option Compare Text. Any name not listed falls back
        ' to NextWeek, including "olMarkNextWeek" itself and empty or Nothing text.
        On Error GoTo ProcError

        ' Preset so that an error also yields NextWeek.
        FetchMarkInterval = OlMarkInterval.olMarkNextWeek

        If markIntervalName = OlMarkInterval.olMarkNoDate.ToString Then
            FetchMarkInterval = OlMarkInterval.olMarkNoDate
        ElseIf markIntervalName = OlMarkInterval.olMarkThisWeek.ToString Then
            FetchMarkInterval = OlMarkInterval.olMarkThisWeek
        ElseIf markIntervalName = OlMarkInterval.olMarkToday.ToString Then
            FetchMarkInterval = OlMarkInterval.olMarkToday
        ElseIf markIntervalName = OlMarkInterval.olMarkTomorrow.ToString Then
            FetchMarkInterval = OlMarkInterval.olMarkTomorrow
        Else
            FetchMarkInterval = OlMarkInterval.olMarkNextWeek
        End If

        Exit Function

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.FetchMarkInterval")
        Exit Function
    End Function

End Class
