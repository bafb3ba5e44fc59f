' Renders the actions of the wrapped Outlook rule as readable rich text in a RichTextBoxEx, one
' phrase per action, with values the user can edit inserted as links. ActionsAsRTF walks
' m_olRule.Actions in index order and branches on each action's type. Each branch writes a fixed
' phrase plus links whose targets follow the pattern Action::kind::action type name::value, and
' records the rendered type in m_allowableActions, which is rebuilt on every call. In normal mode
' only enabled actions appear, joined by "and", and links carry current values; with
' allActionsWanted set, disabled actions appear too, most links carry the placeholder value New
' and the fixed-text actions are left out. Option Compare Text makes each string = comparison here
' case-insensitive, and a Nothing string compares equal to "".
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml.XPath

Imports TEOShared.SharedGlobals

Imports TimedEmailOrganizerProp.Constants
Imports Microsoft.Office.Interop

Imports ElnetoShared
Imports ElnetoInterfaceEngine
Imports RichTextBoxLinks
Imports TEOShared

Partial Public Class CPowerRule
    Implements Outlook.Rule

    'Since we can have multiple sub rules set up on a single rule, concatenate all of the action mechanics here
    Function ActionsAsRTF(ByVal rtfExRuleAsText As RichTextBoxEx, Optional ByVal allActionsWanted As Boolean = False) As Boolean
        'Purpose:   Translate the Actions into readable controlled text.
        'Inputs:    The valid rich textbox base and whether all actions should be listed
        'Notes:
        '           Returns True if everything was constructed correctly; returns False if not.
        Const sMODULE_NAME As String = "ActionsAsRTF"
        ' Any runtime error jumps to Error_Handler, which shows a message box and returns False.
        ' Text already written to the box before the failure stays there, and so do types already
        ' added to m_allowableActions.
        On Error GoTo Error_Handler

        ' Never set to True; it is only returned from the error handler, because the normal path
        ' returns True directly.
        Dim bReturn As Boolean = False

        Dim sActionTerm As String = ""

        ' True when the previous iteration wrote a phrase. It decides whether the next shown
        ' action gets a separator in front of it, and each shown action resets it after that
        ' check.
        Dim bFirstOneListed As Boolean
        Dim i As Int32
        Dim rcp As Outlook.Recipient
        Dim rcps As Outlook.Recipients
        Dim sTmp As String
        Dim sTmp0 As String
        Dim sTmp1 As String
        Dim sUserList As String
        Dim mpfFolder As Outlook.MAPIFolder
        Dim olActions As Outlook.RuleActions
        Dim olAction As Outlook.RuleAction
        ' The typed action variables below are each filled from the matching olActions property
        ' inside their own branch and set to Nothing when that branch ends, so none is carried
        ' into a later iteration.
        Dim olCat As Outlook.AssignToCategoryRuleAction
        Dim olCC As Outlook.SendRuleAction
        Dim olClr As Outlook.RuleAction
        Dim olCopy As Outlook.MoveOrCopyRuleAction
        Dim olDel As Outlook.RuleAction
        Dim olPerm As Outlook.RuleAction
        Dim olDesk As Outlook.RuleAction
        Dim olFwd As Outlook.SendRuleAction
        Dim olFwdAsAttach As Outlook.SendRuleAction
        Dim olMark As Outlook.MarkAsTaskRuleAction
        Dim olAlert As Outlook.NewItemAlertRuleAction
        Dim olNotifyDeliv As Outlook.RuleAction
        Dim olNotifyRead As Outlook.RuleAction
        Dim olSound As Outlook.PlaySoundRuleAction
        Dim olRedir As Outlook.SendRuleAction
        Dim olStop As Outlook.RuleAction
        Dim olMove As Outlook.MoveOrCopyRuleAction

        ' iIdxMax is reused as the recipient count inside the CC and forward branches. VB
        ' evaluates a For loop's upper bound once, on entry, so those reassignments do not change
        ' how many actions the outer loop visits.
        Dim iIdx As Int32
        Dim iIdxMax As Int32

        Dim sTemp As String

        ' Set by the branches that build links. The enum member name of this value becomes the
        ' third field of each link target, for example olRuleActionCopyToFolder.
        Dim type As Outlook.OlRuleActionType

        'Here, m_olRule is the set rule
        olActions = m_olRule.Actions

        iIdxMax = olActions.Count       'Get the max number of actions available

        bFirstOneListed = False         'First time through, there isn't a prepended "And"

        ' Rebuilt on every call, so afterwards it lists only the action types this pass actually
        ' rendered, in the order they occur in the rule. Readers of the collection see the result
        ' of the most recent call.
        m_allowableActions = Nothing
        m_allowableActions = New Collection(Of Object)

        ' The leading "then " belongs only to the sentence form of normal mode, and it is skipped
        ' when EnabledActionsList reports no entries. In all-actions mode the text starts directly
        ' with the first phrase.
        If Not allActionsWanted Then
            If EnabledActionsList.Count > 0 Then
                rtfExRuleAsText.SelectedText = "then "
            End If
        End If

        'Do this for every action of the rule
        For iIdx = 1 To iIdxMax
            ' Outlook collections are 1-based, which is why the loop runs from 1 to Count.
            olAction = olActions(iIdx)          'Fetch one action

            'Support only those actions that are enabled
            If olAction.Enabled Or allActionsWanted Then
                ' The separator is written before a phrase, not after it, so the last phrase never
                ' ends with a dangling "and". Normal mode uses a newline plus "and " to read as
                ' one sentence; all-actions mode uses a bare newline to put one action on each
                ' line.
                If bFirstOneListed Then
                    If Not allActionsWanted Then
                        rtfExRuleAsText.SelectedText = ControlChars.NewLine + "and "
                    Else
                        rtfExRuleAsText.SelectedText = ControlChars.NewLine
                    End If
                End If
                ' Resetting here means a branch that writes nothing, such as a send-only action on
                ' a receive rule, leaves the flag False, so the action after it gets no separator.
                bFirstOneListed = False

                ' Branches that need details fetch the typed action from olActions instead of
                ' casting olAction, check its Enabled flag again and, where a phrase only fits one
                ' kind of rule, test m_olRule.RuleType. A type matched by no Case writes nothing
                ' and leaves bFirstOneListed False.
                Select Case olAction.ActionType
                    Case Outlook.OlRuleActionType.olRuleActionAssignToCategory
                        ' AssignToCategory returns the rule's single category action. Its
                        ' ActionType is kept in type, so a placeholder target reads
                        ' Action::Categories::olRuleActionAssignToCategory::New.
                        olCat = olActions.AssignToCategory
                        type = olCat.ActionType
                        ' In all-actions mode the Or lets a disabled category action through, so
                        ' it is still listed for editing.
                        If olCat.Enabled Or allActionsWanted Then
                            Dim bEmptyList As Boolean

                            ' The type is recorded before any text is written, so it remains in
                            ' the collection even if a later call in this branch raises an error.
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionAssignToCategory)

                            rtfExRuleAsText.SelectedText = "assign the message the categories: "

                            ' Categories is returned as an object and cast to a string array. A
                            ' Nothing result and a zero-length array are both treated as an empty
                            ' list below.
                            Dim asCategories As String() = CType(olCat.Categories, String())

                            bEmptyList = False
                            If Not asCategories Is Nothing Then
                                If asCategories.Length = 0 Then
                                    bEmptyList = True
                                End If
                            Else
                                bEmptyList = True
                            End If

                            ' An empty list, or all-actions mode, produces a generic "category"
                            ' link with the value New. Otherwise the text from FetchTextFromList
                            ' serves as both the visible link text and the link value.
                            If (bEmptyList Or allActionsWanted) Then
                                rtfExRuleAsText.InsertLink("category", "Action::Categories::" & type.ToString & "::New")
                            Else
                                sTmp1 = FetchTextFromList(asCategories, True)
                                rtfExRuleAsText.InsertLink(sTmp1, "Action::Categories::" & type.ToString & "::" & sTmp1)
                            End If

                            bFirstOneListed = True
                        End If
                        olCat = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionCcMessage
                        olCC = olActions.CC
                        type = olCC.ActionType
                        ' The typed action's Enabled is checked again; all-actions mode passes it
                        ' regardless.
                        If olCC.Enabled Or allActionsWanted Then
                            'CC statements only make sense on Send rules
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleSend Then
                                Dim sTmpEid As String

                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionCcMessage)

                                sUserList = ""     'These variables store the list of names
                                sTmp = ""          'This variable stores the user names only
                                sTmp0 = ""         'This variable stores the URL-encoded set of EntryID's and usernames

                                rtfExRuleAsText.SelectedText = "CC the message to "

                                rcps = olCC.Recipients         'Get the recipients as a Collection
                                ' AndAlso stops before Count is read when the collection is
                                ' Nothing.
                                If Not rcps Is Nothing AndAlso rcps.Count > 0 Then
                                    iIdxMax = rcps.Count
                                    ' Worked example: with recipients Alpha (no EntryID) and Beta
                                    ' (EntryID E1), the loop gives sTmp = "Alpha and Beta" as the
                                    ' visible text and sTmp0 = "Alpha::E1" as the link value.
                                    For i = 1 To iIdxMax

                                        If i > 1 Then
                                            'put " and " between each name on the list
                                            'put the delimiter "::" between the string list of EID's and usernames
                                            sTmp += " and "
                                            ' Because "::" joins the recipients, the value segment
                                            ' itself contains the link's field delimiter.
                                            ' Everything after the action type name therefore
                                            ' belongs to the recipient list.
                                            sTmp0 += "::"
                                        End If
                                        rcp = rcps.Item(i)         'Get the particular recipient
                                        sTmp += rcp.Name           ' Concatenate his name to the list of names

                                        sTmpEid = rcp.EntryID
                                        ' A Nothing EntryID and an empty one both compare equal to
                                        ' "" here, so a recipient with no EntryID is identified by
                                        ' its display name instead.
                                        If sTmpEid = "" Then
                                            sTmp0 += rcp.Name
                                        Else
                                            sTmp0 += sTmpEid
                                        End If
                                    Next i

                                    'Write out the link, which has rcps embedded in the URL-like string.
                                    rtfExRuleAsText.InsertLink(sTmp, "Action::Recipient::" & type.ToString & "::" & sTmp0)

                                Else
                                    'No recipients are set, so insert a placeholder link
                                    rtfExRuleAsText.InsertLink("recipient", "Action::Recipient::" & type.ToString() & "::New")
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olCC = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionClearCategories
                        ' Clearing categories has no value to edit, so it is written as plain text
                        ' and applies to any rule type.
                        olClr = olActions.ClearCategories
                        If olClr.Enabled Or allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionClearCategories)
                            rtfExRuleAsText.SelectedText = "clear all categories for the message"
                            bFirstOneListed = True
                        End If
                        olClr = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionCopyToFolder
                        olCopy = olActions.CopyToFolder
                        type = olCopy.ActionType
                        If olCopy.Enabled Or allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionCopyToFolder)

                            mpfFolder = olCopy.Folder
                            rtfExRuleAsText.SelectedText = "copy the message to "
                            ' Either a rule with no destination folder or all-actions mode
                            ' produces the generic "folder" link with the value New.
                            If (mpfFolder Is Nothing) Or allActionsWanted Then
                                rtfExRuleAsText.InsertLink("folder", "Action::Folder::" & type.ToString() & "::New")
                            Else
                                ' Each backslash in the folder path is doubled before it goes into
                                ' the link target, so \\Box\Inbox becomes \\\\Box\\Inbox. The
                                ' visible link text is the folder's plain Name.
                                sTmp1 = Replace(mpfFolder.FolderPath, "\", "\\")

                                rtfExRuleAsText.InsertLink(mpfFolder.Name, "Action::Folder::" & type.ToString() & "::" & sTmp1)
                            End If
                            bFirstOneListed = True
                            ' The folder reference is released inside the enabled branch once the
                            ' link is written; the move branch assigns it afresh before use.
                            mpfFolder = Nothing
                        End If
                        olCopy = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionCustomAction
                        ' Custom, defer and the other fixed-text actions below have no editable
                        ' value. They are rendered only in normal mode, where only the outer
                        ' olAction.Enabled check applies, so all-actions mode omits them and
                        ' leaves them out of m_allowableActions.
                        If Not allActionsWanted Then
                            'So will show despite the fact that custom actions are not enabled
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionCustomAction)
                            rtfExRuleAsText.SelectedText = "run a custom action"
                            bFirstOneListed = True
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionDefer
                        ' Defer is shown only in normal mode and only on send rules, as plain text
                        ' with no value link.
                        If Not allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleSend Then              'Shows for send rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionDefer)
                                rtfExRuleAsText.SelectedText = "defer the delivery for the specified number of minutes"
                                bFirstOneListed = True
                            End If
                        End If
                    Case Outlook.OlRuleActionType.olRuleActionDelete
                        olDel = olActions.Delete
                        ' Delete, permanent delete and desktop alert are plain phrases limited to
                        ' receive rules. In all-actions mode they appear even when disabled,
                        ' because each Enabled check is Ored with allActionsWanted.
                        If olDel.Enabled Or allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionDelete)
                                rtfExRuleAsText.SelectedText = "delete the message"
                                bFirstOneListed = True
                            End If
                        End If
                        olDel = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionDeletePermanently
                        olPerm = olActions.DeletePermanently
                        ' Same pattern as delete: receive rules only, no value link, and the type
                        ' is recorded only when the phrase is written.
                        If olPerm.Enabled Or allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionDeletePermanently)
                                rtfExRuleAsText.SelectedText = "delete the message permanently"
                                bFirstOneListed = True
                            End If
                        End If
                        olPerm = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionDesktopAlert
                        olDesk = olActions.DesktopAlert
                        If olDesk.Enabled Or allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionDesktopAlert)
                                rtfExRuleAsText.SelectedText = "display a desktop alert"
                                bFirstOneListed = True
                            End If
                        End If
                        olDesk = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionFlagClear
                        ' Clearing the flag is a fixed phrase shown only in normal mode on receive
                        ' rules.
                        If Not allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionFlagClear)
                                rtfExRuleAsText.SelectedText = "clear the message flag"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionFlagColor            'Not supported
                        ' Like the other fixed phrases, this is shown only in normal mode and only
                        ' on receive rules.
                        If Not allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionFlagColor)
                                rtfExRuleAsText.SelectedText = "flag the message with a color"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionFlagForActionInDays            'Not supported
                        ' This fixed phrase has no rule-type filter, so it appears for send and
                        ' receive rules alike.
                        If Not allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionFlagForActionInDays)
                            rtfExRuleAsText.SelectedText = "flag the message for action in a specified number of days"
                            bFirstOneListed = True
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionForward
                        olFwd = olActions.Forward
                        type = olFwd.ActionType
                        ' The typed forward action's own Enabled flag is checked here as well;
                        ' all-actions mode bypasses it.
                        If olFwd.Enabled Or allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                Dim sTmpEid As String

                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionForward)

                                sUserList = ""
                                sTmp = ""         'This variable stores the user names only
                                sTmp0 = ""        'This variable stores the URL-encoded set of EntryID's and usernames

                                rtfExRuleAsText.SelectedText = "forward the message to "

                                rcps = olFwd.Recipients         'Get the recipients as a Collection
                                ' Here, unlike the CC branch, a missing collection, an empty one
                                ' and all-actions mode all produce the placeholder link. OrElse
                                ' stops before Count is read when rcps is Nothing; the final Or is
                                ' not short-circuited, but it only reads a Boolean.
                                If rcps Is Nothing OrElse rcps.Count = 0 Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("recipient", "Action::Recipient::" & type.ToString() & "::New")
                                Else
                                    iIdxMax = rcps.Count
                                    ' The names and EntryIDs are built the same way as in the CC
                                    ' branch: " and " between names for display and "::" between
                                    ' IDs for the link value.
                                    For i = 1 To iIdxMax
                                        If i > 1 Then
                                            sTmp += " and "
                                            sTmp0 += "::"
                                        End If
                                        rcp = rcps.Item(i)         'Get the particular recipient
                                        sTmp += rcp.Name           ' Concatenate his name

                                        sTmpEid = rcp.EntryID
                                        If sTmpEid = "" Then
                                            sTmp0 += rcp.Name
                                        Else
                                            sTmp0 += sTmpEid
                                        End If

                                    Next i
                                    ' The link value lists the recipients in the same order as the
                                    ' names shown, so position N in the value matches the Nth
                                    ' name.
                                    rtfExRuleAsText.InsertLink(sTmp, "Action::Recipient::" & type.ToString() & "::" & sTmp0)
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olFwd = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionForwardAsAttachment
                        olFwdAsAttach = olActions.ForwardAsAttachment
                        type = olFwdAsAttach.ActionType
                        If olFwdAsAttach.Enabled Or allActionsWanted Then
                            ' Forwarding as an attachment follows the forward branch exactly,
                            ' apart from its phrase, and is limited to receive rules.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                Dim sTmpEid As String

                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionForwardAsAttachment)

                                sUserList = ""
                                sTmp = ""         'This variable stores the user names only
                                sTmp0 = ""        'This variable stores the URL-encoded set of EntryID's and usernames

                                rtfExRuleAsText.SelectedText = "forward the message as an attachment to "

                                rcps = olFwdAsAttach.Recipients         'Get the recipients as a Collection
                                ' The placeholder rule is the same as for forward: no recipients,
                                ' or all-actions mode, produces the "recipient" link with the
                                ' value New.
                                If rcps Is Nothing OrElse rcps.Count = 0 Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("recipient", "Action::Recipient::" & type.ToString() & "::New")
                                Else
                                    iIdxMax = rcps.Count
                                    For i = 1 To iIdxMax
                                        If i > 1 Then
                                            sTmp += " and "
                                            sTmp0 += "::"
                                        End If
                                        rcp = rcps.Item(i)         'Get the particular recipient
                                        sUserList += rcp.Name
                                        sTmp += rcp.Name           ' Concatenate his name
                                        sTmpEid = rcp.EntryID
                                        If sTmpEid = "" Then
                                            sTmp0 += rcp.Name
                                        Else
                                            sTmp0 += sTmpEid
                                        End If
                                    Next i
                                    ' The target uses the same recipient encoding as forward, so
                                    ' one parser can read both.
                                    rtfExRuleAsText.InsertLink(sTmp, "Action::Recipient::" & type.ToString() & "::" & sTmp0)
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olFwdAsAttach = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionImportance            'Not supported
                        ' Importance is a fixed phrase with no rule-type filter, shown only in
                        ' normal mode.
                        If Not allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionImportance)
                            rtfExRuleAsText.SelectedText = "mark the message with the specified importance"
                            bFirstOneListed = True
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionMarkAsTask         'Displayed only for Receive Rules
                        olMark = olActions.MarkAsTask
                        type = olMark.ActionType
                        If olMark.Enabled Or allActionsWanted Then
                            ' Mark as task is limited to receive rules and writes two links, one
                            ' for the flag text and one for the interval.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionMarkAsTask)
                                rtfExRuleAsText.SelectedText = "mark the message as a task to "
                                ' A Nothing FlagTo, or all-actions mode, writes the placeholders
                                ' "follow up" and "next week". The second carries the enum member
                                ' name olMarkNextWeek as its value, so the interval link always
                                ' holds an enum name.
                                If olMark.FlagTo Is Nothing Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("follow up", "Action::FlagTo::" & type.ToString & "::New")
                                    rtfExRuleAsText.SelectedText = " due "
                                    rtfExRuleAsText.InsertLink("next week", "Action::MarkInterval::" & type.ToString & "::" & Outlook.OlMarkInterval.olMarkNextWeek.ToString())
                                Else
                                    'The link contains the flag text and the interval, each with its current value
                                    rtfExRuleAsText.InsertLink(olMark.FlagTo, "Action::FlagTo::" & type.ToString & "::" & olMark.FlagTo)
                                    rtfExRuleAsText.SelectedText = " due "
                                    rtfExRuleAsText.InsertLink(olMark.MarkInterval.ToString, "Action::MarkInterval::" & type.ToString & "::" & olMark.MarkInterval.ToString())
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olMark = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionMarkRead
                        ' Mark as read is a fixed phrase shown only in normal mode on receive
                        ' rules.
                        If Not allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionMarkRead)
                                rtfExRuleAsText.SelectedText = "mark the message as read"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionMoveToFolder
                        olMove = olActions.MoveToFolder
                        type = olMove.ActionType
                        If olMove.Enabled Or allActionsWanted Then
                            ' Unlike copy, the move branch appears only on receive rules.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionMoveToFolder)
                                rtfExRuleAsText.SelectedText = "move the message to "

                                mpfFolder = olMove.Folder
                                ' A rule with no folder, or all-actions mode, gets the same
                                ' "folder" placeholder as the copy branch.
                                If (mpfFolder Is Nothing) Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("folder", "Action::Folder::" & type.ToString() & "::New")
                                Else
                                    sTmp1 = mpfFolder.FolderPath

                                    ' Unlike the copy branch, the move link carries the folder's
                                    ' Name as its value, not its path, so no backslashes are
                                    ' doubled. The finished target is logged before the link is
                                    ' inserted.
                                    sTmp1 = mpfFolder.Name
                                    WriteToLog("ActionsAsRTF", "Adding RTF Statement: Action::Folder::" & type.ToString() & "::" & sTmp1)

                                    rtfExRuleAsText.InsertLink(mpfFolder.Name, "Action::Folder::" & type.ToString() & "::" & sTmp1)
                                End If
                                bFirstOneListed = True
                                mpfFolder = Nothing
                            End If
                        End If
                        olMove = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionNewItemAlert
                        olAlert = olActions.NewItemAlert
                        type = olAlert.ActionType
                        If olAlert.Enabled Or allActionsWanted Then
                            ' The new-item alert is limited to receive rules and carries the alert
                            ' text as its editable value.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionNewItemAlert)
                                rtfExRuleAsText.SelectedText = "display "
                                ' Only a Nothing Text, or all-actions mode, produces the "this
                                ' text" placeholder. Otherwise the alert text serves as both the
                                ' visible link text and the link value.
                                If (olAlert.Text Is Nothing) Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("this text", "Action::Text::" & type.ToString() & "::New")
                                Else
                                    rtfExRuleAsText.InsertLink(olAlert.Text, "Action::Text::" & type.ToString() & "::" & olAlert.Text)
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olAlert = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionNotifyDelivery            'Not supported
                        olNotifyDeliv = olActions.NotifyDelivery
                        type = olNotifyDeliv.ActionType
                        If olNotifyDeliv.Enabled Or allActionsWanted Then
                            ' Delivery and read notifications are plain send-rule phrases. Their
                            ' type is read, but no link is written for them.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleSend Then              'Shows for 'send' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionNotifyDelivery)
                                rtfExRuleAsText.SelectedText = "notify when the message has been delivered"
                                bFirstOneListed = True
                            End If
                        End If
                        olNotifyDeliv = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionNotifyRead
                        olNotifyRead = olActions.NotifyRead
                        type = olNotifyRead.ActionType
                        If olNotifyRead.Enabled Or allActionsWanted Then
                            ' Same pattern as the delivery notification: send rules only, and the
                            ' phrase alone is written.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleSend Then              'Shows for 'send' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionNotifyRead)
                                rtfExRuleAsText.SelectedText = "notify when the message has been read"
                                bFirstOneListed = True
                            End If
                        End If
                        olNotifyRead = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionPlaySound            'Not supported
                        olSound = olActions.PlaySound
                        type = olSound.ActionType
                        If olSound.Enabled Or allActionsWanted Then
                            ' Playing a sound is limited to receive rules; the file path is its
                            ' editable value.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionPlaySound)
                                rtfExRuleAsText.SelectedText = "play the sound at "
                                ' Comparing FilePath with "" catches both Nothing and an empty
                                ' path and produces the "sound file" placeholder. A real path has
                                ' its backslashes doubled, so C:\a.wav becomes C:\\a.wav. That
                                ' doubled string is used for both the visible text and the value.
                                If olSound.FilePath = "" Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("sound file", "Action::File::" & type.ToString() & "::New")
                                Else
                                    sTemp = Replace(olSound.FilePath, "\", "\\")
                                    rtfExRuleAsText.InsertLink(sTemp, "Action::File::" & type.ToString() & "::" & sTemp)
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olSound = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionPrint            'Not supported
                        If Not allActionsWanted Then
                            ' Printing is a fixed phrase shown only in normal mode on receive
                            ' rules.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionPrint)
                                rtfExRuleAsText.SelectedText = "print the message"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionRedirect
                        olRedir = olActions.Redirect
                        type = olRedir.ActionType
                        ' Redirect follows the forward pattern: receive rules only, and the
                        ' placeholder appears when there are no recipients or in all-actions mode.
                        If olRedir.Enabled Or allActionsWanted Then
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                Dim sTmpEid As String
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionRedirect)

                                sUserList = ""
                                sTmp = ""         'This variable stores the user names only
                                sTmp0 = ""        'This variable stores the URL-encoded set of EntryID's and usernames

                                rtfExRuleAsText.SelectedText = "redirect the message to "

                                rcps = olRedir.Recipients         'Get the recipients as a Collection
                                If rcps Is Nothing OrElse rcps.Count = 0 Or allActionsWanted Then
                                    rtfExRuleAsText.InsertLink("recipient", "Action::Recipient::" & type.ToString() & "::New")
                                Else
                                    iIdxMax = rcps.Count
                                    ' The names and "::"-joined EntryIDs are built the same way as
                                    ' in the forward branch.
                                    For i = 1 To iIdxMax
                                        If i > 1 Then
                                            sTmp += " and "
                                            sTmp0 += "::"
                                        End If
                                        rcp = rcps.Item(i)         'Get the particular recipient
                                        sTmp += rcp.Name           ' Concatenate his name

                                        sTmpEid = rcp.EntryID
                                        If sTmpEid = "" Then
                                            sTmp0 += rcp.Name
                                        Else
                                            sTmp0 += sTmpEid
                                        End If
                                    Next i
                                    rtfExRuleAsText.InsertLink(sTmp, "Action::Recipient::" & type.ToString() & "::" & sTmp0)
                                End If
                                bFirstOneListed = True
                            End If
                        End If
                        olRedir = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionRunScript            'Not supported
                        If Not allActionsWanted Then
                            ' Running a script is a fixed phrase shown only in normal mode on
                            ' receive rules, with no link for the script itself.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionRunScript)
                                rtfExRuleAsText.SelectedText = "run a script"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionSensitivity        'Not supported
                        If Not allActionsWanted Then
                            ' Sensitivity is the only fixed phrase in this group limited to send
                            ' rules.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleSend Then              'Shows for 'send' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionSensitivity)
                                rtfExRuleAsText.SelectedText = "mark the message with the specified sensitivity"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionServerReply        'Not supported
                        If Not allActionsWanted Then
                            ' Server reply is a fixed phrase for receive rules in normal mode,
                            ' with no link for the reply message.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionServerReply)
                                rtfExRuleAsText.SelectedText = "have server reply using the specified message"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionStartApplication           'Not supported
                        If Not allActionsWanted Then
                            ' Starting an application is a fixed phrase for receive rules in
                            ' normal mode.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionStartApplication)
                                rtfExRuleAsText.SelectedText = "start an application"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionStop
                        olStop = olActions.Stop
                        ' Stop has no value and no rule-type filter, so it appears as plain text
                        ' on any rule where it is enabled, or on any rule in all-actions mode.
                        If olStop.Enabled Or allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionStop)
                            rtfExRuleAsText.SelectedText = "stop processing more rules on this message"
                            bFirstOneListed = True
                        End If
                        olStop = Nothing

                    Case Outlook.OlRuleActionType.olRuleActionTemplate            'Not supported
                        If Not allActionsWanted Then
                            ' The template reply is a fixed phrase for receive rules in normal
                            ' mode, with no link for the template.
                            If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then              'Shows for 'receive' rules only
                                m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionTemplate)
                                rtfExRuleAsText.SelectedText = "reply using the specified template"
                                bFirstOneListed = True
                            End If
                        End If

                    Case Outlook.OlRuleActionType.olRuleActionUnknown            'Not supported
                        ' In normal mode an action of unknown type is still listed, with a generic
                        ' phrase, instead of being dropped.
                        If Not allActionsWanted Then
                            m_allowableActions.Add(Outlook.OlRuleActionType.olRuleActionUnknown)
                            rtfExRuleAsText.SelectedText = "unrecognized action"
                            bFirstOneListed = True
                        End If
                End Select

            End If      'If action is enabled

        Next iIdx

        ' The block ends with a newline only when the final iteration wrote a phrase. If the last
        ' action produced nothing, no trailing newline is added here.
        If bFirstOneListed = True Then
            rtfExRuleAsText.SelectedText = ControlChars.NewLine
        End If

        ' Returning here keeps normal completion from falling through into Error_Handler, which is
        ' reached only through On Error.
        Return True

Error_Handler:
        ' Err.Description carries the runtime error text. The caption combines the class name with
        ' sMODULE_NAME, so the message identifies this method.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule." & sMODULE_NAME)

        ' bReturn is still False at this point, so a failure anywhere in the walk returns False to
        ' the caller.
        Return bReturn

    End Function

End Class
