' Serializes the exceptions of the wrapped Outlook rule into an XML fragment, and rebuilds rule
' settings from a saved rule document. ExceptionsAsXML walks m_olRule.Exceptions and writes one
' element for each enabled exception kind it recognizes, with child elements for that exception's
' text, recipients, account or other detail, and returns it all as one string wrapped in an
' Exceptions element. RestoreFromXML goes the other way. It parses a document whose first Rule
' element holds the settings as child nodes in fixed positions, applies enabled state, execution
' order and name to m_olRule directly, and passes the conditions, actions and exceptions nodes to
' RestoreConditionsFromNode, RestoreActionsFromNode and RestoreExceptionsFromNode. Both methods
' trap errors with On Error and show a message box; ExceptionsAsXML then returns an empty string
' and RestoreFromXML returns False.
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Xml

Imports Microsoft.VisualBasic

Imports Outlook = Microsoft.Office.Interop.Outlook

Imports ElnetoShared
Imports TEOShared

Partial Public Class CPowerRule
    Implements Outlook.Rule

    '=========================================================================
    '=  CPowerRule class variables
    '=========================================================================


    '=========================================================================
    '=  end of class variables
    '=========================================================================


    '=========================================================================
    '=  CPowerRule methods
    '=========================================================================

    '-------------------------------------------------------------------------
    '  Exceptions 
    ' 
    '-------------------------------------------------------------------------
    Function ExceptionsAsXML() As String
        ' Any runtime error, including a COM failure while reading a condition, jumps to
        ' ErrorHandler, which shows a message instead of raising to the caller.
        On Error GoTo ErrorHandler
        ' The result starts empty and is only replaced after the loop completes, so an error
        ' part-way through returns this empty string rather than a half-built fragment.
        ExceptionsAsXML = ""
        Dim strException As String = "<Exceptions>"
        Dim strLine As String = ""
        Dim strExceptionCount As String
        Dim iPtr As Integer
        Dim jPtr As Integer
        Dim thisCondition As Outlook.RuleCondition
        Dim thisRecipients As Outlook.Recipients
        Dim thisRecipient As Outlook.Recipient
        Dim strTextArray() As String
        Dim iArrayPtr As Integer
        Dim strMsg As String

        Dim olExceptions As Outlook.RuleConditions
        ' This is the RuleConditions collection holding the rule's exceptions; it is read both by
        ' index for the generic condition and by named property for the typed detail.
        olExceptions = m_olRule.Exceptions

        ' The count is held as a string and turned back into a number by the For statement below.
        strExceptionCount = olExceptions.Count

        ' v1.2.9
        Dim addressEntryId As String
        Dim smtpAddress As String
        Dim recipientName As String
        Dim recipientType As String

        ' Outlook collections are indexed from 1, so the loop runs from 1 to Count. With zero
        ' exceptions the loop body never runs and the result is just the opening and closing
        ' Exceptions tags.
        For iPtr = 1 To strExceptionCount
            ' These four values are cleared for each exception so that nothing from an earlier
            ' exception's recipients carries over into the attributes written for this one.
            smtpAddress = ""
            recipientName = ""
            recipientType = ""
            addressEntryId = ""
            thisCondition = olExceptions.Item(iPtr)
            ' Disabled exceptions are skipped entirely and leave no element in the output, so the
            ' fragment lists only the enabled ones.
            If thisCondition.Enabled = True Then
                ' Each exception matches at most one branch of this chain. Any type not listed
                ' here, including olConditionUnknown, writes nothing.
                If thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAccount Then
                    Dim thisAccount As Outlook.AccountRuleCondition
                    ' The collection item is only the generic RuleCondition; the typed object
                    ' carrying the detail is fetched through the collection's named property for
                    ' the same kind, and its own Enabled flag is checked again before writing.
                    thisAccount = olExceptions.Account
                    If thisAccount.Enabled = True Then
                        strLine = "  <ExceptionAccount Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' Only the account's display name is recorded, encoded with XMLEncode so
                        ' markup characters cannot break the fragment.
                        strLine = "    <ExceptionAccountName>" & XMLEncode(thisAccount.Account.DisplayName) & "</ExceptionAccountName>"
                        strException = strException & vbCrLf & strLine
                        strLine = "  </ExceptionAccount>"
                        strException = strException & vbCrLf & strLine
                    End If
                    ' Drops this variable's reference to the COM object before the next iteration.
                    thisAccount = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAnyCategory Then
                    Dim thisCategory As Outlook.RuleCondition
                    ' This exception has no detail to save, so an empty element marks that it is
                    ' present and enabled.
                    thisCategory = olExceptions.AnyCategory
                    If thisCategory.Enabled = True Then
                        strLine = "  <ExceptionAnyCategory Enabled=""True""></ExceptionAnyCategory>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisCategory = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBody Then
                    Dim thisBody As Outlook.TextRuleCondition
                    thisBody = olExceptions.Body
                    If thisBody.Enabled = True Then
                        ' Text is a string array; each entry gets its own numbered data element.
                        ' An empty array still writes the opening and closing
                        ' ExceptionBodyContains tags with nothing between them.
                        strTextArray = thisBody.Text
                        strLine = "  <ExceptionBodyContains Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            ' The index in the element name is zero-based. For example, the texts
                            ' "a" and "b" produce ExceptionBodyContainsData0 and
                            ' ExceptionBodyContainsData1. The encoded text is placed inside a
                            ' CDATA section, so the stored node text is the encoded form exactly
                            ' as written.
                            strLine = "    <ExceptionBodyContainsData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionBodyContainsData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionBodyContains>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisBody = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBodyOrSubject Then
                    Dim thisBodyOrSubject As Outlook.TextRuleCondition
                    thisBodyOrSubject = olExceptions.BodyOrSubject
                    If thisBodyOrSubject.Enabled = True Then
                        strTextArray = thisBodyOrSubject.Text
                        strLine = "  <ExceptionBodyOrSubjectContains Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            strLine = "    <ExceptionBodyOrSubjectContainsData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionBodyOrSubjectContainsData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionBodyOrSubjectContains>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisBodyOrSubject = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCategory Then
                    Dim thisCategory As Outlook.CategoryRuleCondition
                    thisCategory = olExceptions.Category
                    If thisCategory.Enabled = True Then
                        strLine = "  <ExceptionCategories Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' The Categories value is passed whole to XMLEncode and written as a
                        ' single data element rather than one per category.
                        strLine = "    <ExceptionCategoriesData>" & XMLEncode(thisCategory.Categories) & "</ExceptionCategoriesData>"
                        strException = strException & vbCrLf & strLine
                        strLine = "  </ExceptionCategories>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisCategory = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCc Then
                    Dim thisCC As Outlook.RuleCondition
                    thisCC = olExceptions.CC
                    If thisCC.Enabled = True Then
                        strLine = "  <ExceptionCC Enabled=""True""></ExceptionCC>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisCC = Nothing    ' Optional
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionDateRange Then
                    ' Not Implemented
                    strLine = "  <ExceptionDateRange Enabled=""True""></ExceptionDateRange>"
                    ' Only the presence of this exception is recorded, as an empty element; no
                    ' range detail is written, and it is written whenever the generic condition is
                    ' enabled.
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFlaggedForAction Then
                    ' Not Implemented
                    strLine = "  <ExceptionFlaggedForAction Enabled=""True""></ExceptionFlaggedForAction>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionFormName Then
                    Dim thisFormName As Outlook.FormNameRuleCondition
                    thisFormName = olExceptions.FormName
                    If thisFormName.Enabled = True Then
                        strLine = "  <ExceptionFormName Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        strLine = "    <ExceptionFormNameData>" & XMLEncode(thisFormName.FormName) & "</ExceptionFormNameData>"
                        strException = strException & vbCrLf & strLine
                        strLine = "  </ExceptionFormName>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisFormName = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFrom Then
                    Dim thisFrom As Outlook.ToOrFromRuleCondition
                    ' From and SentTo share the same typed condition, so both branches below build
                    ' their elements the same way from a Recipients collection.
                    thisFrom = olExceptions.From
                    If thisFrom.Enabled = True Then
                        strLine = "  <ExceptionFrom Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' The Recipients collection of the condition; each recipient becomes one
                        ' child element.
                        thisRecipients = thisFrom.Recipients
                        ' Recipient elements are numbered from 1, matching the Outlook collection
                        ' index, unlike the zero-based text elements. Two senders produce
                        ' ExceptionFromData1 and ExceptionFromData2.
                        For jPtr = 1 To thisRecipients.Count
                            thisRecipient = thisRecipients.Item(jPtr)
                            ' Fills the SMTP address, display name, recipient type and address
                            ' entry ID used in the element below.
                            GetRecipientInformation(thisRecipient, smtpAddress, recipientName, recipientType, addressEntryId)
                            ' The SMTP address goes in an attribute and the display name in the
                            ' element text, both through XMLEncode; recipient type and entry ID
                            ' are written as they are returned.
                            strLine = "    <ExceptionFromData" & jPtr & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ExceptionFromData" & jPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionFrom>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisFrom = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromAnyRssFeed Then
                    Dim thisFromRSSFeed As Outlook.RuleCondition
                    thisFromRSSFeed = olExceptions.FromAnyRSSFeed
                    If thisFromRSSFeed.Enabled = True Then
                        strLine = "  <ExceptionFromAnyRSSFeed Enabled=""True""></ExceptionFromAnyRSSFeed>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisFromRSSFeed = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromRssFeed Then
                    Dim thisFromRSSFeed As Outlook.FromRssFeedRuleCondition
                    thisFromRSSFeed = olExceptions.FromRssFeed
                    If thisFromRSSFeed.Enabled = True Then
                        strLine = "  <ExceptionFromRSSFeed Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' One element per feed name. These elements are not numbered, so every
                        ' entry uses the same tag ExceptionFromRSSFeedData.
                        For Each feedName As String In thisFromRSSFeed.FromRssFeed
                            strLine = "    <ExceptionFromRSSFeedData>" & XMLEncode(feedName) & "</ExceptionFromRSSFeedData>"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionFromRSSFeed>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisFromRSSFeed = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionHasAttachment Then
                    Dim thisHasAttachment As Outlook.RuleCondition
                    thisHasAttachment = olExceptions.HasAttachment
                    If thisHasAttachment.Enabled = True Then
                        strLine = "  <ExceptionHasAttachment Enabled=""True""></ExceptionHasAttachment>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisHasAttachment = Nothing    ' Optional
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionImportance Then
                    Dim thisImportance As Outlook.ImportanceRuleCondition
                    thisImportance = olExceptions.Importance
                    If thisImportance.Enabled = True Then
                        strLine = "  <ExceptionImportance Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' ToString on the importance enumeration writes the member name, such as
                        ' olImportanceHigh, rather than its numeric value.
                        strLine = "    <ExceptionImportanceData>" & thisImportance.Importance.ToString & "</ExceptionImportanceData>"
                        strException = strException & vbCrLf & strLine
                        strLine = "  </ExceptionImportance>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisImportance = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionLocalMachineOnly Then
                    strLine = "  <ExceptionLocalMachineOnly Enabled=""True"">"
                    strException = strException & vbCrLf & strLine
                    ' Records the name of the computer running this export, not a value read from
                    ' the rule.
                    strLine = "    <ExceptionLocalMachineOnlyData>" & XMLEncode(My.Computer.Name) & "</ExceptionLocalMachineOnlyData>"
                    strException = strException & vbCrLf & strLine
                    strLine = "  </ExceptionLocalMachineOnly>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    Dim thisMeetingInvite As Outlook.RuleCondition
                    thisMeetingInvite = olExceptions.MeetingInviteOrUpdate
                    If thisMeetingInvite.Enabled = True Then
                        strLine = "  <ExceptionMeetingInviteOrUpdate Enabled=""True""></ExceptionMeetingInviteOrUpdate>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisMeetingInvite = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionMessageHeader Then
                    Dim thisHeader As Outlook.TextRuleCondition
                    thisHeader = olExceptions.MessageHeader
                    If thisHeader.Enabled = True Then
                        strTextArray = thisHeader.Text
                        strLine = "  <ExceptionMessageHeader Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            strLine = "    <ExceptionMessageHeaderData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionMessageHeaderData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionMessageHeader>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisHeader = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionNotTo Then
                    Dim thisNotTo As Outlook.RuleCondition
                    thisNotTo = olExceptions.NotTo
                    If thisNotTo.Enabled = True Then
                        strLine = "  <ExceptionNotTo Enabled=""True""></ExceptionNotTo>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisNotTo = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOnlyToMe Then
                    Dim thisOnlyToMe As Outlook.RuleCondition
                    thisOnlyToMe = olExceptions.OnlyToMe
                    If thisOnlyToMe.Enabled = True Then
                        strLine = "  <ExceptionOnlyToMe Enabled=""True""></ExceptionOnlyToMe>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisOnlyToMe = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOOF Then
                    ' For this and the next two kinds no typed property is read; the empty element
                    ' is written on the generic condition's Enabled flag alone.
                    strLine = "  <ExceptionOutOfOffice Enabled=""True""></ExceptionOutOfOffice>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOtherMachine Then
                    strLine = "  <ExceptionOtherMachine Enabled=""True""></ExceptionOtherMachine>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionProperty Then
                    strLine = "  <ExceptionProperty Enabled=""True""></ExceptionProperty>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionRecipientAddress Then
                    Dim thisRecipientAddress As Outlook.AddressRuleCondition
                    thisRecipientAddress = olExceptions.RecipientAddress
                    If thisRecipientAddress.Enabled = True Then
                        ' Address returns a string array, written with the same zero-based
                        ' numbered elements and CDATA wrapping as the text exceptions.
                        strTextArray = thisRecipientAddress.Address
                        strLine = "  <ExceptionRecipientAddress Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            strLine = "    <ExceptionRecipientAddressData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionRecipientAddressData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionRecipientAddress>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisRecipientAddress = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSenderAddress Then
                    Dim thisSenderAddress As Outlook.AddressRuleCondition
                    thisSenderAddress = olExceptions.SenderAddress
                    If thisSenderAddress.Enabled = True Then
                        strTextArray = thisSenderAddress.Address
                        strLine = "  <ExceptionSenderAddress Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            strLine = "    <ExceptionSenderAddressData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionSenderAddressData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionSenderAddress>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisSenderAddress = Nothing
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSenderInAddressBook Then
                    Dim thisAddressList As Outlook.SenderInAddressListRuleCondition
                    thisAddressList = olExceptions.SenderInAddressList
                    If thisAddressList.Enabled = True Then
                        strLine = "  <ExceptionSenderInAddressBook Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        ' AddressList holds a single address list, not an array.
                        Dim senderAddressList As Outlook.AddressList = thisAddressList.AddressList
                        ' The single address list is written as one element numbered 0, keeping
                        ' the indexed naming of the other list elements, with the list's Name as
                        ' its content.
                        strLine = "    <ExceptionSenderInAddressBookData0><![CDATA[" & XMLEncode(senderAddressList.Name) & "]]></ExceptionSenderInAddressBookData0>"
                        strException = strException & vbCrLf & strLine
                        strLine = "  </ExceptionSenderInAddressBook>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisAddressList = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSensitivity Then
                    ' Not Implemented
                    strLine = "  <ExceptionSensitivity Enabled=""True""></ExceptionSensitivity>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSentTo Then
                    Dim thisSentTo As Outlook.ToOrFromRuleCondition
                    thisSentTo = olExceptions.SentTo
                    If thisSentTo.Enabled = True Then
                        strLine = "  <ExceptionSentTo Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        thisRecipients = thisSentTo.Recipients
                        ' Same recipient loop as the From branch, with elements named
                        ' ExceptionSentToData1, ExceptionSentToData2 and so on.
                        For jPtr = 1 To thisRecipients.Count
                            thisRecipient = thisRecipients.Item(jPtr)
                            GetRecipientInformation(thisRecipient, smtpAddress, recipientName, recipientType, addressEntryId)
                            strLine = "    <ExceptionSentToData" & jPtr & " smtpAddress=""" & XMLEncode(smtpAddress) & """ recipType=""" & recipientType & """ addrEntryId=""" & addressEntryId & """>" & XMLEncode(recipientName) & "</ExceptionSentToData" & jPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionSentTo>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisSentTo = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionSizeRange Then
                    ' Not Implemented
                    strLine = "  <ExceptionSizeRange Enabled=""True""></ExceptionSizeRange>"
                    strException = strException & vbCrLf & strLine
                ElseIf thisCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSubject Then
                    Dim thisSubject As Outlook.TextRuleCondition
                    thisSubject = olExceptions.Subject
                    If thisSubject.Enabled = True Then
                        strTextArray = thisSubject.Text
                        strLine = "  <ExceptionSubject Enabled=""True"">"
                        strException = strException & vbCrLf & strLine
                        For iArrayPtr = 0 To strTextArray.Length - 1
                            strLine = "    <ExceptionSubjectData" & iArrayPtr & "><![CDATA[" & XMLEncode(strTextArray(iArrayPtr)) & "]]></ExceptionSubjectData" & iArrayPtr & ">"
                            strException = strException & vbCrLf & strLine
                        Next
                        strLine = "  </ExceptionSubject>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisSubject = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionTo Then
                    Dim thisTo As Outlook.RuleCondition
                    ' The olConditionTo kind is read through the ToMe property and saved under the
                    ' ExceptionToMe element name.
                    thisTo = olExceptions.ToMe
                    If thisTo.Enabled = True Then
                        strLine = "  <ExceptionToMe Enabled=""True""></ExceptionToMe>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisTo = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionToOrCc Then
                    Dim thisToOrCC As Outlook.RuleCondition
                    thisToOrCC = olExceptions.ToOrCc
                    If thisToOrCC.Enabled = True Then
                        strLine = "  <ExceptionToOrCC Enabled=""True""></ExceptionToOrCC>"
                        strException = strException & vbCrLf & strLine
                    End If
                    thisToOrCC = Nothing
                ElseIf thisCondition.ConditionType = Microsoft.Office.Interop.Outlook.OlRuleConditionType.olConditionUnknown Then
                    ' Nothing to do
                End If
            End If
        Next
        ' Closes the wrapper with a trailing line break. Each element line was prefixed by a line
        ' break, so the fragment has one element per line.
        strException = strException & vbCrLf & "</Exceptions>" & vbCrLf
        ExceptionsAsXML = strException

        GoTo Cleanup
ErrorHandler:
        ' After the message box control falls through to Cleanup, and the function returns the
        ' empty string set at its start.
        strMsg = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(strMsg, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ExceptionsAsXML")
Cleanup:
        Exit Function


    End Function


    '-------------------------------------------------------------------------
    '  RestoreFromXML
    ' 
    '-------------------------------------------------------------------------

    Function RestoreFromXML(ByVal ruleAsXML As String) As Boolean
        ' Any error from parsing, node access or setting a rule property jumps to ErrorHandler
        ' below.
        On Error GoTo ErrorHandler
        ' The result starts as success; each later step can only turn it to False, never back to
        ' True.
        RestoreFromXML = True
        Dim rtnFromMethod As Boolean
        Dim conditionsRestored As Boolean
        Dim actionsRestored As Boolean
        Dim exceptionsRestored As Boolean
        Dim xmlHeader As String

        xmlHeader = "<?xml version=""1.0""?>" & vbCrLf
        xmlHeader = xmlHeader & ruleAsXML
        Dim xmlDoc As New XmlDocument()

        Dim nodeSet As XmlNodeList
        Dim node As XmlNode
        Dim outerNode As XmlNode

        ' LoadXml parses the string passed in; malformed XML raises an error that goes to
        ' ErrorHandler before any rule property is changed.
        xmlDoc.LoadXml(ruleAsXML)

        ' Returns every element named Rule in document order; only the first is used.
        nodeSet = xmlDoc.GetElementsByTagName("Rule")

        ' If the document has no Rule element, Item(0) returns Nothing and the following
        ' ChildNodes access fails, which ends the restore through ErrorHandler.
        outerNode = nodeSet.Item(0)

        ' Children are read by position, not by name: 0 is enabled state, 1 execution order, 2
        ' name, 3 and 4 are only logged, 5 conditions, 6 actions, 7 exceptions. XmlDocument drops
        ' insignificant whitespace by default, but an XML comment or an extra element among them
        ' shifts every index after it.
        node = outerNode.ChildNodes(0)
        ' v1.2.9
        SharedGlobals.WriteToLog("ReadFromXML", node.Name & ": " & node.InnerText)
        ' The text, such as True or False, is converted to Boolean implicitly; text that does not
        ' convert raises an error and the remaining steps are skipped.
        m_olRule.Enabled = node.InnerText
        node = Nothing

        node = outerNode.ChildNodes(1)
        ' v1.2.9
        SharedGlobals.WriteToLog("ReadFromXML", node.Name & ": " & node.InnerText)
        ' Converted implicitly to an integer; non-numeric text ends the restore through
        ' ErrorHandler, after Enabled has already been set.
        m_olRule.ExecutionOrder = node.InnerText
        node = Nothing

        node = outerNode.ChildNodes(2)
        ' v1.2.9
        SharedGlobals.WriteToLog("ReadFromXML", node.Name & ": " & node.InnerText)
        ' The name is passed through XMLDecode before assignment, while enabled state and
        ' execution order are used as read.
        m_olRule.Name = XMLDecode(node.InnerText)
        node = Nothing

        ' These two children are written to the log only; nothing from them is applied to the
        ' rule.
        node = outerNode.ChildNodes(3)
        SharedGlobals.WriteToLog("ReadFromXML", node.Name & ": " & node.InnerText)
        node = Nothing

        node = outerNode.ChildNodes(4)
        SharedGlobals.WriteToLog("ReadFromXML", node.Name & ": " & node.InnerText)
        node = Nothing

        ' v1.2.0 conditions
        Dim conditionsNode As XmlNode = outerNode.ChildNodes(5)
        Dim actionsNode, exceptionsNode As XmlNode
        ' Conditions are restored before actions and exceptions. A failure in one section marks
        ' the overall result False but does not stop the later sections, so a False result can
        ' leave some parts already applied to m_olRule.
        rtnFromMethod = RestoreConditionsFromNode(m_olRule, conditionsNode, conditionsRestored)
        ' Both the method's return value and the flag given to it are checked; either one being
        ' False counts as a failure.
        If rtnFromMethod = False Or conditionsRestored = False Then
            RestoreFromXML = False
        End If
        conditionsNode = Nothing

        actionsNode = outerNode.ChildNodes(6)
        ' Same pattern for the actions node at position 6: a failure is recorded and the
        ' exceptions step still runs.
        rtnFromMethod = RestoreActionsFromNode(m_olRule, actionsNode, actionsRestored)
        If rtnFromMethod = False Or actionsRestored = False Then
            RestoreFromXML = False
        End If
        actionsNode = Nothing

        ' v1.2.0 exceptions 
        exceptionsNode = outerNode.ChildNodes(7)
        ' The exceptions node at position 7 is handled last, with the same success check as the
        ' other two sections.
        rtnFromMethod = RestoreExceptionsFromNode(m_olRule, exceptionsNode, exceptionsRestored)
        If rtnFromMethod = False Or exceptionsRestored = False Then
            RestoreFromXML = False
        End If
        exceptionsNode = Nothing

        GoTo Cleanup
ErrorHandler:
        ' Any error in parsing or in setting rule properties ends the restore here after the
        ' message is shown, and the restore reports failure.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.RestoreFromXML")
        RestoreFromXML = False
Cleanup:
        Exit Function
    End Function

    '=========================================================================
    '=  end of CPowerRule methods
    '=========================================================================


End Class
