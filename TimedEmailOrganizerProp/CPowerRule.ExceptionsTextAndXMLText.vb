' Builds a readable sentence from an Outlook rule's exceptions, resolves recipients to SMTP
' addresses, and serializes the rule as an XML fragment. ExceptionsAsText walks the wrapped rule's
' exception conditions and turns each enabled one into a phrase. It uses FetchTextFromList and
' FetchAddressListNamesFromList to quote values, and GetRecipientSMTPAddress to add sender and
' recipient addresses to m_contactsList along the way. XMLText writes the rule's scalar properties
' and then appends the conditions, actions and exceptions XML. Option Compare Text makes every "="
' string test here case-insensitive, including the "EX" type checks and the empty-string tests.
Option Compare Text

Imports Microsoft.Office
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Collections.Specialized
Imports ElnetoShared
Imports TEOShared

Partial Public Class CPowerRule
    Implements Rule

    ''' <summary>
    ''' Convert the rule into human-readable exceptions format
    ''' </summary>
    Public Function ExceptionsAsText() As String
        ' Any runtime error in the loop, such as a failing COM call on a condition or recipient,
        ' jumps to ErrHandler, which shows a message box and then leaves the function.
        On Error GoTo ErrHandler

        ' The function's own name is set to "" because the error path reaches End Function without
        ' passing the Return. The caller then gets an empty string instead of partial text.
        ExceptionsAsText = ""
        Dim theExceptionsStr As String = ""
        Dim theAndWord As String
        Const ruleAndWord As String = " and "
        Dim theCount As String
        Dim theList As String
        Dim theConditions As RuleConditions
        Dim theCond As RuleCondition
        Dim i As Integer
        Dim x As Integer
        Dim theRecips As Recipients
        Dim theRecip As Recipient
        Dim theSmtpAddress As String
        Dim actualValue As String
        Dim anAccount As AccountRuleCondition
        Dim aCategory As RuleCondition
        Dim aBody As TextRuleCondition
        Dim aBodyOrSubject As TextRuleCondition
        Dim theCategory As CategoryRuleCondition
        Dim theCc As RuleCondition
        Dim aFormName As FormNameRuleCondition
        Dim theFrom As ToOrFromRuleCondition
        Dim theFromFeeds As RuleCondition
        Dim theFromRssFeed As FromRssFeedRuleCondition
        Dim aHasAttachment As RuleCondition
        Dim theImportanceLevel As ImportanceRuleCondition
        Dim theMeetingInviteOrUpdate As RuleCondition
        Dim theMessageHeader As TextRuleCondition
        Dim theNotTo As RuleCondition
        Dim theOnlyToMe As RuleCondition
        Dim aRecipientAddress As AddressRuleCondition
        Dim aSenderAddress As AddressRuleCondition
        Dim theSenderInAddressBook As SenderInAddressListRuleCondition
        Dim theSentTo As ToOrFromRuleCondition
        Dim theSubject As TextRuleCondition
        Dim theToMe As RuleCondition
        Dim theToOrCc As RuleCondition

        ' Only the Exceptions collection of the wrapped Outlook rule is read here; nothing in it
        ' is changed.
        theConditions = m_olRule.Exceptions
        theCount = theConditions.Count

        ' theAndWord stays "" until a first phrase has been appended and becomes " and " for every
        ' later phrase, so the text never starts with a connector.
        theAndWord = ""
        ' Outlook collections are 1-based, so the loop runs from 1 to Count. An empty collection
        ' skips the loop, and the method returns "".
        For i = 1 To theCount
            theCond = theConditions(i)
            ' Disabled exceptions are skipped. For most types the typed condition object's own
            ' Enabled flag is checked again before text is added. The date range, flag, local
            ' machine, OOF, other machine, property, sensitivity, size and unknown types add a
            ' fixed phrase that carries no detail from the condition.
            If theCond.Enabled Then
                ' Example: an enabled subject exception {"a","b"} followed by an enabled
                ' attachment exception gives "subject contains 'a' or 'b' and message has an
                ' attachment".
                If theExceptionsStr <> "" Then
                    theAndWord = ruleAndWord
                End If

                ' Each branch compares ConditionType with one OlRuleConditionType value and reads
                ' the matching typed property of the Exceptions collection, for example Account or
                ' Body, instead of casting theCond. A type that matches no branch adds nothing.
                If theCond.ConditionType = OlRuleConditionType.olConditionAccount Then
                    anAccount = theConditions.Account
                    If anAccount.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "account name is " & anAccount.Account.DisplayName
                    End If
                    ' Each branch sets its typed condition variable to Nothing after use, so the
                    ' variable no longer refers to the COM object in the next iteration.
                    anAccount = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionAnyCategory Then
                    aCategory = theConditions.AnyCategory
                    If aCategory.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "has a category"
                    End If
                    theCategory = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionBody Then
                    aBody = theConditions.Body
                    If aBody.Enabled Then
                        ' Text is the array of words the exception matches. FetchTextFromList
                        ' quotes each word and joins them with " or ", so {"sale","offer"} gives
                        ' "body contains 'sale' or 'offer'".
                        Dim actualStringArray() As String = aBody.Text
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "body contains " & actualValue
                    End If
                    aBody = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionBodyOrSubject Then
                    aBodyOrSubject = theConditions.BodyOrSubject
                    If aBodyOrSubject.Enabled Then
                        Dim actualStringArray() As String = aBodyOrSubject.Text
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "body or subject contains " & actualValue
                    End If
                    aBodyOrSubject = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionCategory Then
                    theCategory = theConditions.Category
                    If theCategory.Enabled Then
                        ' Categories is a string array handled the same way as the text
                        ' conditions, giving for example "has these categories: 'Red' or 'Blue'".
                        Dim actualStringArray() As String = theCategory.Categories
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "has these categories: " & actualValue
                    End If
                    theCategory = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionCc Then
                    theCc = theConditions.CC
                    If theCc.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "has my name in the CC field"
                    End If
                    theCc = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionDateRange Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "message was received in a specified time period"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionFlaggedForAction Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "message is flagged for the specified action"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionFormName Then
                    aFormName = theConditions.FormName
                    If aFormName.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message uses the form " & aFormName.FormName
                    End If
                    aFormName = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionFrom Then
                    ' For the From exception, each recipient's name is joined with " or " for
                    ' display. As a side effect, the address returned by GetRecipientSMTPAddress
                    ' for each recipient is added to m_contactsList.
                    theFrom = theConditions.From
                    If theFrom.Enabled Then
                        theList = ""
                        theRecips = theFrom.Recipients
                        ' With no recipients the loop does not run, and the phrase becomes "sender
                        ' is " followed by nothing.
                        For x = 1 To theRecips.Count
                            If x > 1 Then
                                theList &= " or "
                            End If
                            theRecip = theRecips(x)
                            theList &= theRecip.Name
                            theSmtpAddress = GetRecipientSMTPAddress(theRecip)
                            m_contactsList.Add(theSmtpAddress)
                        Next x
                        theExceptionsStr = theExceptionsStr & theAndWord & "sender is " & theList
                    End If
                    theFrom = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionFromAnyRssFeed Then
                    theFromFeeds = theConditions.FromAnyRSSFeed
                    If theFromFeeds.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message is from any RSS feed"
                    End If
                    theFromFeeds = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionFromRssFeed Then
                    theFromRssFeed = theConditions.FromRssFeed
                    If theFromRssFeed.Enabled Then
                        ' FromRssFeed is passed straight to FetchTextFromList, so the feed names
                        ' come out quoted and joined with " or ".
                        theExceptionsStr = theExceptionsStr & theAndWord & "message is from these RSS feeds: " & FetchTextFromList(theFromRssFeed.FromRssFeed)
                    End If
                    theFromRssFeed = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionHasAttachment Then
                    aHasAttachment = theConditions.HasAttachment
                    If aHasAttachment.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message has an attachment"
                    End If
                    aHasAttachment = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionImportance Then
                    theImportanceLevel = theConditions.Importance
                    If theImportanceLevel.Enabled Then
                        ' Importance.ToString yields the OlImportance member name, so the phrase
                        ' holds that name rather than a number.
                        theExceptionsStr = theExceptionsStr & theAndWord & "message has " & theImportanceLevel.Importance.ToString & " level of importance"
                    End If
                    theImportanceLevel = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionLocalMachineOnly Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "rule can only run on this machine"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    theMeetingInviteOrUpdate = theConditions.MeetingInviteOrUpdate
                    If theMeetingInviteOrUpdate.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message is a meeting item or update"
                    End If
                    theMeetingInviteOrUpdate = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionMessageHeader Then
                    theMessageHeader = theConditions.MessageHeader
                    If theMessageHeader.Enabled Then
                        Dim actualStringArray() As String = theMessageHeader.Text
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "message header contains " & actualValue
                    End If
                    theMessageHeader = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionNotTo Then
                    theNotTo = theConditions.NotTo
                    If theNotTo.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message does not have my name in the To field"
                    End If
                    theNotTo = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionOnlyToMe Then
                    theOnlyToMe = theConditions.OnlyToMe
                    If theOnlyToMe.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message is only to me"
                    End If
                    theOnlyToMe = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionOOF Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "message is an out of office message"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionOtherMachine Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "this rule can only run on a specific machine that is not this one"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionProperty Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "document property is exactly, contains, or does not contain specified properties"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionRecipientAddress Then
                    aRecipientAddress = theConditions.RecipientAddress
                    If aRecipientAddress.Enabled Then
                        Dim actualStringArray() As String = aRecipientAddress.Address
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "recipient address contains " & actualValue
                    End If
                    aRecipientAddress = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSenderAddress Then
                    aSenderAddress = theConditions.SenderAddress
                    If aSenderAddress.Enabled Then
                        Dim actualStringArray() As String = aSenderAddress.Address
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "sender address contains " & actualValue
                    End If
                    aSenderAddress = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSenderInAddressBook Then
                    theSenderInAddressBook = theConditions.SenderInAddressList
                    If theSenderInAddressBook.Enabled Then
                        ' AddressList is held as Object and handed to
                        ' FetchAddressListNamesFromList, which reads its Name. Only that one
                        ' quoted name appears in the text.
                        Dim theAddressList As Object = theSenderInAddressBook.AddressList
                        actualValue = FetchAddressListNamesFromList(theAddressList)
                        theExceptionsStr = theExceptionsStr & theAndWord & "sender is in the address list specified by " & actualValue
                    End If
                    theSenderInAddressBook = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSensitivity Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "message is marked with the specified level of sensitivity"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSentTo Then
                    ' This follows the same pattern as the From branch: names are joined with " or
                    ' " for display, and each resolved address is added to m_contactsList.
                    theSentTo = theConditions.SentTo
                    If theSentTo.Enabled Then
                        theList = ""
                        theRecips = theSentTo.Recipients
                        For x = 1 To theRecips.Count
                            If x > 1 Then
                                theList &= " or "
                            End If
                            theRecip = theRecips(x)
                            theList &= theRecip.Name
                            theSmtpAddress = GetRecipientSMTPAddress(theRecip)
                            m_contactsList.Add(theSmtpAddress)
                        Next x
                        theExceptionsStr = theExceptionsStr & theAndWord & "sent to recipients (To or CC): " & theList
                    End If
                    theSentTo = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSizeRange Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "message has a certain size"

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionSubject Then
                    theSubject = theConditions.Subject
                    If theSubject.Enabled Then
                        Dim actualStringArray() As String = theSubject.Text
                        actualValue = FetchTextFromList(actualStringArray)
                        theExceptionsStr = theExceptionsStr & theAndWord & "subject contains " & actualValue
                    End If
                    theSubject = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionTo Then
                    theToMe = theConditions.ToMe
                    If theToMe.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message is sent to me"
                    End If
                    theToMe = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionToOrCc Then
                    theToOrCc = theConditions.ToOrCc
                    If theToOrCc.Enabled Then
                        theExceptionsStr = theExceptionsStr & theAndWord & "message has my name in the To or CC field"
                    End If
                    theToOrCc = Nothing

                ElseIf theCond.ConditionType = OlRuleConditionType.olConditionUnknown Then
                    theExceptionsStr = theExceptionsStr & theAndWord & "unrecognized rule"
                End If
            End If
        Next i

        ' The prefix is added only when at least one phrase was produced, so a rule with no
        ' enabled exceptions returns "" and callers can test for empty. Example result: "except
        ' when subject contains 'a' and message has an attachment".
        If theExceptionsStr <> "" Then
            theExceptionsStr = "except when " & theExceptionsStr
        End If

        Return theExceptionsStr

ErrHandler:
        ' After the message box, control reaches End Function and returns the "" set at the start.
        ' The error is not rethrown.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ExceptionsAsText")
    End Function

    ''' <summary>
    ''' Wraps each entry in single quotes and separates entries with " or ", or with " and " when
    ''' fromActions is True. For example {"x","y","z"} gives "'x' or 'y' or 'z'", and an empty array
    ''' gives "". Quotes inside an entry are left as they are. There is no error handler here, so an
    ''' exception, for example from a Nothing array, goes to the caller's handler.
    ''' </summary>
    Private Function FetchTextFromList(theTextList() As String, Optional fromActions As Boolean = False) As String
        Dim retVal As String = ""
        Dim theList As String = ""
        Dim i As Integer

        For i = 0 To theTextList.Length - 1
            ' The separator goes before every entry except the first, so the result never ends
            ' with a separator.
            If i > 0 Then
                If fromActions Then
                    theList &= " and "
                Else
                    theList &= " or "
                End If
            End If

            theList &= "'" & theTextList(i) & "'"
        Next i

        retVal = theList
        Return retVal
    End Function

    Private Function FetchAddressListNamesFromList(theAddressList As AddressList) As String
        Dim retVal As String
        Dim theList As String = String.Empty

        retVal = ""
        ' Returns the single list's Name in single quotes, for example 'Global Address List'.
        theList &= "'" & theAddressList.Name & "'"

        retVal = theList
        Return retVal
    End Function

    ''' <summary>
    ''' Resolves a recipient to an address in this order: the entry's Address when it is an
    ''' SMTP-type Exchange entry, else a MAPI property read through the PropertyAccessor. For a
    ''' non-Exchange entry it uses the recipient's own Address, then the entry's Address. With no
    ''' entry it uses the recipient's Address, and as a last resort the display name.
    ''' </summary>
    Private Function GetRecipientSMTPAddress(ByRef recip As Recipient) As String
        ' Errors jump to ErrHandler, which reports them and clears them instead of passing them to
        ' ExceptionsAsText.
        On Error GoTo ErrHandler

        Dim addrEntry As AddressEntry
        Dim SMTPAddress As String = ""
        Dim pa As PropertyAccessor
        Dim strSchemaPath As String

        addrEntry = recip.AddressEntry
        If addrEntry IsNot Nothing Then
            If addrEntry.Type = "EX" Then
                ' An Exchange entry whose user type is an SMTP address entry already holds the
                ' SMTP address in Address.
                If addrEntry.AddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry Then
                    SMTPAddress = addrEntry.Address
                Else
                    ' Otherwise the address is read as a MAPI property through the recipient's
                    ' PropertyAccessor using this schema path. If GetProperty cannot read it, the
                    ' error goes to ErrHandler.
                    strSchemaPath = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
                    pa = recip.PropertyAccessor
                    SMTPAddress = pa.GetProperty(strSchemaPath)
                End If
            Else
                ' For a non-Exchange entry, the recipient's own Address is tried first. The
                ' address entry is consulted only when that is empty.
                SMTPAddress = recip.Address
                If SMTPAddress = "" Then
                    '6/11/2014 Changed to occur based on whether it is an exchange contact, not based on whether we got the email address
                    If addrEntry.Type = "EX" Then
                        strSchemaPath = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
                        pa = recip.PropertyAccessor
                        SMTPAddress = pa.GetProperty(strSchemaPath)
                    Else
                        SMTPAddress = addrEntry.Address
                    End If
                End If
            End If
        Else
            ' Without an address entry, only the recipient's own Address is available.
            SMTPAddress = recip.Address
        End If
        addrEntry = Nothing

        ' As a last resort the display name is returned, so the normal path yields a non-empty
        ' string whenever the recipient has a name.
        If SMTPAddress = "" Then
            SMTPAddress = recip.Name
        End If

        Return SMTPAddress

ErrHandler:
        ' The function name is never assigned on this path, so after the messages the caller
        ' receives Nothing.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientSMTPAddress")
        ' addrEntry is Nothing if the failure happened before or while reading recip.AddressEntry.
        ' The extra details are shown only when an entry was obtained.
        If addrEntry IsNot Nothing Then
            YSUtil_MsgBox("More information: AddressEntryType: " & addrEntry.AddressEntryUserType.ToString & "; Address: " & addrEntry.Address, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientInformation")
        End If
        ' Err.Clear resets the error state so that code running after this function does not see
        ' this error.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Get the sender or recipient email address and name and type
    ''' </summary>
    ''' <param name="recip"></param>
    ''' <param name="SMTPAddress"></param>
    ''' <param name="fullName"></param>
    ''' <param name="recipType"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetRecipientInformation(ByRef recip As Recipient, ByRef SMTPAddress As String, ByRef fullName As String, ByRef recipType As String, ByRef addrEntryId As String)
        ' On failure, outputs already assigned keep their values. For example, if the failure
        ' comes after SMTPAddress and fullName were set, SMTPAddress stays "" and fullName holds
        ' recip.Name.
        On Error GoTo ErrHandler

        Dim theEntry As AddressEntry
        Dim exchUser As ExchangeUser
        Dim pa As PropertyAccessor
        Dim strSchemaPath As String

        ' SMTPAddress and addrEntryId are reset first so that values the caller passed in do not
        ' survive. recipType is assigned later in both the entry and no-entry branches.
        SMTPAddress = ""
        fullName = recip.Name
        addrEntryId = ""

        'get sender's address entry
        theEntry = recip.AddressEntry
        'set sender name
        If theEntry IsNot Nothing Then
            ' recipType receives the entry's Type string, for example "EX", and addrEntryId
            ' receives the entry's ID.
            recipType = theEntry.Type
            addrEntryId = theEntry.ID
            ' For Exchange entries the order is: the Address of an SMTP-type entry, else the
            ' ExchangeUser's PrimarySmtpAddress, else the MAPI property through the
            ' PropertyAccessor. GetExchangeUser can return Nothing, hence the check before using
            ' it.
            If theEntry.Type = "EX" Then
                If theEntry.AddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry Then
                    SMTPAddress = theEntry.Address
                Else
                    '02/03/2018 This line of code is suspected to cause more errors that were resolved with the Outlook 2016 update. Going to see if it crashes more often with outlook 2013 or 2016 now.
                    '           Requires any update to Outlook 2013.
                    exchUser = theEntry.GetExchangeUser
                    If exchUser IsNot Nothing Then
                        SMTPAddress = exchUser.PrimarySmtpAddress
                    Else
                        strSchemaPath = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
                        pa = recip.PropertyAccessor
                        SMTPAddress = pa.GetProperty(strSchemaPath)
                    End If
                End If
            Else 'not Exchange user
                ' For a non-Exchange entry, the recipient's own Address is tried first, and the
                ' address entry is used only when that is empty.
                SMTPAddress = recip.Address '12/21/2021 replaced SenderName with Address - maybe this is what has greyed out the stuff in the to/from field?
                If SMTPAddress = "" Then
                    If theEntry.Type = "EX" Then
                        '02/03/2018 This line of code is suspected to cause more errors that were resolved with the Outlook 2016 update. Going to see if it crashes more often with outlook 2013 or 2016 now.
                        '           Requires any update to Outlook 2013.
                        exchUser = theEntry.GetExchangeUser
                        If exchUser IsNot Nothing Then
                            SMTPAddress = exchUser.PrimarySmtpAddress
                        Else
                            strSchemaPath = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
                            pa = recip.PropertyAccessor
                            SMTPAddress = pa.GetProperty(strSchemaPath)
                        End If
                    Else
                        SMTPAddress = theEntry.Address
                    End If
                End If
            End If
        Else 'couldn't get address entry - maybe it is an SMTP address?
            ' With no address entry, the type is reported as "smtp" without checking the address
            ' format.
            recipType = "smtp" 'default - might be good to validate that it is an SMTP address
            SMTPAddress = recip.Address '12/21/2021 replaced SenderName with Address - maybe this is what has greyed out the stuff in the to/from field?
        End If
        theEntry = Nothing
        ' The final fallback to the display name means SMTPAddress can hold a name rather than an
        ' address.
        If SMTPAddress = "" Then  'could be because noEmailOK, or because group/distribution list
            SMTPAddress = recip.Name '5/16/2014 This could happen if it's a distribution list. But now we'll just add them if it's a distribution list.
        End If
        ' Exit Sub keeps the normal path from falling into ErrHandler.
        Exit Sub

ErrHandler:
        ' The error is reported and then cleared, not rethrown, so the caller continues with
        ' whatever outputs were set before the failure.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientInformation")
        If theEntry IsNot Nothing Then
            YSUtil_MsgBox("More information: AddressEntryType: " & theEntry.AddressEntryUserType.ToString & "; Address: " & theEntry.Address, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.GetRecipientInformation")
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Convert this object into XML Text
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function XMLText() As String
        Dim theXmlStr As String
        Dim theXmlActionsStr As String
        Dim theXmlExceptionsStr As String
        Dim theXmlConditionsStr As String

        ' Each element sits on its own line, indented two spaces, with CRLF endings. Only Name
        ' goes through XMLEncode. The other values are Boolean, number or enum text written with
        ' ToString, so Enabled appears as "True" or "False".
        theXmlStr = "<Rule>" & vbCrLf
        theXmlStr &= "  <Enabled>" & Enabled.ToString & "</Enabled>" & vbCrLf
        theXmlStr &= "  <ExecutionOrder>" & ExecutionOrder.ToString & "</ExecutionOrder>" & vbCrLf
        theXmlStr &= "  <Name>" & XMLEncode(Name) & "</Name>" & vbCrLf
        theXmlStr &= "  <IsLocalRule>" & IsLocalRule.ToString & "</IsLocalRule>" & vbCrLf
        theXmlStr &= "  <RuleType>" & RuleType.ToString & "</RuleType>" & vbCrLf

        'dump Conditions if found
        theXmlConditionsStr = ConditionsAsXML()
        theXmlStr &= theXmlConditionsStr

        'dump Actions if found
        theXmlActionsStr = ActionsAsXML()
        theXmlStr &= theXmlActionsStr

        theXmlExceptionsStr = ExceptionsAsXML()
        theXmlStr &= theXmlExceptionsStr

        theXmlStr &= "</Rule>" & vbCrLf

        ' The result is assigned before logging. The whole XML, including the rule name, is
        ' written to the log on every call.
        XMLText = theXmlStr
        SharedGlobals.WriteToLog("XMLText", "Backup XML Text:" & theXmlStr)
    End Function

    Private Function XMLEncode(ByVal expression As String) As String
        Dim thestr As String = expression
        ' The ampersand must be replaced first. If it came after the other two, the "&" in "&lt;"
        ' would become "&amp;lt;". For example "a<b&c" becomes "a&lt;b&amp;c".
        thestr = Replace(thestr, "&", "&amp;", 1, -1, CompareMethod.Text)
        ' Only "&", "<" and ">" are replaced. Quotes and apostrophes are left as they are, and the
        ' result is placed only inside element content.
        thestr = Replace(thestr, "<", "&lt;", 1, -1, CompareMethod.Text)
        thestr = Replace(thestr, ">", "&gt;", 1, -1, CompareMethod.Text)

        XMLEncode = thestr
    End Function

    ''' <summary>
    ''' Reverses XMLEncode with "&amp;amp;" decoded last, so "&amp;amp;lt;" becomes the literal text
    ''' "&amp;lt;". Decoding "&amp;amp;" first would turn it into "&lt;".
    ''' </summary>
    Private Function XMLDecode(ByVal expression As String) As String
        Dim thestr As String = expression
        ' CompareMethod.Text makes the match case-insensitive, so "&LT;" and "&Lt;" are decoded as
        ' well.
        thestr = Replace(thestr, "&lt;", "<", 1, -1, CompareMethod.Text)
        thestr = Replace(thestr, "&gt;", ">", 1, -1, CompareMethod.Text)
        thestr = Replace(thestr, "&amp;", "&", 1, -1, CompareMethod.Text)

        XMLDecode = thestr
    End Function

End Class 'CPowerRule
