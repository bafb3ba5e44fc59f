' Rebuilds the exceptions of an Outlook rule from saved XML. Each child element of the exceptions
' node is matched by name, its first attribute decides whether that exception is switched on, and
' its child elements supply the texts, categories, accounts, address lists or recipients to
' assign. Recipient lists are cleared and re-added one at a time, resolving each recipient by
' name, then by a stored entry ID, then by a one-off entry ID built through a Redemption session
' that shares the Outlook namespace's MAPI session. Exception types that cannot be restored end
' the pass and make the result False. IsRuleRestorable combines separate condition, action and
' exception checks into one answer. Option Compare Text makes every string comparison here
' case-insensitive, including the element-name Select Case, the "True" flag test and the SMTP
' address check.
Option Compare Text

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports SperryShared.CYSUtil
Imports TEOShared.SharedGlobals


Partial Public Class CPowerRule
    Implements Outlook.Rule

    ''' <summary>
    ''' Returns True only when no unsupported exception element was met, and writes the same value
    ''' to allExceptionsRestored. olRule is the rule being filled, while the namespace comes from
    ''' the class's own m_olRule. A Nothing node leaves the rule untouched and returns True. A
    ''' runtime error shows a message box and returns False, leaving allExceptionsRestored at
    ''' whatever it held, which can still be True.
    ''' </summary>
    Public Function RestoreExceptionsFromNode(ByVal olRule As Outlook.Rule, _
                                         ByVal exceptionNode As Xml.XmlNode, _
                                         ByRef allExceptionsRestored As Boolean) As Boolean
        ' Errors jump to ErrHandler. The entry-ID lookups in the recipient loops switch to Resume
        ' Next briefly and then restore this handler.
        On Error GoTo ErrHandler
        Dim rv As Boolean = False                   'return value

        Dim subNode As Xml.XmlNode                  'node below the exceptions node
        Dim attrib As String                        'attribute in the subnode
        Dim result As Boolean                       'boolean return value
        Dim index As Integer                        'loop controller
        Dim numChildrenSubNodes As Integer          'number of child nodes below the exceptions node
        ' The session of m_olRule, not of the olRule argument, supplies the account, address list,
        ' address entry and entry-ID lookups below.
        Dim olNS As Outlook.NameSpace = m_olRule.Session             'outlook namespace object
        Dim children As Xml.XmlNodeList             'child nodes in given node
        Dim account As String                       'account to assign to rule
        Dim olAccount As Outlook.Account            'outlook account object
        Dim olAddressList As Outlook.AddressList    'outlook address list object
        Dim importanceNodes As Xml.XmlNodeList      'children of given node
        Dim importance As String                    'importance value for rule exception
        Dim olImportance As Outlook.OlImportance    'outlook importance enumeration
        Dim addressListNodes As Xml.XmlNodeList     'children of given node
        Dim addressList As String                   'name of outlook address list to assign to rule

        Dim rdoSession As Redemption.RDOSession
        ' The Redemption session is attached to Outlook's own MAPI session, so one-off entry IDs
        ' it builds can be opened by olNS.GetAddressEntryFromID.
        rdoSession = CreateObject("SSOutlook.SSRDOSession")
        rdoSession.MAPIOBJECT = olNS.MAPIOBJECT

        Dim oneOffEntryID As String
        Dim olAddrEntry As Outlook.AddressEntry
        Dim olRecipients As Outlook.Recipients
        Dim olRecipient As Outlook.Recipient
        Dim numRecipients As Integer
        Dim recipIndex As Integer

        Dim recipName As String
        Dim exchType As String
        Dim address As String

        ' Starts optimistic. Only the unsupported exception cases below clear it.
        allExceptionsRestored = True

        If exceptionNode IsNot Nothing Then
            'save exception booleans
            numChildrenSubNodes = exceptionNode.ChildNodes.Count
            ' Children are visited in document order, and the element name picks the handler. A
            ' duplicated element is applied again, so the last one wins for list and single-valued
            ' settings.
            For index = 0 To numChildrenSubNodes - 1
                subNode = exceptionNode.ChildNodes.Item(index)
                Select Case subNode.Name
                    Case "ExceptionAccount"
                        ' The first attribute holds the enabled flag. Enabled is only ever
                        ' switched on; a value of False leaves whatever state the rule already
                        ' had.
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.Account.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        ' Only the first child is read, so the element needs at least one child.
                        ' With none, Item(0) yields Nothing and the error handler runs.
                        account = XMLDecode(children.Item(0).InnerText)
                        olAccount = FetchAccount(olNS, account)
                        If olAccount IsNot Nothing Then
                            olRule.Exceptions.Account.Account = olAccount
                        Else
                            ' When the saved account is not found, the first account of the
                            ' profile is used instead (the collection is 1-based), so the
                            ' exception still names an account.
                            olAccount = olNS.Accounts.Item(1)
                            olRule.Exceptions.Account.Account = olAccount
                        End If

                        'do not call releaseobject
                        'because the olAccount object is
                        'actually passed by reference
                        'and that will block other code
                        olAccount = Nothing

                    Case "ExceptionAnyCategory"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.AnyCategory.Enabled = True
                        End If

                    Case "ExceptionBodyContains"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.Body.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        ' Each Case is its own block, so the array name can be reused. The upper
                        ' bound is Count - 1: three children give indices 0 to 2, and no children
                        ' give an empty array.
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        ' The whole array is assigned in one step as the exception's text list.
                        olRule.Exceptions.Body.Text = vText

                    Case "ExceptionBodyOrSubjectContains"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.BodyOrSubject.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.BodyOrSubject.Text = vText

                    Case "ExceptionCategories"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.Category.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim categoryArray(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            categoryArray(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.Category.Categories = categoryArray

                    Case "ExceptionCC"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.CC.Enabled = True
                        End If

                    Case "ExceptionDateRange" 'DATE RANGE CONDITION HAS ISSUES
                        '2010, 2013 cannot restore dateRange exception
                        allExceptionsRestored = False
                        ' Exit For ends the whole child loop, so exception nodes after this one
                        ' are never applied, and the method returns False.
                        Exit For

                    Case "ExceptionFlaggedForAction" 'FLAGGED FOR COND NOT WORKING
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionFormName"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.FormName.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim formArray(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            formArray(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.FormName.FormName = formArray


                    Case "ExceptionFrom"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.From.Enabled = True
                        End If

                        ' Existing recipients are removed from the highest index down to 1,
                        ' because removing from the front would shift later items and skip every
                        ' other one. This makes the restore replace the list rather than append to
                        ' it.
                        olRecipients = olRule.Exceptions.From.Recipients
                        numRecipients = olRecipients.Count
                        For recipIndex = numRecipients To 1 Step -1
                            olRecipients.Remove(recipIndex)
                        Next recipIndex

                        children = subNode.ChildNodes
                        ' Each child is one recipient. Its inner text is the display name,
                        ' attribute 0 the address, attribute 1 the address type and an optional
                        ' attribute 2 a stored entry ID. A node with fewer than two attributes
                        ' raises an error and ends the method through the handler.
                        For recipIndex = 0 To children.Count - 1
                            Dim recipNode = children.Item(recipIndex)

                            recipName = XMLDecode(recipNode.InnerText)
                            address = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                            exchType = recipNode.Attributes.Item(1).InnerText
                            ' Reset for each recipient, so an entry ID from an earlier child is
                            ' never reused.
                            Dim entryID As String = ""

                            If recipNode.Attributes.Count < 3 Then
                                'do nothing
                            Else
                                entryID = recipNode.Attributes.Item(2).InnerText
                            End If

                            ' Add returns the new recipient in the exception's list, and the steps
                            ' below resolve that same object in place. The first attempt resolves
                            ' by display name against the address books.
                            olRecipient = olRule.Exceptions.From.Recipients.Add(recipName)
                            result = olRecipient.Resolve()
                            If result = False Then
                                If entryID <> "" Then
                                    ' A stored entry ID that no longer opens raises an error here.
                                    ' The error is suppressed and olAddrEntry stays Nothing,
                                    ' because each recipient pass clears it.
                                    On Error Resume Next
                                    olAddrEntry = olNS.GetAddressEntryFromID(entryID)
                                    Err.Clear()
                                    On Error GoTo ErrHandler
                                    If olAddrEntry IsNot Nothing Then
                                        olRecipient.AddressEntry = olAddrEntry
                                    Else
                                        WriteToLog("RestoreExceptionsFromNode", "Warning: Failed to resolve " & recipName & " with address " & address)
                                    End If

                                    ' Assigning an address entry may already mark the recipient
                                    ' resolved; otherwise another Resolve is tried.
                                    If olRecipient.Resolved = False Then
                                        result = olRecipient.Resolve()
                                    Else
                                        result = True
                                    End If
                                    olAddrEntry = Nothing
                                End If
                            End If

                            ' Last resort: Redemption builds a one-off entry ID from name, address
                            ' type and address, and that entry replaces the recipient's address
                            ' entry. The recipient then carries the saved address even when no
                            ' address book holds it.
                            If result = False Then
                                oneOffEntryID = rdoSession.CreateOneOffEntryID(recipName, exchType, address)
                                olAddrEntry = olNS.GetAddressEntryFromID(oneOffEntryID)
                                result = olNS.CompareEntryIDs(olRecipient.AddressEntry.ID, olAddrEntry.ID)
                                olRecipient.AddressEntry = olAddrEntry
                            End If
                            ' Recipients of both the From and the SentTo exceptions are typed as
                            ' To.
                            olRecipient.Type = Outlook.OlMailRecipientType.olTo

                            'verify recipient match
                            result = False
                            ' After resolving, the SMTP address reported by
                            ' GetRecipientInformation is compared with the saved address. A
                            ' mismatch is only logged; the recipient stays in the list and the
                            ' loop goes on.
                            If olRecipient IsNot Nothing Then
                                If olRecipient.Resolved = False Then
                                    result = olRecipient.Resolve()
                                Else
                                    result = True
                                End If

                                If result = True Then
                                    Dim fullName As String = ""
                                    Dim smtpAddy As String = ""
                                    Dim recipType As String = ""
                                    Dim recipEntryID As String = ""
                                    GetRecipientInformation(olRecipient, smtpAddy, fullName, recipType, recipEntryID)
                                    ' Option Compare Text makes this comparison case-insensitive,
                                    ' so a difference in letter case alone logs no mismatch.
                                    If smtpAddy <> address Then
                                        WriteToLog("RestoreConditionsFromNode", "Warning: SMTP recipient mismatch on '" & smtpAddy & "' and '" & address & "'")
                                        result = False
                                    End If
                                End If
                            End If

                            'do not call releaseobject
                            olAddrEntry = Nothing
                            olRecipient = Nothing
                        Next recipIndex


                    Case "ExceptionFromAnyRSSFeed"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.FromAnyRSSFeed.Enabled = True
                        End If

                    Case "ExceptionFromRSSFeed"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.FromRssFeed.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim rssArray(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            rssArray(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.FromRssFeed.FromRssFeed = rssArray

                    Case "ExceptionHasAttachment"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.HasAttachment.Enabled = True
                        End If

                    Case "ExceptionImportance"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.Importance.Enabled = True
                        End If

                        importanceNodes = subNode.ChildNodes
                        ' Only the first child is read. It is passed without XMLDecode to
                        ' FetchImportance, whose result is assigned as the importance.
                        importance = importanceNodes.Item(0).InnerText
                        olImportance = FetchImportance(olNS, importance)
                        olRule.Exceptions.Importance.Importance = olImportance

                    Case "ExceptionLocalMachineOnly"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.OnLocalMachine.Enabled = True
                        End If

                    Case "ExceptionMeetingInviteOrUpdate"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.MeetingInviteOrUpdate.Enabled = True
                        End If

                    Case "ExceptionMessageHeader"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.MessageHeader.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.MessageHeader.Text = vText

                    Case "ExceptionNotTo"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.NotTo.Enabled = True
                        End If

                    Case "ExceptionOnlyToMe"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.OnlyToMe.Enabled = True
                        End If

                    Case "ExceptionOutOfOffice"
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionOtherMachine"
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionProperty"
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionRecipientAddress"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.RecipientAddress.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.RecipientAddress.Address = vText

                    Case "ExceptionSenderAddress"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.SenderAddress.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.SenderAddress.Address = vText

                    Case "ExceptionSenderInAddressBook"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.SenderInAddressList.Enabled = True
                        End If

                        addressListNodes = subNode.ChildNodes
                        ' One address list is looked up per child, but only the first element is
                        ' assigned, since this exception holds a single list. With no children,
                        ' addrList(0) raises an error and the handler runs.
                        Dim addrList(addressListNodes.Count - 1) As Outlook.AddressList
                        For j As Integer = 0 To addressListNodes.Count - 1
                            'multiple
                            addressList = XMLDecode(addressListNodes.Item(j).InnerText)
                            olAddressList = FetchAddressList(olNS, addressList)
                            addrList(j) = olAddressList
                        Next
                        olRule.Exceptions.SenderInAddressList.AddressList = addrList(0)

                    Case "ExceptionSensitivity"
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionSentTo"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.SentTo.Enabled = True
                        End If

                        ' Same clear-then-add restore as the From case, applied to the SentTo
                        ' recipient list.
                        olRecipients = olRule.Exceptions.SentTo.Recipients
                        numRecipients = olRecipients.Count
                        For recipIndex = numRecipients To 1 Step -1
                            olRecipients.Remove(recipIndex)
                        Next recipIndex

                        children = subNode.ChildNodes
                        For recipIndex = 0 To children.Count - 1
                            Dim recipNode = children.Item(recipIndex)

                            recipName = XMLDecode(recipNode.InnerText)
                            address = XMLDecode(recipNode.Attributes.Item(0).InnerText)
                            exchType = recipNode.Attributes.Item(1).InnerText
                            Dim entryID As String = ""

                            If recipNode.Attributes.Count < 3 Then
                                'do nothing
                            Else
                                entryID = recipNode.Attributes.Item(2).InnerText
                            End If

                            olRecipient = olRule.Exceptions.SentTo.Recipients.Add(recipName)
                            result = olRecipient.Resolve()
                            ' Fallback to the stored entry ID, looked up with errors suppressed in
                            ' the same way as in the From case.
                            If result = False Then
                                If entryID <> "" Then
                                    On Error Resume Next
                                    olAddrEntry = olNS.GetAddressEntryFromID(entryID)
                                    Err.Clear()
                                    On Error GoTo ErrHandler
                                    If olAddrEntry IsNot Nothing Then
                                        olRecipient.AddressEntry = olAddrEntry
                                    Else
                                        WriteToLog("RestoreConditionsFromNode", "Warning: Failed to resolve " & recipName & " with address " & address)
                                    End If

                                    If olRecipient.Resolved = False Then
                                        result = olRecipient.Resolve()
                                    Else
                                        result = True
                                    End If
                                    olAddrEntry = Nothing
                                End If
                            End If

                            ' Same one-off entry fallback as in the From case, built from the
                            ' saved name, type and address.
                            If result = False Then
                                oneOffEntryID = rdoSession.CreateOneOffEntryID(recipName, exchType, address)
                                olAddrEntry = olNS.GetAddressEntryFromID(oneOffEntryID)
                                result = olNS.CompareEntryIDs(olRecipient.AddressEntry.ID, olAddrEntry.ID)
                                olRecipient.AddressEntry = olAddrEntry
                            End If
                            olRecipient.Type = Outlook.OlMailRecipientType.olTo

                            'verify recipient match
                            result = False
                            If olRecipient IsNot Nothing Then
                                If olRecipient.Resolved = False Then
                                    result = olRecipient.Resolve()
                                Else
                                    result = True
                                End If

                                If result = True Then
                                    Dim fullName As String = ""
                                    Dim smtpAddy As String = ""
                                    Dim recipType As String = ""
                                    Dim recipEntryID As String = ""

                                    GetRecipientInformation(olRecipient, smtpAddy, fullName, recipType, recipEntryID)
                                    If smtpAddy <> address Then
                                        WriteToLog("RestoreConditionsFromNode", "Warning: SMTP recipient mismatch on '" & smtpAddy & "' and '" & address & "'")
                                        result = False
                                    End If
                                End If
                            End If

                            'do not call releaseobject
                            olAddrEntry = Nothing
                            olRecipient = Nothing
                        Next recipIndex

                    ' Like the other unsupported types, a size range stops the loop and forces a
                    ' False result.
                    Case "ExceptionSizeRange"
                        allExceptionsRestored = False
                        Exit For

                    Case "ExceptionSubject"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.Subject.Enabled = True
                        End If

                        children = subNode.ChildNodes
                        Dim vText(children.Count - 1) As String
                        For j As Integer = 0 To children.Count - 1
                            vText(j) = XMLDecode(children.Item(j).InnerText)
                        Next
                        olRule.Exceptions.Subject.Text = vText

                    Case "ExceptionToMe"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.ToMe.Enabled = True
                        End If

                    Case "ExceptionToOrCC"
                        attrib = subNode.Attributes.Item(0).InnerText
                        If attrib = "True" Then
                            olRule.Exceptions.ToOrCc.Enabled = True
                        End If

                    ' Unknown element names are only logged. The loop continues, and they do not
                    ' change the result.
                    Case Else
                        WriteToLog("RestoreExceptionsFromNode", "Unrecognized Exception: " & subNode.Name)
                End Select
            Next
        End If

        'cleanup
        rdoSession = Nothing
        olNS = Nothing

        ' Reached only on the normal path, so the result mirrors the ByRef flag.
        rv = allExceptionsRestored
        Return rv

ErrHandler:
        ' Any error in the method lands here. rv is still False, because it is set only just
        ' before the normal return.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
                      MsgBoxResult.Ok,
                      "TimedEmailOrganizer.CPowerRule.RestoreExceptionsFromNode")
        Return rv
    End Function

    ''' <summary>
    ''' Reports whether the whole rule can be restored by asking the condition, action and exception
    ''' checks. And, unlike AndAlso, evaluates all three calls before combining them, so each check
    ''' runs even when an earlier one fails. The result is True only if all three are True.
    ''' </summary>
    Public Function IsRuleRestorable() As Boolean
        Dim rv As Boolean = False                   'return value
        Dim conditionsRestorable As Boolean = AreConditionsRestorable(Nothing)
        Dim actionsRestorable As Boolean = AreActionsRestorable()
        Dim exceptionsRestorable As Boolean = AreExceptionsRestorable()
        If conditionsRestorable And actionsRestorable And exceptionsRestorable Then rv = True
        Return rv
    End Function


End Class
