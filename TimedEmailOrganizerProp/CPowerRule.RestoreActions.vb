' Rebuilds the actions of an Outlook rule from an XML description that has one child element per
' action. RestoreActionsFromNode walks the child elements in order and matches each element name
' to an Outlook rule action. It enables the action when the element's first attribute reads True,
' then copies the action's parameters onto the rule, such as categories, folders, alert text,
' sound file or recipients. Recipient lists are emptied and refilled, and each entry is resolved
' by display name, then by a stored entry ID, then through a one-off entry built with a Redemption
' session that shares the Outlook MAPI session. Option Compare Text makes every string comparison
' here ignore case, including element names, the True flags and the SMTP address check.
Option Compare Text

Imports TEOShared.SharedGlobals
Imports ElnetoShared.StaticUtil
Imports ElnetoShared.CPowerOptions
Imports ElnetoShared.ElnetoCore
Imports ElnetoShared
Imports System.Windows.Forms
Imports TEOShared
Imports System.Xml
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class CPowerRule
    Implements Outlook.Rule

    ' Private Variables
    '==================

#Region "Restore Rule Sets from Properties Store"

    '------------------------------------------------------
    ' RestoreActionsFromNode:  Restore the actions contained
    ' within the actionNode to the outlook rule
    '------------------------------------------------------
    Public Function RestoreActionsFromNode(ByVal olRule As Outlook.Rule,
                                           ByVal actionNode As XmlNode,
                                           ByRef allActionsRestored As Boolean) As Boolean
        ' Returns True only when every child element was applied, and allActionsRestored carries
        ' the same flag back by reference. Any error not caught locally jumps to VBErrHandler,
        ' which shows a message box and leaves the function result False. After such an error,
        ' allActionsRestored can still hold True if no unsupported action had been seen yet.
        On Error GoTo VBErrHandler

        ' Default result for the error path; only the assignment after the loop can make the
        ' result True.
        RestoreActionsFromNode = False

        Dim actNode As XmlNode, boolStr As String, nmParams As XmlNodeList
        ' The session comes from the m_olRule field, not from the olRule argument, so that field
        ' must already be set before this method is called.
        Dim nmSession As Outlook.NameSpace = m_olRule.Session
        ' A Redemption RDO session created by its registered ProgID; it is used only to build
        ' one-off entry IDs for recipients that fail to resolve.
        Dim sessionR As Redemption.RDOSession = CreateObject("SSOutlook.SSRDOSession")

        ' Hands the Outlook session's MAPI object to Redemption, so entry IDs it builds belong to
        ' the same MAPI session that nmSession reads them from.
        sessionR.MAPIOBJECT = nmSession.MAPIOBJECT

        Dim isResolved As Boolean

        ' Starts as True; only unsupported actions, a move folder stored as Unknown or a missing
        ' sound file set it to False.
        allActionsRestored = True

        ' Parse the actions
        Dim i As Integer

        Dim actionCount As Integer

        ' Count is read once and the collection is not changed inside the loop, so indexes 0 to
        ' actionCount - 1 stay valid. With no child elements the loop does not run and the method
        ' returns True.
        actionCount = actionNode.ChildNodes.Count

        For i = 0 To actionCount - 1 Step 1

            actNode = actionNode.ChildNodes.Item(i)

            If actNode.Name = "ActionAssignToCategory" Then
                ' The first attribute holds the enabled flag. Only the text True, in any case,
                ' turns the action on; any other value leaves Enabled as it already was on the
                ' rule rather than setting it to False. Every branch below reads its flag the same
                ' way.
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.AssignToCategory.Enabled = True
                End If

                Dim categories As XmlNodeList = actNode.ChildNodes

                Dim maxNode, idx As Integer
                Dim categoryArray() As String

                ' Each child element is one category name. ReDim with Count - 1 gives an array of
                ' exactly the right size: 3 children give indexes 0 to 2, and 0 children give an
                ' empty array.
                ReDim categoryArray(categories.Count - 1)
                maxNode = categories.Count - 1

                For idx = 0 To maxNode Step 1

                    ' Category names are stored XML-encoded and are decoded before they reach
                    ' Outlook.
                    categoryArray(idx) = XMLDecode(categories.Item(idx).InnerText)

                Next idx

                ' The whole array is assigned in one step, replacing the categories the rule held
                ' before.
                olRule.Actions.AssignToCategory.Categories = categoryArray
            ElseIf actNode.Name = "ActionCCMessage" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.CC.Enabled = True
                End If
                ' Existing recipients are removed before the stored ones are added, so restoring
                ' the same rule twice does not duplicate them.
                Dim recips As Outlook.Recipients = olRule.Actions.CC.Recipients
                Dim currCount As Integer

                currCount = recips.Count

                Dim k As Integer
                ' Removal runs from the last index down because the COM collection is 1-based and
                ' closes gaps on removal. With 3 recipients it removes 3, then 2, then 1; counting
                ' up would skip entries and run past the end.
                For k = currCount To 1 Step -1
                    recips.Remove(k)
                Next

                nmParams = actNode.ChildNodes
                Dim addrType, oneOffEntryID As String, recipNode As XmlNode
                Dim dispName, smtpAddress As String, rec As Outlook.Recipient, idx As Integer, entID As String
                Dim holdAddress As Outlook.AddressEntry
                ' Each child element describes one recipient: its text is the display name,
                ' attribute 0 the SMTP address, attribute 1 the address type, and an optional
                ' attribute 2 the stored entry ID.
                For idx = 0 To nmParams.Count - 1

                    recipNode = nmParams.Item(idx)

                    dispName = XMLDecode(recipNode.InnerText)
                    smtpAddress = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                    addrType = recipNode.Attributes.Item(1).InnerText
                    entID = ""
                    ' A recipient element with only two attributes leaves the entry ID empty, and
                    ' the entry ID fallback below is then skipped.
                    If recipNode.Attributes.Count > 2 Then entID = recipNode.Attributes.Item(2).InnerText

                    ' The recipient is first added by display name and resolved against the
                    ' address books; the fallbacks below run only when that fails.
                    rec = olRule.Actions.CC.Recipients.Add(dispName)

                    isResolved = rec.Resolve

                    If Not isResolved Then
                        If entID <> "" Then
                            ' An invalid or unknown entry ID makes GetAddressEntryFromID raise an
                            ' error. Resume Next lets holdAddress stay Nothing, which is cleared
                            ' at the end of each pass, so a warning is logged instead of the
                            ' method jumping to the error handler.
                            On Error Resume Next
                            holdAddress = nmSession.GetAddressEntryFromID(entID)
                            ' Err is cleared and the normal handler is restored at once, so later
                            ' failures still reach VBErrHandler.
                            Err.Clear()
                            On Error GoTo VBErrHandler
                            If Not holdAddress Is Nothing Then
                                rec.AddressEntry = holdAddress
                            Else
                                WriteToLog("RestoreActionsFromNode",
                                           "Warning: Failed to resolve " & dispName &
                                           " with address " & smtpAddress)
                            End If
                            ' Assigning the address entry may already leave the recipient
                            ' resolved; Resolve is called again only if it does not.
                            If Not rec.Resolved Then
                                isResolved = rec.Resolve
                            Else
                                isResolved = True
                            End If
                            holdAddress = Nothing
                        End If
                    End If
                    ' Last resort: Redemption builds a one-off entry ID from the name, address
                    ' type and SMTP address. That ID is turned into an address entry and assigned,
                    ' so the recipient carries the stored address even when no address book holds
                    ' it.
                    If Not isResolved Then
                        oneOffEntryID = sessionR.CreateOneOffEntryID(dispName, addrType, smtpAddress)
                        holdAddress = nmSession.GetAddressEntryFromID(oneOffEntryID)
                        isResolved = nmSession.CompareEntryIDs(rec.AddressEntry.ID,
                                                              holdAddress.ID)
                        rec.AddressEntry = holdAddress
                    End If
                    ' Recipients of the CC action are typed as CC; the forward,
                    ' forward-as-attachment and redirect branches use To.
                    rec.Type = Outlook.OlMailRecipientType.olCC
                    ' The resolved state is worked out again from the recipient as it now stands,
                    ' whichever path set its address.
                    isResolved = False
                    If Not rec Is Nothing Then
                        If Not rec.Resolved Then
                            isResolved = rec.Resolve
                        Else
                            isResolved = True
                        End If
                        If isResolved Then
                            Dim emailAddr As String = ""
                            Dim fullName As String = ""
                            Dim recipType As String = ""
                            Dim addrEntryID As String = ""
                            ' GetRecipientInformation fills the four strings by reference; only
                            ' the e-mail address is compared here.
                            GetRecipientInformation(rec, emailAddr, fullName, recipType, addrEntryID)
                            If Not emailAddr = smtpAddress Then
                                WriteToLog("RestoreConditionsFromNode",
                                   "Warning: SMTP recipient mismatch on '" & emailAddr & "' and '" & smtpAddress & "'")
                                isResolved = False
                            End If
                        End If
                    End If
                    ' Both references are cleared on each pass, so the entry ID fallback for the
                    ' next recipient starts with holdAddress set to Nothing.
                    holdAddress = Nothing
                    rec = Nothing
                Next idx

            ElseIf actNode.Name = "ActionClearCategories" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.ClearCategories.Enabled = True
                End If

            ElseIf actNode.Name = "ActionCopyToFolder" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.CopyToFolder.Enabled = True
                End If
                nmParams = actNode.ChildNodes
                Dim destFolder As Outlook.Folder
                ' The first child holds the folder path, stored XML-encoded; FetchFolder turns it
                ' into an Outlook folder within this session.
                Dim folderName As String = XMLDecode(nmParams.Item(0).InnerText)
                destFolder = FetchFolder(nmSession, folderName)
                olRule.Actions.CopyToFolder.Folder = destFolder
            ElseIf actNode.Name = "ActionCustomAction" Then
                ' Custom actions are not restored. Exit For ends the walk, so action elements
                ' after this one are not applied either, and the method returns False. The other
                ' branches that set the flag and exit behave the same way.
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionDefer" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionDelete" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.Delete.Enabled = True
                End If
            ElseIf actNode.Name = "ActionDeletePermanently" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.DeletePermanently.Enabled = True
                End If
            ElseIf actNode.Name = "ActionDesktopAlert" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.DesktopAlert.Enabled = True
                End If
            ElseIf actNode.Name = "ActionFlagClear" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionFlagColor" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionFlagForActionInDays" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionForward" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.Forward.Enabled = True
                End If
                ' Same clearing, three-step resolution and SMTP check as the CC branch, applied to
                ' the Forward recipient list.
                Dim recips As Outlook.Recipients = olRule.Actions.Forward.Recipients
                Dim currCount As Integer

                currCount = recips.Count

                Dim k As Integer
                For k = currCount To 1 Step -1
                    recips.Remove(k)
                Next

                nmParams = actNode.ChildNodes
                Dim addrType, oneOffEntryID As String, recipNode As XmlNode
                Dim dispName, smtpAddress As String, rec As Outlook.Recipient, idx As Integer, entID As String
                Dim holdAddress As Outlook.AddressEntry
                For idx = 0 To nmParams.Count - 1

                    recipNode = nmParams.Item(idx)

                    dispName = XMLDecode(recipNode.InnerText)
                    smtpAddress = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                    addrType = recipNode.Attributes.Item(1).InnerText
                    entID = ""
                    If recipNode.Attributes.Count > 2 Then entID = recipNode.Attributes.Item(2).InnerText

                    rec = olRule.Actions.Forward.Recipients.Add(dispName)

                    isResolved = rec.Resolve

                    If Not isResolved Then
                        If entID <> "" Then
                            On Error Resume Next
                            holdAddress = nmSession.GetAddressEntryFromID(entID)
                            Err.Clear()
                            On Error GoTo VBErrHandler
                            If Not holdAddress Is Nothing Then
                                rec.AddressEntry = holdAddress
                            Else
                                WriteToLog("RestoreActionsFromNode",
                                           "Warning: Failed to resolve " & dispName &
                                           " with address " & smtpAddress)
                            End If
                            If Not rec.Resolved Then
                                isResolved = rec.Resolve
                            Else
                                isResolved = True
                            End If
                            holdAddress = Nothing
                        End If
                    End If
                    If Not isResolved Then
                        oneOffEntryID = sessionR.CreateOneOffEntryID(dispName, addrType, smtpAddress)
                        holdAddress = nmSession.GetAddressEntryFromID(oneOffEntryID)
                        isResolved = nmSession.CompareEntryIDs(rec.AddressEntry.ID,
                                                              holdAddress.ID)
                        rec.AddressEntry = holdAddress
                    End If
                    ' Forwarded recipients are typed as To.
                    rec.Type = Outlook.OlMailRecipientType.olTo
                    isResolved = False
                    If Not rec Is Nothing Then
                        If Not rec.Resolved Then
                            isResolved = rec.Resolve
                        Else
                            isResolved = True
                        End If
                        If isResolved Then
                            Dim emailAddr As String = ""
                            Dim fullName As String = ""
                            Dim recipType As String = ""
                            Dim addrEntryID As String = ""
                            GetRecipientInformation(rec, emailAddr, fullName, recipType, addrEntryID)
                            If Not emailAddr = smtpAddress Then
                                WriteToLog("RestoreConditionsFromNode",
                                   "Warning: SMTP recipient mismatch on '" & emailAddr & "' and '" & smtpAddress & "'")
                                isResolved = False
                            End If
                        End If
                    End If
                    holdAddress = Nothing
                    rec = Nothing

                Next idx
            ElseIf actNode.Name = "ActionForwardAsAttachment" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.ForwardAsAttachment.Enabled = True
                End If
                ' Same recipient handling as the CC branch, applied to the ForwardAsAttachment
                ' list, with recipients typed as To.
                Dim recips As Outlook.Recipients = olRule.Actions.ForwardAsAttachment.Recipients
                Dim currCount As Integer

                currCount = recips.Count

                Dim k As Integer
                For k = currCount To 1 Step -1
                    recips.Remove(k)
                Next

                nmParams = actNode.ChildNodes
                Dim addrType, oneOffEntryID As String, recipNode As XmlNode
                Dim dispName, smtpAddress As String, rec As Outlook.Recipient, idx As Integer, entID As String
                Dim holdAddress As Outlook.AddressEntry
                For idx = 0 To nmParams.Count - 1

                    recipNode = nmParams.Item(idx)

                    dispName = XMLDecode(recipNode.InnerText)
                    smtpAddress = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                    addrType = recipNode.Attributes.Item(1).InnerText
                    entID = ""
                    If recipNode.Attributes.Count > 2 Then entID = recipNode.Attributes.Item(2).InnerText

                    rec = olRule.Actions.ForwardAsAttachment.Recipients.Add(dispName)

                    isResolved = rec.Resolve

                    If Not isResolved Then
                        If entID <> "" Then
                            On Error Resume Next
                            holdAddress = nmSession.GetAddressEntryFromID(entID)
                            Err.Clear()
                            On Error GoTo VBErrHandler
                            If Not holdAddress Is Nothing Then
                                rec.AddressEntry = holdAddress
                            Else
                                WriteToLog("RestoreActionsFromNode",
                                           "Warning: Failed to resolve " & dispName &
                                           " with address " & smtpAddress)
                            End If
                            If Not rec.Resolved Then
                                isResolved = rec.Resolve
                            Else
                                isResolved = True
                            End If
                            holdAddress = Nothing
                        End If
                    End If
                    If Not isResolved Then
                        oneOffEntryID = sessionR.CreateOneOffEntryID(dispName, addrType, smtpAddress)
                        holdAddress = nmSession.GetAddressEntryFromID(oneOffEntryID)
                        isResolved = nmSession.CompareEntryIDs(rec.AddressEntry.ID,
                                                              holdAddress.ID)
                        rec.AddressEntry = holdAddress
                    End If
                    rec.Type = Outlook.OlMailRecipientType.olTo
                    isResolved = False
                    If Not rec Is Nothing Then
                        If Not rec.Resolved Then
                            isResolved = rec.Resolve
                        Else
                            isResolved = True
                        End If
                        If isResolved Then
                            Dim emailAddr As String = ""
                            Dim fullName As String = ""
                            Dim recipType As String = ""
                            Dim addrEntryID As String = ""
                            GetRecipientInformation(rec, emailAddr, fullName, recipType, addrEntryID)
                            If Not emailAddr = smtpAddress Then
                                WriteToLog("RestoreConditionsFromNode",
                                   "Warning: SMTP recipient mismatch on '" & emailAddr & "' and '" & smtpAddress & "'")
                                isResolved = False
                            End If
                        End If
                    End If
                    holdAddress = Nothing
                    rec = Nothing

                Next idx
            ElseIf actNode.Name = "ActionImportance" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionMarkAsTask" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.MarkAsTask.Enabled = True
                End If
                nmParams = actNode.ChildNodes
                ' Child 0 holds the stored mark interval text, which FetchMarkInterval converts
                ' into an OlMarkInterval value, and child 1 holds the flag text. If either child
                ' is missing, Item returns Nothing, reading InnerText raises an error, and the
                ' error handler runs.
                Dim markStr As String = nmParams.Item(0).InnerText
                Dim flagInterval As Outlook.OlMarkInterval = FetchMarkInterval(nmSession, markStr)

                olRule.Actions.MarkAsTask.MarkInterval = flagInterval

                Dim flagString As String = nmParams.Item(1).InnerText

                olRule.Actions.MarkAsTask.FlagTo = flagString

            ElseIf actNode.Name = "ActionMarkRead" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionMoveToFolder" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.MoveToFolder.Enabled = True
                End If
                nmParams = actNode.ChildNodes
                Dim destFolder As Outlook.Folder
                Dim folderName As String = XMLDecode(nmParams.Item(0).InnerText)
                ' A folder stored as Unknown, in any case, cannot be located. The move target is
                ' then left unset and the result becomes False, but the walk continues, unlike the
                ' unsupported actions that end it.
                If folderName = "Unknown" Then
                    allActionsRestored = False
                Else
                    destFolder = FetchFolder(nmSession, folderName)
                    olRule.Actions.MoveToFolder.Folder = destFolder
                End If
            ElseIf actNode.Name = "ActionNewItemAlert" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.NewItemAlert.Enabled = True
                End If


                nmParams = actNode.ChildNodes
                ' Child 0 is the alert text, stored XML-encoded.
                Dim textStr As String = XMLDecode(nmParams.Item(0).InnerText)
                olRule.Actions.NewItemAlert.Text = textStr
            ElseIf actNode.Name = "ActionNotifyDelivery" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.NotifyDelivery.Enabled = True
                End If
            ElseIf actNode.Name = "ActionNotifyRead" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.NotifyRead.Enabled = True
                End If
            ElseIf actNode.Name = "ActionPlaysound" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.PlaySound.Enabled = True
                End If

                nmParams = actNode.ChildNodes
                Dim textStr As String = XMLDecode(nmParams.Item(0).InnerText)
                ' The sound file must exist on this machine. If it does not, the path is not set
                ' and the result becomes False, while the following actions are still restored.
                If My.Computer.FileSystem.FileExists(textStr) Then
                    olRule.Actions.PlaySound.FilePath = textStr
                Else
                    allActionsRestored = False
                End If
            ElseIf actNode.Name = "ActionPrint" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionRedirect" Then
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.Redirect.Enabled = True
                End If
                ' Same recipient handling as the CC branch, applied to the Redirect list, with
                ' recipients typed as To.
                Dim recips As Outlook.Recipients = olRule.Actions.Redirect.Recipients
                Dim currCount As Integer

                currCount = recips.Count

                Dim k As Integer
                For k = currCount To 1 Step -1
                    recips.Remove(k)
                Next

                nmParams = actNode.ChildNodes
                Dim addrType, oneOffEntryID As String, recipNode As XmlNode
                Dim dispName, smtpAddress As String, rec As Outlook.Recipient, idx As Integer, entID As String
                Dim holdAddress As Outlook.AddressEntry
                For idx = 0 To nmParams.Count - 1

                    recipNode = nmParams.Item(idx)

                    dispName = XMLDecode(recipNode.InnerText)
                    smtpAddress = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                    addrType = recipNode.Attributes.Item(1).InnerText
                    entID = ""
                    If recipNode.Attributes.Count > 2 Then entID = recipNode.Attributes.Item(2).InnerText

                    rec = olRule.Actions.Redirect.Recipients.Add(dispName)

                    isResolved = rec.Resolve

                    If Not isResolved Then
                        If entID <> "" Then
                            On Error Resume Next
                            holdAddress = nmSession.GetAddressEntryFromID(entID)
                            Err.Clear()
                            On Error GoTo VBErrHandler
                            If Not holdAddress Is Nothing Then
                                rec.AddressEntry = holdAddress
                            Else
                                WriteToLog("RestoreActionsFromNode",
                                           "Warning: Failed to resolve " & dispName &
                                           " with address " & smtpAddress)
                            End If
                            If Not rec.Resolved Then
                                isResolved = rec.Resolve
                            Else
                                isResolved = True
                            End If
                            holdAddress = Nothing
                        End If
                    End If
                    If Not isResolved Then
                        oneOffEntryID = sessionR.CreateOneOffEntryID(dispName, addrType, smtpAddress)
                        holdAddress = nmSession.GetAddressEntryFromID(oneOffEntryID)
                        isResolved = nmSession.CompareEntryIDs(rec.AddressEntry.ID,
                                                              holdAddress.ID)
                        rec.AddressEntry = holdAddress
                    End If
                    rec.Type = Outlook.OlMailRecipientType.olTo
                    isResolved = False
                    If Not rec Is Nothing Then
                        If Not rec.Resolved Then
                            isResolved = rec.Resolve
                        Else
                            isResolved = True
                        End If
                        If isResolved Then
                            Dim emailAddr As String = ""
                            Dim fullName As String = ""
                            Dim recipType As String = ""
                            Dim addrEntryID As String = ""
                            GetRecipientInformation(rec, emailAddr, fullName, recipType, addrEntryID)
                            If Not emailAddr = smtpAddress Then
                                WriteToLog("RestoreConditionsFromNode",
                                   "Warning: SMTP recipient mismatch on '" & emailAddr & "' and '" & smtpAddress & "'")
                                isResolved = False
                            End If
                        End If
                    End If
                    holdAddress = Nothing
                    rec = Nothing
                Next idx
            ElseIf actNode.Name = "ActionRunScript" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionSensitivity" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionServerReply" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionStartApplication" Then
                allActionsRestored = False
                Exit For
            ElseIf actNode.Name = "ActionStop" Then
                ' Stop carries only its enabled flag, so no child elements are read.
                boolStr = actNode.Attributes.Item(0).InnerText
                If boolStr = "True" Then
                    olRule.Actions.Stop.Enabled = True
                End If
            ElseIf actNode.Name = "ActionTemplate" Then
                allActionsRestored = False
                Exit For
            Else
                ' Nope, there are no other acctions
                WriteToLog("RestoreActionsFromNode", "Unrecognized Action: " & actNode.Name)
            End If

        Next i


        ' Reached after the last element or after an Exit For; both session references are
        ' released before the result is set.
        sessionR = Nothing
        nmSession = Nothing

        ' On the normal path the return value and the ByRef flag always agree.
        RestoreActionsFromNode = allActionsRestored

        Exit Function
VBErrHandler:
        ' The error is shown to the user and not raised again, so the caller sees only a False
        ' result, and any elements after the failing one are not processed.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok,
               "TimedEmailOrganizer.CPowerRule.RestoreActionsFromNode")
    End Function
#End Region
End Class
