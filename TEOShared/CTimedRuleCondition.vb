''' <summary>
''' Holds the settings of one timed email rule's conditions and turns them into a count and a
''' readable sentence. Each condition is a Boolean ...Wanted switch plus its parameters: text to
''' match, a recipient list, a count with a comparison mode, or an amount with a DateInterval unit.
''' Count adds up the switches that are on. AsText reads the same switches in a fixed order and
''' writes one English clause per active condition, joined by " and ". Neither method looks at a
''' message; both only read stored settings, so properties may be set in any order before either is
''' called, and a runtime error in either is caught and shown through YSUtil_MsgBox.
''' </summary>
Public Class CTimedRuleCondition

#Region "Condition Fields"
    ''' <summary>
    ''' Age condition: AgeWanted switches it on, m_conditionAge is the amount and
    ''' m_conditionAgeUnits the unit; AsText words it as "email is at least ... old".
    ''' </summary>
    Private m_conditionAgeWanted As Boolean
    Private m_conditionAge As Integer
    ''' <summary>
    ''' AsText spells out Minute, Hour, Day and Month in singular and plural; any other DateInterval
    ''' falls through to a generic wording that puts the unit value next to "(s)".
    ''' </summary>
    Private m_conditionAgeUnits As DateInterval

    ''' <summary>
    ''' Subject and body conditions hold plain text that AsText appends after "contains" as it
    ''' stands; a Nothing string concatenates as no characters, so the clause then ends at "contains
    ''' ".
    ''' </summary>
    Private m_conditionSubjectWanted As Boolean
    Private m_conditionSubject As String

    Private m_conditionBodyWanted As Boolean
    Private m_conditionBody As String

    Private m_conditionEmailFromWanted As Boolean
    ''' <summary>
    ''' The recipient lists start as new instances, so AsText can read Count on them even if no
    ''' setter was ever called.
    ''' </summary>
    Private m_conditionEmailFrom As New CRDORecipients

    Private m_conditionEmailToOrCCWanted As Boolean
    ''' <summary>
    ''' Chooses the To/CC label in AsText: 0 gives "To (or CC)", 1 "To" and 2 "CC"; any other number
    ''' writes no label, though the names are still listed.
    ''' </summary>
    Private m_conditionEmailToOrCCType As Integer
    Private m_conditionEmailToOrCC As New CRDORecipients

    Private m_conditionEmailSentOnBehalfOfWanted As Boolean
    Private m_conditionEmailSentOnBehalfOf As New CRDORecipients

    Private m_conditionAttachmentNameWanted As Boolean
    Private m_conditionAttachmentName As String

    Private m_conditionHasAttachmentsWanted As Boolean
    ''' <summary>
    ''' Comparison mode for the attachment condition as AsText reads it: 0 at least, 1 at most, 2
    ''' exactly; m_conditionHasAttachmentsCount is the number it compares against.
    ''' </summary>
    Private m_conditionHasAttachments As Integer
    Private m_conditionHasAttachmentsCount As Integer

    Private m_conditionRecipientsCountWanted As Boolean
    ''' <summary>
    ''' Uses the same 0/1/2 comparison modes as the attachment condition, with
    ''' m_conditionRecipientsCountNum as the number of recipients.
    ''' </summary>
    Private m_conditionRecipientsCount As Integer
    Private m_conditionRecipientsCountNum As Integer
    ''' <summary>
    ''' Stored as an Integer but exposed as a Boolean by RecipientsDLCount; neither Count nor AsText
    ''' reads it, so it adds no clause and no count.
    ''' </summary>
    Private m_conditionRecipientsDLCount As Integer

    Private m_conditionUnreadWanted As Boolean
    Private m_conditionUnread As Boolean

    Private m_conditionCategoryWanted As Boolean
    Private m_conditionCategory As String

    Private m_conditionRepliedToWanted As Boolean
    Private m_conditionRepliedTo As Boolean

    ''' <summary>
    ''' A switch with no parameter field; AsText describes it as folder items having been modified
    ''' since last time.
    ''' </summary>
    Private m_conditionLastModificationTimeWanted As Boolean

    Private m_conditionFlagStatusWanted As Boolean
    ''' <summary>
    ''' Holds one of the FlagStatusValue numbers as a plain Integer, so any other number can be
    ''' stored as well.
    ''' </summary>
    Private m_conditionFlagStatus As Integer

    Private m_conditionFlagDueDateOverWanted As Boolean
    Private m_conditionFlagDueDateOverAge As Integer
    ''' <summary>
    ''' The Over and Under due-date conditions each keep their own amount and unit; AsText words
    ''' Over as "is over ... old" and Under as "occurs within ...".
    ''' </summary>
    Private m_conditionFlagDueDateOverAgeUnits As DateInterval

    Private m_conditionFlagDueDateUnderWanted As Boolean
    Private m_conditionFlagDueDateUnderAge As Integer
    Private m_conditionFlagDueDateUnderAgeUnits As DateInterval

    ''' <summary>
    ''' Received-within condition: an amount and DateInterval unit worded like the age condition;
    ''' the Date field beside them is not read by Count or AsText.
    ''' </summary>
    Private m_conditionHasNotBeenReceivedWithinAge As Integer
    Private m_conditionHasNotBeenReceivedWithinWanted As Boolean
    Private m_conditionHasNotBeenReceivedWithinAgeUnits As DateInterval
    Private m_conditionHasNotBeenReceivedWithinTime As Date

    ''' <summary>
    ''' Received-by condition: an hour span plus a Date, both written into its AsText clause.
    ''' </summary>
    Private m_conditionHasNotBeenReceivedByHoursAge As Integer
    Private m_conditionHasNotBeenReceivedByWanted As Boolean
    Private m_conditionHasNotBeenReceivedByTime As Date

#End Region
    '=================================================================================
    '   AgeWanted Property
    '=================================================================================
    Public Property AgeWanted() As Boolean
        Get
            ' Read by Count and by AsText; when False, the age amount and unit are kept but
            ' ignored.
            Return m_conditionAgeWanted
        End Get
        Set(value As Boolean)
            m_conditionAgeWanted = value
        End Set
    End Property

    '=================================================================================
    '   Age Property
    '=================================================================================
    Public Property Age() As Integer
        Get
            ' Any Integer is accepted, including 0 or negatives; AsText writes it as it is, and
            ' only exactly 1 gets the singular noun.
            Return m_conditionAge
        End Get
        Set(value As Integer)
            m_conditionAge = value
        End Set
    End Property

    '=================================================================================
    '   AgeUnits Property
    '=================================================================================
    Public Property AgeUnits() As DateInterval
        Get
            ' No check that the unit is one of the four worded ones; others still produce a clause
            ' through the generic branch.
            Return m_conditionAgeUnits
        End Get
        Set(value As DateInterval)
            m_conditionAgeUnits = value
        End Set
    End Property

    '=================================================================================
    '   SubjectWanted Property
    '=================================================================================
    Public Property SubjectWanted() As Boolean
        Get
            Return m_conditionSubjectWanted
        End Get
        Set(value As Boolean)
            m_conditionSubjectWanted = value
        End Set
    End Property

    '=================================================================================
    '   Subject Property
    '=================================================================================
    Public Property Subject() As String
        Get
            ' Returned unchanged into the AsText clause; no trimming or quoting is applied.
            Return m_conditionSubject
        End Get
        Set(value As String)
            m_conditionSubject = value
        End Set
    End Property

    '=================================================================================
    '   BodyWanted Property
    '=================================================================================
    Public Property BodyWanted() As Boolean
        Get
            Return m_conditionBodyWanted
        End Get
        Set(value As Boolean)
            m_conditionBodyWanted = value
        End Set
    End Property

    '=================================================================================
    '   Body Property
    '=================================================================================
    Public Property Body() As String
        Get
            Return m_conditionBody
        End Get
        Set(value As String)
            m_conditionBody = value
        End Set
    End Property

    '=================================================================================
    '   EmailFromWanted Property
    '=================================================================================
    Public Property EmailFromWanted() As Boolean
        Get
            ' Gates the From clause in AsText; the list in EmailFrom is kept even while this is
            ' False.
            Return m_conditionEmailFromWanted
        End Get
        Set(value As Boolean)
            m_conditionEmailFromWanted = value
        End Set
    End Property

    '=================================================================================
    '   EmailFrom Property
    '=================================================================================
    Public Property EmailFrom() As CRDORecipients
        Get
            ' CRDORecipients is a reference type, so this returns the condition's own list object:
            ' changes made through it change this condition directly.
            Return m_conditionEmailFrom
        End Get
        Set(value As CRDORecipients)
            ' Assigning Nothing is allowed; with EmailFromWanted set, AsText then fails on
            ' Recipients.Count and returns an empty string after the error message.
            If m_conditionEmailFrom IsNot Nothing Then
                m_conditionEmailFrom = Nothing
            End If
            m_conditionEmailFrom = value
        End Set
    End Property

    '=================================================================================
    '   EmailToOrCCWanted Property
    '=================================================================================
    Public Property EmailToOrCCWanted() As Boolean
        Get
            Return m_conditionEmailToOrCCWanted
        End Get
        Set(value As Boolean)
            m_conditionEmailToOrCCWanted = value
        End Set
    End Property

    '=================================================================================
    '   EmailToOrCCType Property
    '=================================================================================
    Public Property EmailToOrCCType() As Integer
        Get
            ' Read only through this property by callers; AsText reads the backing field directly,
            ' which holds the same value.
            Return m_conditionEmailToOrCCType
        End Get
        Set(value As Integer)
            ' No range check, so values outside 0 to 2 are stored and only cost the label in
            ' AsText.
            m_conditionEmailToOrCCType = value
        End Set
    End Property
    '=================================================================================
    '   EmailToOrCC Property
    '=================================================================================
    Public Property EmailToOrCC() As CRDORecipients
        Get
            ' Returns the stored list object itself, shared with the caller, as with EmailFrom.
            Return m_conditionEmailToOrCC
        End Get
        Set(value As CRDORecipients)
            ' Nothing is accepted here too and makes the To/CC clause of AsText raise an error
            ' when EmailToOrCCWanted is set.
            If m_conditionEmailToOrCC IsNot Nothing Then
                m_conditionEmailToOrCC = Nothing
            End If
            m_conditionEmailToOrCC = value
        End Set
    End Property

    '=================================================================================
    '   EmailSentOnBehalfOfWanted Property
    '=================================================================================
    Public Property EmailSentOnBehalfOfWanted() As Boolean
        Get
            Return m_conditionEmailSentOnBehalfOfWanted
        End Get
        Set(value As Boolean)
            m_conditionEmailSentOnBehalfOfWanted = value
        End Set
    End Property

    '=================================================================================
    '   EmailSentOnBehalfOf Property
    '=================================================================================
    Public Property EmailSentOnBehalfOf() As CRDORecipients
        Get
            Return m_conditionEmailSentOnBehalfOf
        End Get
        Set(value As CRDORecipients)
            ' Same Nothing edge case as the other recipient setters: AsText fails when
            ' EmailSentOnBehalfOfWanted is set.
            If m_conditionEmailSentOnBehalfOf IsNot Nothing Then
                m_conditionEmailSentOnBehalfOf = Nothing
            End If
            m_conditionEmailSentOnBehalfOf = value
        End Set
    End Property

    '=================================================================================
    '   AttachmentNameWanted Property
    '=================================================================================
    Public Property AttachmentNameWanted() As Boolean
        Get
            Return m_conditionAttachmentNameWanted
        End Get
        Set(value As Boolean)
            m_conditionAttachmentNameWanted = value
        End Set
    End Property
    '=================================================================================
    '   AttachmentName Property
    '=================================================================================
    Public Property AttachmentName() As String
        Get
            ' Appended as it stands after "attachment name contains " in AsText.
            Return m_conditionAttachmentName
        End Get
        Set(value As String)
            m_conditionAttachmentName = value
        End Set
    End Property

    '=================================================================================
    '   HasAttachmentsWanted Property
    '=================================================================================
    Public Property HasAttachmentsWanted() As Boolean
        Get
            Return m_conditionHasAttachmentsWanted
        End Get
        Set(value As Boolean)
            m_conditionHasAttachmentsWanted = value
        End Set
    End Property
    '=================================================================================
    '   HasAttachments Property
    '=================================================================================
    Public Property HasAttachments() As Integer
        Get
            ' The comparison mode, not a yes/no flag: 0 at least, 1 at most, 2 exactly; other
            ' values produce no clause text in AsText.
            Return m_conditionHasAttachments
        End Get
        Set(value As Integer)
            m_conditionHasAttachments = value
        End Set
    End Property
    '=================================================================================
    '   HasAttachmentsCount Property
    '=================================================================================
    Public Property HasAttachmentsCount() As Integer
        Get
            ' The number the mode compares against; AsText prints it with ToString.
            Return m_conditionHasAttachmentsCount
        End Get
        Set(value As Integer)
            m_conditionHasAttachmentsCount = value
        End Set
    End Property
    '=================================================================================
    '   RecipientsCountWanted Property
    '=================================================================================
    Public Property RecipientsCountWanted() As Boolean
        Get
            Return m_conditionRecipientsCountWanted
        End Get
        Set(value As Boolean)
            m_conditionRecipientsCountWanted = value
        End Set
    End Property
    '=================================================================================
    '   RecipientsCount Property
    '=================================================================================
    Public Property RecipientsCount() As Integer
        Get
            ' Comparison mode for the recipient count, using the same 0/1/2 scheme as
            ' HasAttachments.
            Return m_conditionRecipientsCount
        End Get
        Set(value As Integer)
            m_conditionRecipientsCount = value
        End Set
    End Property
    '=================================================================================
    '   RecipientsCountNum Property
    '=================================================================================
    Public Property RecipientsCountNum() As Integer
        Get
            Return m_conditionRecipientsCountNum
        End Get
        Set(value As Integer)
            m_conditionRecipientsCountNum = value
        End Set
    End Property

    '=================================================================================
    '   RecipientsDLCount Property
    '=================================================================================
    Public Property RecipientsDLCount() As Boolean
        Get
            ' Any nonzero stored number reads back as True.
            Return (m_conditionRecipientsDLCount <> 0)
        End Get
        Set(value As Boolean)
            ' The implicit Boolean-to-Integer conversion stores True as -1 and False as 0, so a
            ' value set here reads back unchanged through the getter.
            m_conditionRecipientsDLCount = value
        End Set
    End Property

    '=================================================================================
    '   UnreadWanted Property
    '=================================================================================
    Public Property UnreadWanted() As Boolean
        Get
            Return m_conditionUnreadWanted
        End Get
        Set(value As Boolean)
            m_conditionUnreadWanted = value
        End Set
    End Property

    '=================================================================================
    '   Unread Property
    '=================================================================================
    Public Property Unread() As Boolean
        Get
            ' Holds the wanted state itself: True asks for an unread email, False for a read one;
            ' both produce a clause when UnreadWanted is set.
            Return m_conditionUnread
        End Get
        Set(value As Boolean)
            m_conditionUnread = value
        End Set
    End Property

    '=================================================================================
    '   CategoryWanted Property
    '=================================================================================
    Public Property CategoryWanted() As Boolean
        Get
            Return m_conditionCategoryWanted
        End Get
        Set(value As Boolean)
            m_conditionCategoryWanted = value
        End Set
    End Property

    '=================================================================================
    '   Category Property
    '=================================================================================
    Public Property Category() As String
        Get
            ' Written after "email Category is " in AsText, so the clause reads as an equality
            ' rather than a "contains" test.
            Return m_conditionCategory
        End Get
        Set(value As String)
            m_conditionCategory = value
        End Set
    End Property

    '=================================================================================
    '   RepliedToWanted Property
    '=================================================================================
    Public Property RepliedToWanted() As Boolean
        Get
            Return m_conditionRepliedToWanted
        End Get
        Set(value As Boolean)
            m_conditionRepliedToWanted = value
        End Set
    End Property

    '=================================================================================
    '   RepliedTo Property
    '=================================================================================
    Public Property RepliedTo() As Boolean
        Get
            ' True asks for a replied-to email and False for one not replied to; both are real
            ' conditions when RepliedToWanted is set.
            Return m_conditionRepliedTo
        End Get
        Set(value As Boolean)
            m_conditionRepliedTo = value
        End Set
    End Property

    '=================================================================================
    '   LastModificationTimeWanted Property
    '   This only applies when scanning a folder, and not when scanning an item
    '=================================================================================
    Public Property LastModificationTimeWanted() As Boolean
        Get
            Return m_conditionLastModificationTimeWanted
        End Get
        Set(value As Boolean)
            m_conditionLastModificationTimeWanted = value
        End Set
    End Property

    '=================================================================================
    '   FlagStatusWanted Property
    '=================================================================================
    Public Property FlagStatusWanted() As Boolean
        Get
            ' Gates the flag-status clause in AsText and adds one to Count.
            Return m_conditionFlagStatusWanted
        End Get
        Set(value As Boolean)
            m_conditionFlagStatusWanted = value
        End Set
    End Property

    '=================================================================================
    '   FlagStatus Property
    '=================================================================================
    Public Property FlagStatus() As Integer
        Get
            ' AsText compares this against the FlagStatusValue members; a number outside them
            ' writes no text.
            Return m_conditionFlagStatus
        End Get
        Set(value As Integer)
            m_conditionFlagStatus = value
        End Set
    End Property


    '=================================================================================
    '   FlagDueDateOverWanted Property
    '=================================================================================
    Public Property FlagDueDateOverWanted() As Boolean
        Get
            Return m_conditionFlagDueDateOverWanted
        End Get
        Set(value As Boolean)
            m_conditionFlagDueDateOverWanted = value
        End Set
    End Property
    '=================================================================================
    '   FlagDueDateOverAge Property
    '=================================================================================
    Public Property FlagDueDateOverAge() As Integer
        Get
            ' Worded with the same singular/plural rule as Age: only exactly 1 takes the singular
            ' noun.
            Return m_conditionFlagDueDateOverAge
        End Get
        Set(value As Integer)
            m_conditionFlagDueDateOverAge = value
        End Set
    End Property

    '=================================================================================
    '   FlagDueDateOverAgeUnits Property
    '=================================================================================
    Public Property FlagDueDateOverAgeUnits() As DateInterval
        Get
            Return m_conditionFlagDueDateOverAgeUnits
        End Get
        Set(value As DateInterval)
            m_conditionFlagDueDateOverAgeUnits = value
        End Set
    End Property

    '=================================================================================
    '   FlagDueDateUnderWanted Property
    '=================================================================================
    Public Property FlagDueDateUnderWanted() As Boolean
        Get
            Return m_conditionFlagDueDateUnderWanted
        End Get
        Set(value As Boolean)
            m_conditionFlagDueDateUnderWanted = value
        End Set
    End Property
    '=================================================================================
    '   FlagDueDateUnderAge Property
    '=================================================================================
    Public Property FlagDueDateUnderAge() As Integer
        Get
            ' Worded as a window ahead ("occurs within") rather than an age past, unlike
            ' FlagDueDateOverAge.
            Return m_conditionFlagDueDateUnderAge
        End Get
        Set(value As Integer)
            m_conditionFlagDueDateUnderAge = value
        End Set
    End Property
    '=================================================================================
    '   FlagDueDateUnderAgeUnits Property
    '=================================================================================
    Public Property FlagDueDateUnderAgeUnits() As DateInterval
        Get
            Return m_conditionFlagDueDateUnderAgeUnits
        End Get
        Set(value As DateInterval)
            m_conditionFlagDueDateUnderAgeUnits = value
        End Set
    End Property
    '=================================================================================
    '   HasNotBeenReceivedWithinWanted Property
    '=================================================================================
    Public Property HasNotBeenReceivedWithinWanted() As Boolean
        Get
            Return m_conditionHasNotBeenReceivedWithinWanted
        End Get
        Set(value As Boolean)
            m_conditionHasNotBeenReceivedWithinWanted = value
        End Set
    End Property
    '=================================================================================
    '   HasNotBeenReceivedWithinAge Property
    '=================================================================================
    Public Property HasNotBeenReceivedWithinAge() As Integer
        Get
            ' Amount for the received-within clause; only exactly 1 takes the singular noun.
            Return m_conditionHasNotBeenReceivedWithinAge
        End Get
        Set(value As Integer)
            m_conditionHasNotBeenReceivedWithinAge = value
        End Set
    End Property
    '=================================================================================
    '   HasNotBeenReceivedWithinAgeUnits Property
    '=================================================================================
    Public Property HasNotBeenReceivedWithinAgeUnits() As DateInterval
        Get
            Return m_conditionHasNotBeenReceivedWithinAgeUnits
        End Get
        Set(value As DateInterval)
            m_conditionHasNotBeenReceivedWithinAgeUnits = value
        End Set
    End Property
    '=================================================================================
    '   HasNotBeenReceivedWithinTime Property
    '=================================================================================
    Public Property HasNotBeenReceivedWithinTime() As Date
        Get
            ' Stored for callers; neither Count nor AsText reads it.
            Return m_conditionHasNotBeenReceivedWithinTime
        End Get
        Set(value As Date)
            m_conditionHasNotBeenReceivedWithinTime = value
        End Set
    End Property

    '=================================================================================
    '   HasNotBeenReceivedByWanted Property
    '=================================================================================
    Public Property HasNotBeenReceivedByWanted() As Boolean
        Get
            Return m_conditionHasNotBeenReceivedByWanted
        End Get
        Set(value As Boolean)
            m_conditionHasNotBeenReceivedByWanted = value
        End Set
    End Property

    '=================================================================================
    '   HasNotBeenReceivedByHours Property
    '=================================================================================
    Public Property HasNotBeenReceivedByHours() As Integer
        Get
            ' Backed by the ...HoursAge field and shown as the "in last ... hours" span of the
            ' received-by clause.
            Return m_conditionHasNotBeenReceivedByHoursAge
        End Get
        Set(value As Integer)
            m_conditionHasNotBeenReceivedByHoursAge = value
        End Set
    End Property

    '=================================================================================
    '   HasNotBeenReceivedByTime Property
    '=================================================================================
    Public Property HasNotBeenReceivedByTime() As Date
        Get
            ' Converted to text by concatenation when AsText builds the received-by clause.
            Return m_conditionHasNotBeenReceivedByTime
        End Get
        Set(value As Date)
            m_conditionHasNotBeenReceivedByTime = value
        End Set
    End Property

    '=================================================================================
    '   Funtion: Count()
    '   Returns how many of the predicates are used by the rule
    '
    '=================================================================================
    Function Count() As Integer    'returns how many of the predicates are used by the rule
        ' Any runtime error jumps to Trap, which shows a message; the function then returns
        ' whatever total Count had reached.
        On Error GoTo Trap

        ' Each switched-on condition adds one, so the result runs from 0 with none set to 18 with
        ' every ...Wanted switch set; value fields and RecipientsDLCount never change it.
        Count = 0
        If AgeWanted Then
            Count += 1
        End If

        If SubjectWanted Then
            Count += 1
        End If

        If BodyWanted Then
            Count += 1
        End If

        If EmailFromWanted Then
            Count += 1
        End If

        If EmailToOrCCWanted Then
            Count += 1
        End If

        If EmailSentOnBehalfOfWanted Then
            Count += 1
        End If

        If AttachmentNameWanted Then
            Count += 1
        End If

        If HasAttachmentsWanted Then
            Count += 1
        End If

        If RepliedToWanted Then
            Count += 1
        End If

        If UnreadWanted Then
            Count += 1
        End If

        ' Counted like the others even though this switch has no parameter.
        If LastModificationTimeWanted Then
            Count += 1
        End If

        If FlagStatusWanted Then
            Count += 1
        End If

        If FlagDueDateOverWanted Then
            Count += 1
        End If

        If FlagDueDateUnderWanted Then
            Count += 1
        End If

        If RecipientsCountWanted Then
            Count += 1
        End If

        If CategoryWanted Then
            Count += 1
        End If

        If HasNotBeenReceivedWithinWanted Then
            Count += 1
        End If

        If HasNotBeenReceivedByWanted Then
            Count += 1
        End If

        ' Leaves before Trap so the message box is shown only when an error occurred.
        Exit Function
Trap:
        ' Count is not reset here, so the caller receives the partial total reached before the
        ' failure.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CCOnditions.Count")
    End Function

    '=================================================================================
    '   Function: AsText
    '   Purpose:  Returns the condition as text that can be used by the user
    '=================================================================================
    Function AsText() As String
        ' On error, control jumps to Trap and the function returns the empty string assigned to
        ' AsText below, not the partial text built so far.
        On Error GoTo Trap
        Dim strTmpCache As String
        Dim I As Integer
        Dim Recipients As CRDORecipients
        Dim Recipient As CRDORecipient
        Dim andIsNeeded As String
        ' Records whether any clause has been written yet, so every later clause is prefixed with
        ' " and "; it starts off so the first clause gets no prefix.
        andIsNeeded = False
        ' AsText holds only the fallback result for the error path; the normal path returns
        ' strTmpCache.
        AsText = ""
        strTmpCache = ""

        ' Clauses are always written in this fixed order, whatever order the properties were set
        ' in. Example: Age 3 in Hour units plus Subject "invoice" gives "email is at least 3 hours
        ' old and subject contains invoice".
        If AgeWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Exactly 1 takes the singular wording; any other amount, including 0, takes the
            ' plural, so 0 days gives "email is at least 0 days old".
            If AgeUnits = DateInterval.Minute Then
                If Age = 1 Then
                    strTmpCache &= "email is at least 1 minute old"
                Else
                    strTmpCache &= "email is at least " & Age & " minutes old"
                End If
            ElseIf AgeUnits = DateInterval.Hour Then
                If Age = 1 Then
                    strTmpCache &= "email is at least 1 hour old"
                Else
                    strTmpCache &= "email is at least " & Age & " hours old"
                End If
            ElseIf AgeUnits = DateInterval.Day Then
                If Age = 1 Then
                    strTmpCache &= "email is at least 1 day old"
                Else
                    strTmpCache &= "email is at least " & Age & " days old"
                End If
            ElseIf AgeUnits = DateInterval.Month Then
                If Age = 1 Then
                    strTmpCache &= "email is at least 1 month old"
                Else
                    strTmpCache &= "email is at least " & Age & " months old"
                End If
            Else
                ' Reached for units such as Week or Year: the unit value is concatenated directly
                ' and followed by "(s)".
                strTmpCache &= "email is at least " & Age & " " & AgeUnits & "(s) old"
            End If
            andIsNeeded = True
        End If

        If SubjectWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' The subject text is appended without quotes, so it reads straight on into the
            ' sentence.
            strTmpCache &= "subject contains " & Subject
            andIsNeeded = True
        End If

        If BodyWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            strTmpCache &= "body contains " & Body
            andIsNeeded = True
        End If

        If EmailFromWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            strTmpCache &= "email From contains "
            ' Display names are joined with " or "; two recipients named A and B give "email From
            ' contains A or B".
            Recipients = EmailFrom
            ' If the list is Nothing, reading Count raises an error, control goes to Trap and the
            ' whole result becomes the empty string.
            For I = 0 To Recipients.Count - 1
                If I > 0 Then strTmpCache &= " or "
                Recipient = Recipients.Item(I)
                strTmpCache &= Recipient.DisplayName
                ' The separator flag is set only inside the loop, so an empty list writes the
                ' label alone and does not put " and " before the next clause.
                andIsNeeded = True
                Recipient = Nothing
            Next I

            Recipients = Nothing
        End If


        If EmailToOrCCWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Values other than 0, 1 and 2 match no branch here, so only the names follow.
            If m_conditionEmailToOrCCType = 0 Then
                strTmpCache &= "email To (or CC) contains "
            ElseIf m_conditionEmailToOrCCType = 1 Then
                strTmpCache &= "email To contains "
            ElseIf m_conditionEmailToOrCCType = 2 Then
                strTmpCache &= "email CC contains "
            End If
            Recipients = EmailToOrCC
            ' Same joining as the From clause: names separated by " or ".
            For I = 0 To Recipients.Count - 1
                If I > 0 Then strTmpCache &= " or "
                Recipient = Recipients.Item(I)
                strTmpCache &= Recipient.DisplayName
                andIsNeeded = True
                Recipient = Nothing
            Next I

            Recipients = Nothing
        End If

        If EmailSentOnBehalfOfWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            strTmpCache &= "email Sent On Behalf Of contains "
            Recipients = EmailSentOnBehalfOf
            ' Same joining and the same Nothing and empty-list behaviour as the From clause.
            For I = 0 To Recipients.Count - 1
                If I > 0 Then strTmpCache &= " or "
                Recipient = Recipients.Item(I)
                strTmpCache &= Recipient.DisplayName
                andIsNeeded = True
                Recipient = Nothing
            Next I

            Recipients = Nothing
        End If

        If AttachmentNameWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Example: "report" gives "attachment name contains report".
            strTmpCache &= "attachment name contains " & AttachmentName
            andIsNeeded = True
        End If

        If HasAttachmentsWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Modes as in the field notes: 0 at least, 1 at most, 2 exactly. The noun stays
            ' singular, so mode 0 with count 2 gives "email has at least 2 attachment".
            Select Case HasAttachments
                Case 0
                    strTmpCache &= "email has at least " & HasAttachmentsCount.ToString() & " attachment"
                    andIsNeeded = True
                Case 1 'At Most
                    strTmpCache &= "email has at most " & HasAttachmentsCount.ToString() & " attachment"
                    andIsNeeded = True
                Case 2 'Exactly
                    strTmpCache &= "email has exactly " & HasAttachmentsCount.ToString() & " attachment"
                    andIsNeeded = True
            End Select
            ' Set again after the Select, so a mode outside 0 to 2, which writes nothing, still
            ' causes " and " before the next clause.
            andIsNeeded = True
        End If

        If RecipientsCountWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Example: mode 2 with RecipientsCountNum 5 gives "email has exactly 5 recipients";
            ' modes outside 0 to 2 add nothing but still set the separator below.
            Select Case RecipientsCount
                Case 0
                    strTmpCache &= "email has at least " & RecipientsCountNum.ToString() & " recipients"
                    andIsNeeded = True
                Case 1 'At Most
                    strTmpCache &= "email has at most " & RecipientsCountNum.ToString() & " recipients"
                    andIsNeeded = True
                Case 2 'Exactly
                    strTmpCache &= "email has exactly " & RecipientsCountNum.ToString() & " recipients"
                    andIsNeeded = True
            End Select
            andIsNeeded = True
        End If

        If RepliedToWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Both branches write text, so a False RepliedTo yields "email has not been replied
            ' to" rather than no clause.
            If RepliedTo Then
                strTmpCache &= "email has been replied to"
                andIsNeeded = True
            Else
                strTmpCache &= "email has not been replied to"
                andIsNeeded = True
            End If
        End If

        If UnreadWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Unread False is worded as "email is read", not left out.
            If Unread Then
                strTmpCache &= "email is unread"
                andIsNeeded = True
            Else
                strTmpCache &= "email is read"
                andIsNeeded = True
            End If
        End If

        If CategoryWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Example: Category "Work" gives "email Category is Work".
            strTmpCache &= "email Category is " & Category
            andIsNeeded = True
        End If

        If LastModificationTimeWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' No parameter to show, so the clause is fixed text.
            strTmpCache &= "items in the folder have been modified since last time"
            andIsNeeded = True
        End If
        If FlagStatusWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' A status outside the three enum members writes no text, but the separator is still
            ' set below.
            If FlagStatus = CTimedRuleCondition.FlagStatusValue.statusNoFlag Then
                strTmpCache &= "email is not flagged"
            ElseIf FlagStatus = CTimedRuleCondition.FlagStatusValue.statusFlagComplete Then
                strTmpCache &= "email is flagged as complete"
            ElseIf FlagStatus = CTimedRuleCondition.FlagStatusValue.statusFlagMarked Then
                strTmpCache &= "email is flagged"
            End If
            andIsNeeded = True
        End If

        If FlagDueDateOverWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Same unit and singular/plural scheme as the age clause; Over 2 in Day units gives
            ' "email flag due date is over 2 days old".
            If FlagDueDateOverAgeUnits = DateInterval.Minute Then
                If FlagDueDateOverAge = 1 Then
                    strTmpCache &= "email flag due date is over 1 minute old"
                Else
                    strTmpCache &= "email flag due date is over " & FlagDueDateOverAge & " minutes old"
                End If
            ElseIf FlagDueDateOverAgeUnits = DateInterval.Hour Then
                If FlagDueDateOverAge = 1 Then
                    strTmpCache &= "email flag due date is over 1 hour old"
                Else
                    strTmpCache &= "email flag due date is over " & FlagDueDateOverAge & " hours old"
                End If
            ElseIf FlagDueDateOverAgeUnits = DateInterval.Day Then
                If FlagDueDateOverAge = 1 Then
                    strTmpCache &= "email flag due date is over 1 day old"
                Else
                    strTmpCache &= "email flag due date is over " & FlagDueDateOverAge & " days old"
                End If
            ElseIf FlagDueDateOverAgeUnits = DateInterval.Month Then
                If FlagDueDateOverAge = 1 Then
                    strTmpCache &= "email flag due date is over 1 month old"
                Else
                    strTmpCache &= "email flag due date is over " & FlagDueDateOverAge & " months old"
                End If
            Else
                strTmpCache &= "email flag due date is over " & FlagDueDateOverAge & " " & FlagDueDateOverAgeUnits & "(s) old"
            End If
            andIsNeeded = True
        End If

        If FlagDueDateUnderWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Under uses the "occurs within" wording; 1 in Hour units gives "email flag due date
            ' occurs within 1 hour".
            If FlagDueDateUnderAgeUnits = DateInterval.Minute Then
                If FlagDueDateUnderAge = 1 Then
                    strTmpCache &= "email flag due date occurs within 1 minute"
                Else
                    strTmpCache &= "email flag due date occurs within " & FlagDueDateUnderAge & " minutes"
                End If
            ElseIf FlagDueDateUnderAgeUnits = DateInterval.Hour Then
                If FlagDueDateUnderAge = 1 Then
                    strTmpCache &= "email flag due date occurs within 1 hour"
                Else
                    strTmpCache &= "email flag due date occurs within " & FlagDueDateUnderAge & " hours"
                End If
            ElseIf FlagDueDateUnderAgeUnits = DateInterval.Day Then
                If FlagDueDateUnderAge = 1 Then
                    strTmpCache &= "email flag due date occurs within 1 day"
                Else
                    strTmpCache &= "email flag due date occurs within " & FlagDueDateUnderAge & " days"
                End If
            ElseIf FlagDueDateUnderAgeUnits = DateInterval.Month Then
                If FlagDueDateUnderAge = 1 Then
                    strTmpCache &= "email flag due date occurs within 1 month"
                Else
                    strTmpCache &= "email flag due date occurs within " & FlagDueDateUnderAge & " months"
                End If
            Else
                strTmpCache &= "email flag due date occurs within " & FlagDueDateUnderAge & " " & FlagDueDateUnderAgeUnits & "(s)"
            End If
            andIsNeeded = True
        End If

        If HasNotBeenReceivedWithinWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' Same unit scheme again; 3 in Day units gives "email has not been received within 3
            ' days".
            If HasNotBeenReceivedWithinAgeUnits = DateInterval.Minute Then
                If HasNotBeenReceivedWithinAge = 1 Then
                    strTmpCache &= "email has not been received within 1 minute "
                Else
                    strTmpCache &= "email has not been received within " & HasNotBeenReceivedWithinAge & " minutes"
                End If
            ElseIf HasNotBeenReceivedWithinAgeUnits = DateInterval.Hour Then
                If HasNotBeenReceivedWithinAge = 1 Then
                    strTmpCache &= "email has not been received within 1 hour"
                Else
                    strTmpCache &= "email has not been received within " & HasNotBeenReceivedWithinAge & " hours "
                End If
            ElseIf HasNotBeenReceivedWithinAgeUnits = DateInterval.Day Then
                If HasNotBeenReceivedWithinAge = 1 Then
                    strTmpCache &= "email has not been received within 1 day"
                Else
                    strTmpCache &= "email has not been received within " & HasNotBeenReceivedWithinAge & " days"
                End If
            ElseIf HasNotBeenReceivedWithinAgeUnits = DateInterval.Month Then
                If HasNotBeenReceivedWithinAge = 1 Then
                    strTmpCache &= "email has not been received within 1 month "
                Else
                    strTmpCache &= "email has not been received within " & HasNotBeenReceivedWithinAge & " months"
                End If
            Else
                strTmpCache &= "email has not been received within " & HasNotBeenReceivedWithinAge & " " & HasNotBeenReceivedWithinAgeUnits & "(s) "
            End If
            andIsNeeded = True
        End If

        If HasNotBeenReceivedByWanted Then
            If andIsNeeded = True Then strTmpCache &= " and "
            ' The Date is turned into text by implicit concatenation, which follows the current
            ' culture's format; with 24 hours the clause ends "in last 24 hours ".
            strTmpCache &= "email has not been received by " & HasNotBeenReceivedByTime & " in last " & HasNotBeenReceivedByHours & " hours "
            andIsNeeded = True
        End If

        ' Returns before Trap; with no condition switched on the result is the empty string.
        Return strTmpCache
Trap:
        ' After the message the function ends and returns the empty string given to AsText at the
        ' start.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CCOnditions.AsText")
    End Function

    ''' <summary>
    ''' Values AsText compares FlagStatus against: 0 no flag, 1 flagged complete, 2 flagged;
    ''' FlagStatus stays a plain Integer, so callers store these numbers directly.
    ''' </summary>
    Enum FlagStatusValue As Integer
        statusNoFlag = 0
        statusFlagComplete = 1
        statusFlagMarked = 2
    End Enum
End Class
