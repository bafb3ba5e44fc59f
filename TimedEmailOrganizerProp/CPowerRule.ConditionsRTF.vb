' Renders the wrapped Outlook rule's conditions into a RichTextBoxEx as an English "if ... and
' ..." clause. Each configurable value is inserted as a link whose hidden tag has the form
' Condition::Kind::ConditionType::Value, with New in place of the value when nothing is set. A
' single method walks the rule's condition collection in order and picks the typed condition
' object for each type from the matching RuleConditions property. It writes at the box's current
' selection, so output lands wherever the caret already is, and as a side effect it rebuilds
' m_allowableConditions with the condition types it rendered. With Option Compare Text, every
' string equality test here ignores case, including the empty-string and "None" checks.
Option Compare Text

Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports RichTextBoxLinks
Imports ElnetoShared

Partial Public Class CPowerRule
    Implements Outlook.Rule

#Region "Variables"


#End Region

#Region "Methods"

    ''' <summary>
    ''' Has two modes. Normal mode writes only enabled conditions, joined by " and " after a leading
    ''' "if ". When allConditionsWanted is True, every condition the branches below support is
    ''' written on its own line with a New placeholder link, whatever its enabled state or stored
    ''' values; the purely descriptive types that have no link are left out. Returns True on
    ''' success; any runtime error jumps to the handler and yields False.
    ''' </summary>
    Public Function ConditionsAsRTF(ByVal rtfExRuleAsText As RichTextBoxEx, Optional ByVal allConditionsWanted As Boolean = False) As Boolean

        ' An error raised anywhere in the loop, by the Outlook object model or by the text box,
        ' abandons the rest of the output, but whatever was already inserted stays in the box.
        On Error GoTo eh

        'This method provides a RTF of this rule as an IF/THEN statement.

        Dim ret As Boolean = False

        'Add any conditions.
        'Loop through conditions, setting the IF part of the rule
        Dim olRuleCnds As Outlook.RuleConditions = m_olRule.Conditions
        ' Outlook rule condition collections are 1-based, so the loop below runs from 1 to Count.
        ' An empty collection skips the loop, and at most the leading "if " can be written.
        Dim numConds As Integer = olRuleCnds.Count
        Dim i As Integer

        ' addAnd is True only right after a condition has been rendered. It tells the next
        ' processed condition to write a separator first, and at the end it decides whether a
        ' trailing line break is added.
        Dim addAnd As Boolean = False
        m_allowableConditions = Nothing
        ' The list is rebuilt from scratch on every call. Afterwards it holds the condition types
        ' rendered this time, in collection order; unknown conditions are rendered but never
        ' added.
        m_allowableConditions = New Collection(Of Object)

        If allConditionsWanted = False Then
            ' The leading "if " depends on EnabledConditionsList, not on what this loop later
            ' renders. In normal mode a rule whose enabled conditions are all skipped below, for
            ' example receive-only ones on a rule of another type, still gets "if ".
            If Me.EnabledConditionsList(Nothing).Count > 0 Then
                rtfExRuleAsText.SelectedText = "if "
            End If
        End If

        For i = 1 To numConds
            ' olCnd is used only for its ConditionType and Enabled flag. Each branch below fetches
            ' the typed condition object from the matching RuleConditions property to read its
            ' values and its own Enabled flag.
            Dim olCnd As Outlook.RuleCondition = olRuleCnds.Item(i)
            'Process condition only if it is enabled.  Force processing if all conditions are wanted.
            If olCnd.Enabled = True Or allConditionsWanted = True Then
                ' The separator is written before the branch below runs. It therefore appears
                ' whenever the previous condition was rendered and this one passes the enabled
                ' test, even if the branch then writes nothing. In all-conditions mode each
                ' condition goes on its own line instead of being joined by and.
                If addAnd = True Then
                    If allConditionsWanted = False Then
                        rtfExRuleAsText.SelectedText = " and " & vbCrLf
                    Else
                        rtfExRuleAsText.SelectedText = vbCrLf
                    End If

                End If
                ' Cleared here so that a branch which writes nothing leaves no pending separator
                ' for the following condition.
                addAnd = False

                ' recips and recip are shared by the From and SentTo branches; olRuleCnd holds the
                ' plain RuleCondition for conditions that carry no value of their own.
                Dim olRuleCnd As Outlook.RuleCondition

                Dim recips As Outlook.Recipients
                Dim recip As Outlook.Recipient


                If olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionAccount Then
                    Dim acrc As Outlook.AccountRuleCondition
                    acrc = olRuleCnds.Account

                    Dim ct As Outlook.OlRuleConditionType = acrc.ConditionType
                    If acrc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionAccount)

                        rtfExRuleAsText.SelectedText = "the account is "

                        ' When no account is set, or in all-conditions mode, the link shows the
                        ' word account with the tag Condition::Account::olConditionAccount::New.
                        ' Otherwise the account's DisplayName, read only in this else path, serves
                        ' as both the link text and the tag value.
                        If acrc.Account Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("account", "Condition::Account::" & ct.ToString & "::New")
                        Else
                            rtfExRuleAsText.InsertLink(acrc.Account.DisplayName, "Condition::Account::" & ct.ToString & "::" & acrc.Account.DisplayName)
                        End If
                        addAnd = True
                    End If
                    acrc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionAnyCategory Then
                    ' Conditions that carry no value, such as this one, are written as plain text
                    ' without a link, since there is nothing for the user to pick.
                    olRuleCnd = olRuleCnds.AnyCategory
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionAnyCategory)

                        rtfExRuleAsText.SelectedText = "the message has any category"

                        'No more here to select
                        addAnd = True
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionBody Then
                    Dim trc As Outlook.TextRuleCondition
                    trc = olRuleCnds.Body
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType
                    If trc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionBody)

                        rtfExRuleAsText.SelectedText = "the body contains "

                        Dim txtLst As String()
                        ' Text is returned as an untyped array and cast to a String array. A
                        ' Nothing array, or all-conditions mode, yields the placeholder link
                        ' "text". Otherwise FetchTextFromList(txtLst, False) turns the list into
                        ' one string, which is used both as the link text and as the tag value.
                        txtLst = CType(trc.Text, String())

                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)
                            rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "::" & txt)
                        End If
                        addAnd = True
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionBodyOrSubject Then
                    Dim trc As Outlook.TextRuleCondition
                    ' The text handling matches the body branch. Only the prompt differs, and the
                    ' tag's type field reads olConditionBodyOrSubject, so a tag handler can tell
                    ' the two apart.
                    trc = olRuleCnds.BodyOrSubject
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType
                    If trc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionBodyOrSubject)

                        rtfExRuleAsText.SelectedText = "the body or subject contains "

                        Dim txtLst As String()
                        txtLst = CType(trc.Text, String())

                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)
                            rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "::" & txt)
                        End If
                        addAnd = True
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionCategory Then
                    Dim ccc As Outlook.CategoryRuleCondition
                    ccc = olRuleCnds.Category
                    Dim ct As Outlook.OlRuleConditionType = ccc.ConditionType
                    If ccc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionCategory)

                        rtfExRuleAsText.SelectedText = "the message has these categories: "

                        Dim txtLst As String()
                        txtLst = CType(ccc.Categories, String())

                        ' Categories get their own kind in the tag; with none set, the tag is
                        ' Condition::Categories::olConditionCategory::New.
                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("categories", "Condition::Categories::" & ct.ToString & "::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)
                            rtfExRuleAsText.InsertLink(txt, "Condition::Categories::" & ct.ToString & "::" & txt)
                        End If
                        addAnd = True
                    End If
                    ccc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionCc Then
                    ' CC, like the other value-less conditions, adds its type and fixed text but
                    ' no link.
                    olRuleCnd = olRuleCnds.CC
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionCc)

                        rtfExRuleAsText.SelectedText = "the message has my name in the CC field"

                        'No more here to select
                        addAnd = True
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionDateRange Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionDateRange)

                        ' Descriptive-only types such as this one are written as fixed text only
                        ' in normal mode, where the loop has already required the condition to be
                        ' enabled. In all-conditions mode they are neither written nor added to
                        ' m_allowableConditions, so no placeholder link exists for them.
                        rtfExRuleAsText.SelectedText = "the message was received in a specified time period"
                        addAnd = True
                    End If

                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionFlaggedForAction Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionFlaggedForAction)

                        rtfExRuleAsText.SelectedText = "the message is flagged for the specified action"

                        'No more here to select
                        addAnd = True
                    End If

                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionFormName Then
                    Dim frc As Outlook.FormNameRuleCondition
                    frc = olRuleCnds.FormName
                    Dim ct As Outlook.OlRuleConditionType = frc.ConditionType
                    If frc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionFormName)

                        rtfExRuleAsText.SelectedText = "the message uses the form "

                        Dim txtLst As String()
                        ' FormName is cast to a String array in the same way as the text
                        ' conditions and gets the Form kind in its tag.
                        txtLst = CType(frc.FormName, String())

                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("form", "Condition::Form::" & ct.ToString & "::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)
                            rtfExRuleAsText.InsertLink(txt, "Condition::Form::" & ct.ToString & "::" & txt)
                        End If
                        addAnd = True
                    End If
                    frc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionFrom Then
                    Dim tcr As Outlook.ToOrFromRuleCondition
                    tcr = olRuleCnds.From
                    Dim ct As Outlook.OlRuleConditionType = tcr.ConditionType
                    ' frmAddrDisp and frmAddrValue are built in parallel: display names joined
                    ' with " or ", and tag values joined with "::". With two recipients, Sales
                    ' (empty EntryID) and Support (EntryID X), the display is "Sales or Support"
                    ' and the value is "Sales::X", giving the tag
                    ' Condition::Recipient::olConditionFrom::Sales::X. Because the value separator
                    ' matches the tag's own, everything after the third field is the recipient
                    ' list.
                    Dim frmAddrDisp As String = ""
                    Dim frmAddrValue As String = ""

                    If tcr.Enabled = True Or allConditionsWanted = True Then

                        'Add to list of allowable conditions
                        'See which rule type we have.  This condition is only
                        'available in the Receive rule type
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            ' The sender condition is rendered only for receive rules. For any
                            ' other rule type nothing is written here and addAnd stays False.
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionFrom)

                            recips = tcr.Recipients


                            rtfExRuleAsText.SelectedText = "the sender is "

                            ' Recipients can be Nothing. The display string then stays empty and
                            ' the placeholder sender link is used below.
                            If recips IsNot Nothing Then
                                Dim nRecips As Integer = recips.Count
                                Dim iRecip As Integer
                                For iRecip = 1 To nRecips
                                    If iRecip > 1 Then
                                        frmAddrDisp &= " or "
                                        frmAddrValue &= "::"
                                    End If
                                    recip = recips(iRecip)
                                    frmAddrDisp &= recip.Name
                                    ' When the EntryID is empty, the recipient's name goes into
                                    ' the tag value instead, so each recipient contributes one
                                    ' entry.
                                    If recip.EntryID = "" Then
                                        frmAddrValue &= recip.Name
                                    Else
                                        frmAddrValue &= recip.EntryID
                                    End If
                                Next
                            End If

                            ' In all-conditions mode the recipients are still enumerated above,
                            ' but the result is dropped in favour of the placeholder link.
                            If frmAddrDisp = "" Or allConditionsWanted = True Then
                                rtfExRuleAsText.InsertLink("sender", "Condition::Recipient::" & ct.ToString & "::New")
                            Else
                                rtfExRuleAsText.InsertLink(frmAddrDisp, "Condition::Recipient::" & ct.ToString & "::" & frmAddrValue)
                            End If

                            addAnd = True
                        End If
                    End If
                    tcr = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionFromAnyRssFeed Then
                    ' Rendered only for receive rules; the check sits inside the enabled test, so
                    ' other rule types leave no text and no pending separator.
                    olRuleCnd = olRuleCnds.FromAnyRSSFeed
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        'See which rule type we have.  This condition is only
                        'available in the Receive rule type
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then

                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionFromAnyRssFeed)

                            rtfExRuleAsText.SelectedText = "the message is from any RSS feed"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionFromRssFeed Then

                    Dim olRssFeedCnd As Outlook.FromRssFeedRuleCondition
                    olRssFeedCnd = olRuleCnds.FromRssFeed
                    ' Unlike every other branch, this test uses And, so in all-conditions mode the
                    ' RSS feed condition is never written. In normal mode it is written as plain
                    ' text followed by TypeName of the condition object, with no link.
                    If olRssFeedCnd.Enabled = True And allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        'See which rule type we have.  This condition is only
                        'available in the Receive rule type
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then

                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionFromRssFeed)

                            rtfExRuleAsText.SelectedText = "the message is from these RSS feeds: " & TypeName(olRssFeedCnd)

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRssFeedCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionHasAttachment Then
                    olRuleCnd = olRuleCnds.HasAttachment
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionHasAttachment)

                        rtfExRuleAsText.SelectedText = "the message has an attachment"

                        'No more here to select
                        addAnd = True
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionImportance Then
                    Dim icr As Outlook.ImportanceRuleCondition
                    icr = olRuleCnds.Importance
                    Dim ct As Outlook.OlRuleConditionType = icr.ConditionType
                    If icr.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionImportance)

                        ' importance starts as None and stays there for any OlImportance value
                        ' other than Low, Normal or High. None, or all-conditions mode, gives the
                        ' placeholder link "importance". Otherwise the link shows the word, for
                        ' example High, while the tag value is the enum name from ToString, giving
                        ' Condition::Importance::olConditionImportance::olImportanceHigh.
                        Dim importance As String = "None"

                        If icr.Importance = Outlook.OlImportance.olImportanceLow Then
                            importance = "Low"
                        ElseIf icr.Importance = Outlook.OlImportance.olImportanceNormal Then
                            importance = "Normal"
                        ElseIf icr.Importance = Outlook.OlImportance.olImportanceHigh Then
                            importance = "High"
                        End If

                        rtfExRuleAsText.SelectedText = "the message has "

                        If importance = "None" Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("importance", "Condition::Importance::" & ct.ToString & "::New")
                        Else
                            rtfExRuleAsText.InsertLink(importance, "Condition::Importance::" & ct.ToString & "::" & icr.Importance.ToString)
                        End If

                        ' The suffix follows the link in both cases, yielding for example "the
                        ' message has High level of importance".
                        rtfExRuleAsText.SelectedText = " level of importance"
                        addAnd = True
                    End If
                    icr = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionLocalMachineOnly Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionLocalMachineOnly)

                        ' Another descriptive-only type: it is written in normal mode and left out
                        ' entirely in all-conditions mode.
                        rtfExRuleAsText.SelectedText = "the rule can only run on this machine"

                        'No more here to select
                        addAnd = True
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                    olRuleCnd = olRuleCnds.MeetingInviteOrUpdate
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate)

                        rtfExRuleAsText.SelectedText = "the message is a meeting item or update"

                        'No more here to select
                        addAnd = True
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionMessageHeader Then
                    Dim trc As Outlook.TextRuleCondition
                    trc = olRuleCnds.MessageHeader
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType
                    If trc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            ' Message header, like NotTo, OnlyToMe, OOF, To and ToOrCc below, is
                            ' rendered only when the wrapped rule is a receive rule.
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionMessageHeader)

                            rtfExRuleAsText.SelectedText = "the message header contains "

                            Dim txtLst As String()
                            txtLst = CType(trc.Text, String())

                            If txtLst Is Nothing Or allConditionsWanted = True Then
                                ' The header condition reuses the Text kind; only the type field,
                                ' olConditionMessageHeader, distinguishes it from body or subject
                                ' text in the tag.
                                rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "::New")
                            Else
                                Dim txt As String = FetchTextFromList(txtLst, False)

                                rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "::" & txt)
                            End If
                            addAnd = True
                        End If
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionNotTo Then
                    olRuleCnd = olRuleCnds.NotTo
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionNotTo)

                            ' Fixed text only; the condition carries no value to link.
                            rtfExRuleAsText.SelectedText = "the message does not have my name in the To field"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionOnlyToMe Then
                    olRuleCnd = olRuleCnds.OnlyToMe
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionOnlyToMe)

                            rtfExRuleAsText.SelectedText = "the message is only to me"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionOOF Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionOOF)

                            rtfExRuleAsText.SelectedText = "the message is an out of office message"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionOtherMachine Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionOtherMachine)

                        ' Descriptive-only; skipped in all-conditions mode like the other unparsed
                        ' types.
                        rtfExRuleAsText.SelectedText = "this rule can only run on a specific machine that is not this one"

                        'No more here to select
                        addAnd = True
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionProperty Then
                    'Don'r parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionProperty)

                        rtfExRuleAsText.SelectedText = "the document property is exactly, contains, or does not contain specified properties"

                        'No more here to select
                        addAnd = True
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionRecipientAddress Then
                    Dim trc As Outlook.AddressRuleCondition
                    trc = olRuleCnds.RecipientAddress
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType
                    If trc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionRecipientAddress)

                        rtfExRuleAsText.SelectedText = "the recipient address contains "

                        Dim txtLst As String()
                        ' Address is cast to a String array like Text. The tag reuses the Text
                        ' kind but appends (Recipient) to the type name, giving for example
                        ' Condition::Text::olConditionRecipientAddress(Recipient)::New, so its
                        ' type field is not a bare enum name.
                        txtLst = CType(trc.Address, String())

                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "(Recipient)::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)

                            rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "(Recipient)::" & txt)
                        End If
                        addAnd = True
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSenderAddress Then
                    Dim trc As Outlook.AddressRuleCondition
                    trc = olRuleCnds.SenderAddress
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType

                    If trc.Enabled = True Or allConditionsWanted = True Then

                        'Add to list of allowable conditions
                        'See which rule type we have.  This condition is only
                        'available in the Receive rule type
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            ' Unlike the recipient-address branch, this one is limited to receive
                            ' rules, and its tag type carries the (Sender) suffix instead.
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSenderAddress)
                            rtfExRuleAsText.SelectedText = "the sender address contains "

                            Dim txtLst As String()
                            txtLst = CType(trc.Address, String())

                            If txtLst Is Nothing Or allConditionsWanted = True Then
                                rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "(Sender)::New")
                            Else
                                Dim txt As String = FetchTextFromList(txtLst, False)
                                rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "(Sender)::" & txt)
                            End If
                            addAnd = True
                        End If
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSenderInAddressBook Then
                    Dim sialrc As Outlook.SenderInAddressListRuleCondition
                    sialrc = olRuleCnds.SenderInAddressList
                    Dim ct As Outlook.OlRuleConditionType = sialrc.ConditionType
                    If sialrc.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        'See which rule type we have.  This condition is only
                        'available in the Receive rule type
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then

                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSenderInAddressBook)

                            rtfExRuleAsText.SelectedText = "the sender is in the address list specified by "

                            ' AddressList is held as Object and cast to Outlook.AddressList only
                            ' when it is not Nothing and a real value is wanted.
                            ' FetchAddressListNamesFromList then supplies both the link text and
                            ' the tag value.
                            Dim olAddressList As Object = sialrc.AddressList

                            If olAddressList Is Nothing Or allConditionsWanted = True Then
                                rtfExRuleAsText.InsertLink("address list", "Condition::AddressList::" & ct.ToString & "::New")
                            Else
                                Dim txt As String = FetchAddressListNamesFromList(CType(olAddressList, Outlook.AddressList))

                                rtfExRuleAsText.InsertLink(txt, "Condition::AddressList::" & ct.ToString & "::" & txt)
                            End If

                            addAnd = True
                        End If
                    End If
                    sialrc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSensitivity Then
                    'Don't parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSensitivity)

                        ' Descriptive-only; no sensitivity level is read from the condition, so
                        ' the text stays generic.
                        rtfExRuleAsText.SelectedText = "the message is marked with the specified level of sensitivity"

                        'No more here to select
                        addAnd = True
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSentTo Then
                    Dim tcr As Outlook.ToOrFromRuleCondition
                    tcr = olRuleCnds.SentTo

                    Dim ct As Outlook.OlRuleConditionType = tcr.ConditionType
                    If tcr.Enabled = True Or allConditionsWanted = True Then
                        ' Sent-to is not limited to receive rules, unlike the From branch, so it
                        ' is rendered for any rule type.
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSentTo)

                        Dim frmAddrDisp As String = ""
                        Dim frmAddrValue As String = ""
                        recips = tcr.Recipients

                        rtfExRuleAsText.SelectedText = "the sent to recipients (To or CC) are: "

                        ' OrElse short-circuits, so Count is read only when Recipients is not
                        ' Nothing. An empty collection gets the placeholder link just as Nothing
                        ' does, and the join below builds display and tag value the same way as
                        ' the From branch.
                        If recips Is Nothing OrElse recips.Count = 0 OrElse allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("recipients", "Condition::Recipient::" & ct.ToString & "::New")
                        Else
                            Dim nRecips As Integer = recips.Count
                            Dim iRecip As Integer
                            For iRecip = 1 To nRecips
                                If iRecip > 1 Then
                                    frmAddrDisp &= " or "
                                    frmAddrValue &= "::"
                                End If
                                recip = recips(iRecip)
                                frmAddrDisp &= recip.Name
                                If recip.EntryID = "" Then
                                    frmAddrValue &= recip.Name
                                Else
                                    frmAddrValue &= recip.EntryID
                                End If
                            Next
                            rtfExRuleAsText.InsertLink(frmAddrDisp, "Condition::Recipient::" & ct.ToString & "::" & frmAddrValue)
                        End If
                        addAnd = True
                    End If
                    tcr = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSizeRange Then
                    'Don't parse at the moment
                    If allConditionsWanted = False Then
                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSizeRange)

                        rtfExRuleAsText.SelectedText = "the message has a certain size"

                        'No more here to select
                        addAnd = True
                    End If
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionSubject Then
                    Dim trc As Outlook.TextRuleCondition
                    trc = olRuleCnds.Subject
                    Dim ct As Outlook.OlRuleConditionType = trc.ConditionType
                    If trc.Enabled = True Or allConditionsWanted = True Then
                        ' The prompt is written before the type is added to the list; the order
                        ' has no effect on the output.
                        rtfExRuleAsText.SelectedText = "the subject contains "

                        'Add to list of allowable conditions
                        m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionSubject)

                        Dim txtLst As String()
                        txtLst = CType(trc.Text, String())

                        If txtLst Is Nothing Or allConditionsWanted = True Then
                            rtfExRuleAsText.InsertLink("text", "Condition::Text::" & ct.ToString & "::New")
                        Else
                            Dim txt As String = FetchTextFromList(txtLst, False)
                            rtfExRuleAsText.InsertLink(txt, "Condition::Text::" & ct.ToString & "::" & txt)
                        End If

                        addAnd = True
                    End If
                    trc = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionTo Then
                    ' olConditionTo maps to the ToMe property and, like its neighbours, is
                    ' rendered only for receive rules.
                    olRuleCnd = olRuleCnds.ToMe
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionTo)

                            rtfExRuleAsText.SelectedText = "the message is sent to me"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionToOrCc Then
                    olRuleCnd = olRuleCnds.ToOrCc
                    If olRuleCnd.Enabled = True Or allConditionsWanted = True Then
                        'Add to list of allowable conditions
                        If m_olRule.RuleType = Outlook.OlRuleType.olRuleReceive Then
                            m_allowableConditions.Add(Outlook.OlRuleConditionType.olConditionToOrCc)

                            rtfExRuleAsText.SelectedText = "the message has my name in the To or CC field"

                            'No more here to select
                            addAnd = True
                        End If
                    End If
                    olRuleCnd = Nothing
                ElseIf olCnd.ConditionType = Outlook.OlRuleConditionType.olConditionUnknown Then
                    ' Unknown conditions are written only in normal mode and, unlike all other
                    ' rendered types, are not added to m_allowableConditions.
                    If allConditionsWanted = False Then
                        rtfExRuleAsText.SelectedText = "unrecognized condition"

                        'No more here to select
                        addAnd = True
                    End If
                End If
            End If
        Next

        ' A trailing line break closes the clause only when the last processed condition was
        ' rendered; if that condition wrote nothing, the text ends without one.
        If addAnd = True Then
            rtfExRuleAsText.SelectedText = vbCrLf
        End If

        ' Returning here keeps a successful run from falling through into the handler below.
        Return (True)

eh:
        ' The handler reports Err.Description through YSUtil_MsgBox, using the method's qualified
        ' name as the caption, and then returns ret, which is still False.
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.ConditionsAsRTF")
        Return (ret)
    End Function

#End Region

End Class
