' Renders the exceptions of the wrapped Outlook rule (m_olRule) into a link-aware rich text box as
' readable text. Each variable part is inserted as a link whose hidden target holds the exception
' kind, the Outlook condition type name, and either the current value or the word New. The single
' method walks m_olRule.Exceptions in collection order and writes clauses into the box. Each type
' it renders is also recorded in the shared m_allowableExceptions collection, which is rebuilt
' from scratch on every call. With allExceptionsWanted set, it lists the supported exceptions as
' placeholders on separate lines and skips several kinds entirely. Option Compare Text makes the
' string comparisons below case-insensitive, such as the empty EntryID check and the "None"
' importance check.
Option Compare Text

Imports Microsoft.Office.Interop
Imports ElnetoShared.CYSUtil

Partial Public Class CPowerRule
    Implements Microsoft.Office.Interop.Outlook.Rule

#Region "Friend methods"

    'Mutator method for populating the passed RichTextBox with Rule Exception information in the CPower-recognized format...
    Public Function ExceptionsAsRTF(rtfExRuleAsText As RichTextBoxLinks.RichTextBoxEx, Optional allExceptionsWanted As Boolean = False) As Boolean

        ' Any run-time error from the Outlook object model or the text box jumps to
        ' ErrorCondition. Text already written and types already added to m_allowableExceptions
        ' stay in place, so the caller can see partial output together with a False result.
        On Error GoTo ErrorCondition

        ' The result stays False unless execution reaches the assignment of True just before Exit
        ' Function; the error path never sets it.
        ExceptionsAsRTF = False

        ' Exceptions is the rule's one-based RuleConditions collection. Each branch below reads
        ' its typed exception through the matching named property of this collection (Account,
        ' Body, From and so on), not through the generic item oEx.
        Dim oExs As Outlook.RuleConditions = m_olRule.Exceptions
        ' A branch sets this True once it has written its clause, and it is cleared before the
        ' next item's branch runs. As a result, a separator is written only when the item
        ' immediately before produced text.
        Dim bClauseEstablished As Boolean = False   'To keep track of when multiple conditions are being processed...
        m_allowableExceptions = Nothing
        ' Receives one condition type per clause rendered, in the same order as the clauses appear
        ' in the text box. No duplicate check is made, so the collection mirrors the rendered
        ' output item for item.
        m_allowableExceptions = New System.Collections.ObjectModel.Collection(Of Object)

        Dim oEx As Outlook.RuleCondition
        Dim lEx As Integer
        Dim iCount As Integer
        Dim iCount2 As Integer
        ' When the rule has no exceptions, lEx is zero and both loops run zero times. In normal
        ' mode nothing is then written and the method returns True.
        lEx = oExs.Count
        ' Only this first pass sets this flag, and it decides whether the "except if " lead-in and
        ' the rendering loop run at all in normal mode.
        Dim bAnyExceptionEnabled As Boolean = False
        '{ACCOUNT - Start}
        If lEx > 0 Then
            ' Stops at the first enabled exception, because only existence matters here. A rule
            ' whose exceptions are all disabled produces no text unless allExceptionsWanted is
            ' set.
            For iCount = 1 To lEx
                oEx = oExs(iCount)
                If oEx.Enabled Then
                    bAnyExceptionEnabled = True
                    Exit For
                Else
                    oEx = Nothing
                End If
            Next
        End If

        ' Worked case: with three exceptions and only the second enabled, the flag is True, the
        ' prefix is written and only that one item is rendered. With none enabled and
        ' allExceptionsWanted False, the block is skipped and the box is left untouched.
        If bAnyExceptionEnabled = True Or allExceptionsWanted = True Then
            ' Text is appended by assigning SelectedText, which in a RichTextBox replaces the
            ' current selection or inserts at the caret, so placement depends on where the caller
            ' left the caret. List-all mode omits the lead-in.
            If allExceptionsWanted = False Then rtfExRuleAsText.SelectedText = "except if "
            For iCount = 1 To lEx
                oEx = oExs(iCount)
                ' An item is rendered when Outlook reports it enabled or when every exception is
                ' wanted. Each branch below rechecks Enabled on its typed object and may also
                ' filter by rule type or mode, so passing this test does not guarantee a clause.
                If oEx.Enabled = True Or allExceptionsWanted = True Then
                    ' In normal mode, clauses are joined as "except if A", then a newline, then
                    ' "and B". In list-all mode, each entry goes on its own line with no
                    ' conjunction.
                    If bClauseEstablished = True Then
                        If allExceptionsWanted = True Then
                            rtfExRuleAsText.SelectedText = vbNewLine
                        Else
                            rtfExRuleAsText.SelectedText = vbNewLine & "and "
                        End If
                    End If 'going to add an 'and'...
                    ' Cleared before the branch runs, so if the branch below writes nothing, the
                    ' next item is written without a separator.
                    bClauseEstablished = False

                    ' Dispatches on ConditionType; a type not listed in this chain writes nothing.
                    ' Link targets follow Exception::Kind::TypeName::Value, where TypeName is the
                    ' enum member name from ToString (e.g. olConditionAccount) and Value is the
                    ' literal New for an empty placeholder.
                    If oEx.ConditionType = Outlook.OlRuleConditionType.olConditionAccount Then
                        Dim oAccount As Outlook.AccountRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        ' The typed AccountRuleCondition is read from the collection's Account
                        ' property. Its ConditionType supplies the enum name embedded in the link
                        ' target.
                        oAccount = oExs.Account
                        oType = oAccount.ConditionType
                        If oAccount.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionAccount)
                            rtfExRuleAsText.SelectedText = "account name is "

                            ' In list-all mode the current account is ignored and the placeholder
                            ' link "account" is written. Otherwise the link shows the account's
                            ' DisplayName and carries that same name as its value.
                            If oAccount.Account Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("account", "Exception::Account::" & oType.ToString & "::New")
                            Else
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(oAccount.Account.DisplayName, "Exception::Account::" & oType.ToString & "::" & oAccount.Account.DisplayName)
                            End If
                            bClauseEstablished = True
                        End If
                        ' Releases this method's reference to the typed Outlook object once its
                        ' clause is written; the other branches do the same with their own
                        ' objects.
                        oAccount = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionAnyCategory Then
                        Dim oCategory As Outlook.RuleCondition
                        ' AnyCategory carries no value, so only fixed text is written and no link
                        ' is inserted.
                        oCategory = oExs.AnyCategory
                        If oCategory.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionAnyCategory)
                            rtfExRuleAsText.SelectedText = "the message has any category"
                            bClauseEstablished = True
                        End If
                        oCategory = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionBody Then
                        Dim oBody As Outlook.TextRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oBody = oExs.Body
                        oType = oBody.ConditionType
                        If oBody.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionBody)
                            rtfExRuleAsText.SelectedText = "body contains "

                            ' Text is a string array of the words to match. A Nothing array gives
                            ' the placeholder "text" link; otherwise FetchTextFromList joins the
                            ' entries. That joined string serves both as the visible text and as
                            ' the link value, e.g. Exception::Text::olConditionBody::<joined
                            ' words>.
                            Dim sTmp() As String = oBody.Text
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oBody = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionBodyOrSubject Then
                        Dim oTextEx As Outlook.TextRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        ' Follows the same pattern as the body branch. It differs only in the
                        ' lead-in and in the type name carried by the link,
                        ' olConditionBodyOrSubject.
                        oTextEx = oExs.BodyOrSubject
                        oType = oTextEx.ConditionType
                        If oTextEx.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionBodyOrSubject)
                            rtfExRuleAsText.SelectedText = "body or subject contains "

                            Dim sTmp() As String = oTextEx.Text
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oTextEx = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionCategory Then
                        Dim oCategory As Outlook.CategoryRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oCategory = oExs.Category
                        oType = oCategory.ConditionType
                        If oCategory.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionCategory)
                            rtfExRuleAsText.SelectedText = "has these categories: "

                            ' Categories is also a string array, but it uses its own link kind,
                            ' Categories, with the placeholder label "categories".
                            Dim sTmp() As String = oCategory.Categories
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("categories", "Exception::Categories::" & oType.ToString & "::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Categories::" & oType.ToString & "::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oCategory = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionCc Then
                        Dim oCC As Outlook.RuleCondition
                        ' CC carries no value, so this branch writes fixed text only and inserts
                        ' no link.
                        oCC = oExs.CC
                        If oCC.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionCc)
                            rtfExRuleAsText.SelectedText = "has my name in the CC field"
                            bClauseEstablished = True
                        End If
                        oCC = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionDateRange Then
                        ' No typed date range object is read here. The exception is rendered only
                        ' as fixed text in normal mode and is left out of list-all mode.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionDateRange)
                            rtfExRuleAsText.SelectedText = "message was received in a specified time period"
                            bClauseEstablished = True
                        End If

                        '** Note - no Date Range Exceptions objects avaiable until Outlook 2007...

                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionFlaggedForAction Then
                        ' Flagged-for-action is handled like the date range: fixed text in normal
                        ' mode, and omitted when every exception is wanted.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionFlaggedForAction)
                            rtfExRuleAsText.SelectedText = "message is flagged for the specified action"
                            bClauseEstablished = True
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionFormName Then
                        Dim oFN As Outlook.FormNameRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oFN = oExs.FormName
                        oType = oFN.ConditionType
                        If oFN.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionFormName)
                            rtfExRuleAsText.SelectedText = "message uses the form "

                            ' FormName is a string array. The joined names form both the display
                            ' text and the value of the Form link, and "form" is the placeholder
                            ' label.
                            Dim sTmp() As String = oFN.FormName
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("form", "Exception::Form::" & oType.ToString & "::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Form::" & oType.ToString & "::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oFN = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionFrom Then
                        Dim oFrom As Outlook.ToOrFromRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oFrom = oExs.From
                        oType = oFrom.ConditionType
                        Dim sListOfNames As String = ""
                        Dim sListOfEntryIDs As String = ""
                        ' From is rendered only for rules of type olRuleReceive. On any other rule
                        ' type this branch writes nothing and registers no allowable exception,
                        ' even in list-all mode.
                        If oFrom.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionFrom)
                                Dim sUnknownID As String = ""
                                Dim olRecipients As Outlook.Recipients = oFrom.Recipients
                                rtfExRuleAsText.SelectedText = "sender is "

                                ' Read as (olRecipients Is Nothing) <> True, because Is and <>
                                ' share precedence and evaluate left to right; the loop and link
                                ' run only when a Recipients collection exists.
                                If olRecipients Is Nothing <> True Then
                                    ' Builds two parallel lists: display names joined by " or ",
                                    ' and identifiers joined by "::". Each identifier is the
                                    ' EntryID when Outlook has one and the display name otherwise.
                                    ' Example: Alpha with EntryID E1 and Beta with an empty
                                    ' EntryID give "Alpha or Beta" and "E1::Beta".
                                    For iCount2 = 1 To olRecipients.Count
                                        If iCount2 > 1 Then
                                            sListOfNames = sListOfNames & " or "
                                            sListOfEntryIDs = sListOfEntryIDs & "::"
                                        End If
                                        Dim myOlRecipient As Outlook.Recipient = olRecipients.Item(iCount2)
                                        sListOfNames = sListOfNames & myOlRecipient.Name
                                        If myOlRecipient.EntryID = "" Then
                                            sListOfEntryIDs = sListOfEntryIDs & myOlRecipient.Name
                                        Else
                                            sListOfEntryIDs = sListOfEntryIDs & myOlRecipient.EntryID
                                        End If
                                    Next iCount2

                                    ' An empty name list (a Recipients collection with zero items)
                                    ' or list-all mode gives the "sender" placeholder. Otherwise
                                    ' the link value is the "::"-joined identifier list, e.g.
                                    ' Exception::Recipient::olConditionFrom::E1::Beta, which has
                                    ' more "::"-separated fields than the other kinds.
                                    If sListOfNames = "" Or allExceptionsWanted = True Then
                                        'append a blank variable piece
                                        rtfExRuleAsText.InsertLink("sender", "Exception::Recipient::" & oType.ToString & "::New")
                                    Else
                                        'append the variable piece
                                        rtfExRuleAsText.InsertLink(sListOfNames, "Exception::Recipient::" & oType.ToString & "::" & sListOfEntryIDs)
                                    End If

                                    bClauseEstablished = True
                                End If
                            End If
                        End If
                        oFrom = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionFromAnyRssFeed Then
                        Dim oRSS As Outlook.RuleCondition
                        ' Any-RSS-feed carries no value, and it is written as fixed text only for
                        ' receive rules.
                        oRSS = oExs.FromAnyRSSFeed
                        If oRSS.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionFromAnyRssFeed)
                                rtfExRuleAsText.SelectedText = "message is from any RSS feed"
                                bClauseEstablished = True
                            End If
                        End If
                        oRSS = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionFromRssFeed Then
                        Dim oRSS As Outlook.FromRssFeedRuleCondition
                        oRSS = oExs.FromRssFeed
                        ' Unlike its neighbours, this test uses And with allExceptionsWanted
                        ' False, so a specific-feed exception never appears in list-all mode. In
                        ' normal mode, the feed names from FetchTextFromList are written as plain
                        ' text with no link.
                        If oRSS.Enabled = True And allExceptionsWanted = False Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionFromRssFeed)
                                rtfExRuleAsText.SelectedText = "message is from these RSS feeds: " & FetchTextFromList(oRSS.FromRssFeed)
                                bClauseEstablished = True
                            End If
                        End If
                        oRSS = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionHasAttachment Then
                        ' Has-attachment carries no value, so this branch writes fixed text in
                        ' either mode whenever its check passes.
                        Dim oHasAttachment As Outlook.RuleCondition = oExs.HasAttachment
                        If oHasAttachment.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionHasAttachment)
                            rtfExRuleAsText.SelectedText = "message has an attachment"
                            bClauseEstablished = True
                        End If
                        oHasAttachment = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionImportance Then
                        Dim oImportance As Outlook.ImportanceRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oImportance = oExs.Importance
                        oType = oImportance.ConditionType
                        If oImportance.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionImportance)
                            ' Maps the exception's OlImportance to a word; any value other than
                            ' low, normal or high leaves "None", which selects the placeholder.
                            ' Example: olImportanceHigh displays "High" while the link value is
                            ' the enum name olImportanceHigh, so display text and stored value
                            ' differ for this kind.
                            Dim sImportance As String = "None"
                            If oImportance.Importance = Outlook.OlImportance.olImportanceLow Then
                                sImportance = "Low"
                            Else
                                If oImportance.Importance = Outlook.OlImportance.olImportanceNormal Then
                                    sImportance = "Normal"
                                Else
                                    If oImportance.Importance = Outlook.OlImportance.olImportanceHigh Then
                                        sImportance = "High"
                                    End If
                                End If
                            End If
                            ' The link sits between two fixed pieces, producing e.g. "the message
                            ' has High level of importance", or "importance" as the placeholder
                            ' word.
                            rtfExRuleAsText.SelectedText = "the message has "
                            If sImportance = "None" Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("importance", "Exception::Importance::" & oType.ToString & "::New")
                            Else
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sImportance, "Exception::Importance::" & oType.ToString & "::" & oImportance.Importance.ToString)
                            End If
                            rtfExRuleAsText.SelectedText = " level of importance"
                            bClauseEstablished = True
                        End If
                        oImportance = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionLocalMachineOnly Then
                        ' Local-machine-only has no Enabled, mode or rule-type check of its own,
                        ' so it is rendered in both modes whenever the item passed the outer test.
                        m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionLocalMachineOnly)
                        rtfExRuleAsText.SelectedText = "rule can only run on this machine"
                        bClauseEstablished = True

                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                        Dim oMeetingInvite As Outlook.RuleCondition = oExs.MeetingInviteOrUpdate
                        If oMeetingInvite.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate)
                            rtfExRuleAsText.SelectedText = "message is a meeting item or update"
                            bClauseEstablished = True
                        End If
                        oMeetingInvite = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionMessageHeader Then
                        'NOTE: message header exceptions only for Exceptions, but not Conditions
                        Dim oMsgHdr As Outlook.TextRuleCondition
                        ' The message header exception uses the Text link kind like body and
                        ' subject, but it is rendered only for receive rules.
                        Dim oType As Outlook.OlRuleConditionType
                        oMsgHdr = oExs.MessageHeader
                        oType = oMsgHdr.ConditionType
                        If oMsgHdr.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionMessageHeader)
                                rtfExRuleAsText.SelectedText = "message header contains "

                                Dim sTmp() As String = oMsgHdr.Text
                                If sTmp Is Nothing Or allExceptionsWanted = True Then
                                    'append a blank variable piece
                                    rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "::New")
                                Else
                                    'assemble comma-delimited text list...
                                    Dim sText As String = FetchTextFromList(sTmp, False)
                                    'append the variable piece
                                    rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "::" & sText)
                                End If
                                bClauseEstablished = True
                            End If
                        End If
                        oMsgHdr = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionNotTo Then
                        Dim oNotTo As Outlook.RuleCondition
                        ' Not-to carries no value, and it is written as fixed text only for
                        ' receive rules.
                        oNotTo = oExs.NotTo
                        If oNotTo.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionNotTo)
                                rtfExRuleAsText.SelectedText = "message does not have my name in the To field"
                                bClauseEstablished = True
                            End If
                        End If
                        oNotTo = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionOnlyToMe Then
                        Dim oOnlyToMe As Outlook.RuleCondition
                        ' Only-to-me carries no value, and it is written as fixed text only for
                        ' receive rules.
                        oOnlyToMe = oExs.OnlyToMe
                        If oOnlyToMe.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionOnlyToMe)
                                rtfExRuleAsText.SelectedText = "message is only to me"
                                bClauseEstablished = True
                            End If
                        End If
                        oOnlyToMe = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionOOF Then
                        ' Out-of-office is written as fixed text only in normal mode and only for
                        ' receive rules.
                        If allExceptionsWanted = False Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionOOF)
                                rtfExRuleAsText.SelectedText = "message is an out of office message"
                                bClauseEstablished = True
                            End If
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionOtherMachine Then
                        ' Other-machine is written as fixed text only in normal mode; it has no
                        ' rule-type check.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionOtherMachine)
                            rtfExRuleAsText.SelectedText = "this rule can only run on a specific machine that is not this one"
                            bClauseEstablished = True
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionProperty Then
                        ' The document property exception is written as fixed text only in normal
                        ' mode.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionProperty)
                            rtfExRuleAsText.SelectedText = "document property is exactly, contains, or does not contain specified properties"
                            bClauseEstablished = True
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionRecipientAddress Then
                        'NOTE: recipient address exceptions only for Exceptions, but not Conditions
                        Dim oRcptAdr As Outlook.AddressRuleCondition
                        ' Recipient and sender address exceptions both use the Text link kind,
                        ' with "(Recipient)" or "(Sender)" appended to the type name, e.g.
                        ' Exception::Text::olConditionRecipientAddress(Recipient)::New. Address is
                        ' a string array handled like the text kinds.
                        Dim oType As Outlook.OlRuleConditionType
                        oRcptAdr = oExs.RecipientAddress
                        oType = oRcptAdr.ConditionType
                        If oRcptAdr.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionRecipientAddress)
                            rtfExRuleAsText.SelectedText = "recipient address contains "

                            Dim sTmp() As String = oRcptAdr.Address
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "(Recipient)::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "(Recipient)::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oRcptAdr = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSenderAddress Then
                        Dim oSndrAdr As Outlook.AddressRuleCondition
                        ' Handled like the recipient address branch, except that it is limited to
                        ' receive rules and tags its links with "(Sender)".
                        Dim oType As Outlook.OlRuleConditionType
                        oSndrAdr = oExs.SenderAddress
                        oType = oSndrAdr.ConditionType
                        If oSndrAdr.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSenderAddress)
                                rtfExRuleAsText.SelectedText = "sender address contains "

                                Dim sTmp() As String = oSndrAdr.Address
                                If sTmp Is Nothing Or allExceptionsWanted = True Then
                                    'append a blank variable piece
                                    rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "(Sender)::New")
                                Else
                                    'assemble comma-delimited text list...
                                    Dim sText As String = FetchTextFromList(sTmp, False)
                                    'append the variable piece
                                    rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "(Sender)::" & sText)
                                End If
                                bClauseEstablished = True
                            End If
                        End If
                        oSndrAdr = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSenderInAddressBook Then
                        Dim oSndrInAB As Outlook.SenderInAddressListRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oSndrInAB = oExs.SenderInAddressList
                        ' Rendered only for receive rules, under the AddressList link kind, with
                        ' "address list" as the placeholder label.
                        oType = oSndrInAB.ConditionType
                        If oSndrInAB.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSenderInAddressBook)
                                rtfExRuleAsText.SelectedText = "sender is in the address list specified by "

                                Dim address As Object
                                ' AddressList is held as Object and handed to
                                ' FetchAddressListNamesFromList to build the display string, which
                                ' again doubles as the link value.
                                address = oSndrInAB.AddressList
                                If address Is Nothing Or allExceptionsWanted = True Then
                                    'append a blank variable piece
                                    rtfExRuleAsText.InsertLink("address list", "Exception::AddressList::" & oType.ToString & "::New")
                                Else
                                    'assemble comma-delimited text list... assuming lists are treated the same way
                                    Dim sText As String = FetchAddressListNamesFromList(address)
                                    'append the variable piece
                                    rtfExRuleAsText.InsertLink(sText, "Exception::AddressList::" & oType.ToString & "::" & sText)
                                End If
                                bClauseEstablished = True
                            End If
                        End If
                        oSndrInAB = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSensitivity Then
                        ' Sensitivity is written as fixed text only in normal mode.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSensitivity)
                            rtfExRuleAsText.SelectedText = "message is marked with the specified level of sensitivity"
                            bClauseEstablished = True
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSentTo Then
                        Dim oSentTo As Outlook.ToOrFromRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oSentTo = oExs.SentTo
                        oType = oSentTo.ConditionType
                        If oSentTo.Enabled = True Or allExceptionsWanted = True Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSentTo)
                            Dim sListOfNames As String = ""
                            Dim sListOfEntryIDs As String = ""
                            Dim sUnknownID As String = ""
                            Dim olRecipients As Outlook.Recipients = oSentTo.Recipients
                            'NOTE: recipient name is sometimes returned as an alias, rather than a proper name...
                            rtfExRuleAsText.SelectedText = "sent to recipients (To or CC): "

                            ' VB gives Or and OrElse equal precedence, so this reads (Recipients
                            ' is Nothing OrElse Count = 0) Or allExceptionsWanted. The OrElse
                            ' keeps Count from being read on a Nothing collection. Unlike From,
                            ' SentTo renders for any rule type and always establishes a clause.
                            If olRecipients Is Nothing = True OrElse olRecipients.Count = 0 Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("recipients", "Exception::Recipient::" & oType.ToString & "::New")
                            Else
                                ' Joins names with " or " and identifiers with "::", falling back
                                ' to the name when EntryID is empty, exactly as in the From
                                ' branch.
                                For iCount2 = 1 To olRecipients.Count
                                    If iCount2 > 1 Then
                                        sListOfNames = sListOfNames & " or "
                                        sListOfEntryIDs = sListOfEntryIDs & "::"
                                    End If
                                    Dim myOlRecipient As Outlook.Recipient = olRecipients.Item(iCount2)
                                    sListOfNames = sListOfNames & myOlRecipient.Name
                                    If myOlRecipient.EntryID = "" Then
                                        sListOfEntryIDs = sListOfEntryIDs & myOlRecipient.Name
                                    Else
                                        sListOfEntryIDs = sListOfEntryIDs & myOlRecipient.EntryID
                                    End If
                                Next iCount2

                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sListOfNames, "Exception::Recipient::" & oType.ToString & "::" & sListOfEntryIDs)
                            End If
                            bClauseEstablished = True
                        End If
                        oSentTo = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSizeRange Then
                        ' Size range is written as fixed text only in normal mode.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSizeRange)
                            rtfExRuleAsText.SelectedText = "message has a certain size"
                            bClauseEstablished = True
                        End If
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionSubject Then
                        Dim oSubject As Outlook.TextRuleCondition
                        Dim oType As Outlook.OlRuleConditionType
                        oSubject = oExs.Subject
                        oType = oSubject.ConditionType
                        If oSubject.Enabled = True Or allExceptionsWanted = True Then
                            ' Subject writes its lead-in before registering the type, the reverse
                            ' of the other branches; the outcome is the same unless Add fails.
                            rtfExRuleAsText.SelectedText = "subject contains "
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionSubject)

                            Dim sTmp() As String = oSubject.Text
                            If sTmp Is Nothing Or allExceptionsWanted = True Then
                                'append a blank variable piece
                                rtfExRuleAsText.InsertLink("text", "Exception::Text::" & oType.ToString & "::New")
                            Else
                                'assemble comma-delimited text list...
                                Dim sText As String = FetchTextFromList(sTmp, False)
                                'append the variable piece
                                rtfExRuleAsText.InsertLink(sText, "Exception::Text::" & oType.ToString & "::" & sText)
                            End If
                            bClauseEstablished = True
                        End If
                        oSubject = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionTo Then
                        Dim oTo As Outlook.RuleCondition
                        ' olConditionTo is read from the collection's ToMe property and rendered
                        ' as fixed text only for receive rules.
                        oTo = oExs.ToMe
                        If oTo.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionTo)
                                rtfExRuleAsText.SelectedText = "message is sent to me"
                                bClauseEstablished = True
                            End If
                        End If
                        oTo = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionToOrCc Then
                        Dim oToCc As Outlook.RuleCondition
                        ' To-or-CC carries no value, and it is written as fixed text only for
                        ' receive rules.
                        oToCc = oExs.ToOrCc
                        If oToCc.Enabled = True Or allExceptionsWanted = True Then
                            If m_olRule.RuleType = Microsoft.Office.Interop.Outlook.OlRuleType.olRuleReceive Then
                                m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionToOrCc)
                                rtfExRuleAsText.SelectedText = "message has my name in the To or CC field"
                                bClauseEstablished = True
                            End If
                        End If
                        oToCc = Nothing
                    ElseIf oEx.ConditionType = Outlook.OlRuleConditionType.olConditionUnknown Then    'Undetermined...
                        ' An undetermined type is shown as "unrecognized rule" in normal mode and
                        ' is omitted from list-all mode.
                        If allExceptionsWanted = False Then
                            m_allowableExceptions.Add(Outlook.OlRuleConditionType.olConditionUnknown)
                            rtfExRuleAsText.SelectedText = "unrecognized rule"
                            bClauseEstablished = True
                        End If
                    End If
                End If
            Next iCount
        End If
        '{ACCOUNT - End}

        ExceptionsAsRTF = True
        ' Keeps the success path from falling through into the error handler below, which would
        ' otherwise show a message even after a clean run.
        Exit Function

' Reached only through On Error. The message names the method and includes Err.Description, and
' the function then returns False because the return value was never set to True.
ErrorCondition:

        'WRITE THE ERROR NOTIFICATION
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ExceptionsAsRTF")
    End Function

#End Region
End Class
