Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports ElnetoShared
Imports System.Xml

Partial Public Class CPowerRule
	Implements Outlook.Rule

	'Build the conditions into XML and return it as a string.
	Public Function ConditionsAsXML() As String
		' Reads the conditions of m_olRule, not of this instance, and writes one element for each
		' enabled condition in collection order. Any runtime error in the loop jumps to ProcError,
		' such as an unset m_olRule, a failed COM call or a cast that does not fit. The method
		' then shows a message box and returns the empty string set below.
		On Error GoTo ProcError

        ' The result starts empty and is only replaced at the very end, so a jump to ProcError
        ' returns an empty string, never a half-built XML text.
        ConditionsAsXML = ""
        ' Every element is appended as its own line, preceded by a newline, so the output has one
        ' tag per line.
        Dim strTemp As String = "<Conditions>"
		' strLine holds just the one line being built. Every branch overwrites it before
		' appending, so text from one condition never carries into the next element.
		Dim strLine As String = ""
		' i indexes recipients and x indexes text arrays. Both are shared across all branches and
		' restarted by each For loop.
		Dim i, x As Integer
		' olRecips and olRecip are shared by the From and SentTo branches. Each of those branches
		' reassigns olRecips from its own condition before reading it, so a later branch never
		' walks the recipients of an earlier one.
		Dim olRecips As Outlook.Recipients
        ' Set by Item(i) inside each recipient loop, so at any moment it refers to the single
        ' recipient being written.
        Dim olRecip As Outlook.Recipient
        ' Both the lookups by index (Item(j)) and the typed properties such as Account, Body or
        ' SentTo are read from this one collection object. The type found at position j and the
        ' values written for it therefore come from the same rule.
        Dim colconditions As Outlook.RuleConditions = m_olRule.Conditions
        ' With a Count of 0 the For loop below does not run at all, and the method goes straight
        ' to closing the root element.
        Dim lngCount As Integer = colconditions.Count
        ' j is used only as the 1-based position passed to Item. Nothing reads it after the loop
        ' ends.
        Dim j As Integer
        ' RuleConditions is 1-based, so j runs from 1 to Count. The count is read once, before the
        ' loop starts.
        For j = 1 To lngCount
            ' These four strings are declared inside the loop, so they start empty again for each
            ' condition.
            Dim strSMTPAddress As String = ""
            ' Only the From and SentTo branches use these recipient strings. They are passed to
            ' GetRecipientInformation, and the line after each call writes them into the recipient
            ' element.
            Dim strName As String = ""
            Dim strRecipType As String = ""
            Dim strRecipAddrEntryId As String = ""
            Dim olCondition As Outlook.RuleCondition
            ' Only Enabled and ConditionType are read from this object. The branch chosen by
            ' ConditionType then fetches the values it needs from the collection's typed property.
            olCondition = colconditions.Item(j)
            ' Disabled conditions are skipped entirely, so every element written carries
            ' Enabled="True" and none ever says False.
            If olCondition.Enabled Then
                ' The ElseIf chain is tested in order and has no Else, so each condition lands in
                ' at most one branch and adds at most one top-level element. A condition type
                ' without a branch adds nothing, and neither does olConditionUnknown, whose branch
                ' is empty.
                If olCondition.ConditionType = OlRuleConditionType.olConditionAccount Then
                    ' Typed as AccountRuleCondition so that its Account property, and that
                    ' account's DisplayName, can be read below.
                    Dim olAccount As Outlook.AccountRuleCondition
                    ' Each type is read again through its typed property on the collection rather
                    ' than by casting olCondition. Nothing is written unless that typed object's
                    ' own Enabled flag is also set.
                    olAccount = colconditions.Account
                    If olAccount.Enabled Then
                        ' Chr(34) is the double quote, so this line reads <ConditionAccount
                        ' Enabled="True">. The two-space indent marks the first level under
                        ' <Conditions>.
                        strLine = "  <ConditionAccount Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        ' The opening tag is appended before its children and the closing tag
                        ' after them. The nesting in the text follows the order of the appends
                        ' alone, since nothing validates it.
                        strTemp &= ControlChars.NewLine & strLine
                        ' The display name is free text, so it goes through XMLEncode before being
                        ' placed between tags.
                        strLine = "    <ConditionAccountName>" & XMLEncode(olAccount.Account.DisplayName) & "</ConditionAccountName>"
                        ' Only the display name of the condition's account is kept. Nothing else
                        ' about the account is written.
                        strTemp &= ControlChars.NewLine & strLine
                        strLine = "  </ConditionAccount>"
                        ' Closing at the two-space level returns to the same depth as the opening
                        ' tag.
                        strTemp &= ControlChars.NewLine & strLine
                    End If

                    ' Clearing the typed variable drops this reference before the loop moves on to
                    ' the next condition.
                    olAccount = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionAnyCategory Then
                    ' The AnyCategory, CC, FromAnyRSSFeed, HasAttachment, MeetingInviteOrUpdate,
                    ' NotTo, OnlyToMe, ToMe and ToOrCc branches read a plain RuleCondition. That
                    ' type has no condition-specific value to copy, so each of these elements is
                    ' opened and closed on one line with no children.
                    Dim olCat As Outlook.RuleCondition
                    olCat = colconditions.AnyCategory
                    If olCat.Enabled Then
                        ' The line produced is <ConditionAnyCategory
                        ' Enabled="True"></ConditionAnyCategory>. It shows only that the condition
                        ' is set, not which categories it covers.
                        strLine = "  <ConditionAnyCategory Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionAnyCategory>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olCat = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionBody Then
                    Dim textarray() As String
                    Dim olBodyContains As Outlook.TextRuleCondition
                    ' Body is the TextRuleCondition for words in the message body. Its Text
                    ' property supplies the words written below.
                    olBodyContains = colconditions.Body
                    If olBodyContains.Enabled Then
                        ' Text comes back as an Object, and Option Strict requires the explicit
                        ' cast to a string array. A value that cannot be cast raises an error, and
                        ' the whole result becomes empty.
                        textarray = CType(olBodyContains.Text, String())
                        strLine = "  <ConditionBodyContains Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' An empty array gives Length - 1 = -1, so this loop does not run. The
                        ' element is then written with only its opening and closing lines.
                        For x = 0 To textarray.Length - 1
                            ' Data elements are numbered from 0 in the element name itself,
                            ' following the zero-based array. A condition with two words yields
                            ' ConditionBodyContainsData0 and ConditionBodyContainsData1.
                            strLine = "    <ConditionBodyContainsData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionBodyContainsData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        ' The closing tag is written even when no data lines were added, so the
                        ' element is always balanced.
                        strLine = "  </ConditionBodyContains>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olBodyContains = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionBodyOrSubject Then
                    Dim textarray() As String
                    Dim olBodyOrSubjectContains As Outlook.TextRuleCondition
                    ' This branch has the same layout as the body branch, with
                    ' BodyOrSubjectContains in every tag name. Words {"a", "b"} yield
                    ' ConditionBodyOrSubjectContainsData0 and ConditionBodyOrSubjectContainsData1.
                    olBodyOrSubjectContains = colconditions.BodyOrSubject
                    If olBodyOrSubjectContains.Enabled Then
                        ' The cast runs before the opening tag is appended. If it fails, the jump
                        ' to ProcError discards everything built so far, not just this condition.
                        textarray = CType(olBodyOrSubjectContains.Text, String())
                        strLine = "  <ConditionBodyOrSubjectContains Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        For x = 0 To textarray.Length - 1
                            strLine = "    <ConditionBodyOrSubjectContainsData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionBodyOrSubjectContainsData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionBodyOrSubjectContains>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olBodyOrSubjectContains = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionCategory Then
                    Dim textarray() As String
                    Dim olCategories As Outlook.CategoryRuleCondition
                    ' For olConditionCategory the typed property is Category, but the element
                    ' written is ConditionCategories, in the plural.
                    olCategories = colconditions.Category
                    If olCategories.Enabled Then
                        strLine = "  <ConditionCategories Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' Categories, not Text, holds the list here. Its Object value needs the
                        ' same String() cast, which runs after the opening tag has already been
                        ' appended.
                        textarray = CType(olCategories.Categories, String())
                        For x = 0 To textarray.Length - 1
                            ' Each category name becomes its own numbered element starting at 0.
                            ' Three categories give Data0 to Data2.
                            strLine = "    <ConditionCategoriesData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionCategoriesData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionCategories>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olCategories = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionCc Then
                    Dim olCC As Outlook.RuleCondition
                    ' CC comes back as a plain RuleCondition, so only its Enabled flag is read
                    ' before the marker element is written.
                    olCC = colconditions.CC
                    If olCC.Enabled Then
                        strLine = "  <ConditionCC Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionCC>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olCC = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionDateRange Then
                    ' Date range, flag, out-of-office, other-machine, property, sensitivity and
                    ' size-range conditions are written as empty marker elements. None of their
                    ' values are stored, and they get no second Enabled check.
                    strLine = "  <ConditionDateRange Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionDateRange>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFlaggedForAction Then
                    strLine = "  <ConditionFlaggedForAction Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionFlaggedForAction>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFormName Then
                    Dim olFormName As Outlook.FormNameRuleCondition
                    ' FormName is typed as FormNameRuleCondition. Its FormName property, not Text,
                    ' carries the list of form names.
                    olFormName = colconditions.FormName
                    If olFormName.Enabled Then
                        strLine = "  <ConditionFormName Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' The array is declared and cast in one step inside the Enabled block, so
                        ' it exists only while this branch runs.
                        Dim textarray() As String = CType(olFormName.FormName, String())
                        For x = 0 To textarray.Length - 1
                            ' Each form name is written in its own numbered element, starting at 0
                            ' to match the array index.
                            strLine = "    <ConditionFormNameData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionFormNameData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionFormName>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olFormName = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFrom Then
                    Dim olFrom As Outlook.ToOrFromRuleCondition
                    ' From is typed as ToOrFromRuleCondition. Unlike the text conditions, its
                    ' values are Recipient objects rather than plain strings.
                    olFrom = colconditions.From
                    If olFrom.Enabled Then
                        strLine = "  <ConditionFrom Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' olRecips is reassigned here for the From condition, so the loop reads
                        ' From's recipients even if a SentTo condition was handled earlier.
                        olRecips = olFrom.Recipients
                        ' Recipients is 1-based, so recipient elements are numbered from 1, unlike
                        ' the 0-based text data elements. Two senders give ConditionFromData1 and
                        ' ConditionFromData2.
                        For i = 1 To olRecips.Count
                            ' Item(i) takes the 1-based position, which matches the i written into
                            ' the element name on the line below.
                            olRecip = olRecips.Item(i)
                            ' The four strings are not cleared between recipients of the same
                            ' condition. Each recipient element is written with whatever values
                            ' they hold after this call returns.
                            GetRecipientInformation(olRecip, strSMTPAddress, strName, strRecipType, strRecipAddrEntryId)
                            ' For i = 1 the output is <ConditionFromData1 smtpAddress="…"
                            ' recipType="…" addrEntryId="…">name</ConditionFromData1>. The address
                            ' and the display name go through XMLEncode, while the type and the
                            ' entry ID are written as they are.
                            strLine = "    <ConditionFromData" & CStr(i) & " smtpAddress=" & Chr(34) & XMLEncode(strSMTPAddress) & Chr(34) & " recipType=" & Chr(34) & strRecipType & Chr(34) & " addrEntryId=" & Chr(34) & strRecipAddrEntryId & Chr(34) & ">" & XMLEncode(strName) & "</ConditionFromData" & CStr(i) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next i
                        ' Written even when the recipient list is empty. In that case the element
                        ' is just its opening and closing lines.
                        strLine = "  </ConditionFrom>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olFrom = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFromAnyRssFeed Then
                    Dim olRSS As Outlook.RuleCondition
                    ' The typed property is spelled FromAnyRSSFeed here, while the enum value
                    ' tested above is olConditionFromAnyRssFeed.
                    olRSS = colconditions.FromAnyRSSFeed
                    If olRSS.Enabled Then
                        strLine = "  <ConditionFromAnyRSSFeed Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionFromAnyRSSFeed>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olRSS = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionFromRssFeed Then
                    Dim olFromRSS As Outlook.FromRssFeedRuleCondition
                    ' FromRssFeed is typed as FromRssFeedRuleCondition. Its FromRssFeed property
                    ' returns the feed names as an Object.
                    olFromRSS = colconditions.FromRssFeed
                    If olFromRSS.Enabled Then
                        strLine = "  <ConditionFromRSSFeed Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' For Each walks the cast array directly, without storing it. A failed
                        ' cast still jumps to ProcError, as in the other branches.
                        For Each feedName As String In CType(olFromRSS.FromRssFeed, String())
                            ' Feed elements carry no index in their name and no CDATA wrapper. Two
                            ' feeds give two ConditionFromRSSFeedData elements, told apart only by
                            ' their order in the text.
                            strLine = "    <ConditionFromRSSFeedData>" & XMLEncode(feedName) & "</ConditionFromRSSFeedData>"
                            strTemp &= ControlChars.NewLine & strLine
                        Next
                        strLine = "  </ConditionFromRSSFeed>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olFromRSS = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionHasAttachment Then
                    Dim olAttach As Outlook.RuleCondition
                    ' HasAttachment is a plain RuleCondition, so the element records only that the
                    ' condition is set.
                    olAttach = colconditions.HasAttachment
                    If olAttach.Enabled Then
                        strLine = "  <ConditionHasAttachment Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionHasAttachment>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olAttach = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionImportance Then
                    Dim olImport As Outlook.ImportanceRuleCondition
                    ' Importance is typed as ImportanceRuleCondition. Its Importance property is
                    ' an enum value, so it needs no XMLEncode.
                    olImport = colconditions.Importance
                    If olImport.Enabled Then
                        strLine = "  <ConditionImportance Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' Enum ToString writes the member name rather than its number, for example
                        ' olImportanceHigh.
                        strLine = "    <ConditionImportanceData>" & olImport.Importance.ToString & "</ConditionImportanceData>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    strLine = "</ConditionImportance>"
                    strTemp &= ControlChars.NewLine & strLine
                    olImport = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionLocalMachineOnly Then
                    ' No typed property is read for this type and no second Enabled check is made.
                    ' The element always gets exactly one data child.
                    strLine = "  <ConditionLocalMachineOnly Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                    strTemp &= ControlChars.NewLine & strLine
                    ' The value stored is the name of the machine running this code, taken from
                    ' My.Computer.Name, not a value read from the rule.
                    strLine = "    <ConditionLocalMachineOnlyData>" & XMLEncode(My.Computer.Name) & "</ConditionLocalMachineOnlyData>"
                    ' The machine name line is the only child of ConditionLocalMachineOnly.
                    strTemp &= ControlChars.NewLine & strLine
                    strLine = "  </ConditionLocalMachineOnly>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    Dim olMeetingInviteOrUpdate As Outlook.RuleCondition
                    ' MeetingInviteOrUpdate is a plain RuleCondition, so only a marker element is
                    ' written.
                    olMeetingInviteOrUpdate = colconditions.MeetingInviteOrUpdate
                    If olMeetingInviteOrUpdate.Enabled Then
                        strLine = "  <ConditionMeetingInviteOrUpdate Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionMeetingInviteOrUpdate>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olMeetingInviteOrUpdate = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionMessageHeader Then
                    Dim olMsgHeader As Outlook.TextRuleCondition
                    ' MessageHeader is a TextRuleCondition like Body, so its Text array is read
                    ' and cast the same way.
                    olMsgHeader = colconditions.MessageHeader
                    If olMsgHeader.Enabled Then
                        ' The cast runs inside the Enabled block, so header text is read only when
                        ' the typed condition is enabled.
                        Dim textarray() As String = CType(olMsgHeader.Text, String())
                        strLine = "  <ConditionMessageHeader Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        For x = 0 To textarray.Length - 1
                            ' Header strings are numbered from 0, so {"X-Tag"} gives a single
                            ' ConditionMessageHeaderData0 element.
                            strLine = "    <ConditionMessageHeaderData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionMessageHeaderData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionMessageHeader>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olMsgHeader = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionNotTo Then
                    Dim olNotTo As Outlook.RuleCondition
                    ' NotTo is a plain RuleCondition, so only its Enabled flag decides whether the
                    ' marker is written.
                    olNotTo = colconditions.NotTo
                    If olNotTo.Enabled Then
                        strLine = "  <ConditionNotTo Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionNotTo>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olNotTo = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOnlyToMe Then
                    Dim olOnlyToMe As Outlook.RuleCondition
                    ' OnlyToMe likewise carries no value to copy, only the Enabled flag.
                    olOnlyToMe = colconditions.OnlyToMe
                    If olOnlyToMe.Enabled Then
                        strLine = "  <ConditionOnlyToMe Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionOnlyToMe>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olOnlyToMe = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOOF Then
                    strLine = "  <ConditionOutOfOffice Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionOutOfOffice>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionOtherMachine Then
                    strLine = "  <ConditionOtherMachine Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionOtherMachine>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionProperty Then
                    strLine = "  <ConditionProperty Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionProperty>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionRecipientAddress Then
                    Dim olRecipAddress As Outlook.AddressRuleCondition
                    ' RecipientAddress is an AddressRuleCondition. Its Address property returns
                    ' the address strings as an Object.
                    olRecipAddress = colconditions.RecipientAddress
                    If olRecipAddress.Enabled Then
                        ' The cast to String() comes before the opening tag is appended, so a bad
                        ' value aborts the build before this element starts.
                        Dim textarray() As String = CType(olRecipAddress.Address, String())
                        strLine = "  <ConditionRecipientAddress Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        For x = 0 To textarray.Length - 1
                            ' Each address is written in a CDATA section in its own numbered
                            ' element, starting at 0.
                            strLine = "    <ConditionRecipientAddressData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionRecipientAddressData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionRecipientAddress>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olRecipAddress = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSenderAddress Then
                    Dim olSendAddress As Outlook.AddressRuleCondition
                    ' SenderAddress has the same shape as RecipientAddress. Only the tag names
                    ' differ, ConditionSenderAddress and ConditionSenderAddressDataN.
                    olSendAddress = colconditions.SenderAddress
                    If olSendAddress.Enabled Then
                        Dim textarray() As String = CType(olSendAddress.Address, String())
                        strLine = "  <ConditionSenderAddress Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        For x = 0 To textarray.Length - 1
                            strLine = "    <ConditionSenderAddressData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionSenderAddressData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionSenderAddress>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olSendAddress = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSenderInAddressBook Then
                    Dim olAddressBook As Outlook.SenderInAddressListRuleCondition
                    ' For olConditionSenderInAddressBook the typed property read is
                    ' SenderInAddressList, and the element written is named
                    ' ConditionSenderInAddressBook.
                    olAddressBook = colconditions.SenderInAddressList
                    If olAddressBook.Enabled Then
                        ' AddressList is held as an Object and cast to Outlook.AddressList on the
                        ' next line. A value of another type raises an error, and the whole result
                        ' becomes empty.
                        Dim olAddressList As Object = olAddressBook.AddressList
                        ' Unlike the other list conditions, the whole element is written as a
                        ' single line with one fixed Data0 child. Only the address list's Name is
                        ' kept.
                        strLine = "  <ConditionSenderInAddressBook Enabled=" & Chr(34) & "True" & Chr(34) & "><ConditionSenderInAddressBookData0><![CDATA[" & XMLEncode(CType(olAddressList, Outlook.AddressList).Name) & "]]></ConditionSenderInAddressBookData0></ConditionSenderInAddressBook>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olAddressBook = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSensitivity Then
                    strLine = "  <ConditionSensitivity Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionSensitivity>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSentTo Then
                    Dim olSentTo As Outlook.ToOrFromRuleCondition
                    ' SentTo is read as a ToOrFromRuleCondition, like From, so its Recipients
                    ' collection gives the values.
                    olSentTo = colconditions.SentTo
                    If olSentTo.Enabled Then
                        strLine = "  <ConditionSentTo Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        ' olRecips is reassigned for this condition, which replaces any From
                        ' recipients it held from an earlier iteration.
                        olRecips = olSentTo.Recipients
                        ' Numbering is 1-based here too. Three recipients give
                        ' ConditionSentToData1 through ConditionSentToData3.
                        For i = 1 To olRecips.Count
                            olRecip = olRecips.Item(i)
                            ' As in the From branch, the strings keep their values between
                            ' recipients and are written as they stand after this call.
                            GetRecipientInformation(olRecip, strSMTPAddress, strName, strRecipType, strRecipAddrEntryId)
                            ' Same element layout as the From branch, with the SentTo tag names.
                            ' The address and name are encoded, and the type and entry ID are
                            ' written as returned.
                            strLine = "    <ConditionSentToData" & CStr(i) & " smtpAddress=" & Chr(34) & XMLEncode(strSMTPAddress) & Chr(34) & " recipType=" & Chr(34) & strRecipType & Chr(34) & " addrEntryID=" & Chr(34) & strRecipAddrEntryId & Chr(34) & ">" & XMLEncode(strName) & "</ConditionSentToData" & CStr(i) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next i
                        strLine = "  </ConditionSentTo>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olSentTo = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSizeRange Then
                    strLine = "  <ConditionSizeRange Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionSizeRange>"
                    strTemp &= ControlChars.NewLine & strLine
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionSubject Then
                    Dim olSubjectContains As Outlook.TextRuleCondition
                    ' Subject is a TextRuleCondition. Its Text array holds the words matched
                    ' against the subject.
                    olSubjectContains = colconditions.Subject
                    If olSubjectContains.Enabled Then
                        Dim textarray() As String = CType(olSubjectContains.Text, String())
                        ' The tag is ConditionSubject, without the Contains suffix that the body
                        ' branches use.
                        strLine = "  <ConditionSubject Enabled=" & Chr(34) & "True" & Chr(34) & ">"
                        strTemp &= ControlChars.NewLine & strLine
                        For x = 0 To textarray.Length - 1
                            ' Subject words are numbered from 0, for example ConditionSubjectData0
                            ' for the first word.
                            strLine = "    <ConditionSubjectData" & CStr(x) & "><![CDATA[" & XMLEncode(textarray(x)) & "]]></ConditionSubjectData" & CStr(x) & ">"
                            strTemp &= ControlChars.NewLine & strLine
                        Next x
                        strLine = "  </ConditionSubject>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olSubjectContains = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionTo Then
                    Dim olTo As Outlook.RuleCondition
                    ' The typed property read for olConditionTo is ToMe, and the element written
                    ' is ConditionToMe.
                    olTo = colconditions.ToMe
                    If olTo.Enabled Then
                        strLine = "  <ConditionToMe Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionToMe>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olTo = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionToOrCc Then
                    Dim olToOrCC As Outlook.RuleCondition
                    ' ToOrCc is a plain RuleCondition, so its element is a marker with no
                    ' children.
                    olToOrCC = colconditions.ToOrCc
                    If olToOrCC.Enabled Then
                        strLine = "  <ConditionToOrCC Enabled=" & Chr(34) & "True" & Chr(34) & "></ConditionToOrCC>"
                        strTemp &= ControlChars.NewLine & strLine
                    End If
                    olToOrCC = Nothing
                ElseIf olCondition.ConditionType = OlRuleConditionType.olConditionUnknown Then
                End If
            End If
        Next j
		' Closes the root and ends with a newline. A rule with no enabled conditions yields only
		' the <Conditions> and </Conditions> lines.
		strTemp &= ControlChars.NewLine & "</Conditions>" & ControlChars.NewLine
		' The built text replaces the empty return value only after the whole loop and the root's
		' closing tag are done.
		ConditionsAsXML = strTemp
		
		' Without this exit the success path would fall through into ProcError and show an error
		' box after a good run.
		Exit Function
		
' Control reaches this label only through the On Error jump and never returns to the loop.
' Conditions after the failing one are not read at all.
ProcError: 
        ' The message names this method so the error's source can be told apart. The return value
        ' stays the empty string set at the start.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ConditionsAsXML")
		' The error is handled here and not raised again, so the caller sees only an empty string
		' and cannot tell which condition failed.
		Exit Function
	End Function
	
End Class
