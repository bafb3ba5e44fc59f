' Serializes the actions of the Outlook rule held in m_olRule into an XML text fragment rooted at
' <Actions>, as one part of the partial CPowerRule class that implements Outlook.Rule.
' ActionsAsXML walks the rule's RuleActions collection in index order. For each enabled action it
' reads details from the matching typed property of RuleActions, such as AssignToCategory, CC,
' Forward or MoveToFolder. Category names, recipients, folder paths, alert text, the sound path
' and mark-as-task settings become child elements, and several other action types produce only an
' empty marker element. The text is built by plain string concatenation with vbNewLine between
' lines, and any runtime error abandons it.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports TEOShared.TEOUtilModule
Imports ElnetoShared.CYSUtil
Imports TimedEmailOrganizer.TEOUtilModule_Alvobex

Partial Public Class CPowerRule
    Implements Outlook.Rule

    '***********************************************************************************************
    '  ActionsAsXML():
    '***********************************************************************************************
    Function ActionsAsXML() As String
        ' Any error jumps to TrapError, so a failure partway through discards everything built so
        ' far and returns an empty string.
        ' The caller cannot tell an empty result from a failure by the return value alone.
        On Error GoTo TrapError

        'This function converts the Actions collection to XML

        Dim tmpStr As String = "<Actions>"
        ' tmpStr2 holds the single line about to be appended; tmpStr is the whole document so far,
        ' so every append is tmpStr & vbNewLine & tmpStr2.
        Dim tmpStr2 As String = ""
        ' Holds the action count as a String, which Visual Basic converts back to a number when it
        ' is used as the loop bound below.
        Dim tmpNumActions As String
        Dim x As Integer
        ' olRecips and olRecip are shared by all four recipient-bearing cases (CC, Forward,
        ' ForwardAsAttachment, Redirect); each case reassigns them before use.
        Dim olRecips As Outlook.Recipients
        Dim olRecip As Outlook.Recipient
        Dim aryList() As String
        Dim num As Integer
        ' Shared by the CopyToFolder and MoveToFolder cases and cleared at the end of each, so a
        ' folder from one case is not seen by the next.
        Dim olFld As Outlook.MAPIFolder
        Dim olActions As Outlook.RuleActions
        Dim olAction As Outlook.RuleAction
        Dim olActCategories As Outlook.AssignToCategoryRuleAction
        Dim olActCCMessage As Outlook.SendRuleAction
        Dim olActClearCategories As Outlook.RuleAction
        Dim olActCopyToFolder As Outlook.MoveOrCopyRuleAction
        Dim olActDelete As Outlook.RuleAction
        Dim olActDeletePermanently As Outlook.RuleAction
        Dim olActDesktopAlert As Outlook.RuleAction
        Dim olActForward As Outlook.SendRuleAction
        Dim olActForwardAsAttachment As Outlook.SendRuleAction
        Dim olActMarkAsTask As Outlook.MarkAsTaskRuleAction
        Dim olActMoveToFolder As Outlook.MoveOrCopyRuleAction
        Dim olActNewItemAlert As Outlook.NewItemAlertRuleAction
        Dim olActNotifyDelivery As Outlook.RuleAction
        Dim olActNotifyRead As Outlook.RuleAction
        Dim olActPlaySound As Outlook.PlaySoundRuleAction
        Dim olActRedirect As Outlook.SendRuleAction
        Dim olActStop As Outlook.RuleAction

        Dim i As Integer

        ' m_olRule is the wrapped Outlook rule; everything this method writes comes from its
        ' Actions collection.
        olActions = m_olRule.Actions

        tmpNumActions = olActions.Count

        ' RuleActions is indexed from 1, so the loop runs 1 to Count and the output keeps the
        ' collection's order; with zero actions the body never runs and the result is just the
        ' <Actions> and </Actions> lines.
        For i = 1 To tmpNumActions
            ' These four values are reset to empty once per action, not once per recipient, so
            ' inside a recipient loop they still hold the previous recipient's values when
            ' GetRecipientInformation is called again.
            Dim smtpAddress As String = ""
            Dim recipientName As String = ""
            Dim recipientType As String = ""
            Dim addressEntryId As String = ""

            olAction = olActions.Item(i)
            ' Disabled actions are skipped entirely, so every element written carries
            ' Enabled="True" and a disabled action leaves no trace in the XML.
            If olAction.Enabled = True Then
                ' ActionType selects which typed property of RuleActions to read; action types
                ' with no Case here, and olRuleActionUnknown, add nothing to the output.
                Select Case olAction.ActionType
                    Case Outlook.OlRuleActionType.olRuleActionAssignToCategory
                        ' The typed action object is fetched from the collection's named property
                        ' rather than cast from olAction, and its own Enabled flag is checked
                        ' again, so output requires both flags to be true.
                        olActCategories = olActions.AssignToCategory
                        If olActCategories.Enabled = True Then
                            ' Categories is a zero-based String array, so the data elements below
                            ' are numbered from 0.
                            aryList = olActCategories.Categories
                            tmpStr2 = "  <ActionAssignToCategory Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' Each category gets its own numbered element name: two categories
                            ' produce ActionAssignToCategoryData0 and ActionAssignToCategoryData1,
                            ' and an empty array leaves only the opening and closing tags.
                            For num = 0 To aryList.Length - 1
                                ' Category text is both passed through XMLEncode and wrapped in
                                ' CDATA, so a reader must strip the CDATA and then undo XMLEncode
                                ' to recover the original name.
                                tmpStr2 = "    <ActionAssignToCategoryData" & num & "><![CDATA[" & XMLEncode(aryList(num)) & "]]></ActionAssignToCategoryData" & num & ">"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Next
                            tmpStr2 = "  </ActionAssignToCategory>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        ' Dropping the reference after each case keeps one action's object from
                        ' being read while a later action is handled.
                        olActCategories = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionCcMessage
                        olActCCMessage = olActions.CC
                        If olActCCMessage.Enabled = True Then
                            tmpStr2 = "  <ActionCCMessage Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' Recipients is one-based, so recipient elements are numbered from 1
                            ' and differ from the zero-based category numbering.
                            olRecips = olActCCMessage.Recipients
                            num = olRecips.Count
                            ' With three recipients the loop writes ActionCCMessageData1,
                            ' ActionCCMessageData2 and ActionCCMessageData3 inside one
                            ' ActionCCMessage element.
                            For x = 1 To num
                                olRecip = olRecips.Item(x)
                                ' The four String variables are handed to GetRecipientInformation,
                                ' and whatever they hold afterwards is written into the element
                                ' for this recipient.
                                GetRecipientInformation(olRecip, smtpAddress, recipientName, recipientType, addressEntryId)
                                ' The SMTP address and display name go through XMLEncode, while
                                ' recipType and addrEntryId are inserted exactly as they come
                                ' back; the display name becomes the element text and the other
                                ' three values become attributes.
                                tmpStr2 = "    <ActionCCMessageData" & x & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ActionCCMessageData" & x & ">"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Next x
                            tmpStr2 = "  </ActionCCMessage>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActCCMessage = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionClearCategories
                        olActClearCategories = olActions.ClearCategories
                        If olActClearCategories.Enabled = True Then
                            ' Clearing categories carries no settings, so a self-closing-style
                            ' empty pair of tags is the whole record.
                            tmpStr2 = "  <ActionClearCategories Enabled=""True""></ActionClearCategories>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActClearCategories = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionCopyToFolder
                        olActCopyToFolder = olActions.CopyToFolder
                        If olActCopyToFolder.Enabled = True Then
                            tmpStr2 = "  <ActionCopyToFolder Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' Folder can be Nothing when the rule refers to a folder that cannot
                            ' be resolved; that case writes the literal text Unknown instead of a
                            ' path.
                            olFld = olActCopyToFolder.Folder
                            If olFld Is Nothing Then
                                tmpStr2 = "    <ActionCopyToFolderData>Unknown</ActionCopyToFolderData>"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Else
                                ' The full FolderPath is stored, encoded and wrapped in CDATA in
                                ' the same way as category names.
                                tmpStr2 = "    <ActionCopyToFolderData><![CDATA[" & XMLEncode(olFld.FolderPath) & "]]></ActionCopyToFolderData>"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            End If
                            tmpStr2 = "  </ActionCopyToFolder>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olFld = Nothing
                        End If
                        olActCopyToFolder = Nothing
                    ' From here, several action types, including CustomAction, Defer, the flag
                    ' actions, Importance, MarkRead, Print, RunScript, Sensitivity, ServerReply,
                    ' StartApplication and Template, are recorded only as empty marker elements:
                    ' no typed object is read, no second Enabled check is made and none of their
                    ' settings reach the XML.
                    Case Outlook.OlRuleActionType.olRuleActionCustomAction
                        tmpStr2 = "  <ActionCustomAction Enabled=""True""></ActionCustomAction>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionDefer
                        tmpStr2 = "  <ActionDefer Enabled=""True""></ActionDefer>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionDelete
                        ' Delete, DeletePermanently, DesktopAlert, NotifyDelivery, NotifyRead and
                        ' Stop do read their typed object, but only to repeat the Enabled check;
                        ' they also write an empty element.
                        olActDelete = olActions.Delete
                        If olActDelete.Enabled = True Then
                            tmpStr2 = "  <ActionDelete Enabled=""True""></ActionDelete>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActDelete = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionDeletePermanently
                        olActDeletePermanently = olActions.DeletePermanently
                        If olActDeletePermanently.Enabled = True Then
                            tmpStr2 = "  <ActionDeletePermanently Enabled=""True""></ActionDeletePermanently>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActDeletePermanently = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionDesktopAlert
                        olActDesktopAlert = olActions.DesktopAlert
                        If olActDesktopAlert.Enabled = True Then
                            tmpStr2 = "  <ActionDesktopAlert Enabled=""True""></ActionDesktopAlert>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActDesktopAlert = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionFlagClear
                        tmpStr2 = "  <ActionFlagClear Enabled=""True""></ActionFlagClear>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionFlagColor
                        tmpStr2 = "  <ActionFlagColor Enabled=""True""></ActionFlagColor>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionFlagForActionInDays
                        tmpStr2 = "  <ActionFlagForActionInDays Enabled=""True""></ActionFlagForActionInDays>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionForward
                        ' Forward follows the same recipient pattern as CC, with its own element
                        ' names ActionForwardData1, ActionForwardData2 and so on.
                        olActForward = olActions.Forward
                        If olActForward.Enabled = True Then
                            tmpStr2 = "  <ActionForward Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olRecips = olActForward.Recipients
                            num = olRecips.Count
                            For x = 1 To num
                                olRecip = olRecips.Item(x)
                                GetRecipientInformation(olRecip, smtpAddress, recipientName, recipientType, addressEntryId)
                                tmpStr2 = "    <ActionForwardData" & x & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ActionForwardData" & x & ">"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Next x
                            tmpStr2 = "  </ActionForward>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActForward = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionForwardAsAttachment
                        ' Same recipient pattern again, under ActionForwardAsAttachment and
                        ' ActionForwardAsAttachmentDataN names.
                        olActForwardAsAttachment = olActions.ForwardAsAttachment
                        If olActForwardAsAttachment.Enabled = True Then
                            tmpStr2 = "  <ActionForwardAsAttachment Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olRecips = olActForwardAsAttachment.Recipients
                            num = olRecips.Count
                            For x = 1 To num
                                olRecip = olRecips.Item(x)
                                GetRecipientInformation(olRecip, smtpAddress, recipientName, recipientType, addressEntryId)
                                tmpStr2 = "    <ActionForwardAsAttachmentData" & x & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ActionForwardAsAttachmentData" & x & ">"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Next x
                            tmpStr2 = "  </ActionForwardAsAttachment>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActForwardAsAttachment = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionImportance
                        tmpStr2 = "  <ActionImportance Enabled=""True""></ActionImportance>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionMarkAsTask
                        olActMarkAsTask = olActions.MarkAsTask
                        If olActMarkAsTask.Enabled = True Then
                            tmpStr2 = "  <ActionMarkAsTask Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' MarkInterval is an enum, so ToString writes the member name rather
                            ' than its numeric value.
                            tmpStr2 = "    <ActionMarkAsTaskMarkIntervalData><![CDATA[" & XMLEncode(olActMarkAsTask.MarkInterval.ToString) & "]]></ActionMarkAsTaskMarkIntervalData>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' FlagTo is the free-text flag label and is stored encoded inside
                            ' CDATA.
                            tmpStr2 = "    <ActionMarkAsTaskFlagToData><![CDATA[" & XMLEncode(olActMarkAsTask.FlagTo) & "]]></ActionMarkAsTaskFlagToData>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            tmpStr2 = "  </ActionMarkAsTask>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActMarkAsTask = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionMarkRead
                        tmpStr2 = "  <ActionMarkRead Enabled=""True""></ActionMarkRead>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionMoveToFolder
                        ' Mirrors the CopyToFolder case, including the Unknown text when the
                        ' target folder is Nothing.
                        olActMoveToFolder = olActions.MoveToFolder
                        If olActMoveToFolder.Enabled = True Then
                            tmpStr2 = "  <ActionMoveToFolder Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olFld = olActMoveToFolder.Folder
                            If olFld Is Nothing Then
                                tmpStr2 = "    <ActionMoveToFolderData>Unknown</ActionMoveToFolderData>"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Else
                                tmpStr2 = "    <ActionMoveToFolderData><![CDATA[" & XMLEncode(olFld.FolderPath) & "]]></ActionMoveToFolderData>"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            End If
                            tmpStr2 = "  </ActionMoveToFolder>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olFld = Nothing
                        End If
                        olActMoveToFolder = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionNewItemAlert
                        ' The alert's text is the only setting captured for this action.
                        olActNewItemAlert = olActions.NewItemAlert
                        If olActNewItemAlert.Enabled = True Then
                            tmpStr2 = "  <ActionNewItemAlert Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' Alert text is encoded and wrapped in CDATA like the other free-text
                            ' values.
                            tmpStr2 = "    <ActionNewItemAlertData><![CDATA[" & XMLEncode(olActNewItemAlert.Text) & "]]></ActionNewItemAlertData>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            tmpStr2 = "  </ActionNewItemAlert>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActNewItemAlert = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionNotifyDelivery
                        olActNotifyDelivery = olActions.NotifyDelivery
                        If olActNotifyDelivery.Enabled = True Then
                            tmpStr2 = "  <ActionNotifyDelivery Enabled=""True""></ActionNotifyDelivery>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActNotifyDelivery = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionNotifyRead
                        olActNotifyRead = olActions.NotifyRead
                        If olActNotifyRead.Enabled = True Then
                            tmpStr2 = "  <ActionNotifyRead Enabled=""True""></ActionNotifyRead>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActNotifyRead = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionPlaySound
                        ' Only the sound file path is recorded for this action.
                        olActPlaySound = olActions.PlaySound
                        If olActPlaySound.Enabled = True Then
                            tmpStr2 = "  <ActionPlaySound Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            ' Unlike the other string values, the file path is encoded but not
                            ' wrapped in CDATA, so a reader must not expect CDATA markers around
                            ' it.
                            tmpStr2 = "    <ActionPlaySoundFileNameData>" & XMLEncode(olActPlaySound.FilePath) & "</ActionPlaySoundFileNameData>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            tmpStr2 = "  </ActionPlaySound>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActPlaySound = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionPrint
                        tmpStr2 = "  <ActionPrint Enabled=""True""></ActionPrint>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionRedirect
                        ' Redirect is the fourth recipient-bearing action and writes
                        ' ActionRedirectData1, ActionRedirectData2 and so on.
                        olActRedirect = olActions.Redirect
                        If olActRedirect.Enabled = True Then
                            tmpStr2 = "  <ActionRedirect Enabled=""True"">"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                            olRecips = olActRedirect.Recipients
                            num = olRecips.Count
                            For x = 1 To num
                                olRecip = olRecips.Item(x)
                                GetRecipientInformation(olRecip, smtpAddress, recipientName, recipientType, addressEntryId)
                                ' The same attribute layout as the CC and Forward cases, so one
                                ' reader routine can parse all four recipient element types apart
                                ' from the name prefix.
                                tmpStr2 = "    <ActionRedirectData" & x & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ActionRedirectData" & x & ">"
                                tmpStr = tmpStr & vbNewLine & tmpStr2
                            Next x
                            tmpStr2 = "  </ActionRedirect>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActRedirect = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionRunScript
                        tmpStr2 = "  <ActionRunScript Enabled=""True""></ActionRunScript>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionSensitivity
                        tmpStr2 = "  <ActionSensitivity Enabled=""True""></ActionSensitivity>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionServerReply
                        tmpStr2 = "  <ActionServerReply Enabled=""True""></ActionServerReply>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionStartApplication
                        tmpStr2 = "  <ActionStartApplication Enabled=""True""></ActionStartApplication>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    Case Outlook.OlRuleActionType.olRuleActionStop
                        ' Stop is checked twice like the other typed actions but carries no data
                        ' beyond its presence.
                        olActStop = olActions.Stop
                        If olActStop.Enabled = True Then
                            tmpStr2 = "  <ActionStop Enabled=""True""></ActionStop>"
                            tmpStr = tmpStr & vbNewLine & tmpStr2
                        End If
                        olActStop = Nothing
                    Case Outlook.OlRuleActionType.olRuleActionTemplate
                        tmpStr2 = "  <ActionTemplate Enabled=""True""></ActionTemplate>"
                        tmpStr = tmpStr & vbNewLine & tmpStr2
                    ' Unknown action types match this Case and deliberately write nothing.
                    Case Outlook.OlRuleActionType.olRuleActionUnknown
                End Select
            End If
        Next

        ' The closing tag is followed by a trailing newline, so a rule with no enabled actions
        ' yields "<Actions>", a newline, "</Actions>" and another newline.
        tmpStr = tmpStr & vbNewLine & "</Actions>" & vbNewLine

        ' The Return here keeps normal completion from falling through into the TrapError block
        ' below.
        Return tmpStr

TrapError:
        ' The error text from Err.Description is passed to YSUtil_MsgBox with this method's
        ' qualified name as the title, so the failure is reported before the empty result is
        ' returned.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ActionsAsXML")
        Return ""
    End Function

End Class
