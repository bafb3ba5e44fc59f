' Rebuilds the conditions of an Outlook rule from a saved XML description. Each child element of
' the condition node names one condition. Its first attribute, when it reads True, turns the
' condition on, and its own children carry the values to restore. Recipient conditions are
' resolved through the Outlook session, with a Redemption one-off entry as the last fallback. The
' function stops at the first condition it cannot rebuild and returns True only if every clause
' was applied without an error. Option Compare Text makes every string test here case-insensitive,
' so a name like "conditionfrom" or a flag of "true" still matches.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Redemption
Imports ElnetoShared
Imports TEOShared
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class CPowerRule : Implements Outlook.Rule

    ''' <summary>
    ''' Walks the children of conditionNode in document order and applies each to olRule.
    ''' allConditionsRestored is set to True first and cleared when a clause has no handling or no
    ''' recognized name. The return value mirrors it on a normal exit and is False after an error.
    ''' Clauses processed before a stop stay applied to olRule, so a False result can leave the rule
    ''' partly configured.
    ''' </summary>
    Public Function RestoreConditionsFromNode(ByVal olRule As Outlook.Rule, ByVal conditionNode As Xml.XmlNode, ByRef allConditionsRestored As Boolean) As Boolean

' Any unexpected COM or XML error, such as a clause without attributes or an index past the end of
' a list, jumps to the handler at the end of the function.
On Error GoTo ErrorHandler

        RestoreConditionsFromNode = False
        Dim clause As Xml.XmlNode
        Dim attrValue As String
        Dim bFound As Boolean
        Dim l As Integer
        Dim clauseCount As Integer
        ' The namespace comes from the member rule m_olRule, not from the olRule parameter. It
        ' serves account, address-list and address-entry lookups for every clause.
        Dim [nameSpace] As Outlook.NameSpace = m_olRule.Session
        Dim entries As Xml.XmlNodeList
        Dim oneValue As String
        Dim conditionAccount As Outlook.Account
        Dim importance As Outlook.OlImportance
        Dim impEntries As Xml.XmlNodeList
        Dim oneImportance As String
        Dim addressListNodes As Xml.XmlNodeList
        Dim addressListName As String
        Dim addressNodes As Xml.XmlNodeList
        Dim addNode As Xml.XmlNode
        Dim k As Integer
        Dim itemCount As Integer
        Dim lineMarker As Integer
        Dim recipName As String
        Dim addressType As String
        Dim smtpAddress As String
        Dim entryIDString As String
        Dim recipient As Outlook.Recipient
        Dim fullNameForRecip As String
        Dim smtpForRecip As String
        Dim typeForRecip As String
        Dim entryIdForRecip As String

        ' A Redemption session is created and handed the same MAPI object as the Outlook
        ' namespace, so its one-off entry IDs can be opened by that namespace later on. It is used
        ' only when a From or SentTo recipient cannot be resolved any other way.
        Dim rdoSession As RDOSession = CreateObject("SSOutlook.SSRDOSession")
        rdoSession.MAPIOBJECT = [nameSpace].MAPIOBJECT

        clauseCount = conditionNode.ChildNodes.Count
        ' Starts optimistic, and any unsupported or unrecognized clause turns it off before
        ' leaving the loop.
        allConditionsRestored = True

        Dim oneOffEntryID As String
        Dim entryRet As Outlook.AddressEntry

        ' ChildNodes is zero-based, so a node with three clauses visits indexes 0, 1 and 2. A
        ' condition node with no children leaves the loop at once, and the function returns True.
        For l = 0 To clauseCount - 1
            clause = conditionNode.ChildNodes(l)

            If (clause.Name = "ConditionAccount") Then
                ' Every branch reads the enabled flag by position. Attribute 0 must therefore be
                ' the flag, whatever its name. Any other value than True leaves Enabled as it
                ' already was; it is never set to False here.
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.Account.Enabled = True
                End If
                entries = clause.ChildNodes
                ' Only the first child is read. It holds the stored account value, which
                ' FetchAccount matches against the session's accounts.
                oneValue = XMLDecode(entries.Item(0).InnerText)
                conditionAccount = FetchAccount([nameSpace], oneValue)
                If (conditionAccount Is Nothing = False) Then
                    olRule.Conditions.Account.Account = conditionAccount
                Else
                    ' With no matching account, the rule falls back to the first account in the
                    ' session. Outlook collections start at 1, so Item(1) is that first entry.
                    conditionAccount = [nameSpace].Accounts.Item(1)
                    olRule.Conditions.Account.Account = conditionAccount
                End If
                conditionAccount = Nothing

            ElseIf (clause.Name = "ConditionAnyCategory") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.AnyCategory.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionBodyContains") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.Body.Enabled = True
                End If
                entries = clause.ChildNodes
                ' The array is sized from the child count. With zero children, the bound is -1,
                ' which makes an empty array. The loop then does not run and the condition's text
                ' is set to an empty list.
                Dim bodyContainsArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    bodyContainsArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                ' The whole array replaces the condition's text list rather than adding to it. The
                ' same holds for each list-valued branch below.
                olRule.Conditions.Body.Text = bodyContainsArr

            ElseIf (clause.Name = "ConditionBodyOrSubjectContains") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.BodyOrSubject.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim bodyOrSubjectArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    bodyOrSubjectArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.BodyOrSubject.Text = bodyOrSubjectArr

            ElseIf (clause.Name = "ConditionCategories") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.Category.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim categoryArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    categoryArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.Category.Categories = categoryArr

            ElseIf (clause.Name = "ConditionCC") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.CC.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionDateRange") Then
                ' This condition and the other branches that only clear the flag have no restore
                ' logic. Hitting one stops the loop, so any later clauses are not applied.
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionFlaggedForAction") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionFormName") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.FormName.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim formNameArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    formNameArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.FormName.FormName = formNameArr

            ElseIf (clause.Name = "ConditionFrom") Then
                ' lineMarker records how far the From restore has got, so the error message names
                ' the step that failed.
                lineMarker = 50
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.From.Enabled = True
                End If
                lineMarker = 52
                ' Recipients already on the condition are removed first, so the rule ends up with
                ' exactly the saved addresses. Removing from Count down to 1 keeps the remaining
                ' indexes valid; going upward would shift later items into removed slots. For
                ' example, with 3 recipients it removes 3, then 2, then 1.
                With olRule.Conditions.From.Recipients
                    itemCount = .Count
                    For k = itemCount To 1 Step -1
                        .Remove(k)
                    Next
                End With

                lineMarker = 54
                ' Each child is one sender, with the display name as its text and the address data
                ' in its attributes.
                addressNodes = clause.ChildNodes
                For k = 0 To addressNodes.Count - 1
                    addNode = addressNodes(k)
                    recipName = XMLDecode(addNode.InnerText)
                    ' Attributes are read by position: 0 is the SMTP address, 1 is the address type,
                    ' and 2 is an optional entry ID. An address node with fewer than two attributes
                    ' raises.
                    smtpAddress = XMLDecode(addNode.Attributes.Item(0).InnerText)
                    addressType = addNode.Attributes.Item(1).InnerText
                    entryIDString = ""
                    If (addNode.Attributes.Count >= 3) Then
                        entryIDString = addNode.Attributes.Item(2).InnerText
                    End If

                    lineMarker = 56
                    ' Recipients.Add works from the display name alone; Resolve below decides
                    ' whether the name matches an address book entry.
                    recipient = olRule.Conditions.From.Recipients.Add(recipName)
                    lineMarker = 58
                    ' Resolution falls back in three steps: the name text, then the stored
                    ' entry ID, then a one-off entry built from address, type and name. Each step
                    ' runs only if the previous one failed.
                    bFound = recipient.Resolve()
                    If (bFound = False) Then
                        If (entryIDString <> "") Then
                            lineMarker = 60
                            ' A stored entry ID may no longer exist in this profile, and the
                            ' lookup would then raise. The error is swallowed so the next fallback
                            ' can run. entryRet was cleared at the end of the previous pass, so a
                            ' failed lookup leaves it Nothing.
                            On Error Resume Next
                            entryRet = [nameSpace].GetAddressEntryFromID(entryIDString)
                            Err.Clear()
                            On Error GoTo ErrorHandler

                            If (entryRet Is Nothing = False) Then
                                recipient.AddressEntry = entryRet
                            End If
                            lineMarker = 62
                            ' Assigning an address entry can leave the recipient resolved already;
                            ' Resolve is tried again only if it is not.
                            If (recipient.Resolved = False) Then
                                bFound = recipient.Resolve()
                            Else
                                bFound = True
                            End If
                            entryRet = Nothing
                        End If
                    End If

                    '          ''  Added 15 May 2008
                    lineMarker = 64
                    If bFound = False Then
                        ' As the last resort, an entry ID is built from the saved name, address
                        ' type and SMTP address, and then opened through the Outlook namespace.
                        ' This gives an entry even for an address that is in no address book.
                        oneOffEntryID = rdoSession.CreateOneOffEntryID(recipName, addressType, smtpAddress, , )
                        lineMarker = 66
                        entryRet = [nameSpace].GetAddressEntryFromID(oneOffEntryID)
                        recipient.AddressEntry = entryRet
                    End If

                    ' Every restored sender is marked as a To recipient.
                    recipient.Type = Outlook.OlMailRecipientType.olTo

                    lineMarker = 68
                    bFound = False
                    ' A final check resolves the recipient if needed and then reads back its SMTP
                    ' address through GetRecipientInformation. The four output strings are blanked
                    ' first, so a value the helper does not fill stays empty.
                    If Not (recipient Is Nothing) Then
                        If (recipient.Resolved = False) Then
                            bFound = recipient.Resolve()
                        Else
                            bFound = True
                        End If
                        If (bFound = True) Then
                            fullNameForRecip = ""
                            smtpForRecip = ""
                            typeForRecip = ""
                            entryIdForRecip = ""
                            GetRecipientInformation(recipient, smtpForRecip, fullNameForRecip, typeForRecip, entryIdForRecip)
                            If (smtpForRecip = smtpAddress) Then
                                ''  OK
                            Else
                                ' A mismatch is only logged. The recipient stays on the rule, and
                                ' the clause still counts as restored.
                                SharedGlobals.WriteToLog("RestoreConditionsFromNode", "Warning: SMTP recipient mismatch on '" & smtpForRecip & "' and '" & smtpAddress & "'")
                                bFound = False
                            End If
                        End If
                    End If
                    entryRet = Nothing
                    recipient = Nothing

                Next

            ElseIf (clause.Name = "ConditionFromAnyRSSFeed") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.FromAnyRSSFeed.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionFromRSSFeed") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.FromRssFeed.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim fromRssFeedArray(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    fromRssFeedArray(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                ' FromRssFeed takes the array of decoded feed names in the same way as the text
                ' conditions.
                olRule.Conditions.FromRssFeed.FromRssFeed = fromRssFeedArray

            ElseIf (clause.Name = "ConditionHasAttachment") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.HasAttachment.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionImportance") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.Importance.Enabled = True
                End If
                impEntries = clause.ChildNodes
                ' Only the first child is used. Its raw text is passed to FetchImportance without
                ' XML decoding, unlike the other values.
                oneImportance = impEntries.Item(0).InnerText
                importance = FetchImportance([nameSpace], oneImportance)
                olRule.Conditions.Importance.Importance = importance

            ElseIf (clause.Name = "ConditionLocalMachineOnly") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionMeetingInviteOrUpdate") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.MeetingInviteOrUpdate.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionMessageHeader") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.MessageHeader.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim messageHeaderArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    messageHeaderArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.MessageHeader.Text = messageHeaderArr

            ElseIf (clause.Name = "ConditionNotTo") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.NotTo.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionOnlyToMe") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.OnlyToMe.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionOutOfOffice") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionOtherMachine") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionProperty") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionRecipientAddress") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.RecipientAddress.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim recipAddrArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    recipAddrArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.RecipientAddress.Address = recipAddrArr

            ElseIf (clause.Name = "ConditionSenderAddress") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.SenderAddress.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim senderAddressArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    senderAddressArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.SenderAddress.Address = senderAddressArr


            ElseIf (clause.Name = "ConditionSenderInAddressBook") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.SenderInAddressList.Enabled = True
                End If
                addressListNodes = clause.ChildNodes
                ' The array holds one address list per child, each looked up by its decoded name
                ' through FetchAddressList.
                Dim addressListArray(addressListNodes.Count - 1) As Outlook.AddressList
                Dim addressList As Outlook.AddressList
                For k = 0 To addressListNodes.Count - 1
                    addressListName = XMLDecode(addressListNodes.Item(k).InnerText)
                    addressList = FetchAddressList([nameSpace], addressListName)
                    addressListArray(k) = addressList
                Next
                ' The condition accepts a single address list, so only element 0 is applied and
                ' the rest are looked up without being used. With no children, the array is empty,
                ' index 0 raises, and the error handler ends the function.
                olRule.Conditions.SenderInAddressList.AddressList = addressListArray(0)

            ElseIf (clause.Name = "ConditionSensitivity") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionSentTo") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.SentTo.Enabled = True
                End If

                ' As in the From branch, the saved set replaces the existing recipients. Removal
                ' runs from the highest index down.
                With olRule.Conditions.SentTo.Recipients
                    itemCount = .Count
                    For k = itemCount To 1 Step -1
                        .Remove(k)
                    Next
                End With

                addressNodes = clause.ChildNodes
                For k = 0 To addressNodes.Count - 1
                    addNode = addressNodes(k)
                    recipName = XMLDecode(addNode.InnerText)
                    smtpAddress = XMLDecode(addNode.Attributes.Item(0).InnerText)
                    addressType = addNode.Attributes.Item(1).InnerText
                    entryIDString = ""
                    If (addNode.Attributes.Count >= 3) Then
                        entryIDString = addNode.Attributes.Item(2).InnerText
                    End If
                    ' Recipients follow the same order as in the From branch: name resolution,
                    ' then the stored entry ID, then a one-off entry.
                    recipient = olRule.Conditions.SentTo.Recipients.Add(recipName)
                    bFound = recipient.Resolve()
                    If (bFound = False) Then
                        If (entryIDString <> "") Then
                            On Error Resume Next
                            entryRet = [nameSpace].GetAddressEntryFromID(entryIDString)
                            Err.Clear()
                            On Error GoTo ErrorHandler

                            If (entryRet Is Nothing = False) Then
                                recipient.AddressEntry = entryRet
                            Else
                                ' Here the failed entry ID lookup is logged. The From branch
                                ' carries on silently in the same case.
                                SharedGlobals.WriteToLog("RestoreConditionsFromNode", "Warning: Failed to resolve " & recipName & " with address " & smtpAddress)
                            End If
                            If (recipient.Resolved = False) Then
                                bFound = recipient.Resolve()
                            Else
                                bFound = True
                            End If
                            entryRet = Nothing
                        End If
                    End If

                    If (bFound = False) Then
                        ' The one-off entry is compared with the recipient's current entry before
                        ' it replaces it. The comparison needs recipient.AddressEntry to exist at
                        ' this point.
                        oneOffEntryID = rdoSession.CreateOneOffEntryID(recipName, addressType, smtpAddress, , )
                        entryRet = [nameSpace].GetAddressEntryFromID(oneOffEntryID)
                        bFound = [nameSpace].CompareEntryIDs(recipient.AddressEntry.ID, entryRet.ID)
                        recipient.AddressEntry = entryRet
                    End If
                    ' Recipients in this condition are also marked as To recipients.
                    recipient.Type = Outlook.OlMailRecipientType.olTo

                    ' The earlier resolution result is discarded; bFound is worked out again from
                    ' the recipient's final state.
                    bFound = False
                    If Not (recipient Is Nothing) Then
                        If (recipient.Resolved = False) Then
                            bFound = recipient.Resolve()
                        Else
                            bFound = True
                        End If
                        If (bFound = True) Then
                            fullNameForRecip = ""
                            smtpForRecip = ""
                            typeForRecip = ""
                            entryIdForRecip = ""
                            GetRecipientInformation(recipient, smtpForRecip, fullNameForRecip, typeForRecip, entryIdForRecip)
                            ' The read-back address must match the saved SMTP address, ignoring
                            ' case. Otherwise a warning is logged and the recipient is kept
                            ' anyway.
                            If (smtpForRecip = smtpAddress) Then
                                ''  OK
                            Else
                                SharedGlobals.WriteToLog("RestoreConditionsFromNode", "Warning: SMTP recipient mismatch on '" & smtpForRecip & "' and '" & smtpAddress & "'")
                                bFound = False
                            End If
                        End If
                    End If
                    entryRet = Nothing
                    recipient = Nothing
                Next

            ElseIf (clause.Name = "ConditionSizeRange") Then
                allConditionsRestored = False
                Exit For

            ElseIf (clause.Name = "ConditionSubject") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.Subject.Enabled = True
                End If
                entries = clause.ChildNodes
                Dim subjectArr(entries.Count - 1) As String
                For k = 0 To entries.Count - 1
                    subjectArr(k) = XMLDecode(entries.Item(k).InnerText)
                Next
                olRule.Conditions.Subject.Text = subjectArr

            ElseIf (clause.Name = "ConditionToMe") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.ToMe.Enabled = True
                End If

            ElseIf (clause.Name = "ConditionToOrCC") Then
                attrValue = clause.Attributes(0).InnerText
                If (attrValue = "True") Then
                    olRule.Conditions.ToOrCc.Enabled = True
                End If
            Else
                ' An element name outside the handled set is logged. Processing stops there, as it
                ' does for the unsupported conditions.
                SharedGlobals.WriteToLog("RestoreConditionsFromNode", "Unrecognized condition: " & clause.Name)
                allConditionsRestored = False
                Exit For
            End If
        Next

        ' On a normal exit the result equals the flag, so it is True only when the loop ran
        ' through every clause.
        RestoreConditionsFromNode = allConditionsRestored

        ' The local session references are released on the normal path; the error path leaves
        ' through the handler instead.
        rdoSession = Nothing
        [nameSpace] = Nothing
        Exit Function

ErrorHandler:
        ' Only the ConditionFrom branch sets lineMarker, so an error in any other branch reports 0
        ' or the last marker reached. The function then returns False. allConditionsRestored keeps
        ' whatever value it had when the error occurred, so callers should rely on the return
        ' value.
        YSUtil_MsgBox("Error occurred at line " & lineMarker & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.RestoreConditionsFromNode")
    End Function

End Class
