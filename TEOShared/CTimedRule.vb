Imports ElnetoShared.CYSUtil

''' <summary>
''' Holds one timed rule: the folders it watches, a main condition set, an exception set, an action
''' set, and the dates that bound each run's query window. Execute builds a MAPI SQL query per
''' folder through Filter, re-checks rows with MeetsConditions when Filter says the SQL cannot
''' decide, and passes each match to PerformActions. ToXML writes the whole rule as text.
''' </summary>
Public Class CTimedRule
    ''' <summary>
    ''' Numeric identity of the rule. ToXML writes it as the first child element, with no
    ''' formatting.
    ''' </summary>
    Private m_timedRuleId As Integer
    Private m_name As String
    Private m_enabled As Boolean
    ''' <summary>
    ''' Position of this rule among others. Nothing in this class reads it; ToXML stores it as a
    ''' plain number.
    ''' </summary>
    Private m_executionOrder As Integer
    ''' <summary>
    ''' Free text attached to the rule. ToXML encodes it with XMLEncode, so markup characters in it
    ''' survive a round trip.
    ''' </summary>
    Private m_tag As String
    Private m_dateCreated As Date
    Private m_dateModified As Date
    ''' <summary>
    ''' Compared with SentOn in folders whose path contains "Sent Items", and with ReceivedTime
    ''' everywhere else, so one rule watching both kinds of folder advances it from both kinds of
    ''' timestamp.
    ''' </summary>
    Private m_dateLastUsed As Date
    Private m_DoDateRange As Boolean
    ''' <summary>
    ''' Lower end of the fixed window. Execute reads it only when DoDateRange is True, and FilterBy
    ''' applies it as an exclusive bound.
    ''' </summary>
    Private m_ModifiedFromDate As Date
    ''' <summary>
    ''' Upper end of the fixed window, applied as an inclusive bound. Like the lower end, it is
    ''' ignored unless DoDateRange is True.
    ''' </summary>
    Private m_ModifiedToDate As Date
    ''' <summary>
    ''' Within this class the value is only stored, exposed and written by ToXML.
    ''' </summary>
    Private m_UseEmailFolderEvents As Boolean
    ''' <summary>
    ''' PerformActions compares the first entry with the Sent Mail folder when choosing how to
    ''' prompt for a folder.
    ''' </summary>
    Private m_monitoredFolderList As New CRDOFolders '    Manage a collection of monitored folders
    ''' <summary>
    ''' Main condition set. FilterBy turns its SQL-expressible parts into the WHERE text, and
    ''' MeetsConditions checks every wanted criterion against the message itself.
    ''' </summary>
    Private m_condition As New CTimedRuleCondition
    ''' <summary>
    ''' Action set. PerformActions runs it on a message or, for a missing-message alert, with no
    ''' message. Execute also asks it whether any action applies to a row.
    ''' </summary>
    Private m_action As New CTimedRuleAction
    ''' <summary>
    ''' Same type as the main condition but with the opposite effect: a message that passes every
    ''' wanted exception criterion is dropped. Filter wraps it in NOT (...), and ToXML writes only a
    ''' subset of its fields.
    ''' </summary>
    Private m_exception As New CTimedRuleCondition
    ''' <summary>
    ''' Written by FilterBy and Filter, read by Execute and ExecuteHasNotBeenReceived for each row.
    ''' It reflects whichever Filter call ran last, so each folder's query must be built before that
    ''' folder's rows are walked.
    ''' </summary>
    Private m_postProcessingWanted As Boolean
    ''' <summary>
    ''' Set by PerformActions after an action that can take the message out of its folder, and
    ''' exposed read-only.
    ''' </summary>
    Private m_stopProcessingMoreRules As Boolean

    ''' <summary>
    ''' Raised once for each monitored folder, before the folder is known to open, with the folder's
    ''' index, the folder count and its full path name.
    ''' </summary>
    Public Event FolderNameUpdate As FolderNameUpdateEventHandler
    ''' <summary>
    ''' Raised for every row Execute walks, whether or not the row matched, so a progress bar
    ''' advances evenly through a folder.
    ''' </summary>
    Public Event WorkingEmailUpdate As WorkingEmailUpdateEventHandler

    ''' <summary>
    ''' Plain storage; ToXML writes this value between TimedRuleId tags.
    ''' </summary>
    Public Property TimedRuleId() As Integer
        Get
            TimedRuleId = m_timedRuleId
        End Get
        Set(ByVal Value As Integer)
            m_timedRuleId = Value
        End Set
    End Property


    ''' <summary>
    ''' Shown in the report header by PerformActions and in Execute's log lines. ToXML encodes it.
    ''' </summary>
    Public Property Name() As String
        Get
            Name = m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored and serialised here; Execute and ExecuteHasNotBeenReceived do not test it, so whether
    ''' a disabled rule runs is left to the caller.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Enabled = m_enabled
        End Get
        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and written by ToXML. No method in this class branches on it.
    ''' </summary>
    Public Property UseEmailFolderEvents() As Boolean
        Get
            UseEmailFolderEvents = m_UseEmailFolderEvents
        End Get
        Set(ByVal value As Boolean)
            m_UseEmailFolderEvents = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Execute uses ModifiedFromDate and ModifiedToDate as the query window instead of
    ''' DateLastUsed.
    ''' </summary>
    Public Property DoDateRange() As Boolean
        Get
            Return m_DoDateRange
        End Get
        Set(ByVal value As Boolean)
            m_DoDateRange = value
        End Set
    End Property

    ''' <summary>
    ''' Simple storage with no range check; any integer is accepted and written unchanged by ToXML.
    ''' </summary>
    Public Property ExecutionOrder() As Integer
        Get
            ExecutionOrder = m_executionOrder
        End Get
        Set(ByVal Value As Integer)
            m_executionOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no meaning inside this class. ToXML XML-encodes it.
    ''' </summary>
    Public Property Tag() As String
        Get
            Tag = m_tag
        End Get
        Set(ByVal Value As String)
            m_tag = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored and written with the current culture's date format. No method here sets it.
    ''' </summary>
    Public Property DateCreated() As Date
        Get
            DateCreated = m_dateCreated
        End Get
        Set(ByVal Value As Date)
            m_dateCreated = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and written like DateCreated. Nothing in this class changes it.
    ''' </summary>
    Public Property DateModified() As Date
        Get
            DateModified = m_dateModified
        End Get
        Set(ByVal Value As Date)
            m_dateModified = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by Execute as EndDate when DoDateRange is True. The query keeps messages up to and
    ''' including this time.
    ''' </summary>
    Public Property ModifiedToDate() As Date
        Get
            Return m_ModifiedToDate
        End Get
        Set(ByVal Value As Date)
            m_ModifiedToDate = Value
        End Set
    End Property


    ''' <summary>
    ''' Read by Execute as StartDate when DoDateRange is True. Leaving it at Date.MinValue removes
    ''' the lower bound from the query.
    ''' </summary>
    Public Property ModifiedFromDate() As Date
        Get
            Return m_ModifiedFromDate
        End Get
        Set(ByVal Value As Date)
            m_ModifiedFromDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The lower bound of the next run's window when DoDateRange is False. Execute advances it to
    ''' the newest message it acted on.
    ''' </summary>
    Public Property DateLastUsed() As Date
        Get
            DateLastUsed = m_dateLastUsed
        End Get
        Set(ByVal Value As Date)
            m_dateLastUsed = Value
        End Set
    End Property


    ''' <summary>
    ''' Execute, ExecuteHasNotBeenReceived, MeetsMonitoredFolders and MonitoredFolderListAsText all
    ''' walk this collection from index 0. Replacing it through the setter changes what the next run
    ''' scans.
    ''' </summary>
    Public Property MonitoredFolderList() As CRDOFolders
        Get
            MonitoredFolderList = m_monitoredFolderList
        End Get
        Set(ByVal Value As CRDOFolders)
            m_monitoredFolderList = Value
        End Set
    End Property


    ''' <summary>
    ''' Main criteria. Filter reads it for SQL and MeetsConditions for the per-message check, so a
    ''' change made between those two calls in one run leaves them out of step.
    ''' </summary>
    Public Property Condition() As CTimedRuleCondition
        Get
            Condition = m_condition
        End Get
        Set(ByVal Value As CTimedRuleCondition)
            m_condition = Value
        End Set
    End Property

    ''' <summary>
    ''' Actions run by PerformActions, also queried by Execute through AnyActionsToPerform before
    ''' any action is attempted.
    ''' </summary>
    Public Property Action() As CTimedRuleAction
        Get
            Action = m_action
        End Get
        Set(ByVal Value As CTimedRuleAction)
            m_action = Value
        End Set
    End Property

    ''' <summary>
    ''' Exception criteria. An empty AsText on this object is how every method here decides that
    ''' there is no exception.
    ''' </summary>
    Public Property Exception() As CTimedRuleCondition
        Get
            Exception = m_exception
        End Get
        Set(ByVal Value As CTimedRuleCondition)
            m_exception = Value
        End Set
    End Property

    ''' <summary>
    ''' Only meaningful after Filter has run. True means the SQL alone cannot decide a match and
    ''' MeetsConditions must check each row.
    ''' </summary>
    Public ReadOnly Property PostProcessingWanted() As Boolean
        Get
            Return m_postProcessingWanted
        End Get
    End Property

    ''' <summary>
    ''' Set by PerformActions after a move, folder prompt or delete.
    ''' </summary>
    Public ReadOnly Property StopProcessingMoreRules() As Boolean
        Get
            Return m_stopProcessingMoreRules
        End Get
    End Property

    ''' <summary>
    ''' Joins folder names with "; ". An error leaves the function value unset and returns Nothing.
    ''' </summary>
    Public Function MonitoredFolderListAsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String
        ' Indexes the collection from 0, as every other loop over CRDOFolders in this class does.
        Dim i As Integer
        Dim FolderList As String
        Dim oneRDOFolder As CRDOFolder

        On Error GoTo PROC_ERR

        FolderList = ""
        ' With an empty list the loop never runs and the result is an empty string, not Nothing.
        For i = 0 To m_monitoredFolderList.Count() - 1
            ' The separator goes before every entry except the first, so three folders give "A; B;
            ' C" with no trailing separator.
            If i > 0 Then
                FolderList = FolderList & "; "
            End If
            oneRDOFolder = m_monitoredFolderList.Item(i)
            ' The full path tells apart folders that share a short name in different stores or
            ' branches; the default gives the short name only.
            If fullPathNamesWanted = True Then
                FolderList = FolderList & oneRDOFolder.FullPathName
            Else
                FolderList = FolderList & oneRDOFolder.Name
            End If
            oneRDOFolder = Nothing
        Next

        MonitoredFolderListAsText = FolderList
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.MonitoredFolderListAsText")

    End Function

    ''' <summary>
    ''' An empty condition text means the rule applies to all emails.
    ''' </summary>
    Public Function ConditionsAsText() As String

        On Error GoTo PROC_ERR

        ' For a non-empty condition, AsText is called a second time in the Else branch. A
        ' condition whose text is T yields "If T".
        If m_condition.AsText() = "" Then
            ConditionsAsText = "All emails"
        Else
            ConditionsAsText = "If " & m_condition.AsText()
        End If

PROC_EXIT:
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.ConditionsAsText")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' fullPathNamesWanted is not passed on; AsText always receives True.
    ''' </summary>
    Public Function ActionsAsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String

        On Error GoTo PROC_ERR

        ' On error the message box is shown and Nothing is returned, because this assignment is
        ' the only place the function value is set.
        ActionsAsText = m_action.AsText(True)

PROC_EXIT:
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.ActionsAsText")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Returns "" when there is no exception, so callers can omit the line.
    ''' </summary>
    Public Function ExceptionsAsText() As String
        Dim ExceptionText As String

        On Error GoTo PROC_ERR

        ' ExceptionText is assigned before the prefix is added, so an error after this point still
        ' returns the raw text through PROC_EXIT. An error inside AsText leaves it Nothing.
        ExceptionText = m_exception.AsText()
        If ExceptionText <> "" Then
            ExceptionText = "Except when " & ExceptionText
        End If

PROC_EXIT:
        ExceptionsAsText = ExceptionText
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.ExceptionsAsText")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Builds the WHERE text for MAPITable.ExecSQL. The result has the form "&lt;conditions&gt; AND
    ''' NOT (&lt;exceptions&gt;)". The date window is applied only to the condition part; the
    ''' exception part is built with no dates.
    ''' </summary>
    Public Function Filter(Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal SentEmail As Boolean = False) As String
        Dim conditionFilter As String
        Dim exceptionFilter As String
        Dim myFilter As String

        On Error GoTo PROC_ERR

        ' The date window and the sent-mail choice reach only the condition set's SQL. This call
        ' also leaves m_postProcessingWanted describing the condition set alone.
        conditionFilter = FilterBy(m_condition, fromDate, toDate, SentEmail)
        ' An exception set with empty text adds no NOT clause and leaves the condition set's
        ' post-processing flag untouched.
        If m_exception.AsText() = "" Then
            myFilter = conditionFilter
        Else
            ' FilterBy clears and recomputes m_postProcessingWanted on each call, so the
            ' condition set's value is kept and joined with the exception set's.
            Dim conditionPostProcessing As Boolean = m_postProcessingWanted
            exceptionFilter = FilterBy(m_exception)
            m_postProcessingWanted = m_postProcessingWanted Or conditionPostProcessing
            ' With a condition filter Subject LIKE '%invoice%' and an exception filter Subject
            ' LIKE '%draft%', the result is Subject LIKE '%invoice%' AND NOT (Subject LIKE
            ' '%draft%').
            myFilter = conditionFilter & " AND NOT (" & exceptionFilter & ")"
        End If
        ' The assembled WHERE text goes to the debug log before it is returned, which is the place
        ' to look for the exact SQL a rule produced.
        WriteToDebugLog("Filter", "Filter: " & myFilter)

PROC_EXIT:
        ' The error path also comes here after its message box. If the error happened before
        ' myFilter was assigned, Nothing is returned.
        Return myFilter

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.Filter")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Builds one set of SQL terms, all joined by AND. Criteria SQL cannot express (age, recipient
    ''' count, To/CC type, quoted phrases) set m_postProcessingWanted instead, so Execute sends each
    ''' row through MeetsConditions.
    ''' </summary>
    Private Function FilterBy(ByVal myCondition As CTimedRuleCondition, _
        Optional ByVal fromDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal SentEmail As Boolean = False) As String
        Dim myFilter As String
        Dim myDate As Date
        Dim myOtherDate As Date
        Dim conditionElement As String
        Dim myEmailAddress As CRDORecipient
        Dim myEmailAddresses As CRDORecipients
        Dim myValue As String
        Dim i As Integer
        Dim lineNumber As Integer

        On Error GoTo PROC_ERR

        ' myFilter stays empty, so an error returns "" rather than the partial conditionElement.
        myFilter = ""
        conditionElement = ""
        ' Each call starts from False, and every later block can only raise the flag. The result
        ' is True when any wanted criterion needs the per-message check.
        Me.m_postProcessingWanted = False
        ' A Date left as Nothing equals Date.MinValue, so passing that value means no lower bound.
        If fromDate <> Nothing Then
            lineNumber = 6
            WriteToLog("Filter", "FromDate: " & fromDate.ToString)
            ' This AND guard repeats before every term, so whichever criteria are on, the first
            ' term written has no leading AND.
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' The '/' and ':' in this custom format take the current culture's date and time
            ' separators.
            If SentEmail Then
                ' The window is open at the start and closed at the end. From 09:00 to 10:00
                ' selects times after 09:00 up to and including 10:00, so a message stamped
                ' exactly at the previous run's DateLastUsed is not picked again.
                conditionElement = conditionElement & "SentOn > '" & fromDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            Else
                ' Received mail gets the same exclusive lower bound on ReceivedTime. The literal
                ' ends with a space, and the next " AND " joins onto it.
                conditionElement = conditionElement & "ReceivedTime > '" & fromDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If
        End If

        ' Date.MinValue again means no bound, so a caller can pass only one end of the window.
        If toDate <> Nothing Then
            lineNumber = 8
            WriteToLog("Filter", "ToDate: " & toDate.ToString)
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            If SentEmail Then
                ' Inclusive end. In Execute this is now, or now minus Age, so a message stamped
                ' exactly at the cutoff is taken in this run and kept out of the next one by the >
                ' on the start.
                conditionElement = conditionElement & "SentOn <= '" & toDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            Else
                conditionElement = conditionElement & "ReceivedTime <= '" & toDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If
        End If

        ' Age has no SQL term. MatchAge checks it after the query, and Execute also narrows the
        ' query's end date by Age.
        If myCondition.AgeWanted = True Then
            Me.m_postProcessingWanted = True
        End If

        lineNumber = 20
        ' PrepareSQLMatch turns the user's pattern into one or more LIKE terms on Subject. The
        ' text is passed as typed, so its quotes, parentheses and and/or/not words are interpreted
        ' there.
        If myCondition.SubjectWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            myValue = myCondition.Subject
            conditionElement = conditionElement & PrepareSQLMatch(myValue, "Subject")
            ' A pattern with quotes also goes through Match, where the phrase gets a
            ' case-sensitive containment test.
            If myValue.Contains("""") = True Then
                Me.m_postProcessingWanted = True
            End If
        End If

        lineNumber = 30
        ' Body uses the same pattern builder as Subject, against the Body column, and needs the
        ' same post-check when the pattern holds quotes.
        If myCondition.BodyWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            conditionElement = conditionElement & PrepareSQLMatch(myCondition.Body, "Body")
            myValue = myCondition.Body
            If myValue.Contains("""") = True Then
                Me.m_postProcessingWanted = True
            End If
        End If

        lineNumber = 40
        If myCondition.EmailFromWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' The sender alternatives are ORed inside one pair of parentheses, so any one of them
            ' satisfies the From term while the other terms stay ANDed.
            conditionElement = conditionElement & "("
            myEmailAddresses = myCondition.EmailFrom()
            For i = 0 To myEmailAddresses.Count - 1
                ' Each rule entry adds up to four ORed tests: its display name against SenderName
                ' and SenderEmailAddress, then its stored address, then its exact entry ID.
                myEmailAddress = myEmailAddresses.Item(i)
                If i > 0 Then
                    conditionElement = conditionElement & " OR "
                End If
                ' The display name is tried against both SenderName and SenderEmailAddress, so a
                ' rule entry holding only an address in DisplayName still matches.
                conditionElement = conditionElement & "SenderName LIKE '%" & MakeSQLSafe(myEmailAddress.DisplayName) & "%'"
                conditionElement = conditionElement & " OR "
                conditionElement = conditionElement & "SenderEmailAddress LIKE '%" & MakeSQLSafe(myEmailAddress.DisplayName) & "%'"
                ' An entry without a stored address adds only the two display-name tests.
                If myEmailAddress.EmailAddress <> "" Then
                    conditionElement = conditionElement & " OR "
                    conditionElement = conditionElement & "SenderEmailAddress LIKE '%" & MakeSQLSafe(myEmailAddress.EmailAddress) & "%'"
                End If
                If myEmailAddress.AddressEntryId <> "" Then
                    conditionElement = conditionElement & " OR "
                    ' The entry ID is compared exactly and quoted by doubling single quotes;
                    ' MakeSQLSafe is not used here, so '*' is kept.
                    conditionElement = conditionElement & "SenderEntryID = '" & myEmailAddress.AddressEntryId.Replace("'", "''") & "'"
                End If
                myEmailAddress = Nothing
            Next
            conditionElement = conditionElement & ")"
        End If

        lineNumber = 400
        ' Each entry's display name and, when one is stored, its address are tested with LIKE
        ' against the Recipients column. Unlike the From block, there is no entry-ID test.
        If myCondition.EmailToOrCCWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            conditionElement = conditionElement & "("
            myEmailAddresses = myCondition.EmailToOrCC()
            For i = 0 To myEmailAddresses.Count - 1
                myEmailAddress = myEmailAddresses.Item(i)
                If i > 0 Then
                    conditionElement = conditionElement & " OR "
                End If
                conditionElement = conditionElement & "Recipients LIKE '%" & MakeSQLSafe(myEmailAddress.DisplayName) & "%'"
                If myEmailAddress.EmailAddress <> "" Then
                    conditionElement = conditionElement & " OR "
                    conditionElement = conditionElement & "Recipients LIKE '%" & MakeSQLSafe(myEmailAddress.EmailAddress) & "%'"
                End If
                myEmailAddress = Nothing
            Next
            conditionElement = conditionElement & ")"
            ' The query cannot tell To from CC (EmailToOrCCType), so MatchToOrCC re-checks every
            ' returned message.
            Me.m_postProcessingWanted = True
        End If

        lineNumber = 420
        ' Sent-on-behalf-of entries match the display name on the name column and the stored
        ' address on the address column, with no entry-ID test.
        If myCondition.EmailSentOnBehalfOfWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            conditionElement = conditionElement & "("
            myEmailAddresses = myCondition.EmailSentOnBehalfOf()
            For i = 0 To myEmailAddresses.Count - 1
                myEmailAddress = myEmailAddresses.Item(i)
                If i > 0 Then
                    conditionElement = conditionElement & " OR "
                End If
                conditionElement = conditionElement & "SentOnBehalfOfName LIKE '%" & MakeSQLSafe(myEmailAddress.DisplayName) & "%'"
                If myEmailAddress.EmailAddress <> "" Then
                    conditionElement = conditionElement & " OR "
                    conditionElement = conditionElement & "SentOnBehalfOfEmailAddress LIKE '%" & MakeSQLSafe(myEmailAddress.EmailAddress) & "%'"
                End If
                myEmailAddress = Nothing
            Next
            conditionElement = conditionElement & ")"
        End If

        lineNumber = 440
        ' Attachment names go through the Attachments column with the same pattern builder, so
        ' quotes and and/or/not behave as they do for Subject.
        If myCondition.AttachmentNameWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            conditionElement = conditionElement & PrepareSQLMatch(myCondition.AttachmentName, "Attachments")
            myValue = myCondition.AttachmentName
            If myValue.Contains("""") = True Then
                Me.m_postProcessingWanted = True
            End If
        End If

        lineNumber = 50

        lineNumber = 52
        ' Recipient counting, including distribution-list expansion, only happens in
        ' MatchRecipientsCount.
        If myCondition.RecipientsCountWanted = True Then
            m_postProcessingWanted = True
        End If

        ' Category adds a SQL term but does not set m_postProcessingWanted, so when nothing else
        ' asks for the per-message check, the equality test below is the only category test
        ' applied.
        If myCondition.CategoryWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' The query compares the whole Categories value for equality, while MatchCategory
            ' tests for a substring.
            conditionElement = conditionElement & "Categories = '" & Replace(myCondition.Category, "'", "''") & "'"
        End If

        lineNumber = 60
        ' Unread becomes a numeric test: UnRead <> 0 for unread and its negation for read, so any
        ' non-zero stored value counts as unread.
        If myCondition.UnreadWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            If myCondition.Unread = True Then
                conditionElement = conditionElement & "UnRead <> 0"
            Else
                conditionElement = conditionElement & "NOT UnRead <> 0"
            End If
        End If

        lineNumber = 70
        If myCondition.RepliedToWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' 102 and 103 are the values of the last-verb property treated as "replied".
            ' MatchRepliedTo tests the same pair; keep both places in step.
            If myCondition.RepliedTo = True Then
                conditionElement = conditionElement & "("
                ' The property is named by the proptag URL of PR_LAST_VERB_EXECUTED, written in
                ' hexadecimal by ToString("X") and wrapped in double quotes as a column name.
                conditionElement = conditionElement & """http://schemas.microsoft.com/mapi/proptag/0x" & _
                    Redemption.MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ = 102"
                conditionElement = conditionElement & " OR "
                conditionElement = conditionElement & """http://schemas.microsoft.com/mapi/proptag/0x" & _
                    Redemption.MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ = 103"
                conditionElement = conditionElement & ")"
            Else
                ' "Not replied" needs both inequalities joined with AND inside one group, the
                ' negation of the OR pair above.
                conditionElement = conditionElement & "("
                conditionElement = conditionElement & """http://schemas.microsoft.com/mapi/proptag/0x" & _
                    Redemption.MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ <> 102"
                conditionElement = conditionElement & " AND "
                conditionElement = conditionElement & """http://schemas.microsoft.com/mapi/proptag/0x" & _
                    Redemption.MAPITags.PR_LAST_VERB_EXECUTED.ToString("X") & """ <> 103"
                conditionElement = conditionElement & ")"
            End If
        End If

        lineNumber = 80
        If myCondition.LastModificationTimeWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' With no fromDate, the window is the last 24 hours. MatchLastModificationTime uses
            ' the same two cutoffs.
            If fromDate <> Nothing Then
                ' This bound is inclusive (>=), unlike the exclusive ReceivedTime or SentOn lower
                ' bound, and it reuses the same fromDate.
                conditionElement = conditionElement & "LastModificationTime >= '" & fromDate.ToString("yyyy/MM/dd HH:mm:ss") & "' "
            Else
                conditionElement = conditionElement & "LastModificationTime >= '" & Now.AddDays(-1).ToString("yyyy/MM/dd HH:mm:ss") & "' "
            End If
        End If

        lineNumber = 90
        If myCondition.FlagStatusWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' A FlagStatus of 0 selects every value other than 1 and 2. MatchFlagStatus instead
            ' requires FlagStatus to equal 0.
            If myCondition.FlagStatus = CTimedRuleCondition.FlagStatusValue.statusNoFlag Then
                conditionElement = conditionElement & "FlagStatus <> 1 AND FlagStatus <> 2"
            Else
                ' Any other FlagStatus value is compared for plain equality with the condition's
                ' value.
                conditionElement = conditionElement & "FlagStatus = " & myCondition.FlagStatus
            End If
        End If

        lineNumber = 92
        If myCondition.FlagDueDateOverWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' Overdue means a due date before now minus the age. With Age 2 days at 10 Jun 12:00,
            ' the term is FlagDueBy < '8 Jun 12:00'.
            myDate = Now()
            ' DateAdd applies the condition's own interval to the negated age, so Age 90 in minute
            ' units gives a cutoff 90 minutes before now.
            myOtherDate = DateAdd(myCondition.FlagDueDateOverAgeUnits, _
                Convert.ToDouble(-myCondition.FlagDueDateOverAge), Now)
            conditionElement = conditionElement & "FlagDueBy < '" & myOtherDate.ToString("yyyy/MM/dd HH:mm:ss") & "'"
        End If

        lineNumber = 94
        If myCondition.FlagDueDateUnderWanted = True Then
            If conditionElement <> "" Then
                conditionElement = conditionElement & " AND "
            End If
            ' Due soon means after now and no later than now plus the age. With Age 3 days at 10
            ' Jun 12:00, the window is 10 Jun 12:00 exclusive to 13 Jun 12:00 inclusive.
            myOtherDate = Now()
            ' Here the age is added, not subtracted, and myOtherDate holds now, so the two
            ' variables swap roles compared with the overdue block.
            myDate = DateAdd(myCondition.FlagDueDateUnderAgeUnits, _
                Convert.ToDouble(myCondition.FlagDueDateUnderAge), Now)
            conditionElement = conditionElement & "FlagDueBy > '" & myOtherDate.ToString("yyyy/MM/dd HH:mm:ss") & "' " & _
                "AND FlagDueBy <= '" & myDate.ToString("yyyy/MM/dd HH:mm:ss") & "'"
        End If
        ' On success the fragment is the whole conditionElement. It is an empty string when no
        ' SQL-expressible criterion is wanted.
        FilterBy = conditionElement
        Return FilterBy

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line number " & lineNumber & "." & "  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.FilterBy")
        Return myFilter

    End Function

    ''' <summary>
    ''' "*O'Brien*" becomes "O''Brien". The '%' wildcards come from the caller's LIKE text.
    ''' </summary>
    Private Function MakeSQLSafe(ByVal mySQLText As String) As String
        Dim myFixedSQLText As String

        ' Unlike PrepareSQLMatch, nothing is split into words here. The whole value stays one
        ' literal, spaces included, inside the caller's '%...%'.
        myFixedSQLText = mySQLText.Replace("*", "")
        myFixedSQLText = myFixedSQLText.Replace("'", "''")
        Return myFixedSQLText

    End Function

    ''' <summary>
    ''' Builds a SQL fragment from a user pattern for one column. '"big deal" budget' on Subject
    ''' gives: Subject LIKE '%big deal%' AND Subject LIKE '%budget%'. '(a or b) c' gives: (Subject
    ''' LIKE '%a%' OR Subject LIKE '%b%') AND Subject LIKE '%c%'.
    ''' </summary>
    Private Function PrepareSQLMatch(ByVal rawCondition As String, ByVal columnName As String) As String
        Dim sqlNormalSeparators() As String = {" "}
        Dim myCondition As String
        Dim myArray() As String
        Dim oneElement As String
        Dim myPrevElement As String
        Dim i As Integer
        Dim foundQuote As Boolean
        Dim didAddOrAnd As Boolean     '   False = user did not add an "And" or "Or" to the list of condition elements
        Dim lineNumber As Integer

        On Error GoTo PROC_ERR

        ' '*' is removed because LIKE already uses '%' on both sides. Single quotes are doubled so
        ' a value like O'Brien stays inside the SQL string literal.
        myCondition = rawCondition.Replace("*", "")
        myCondition = myCondition.Replace("'", "''")

        foundQuote = False
        didAddOrAnd = False
        ' Splitting on spaces with empty entries removed makes runs of spaces act as one. Each
        ' word, operator or quoted fragment becomes its own token.
        myArray = myCondition.Split(sqlNormalSeparators, StringSplitOptions.RemoveEmptyEntries)
        myCondition = ""
        myPrevElement = ""
        ' myPrevElement records the last thing emitted, and the implicit-AND test reads it, so
        ' every branch must update it.
        For i = myArray.GetLowerBound(0) To myArray.GetUpperBound(0)
            oneElement = myArray(i)
            ' The first quoted token opens the LIKE string with '%. The next quoted token closes
            ' it with %'. Words in between are copied with their spaces, so the phrase stays one
            ' literal.
            If oneElement.Contains("""") Then
                If foundQuote = True Then
                    foundQuote = False
                Else
                    foundQuote = True
                End If
                If foundQuote Then
                    ' The opening quote becomes '% and the column test starts here. The token "big
                    ' becomes Subject LIKE '%big.
                    oneElement = columnName & " LIKE " & oneElement.Replace("""", "'%")
                Else
                    ' The closing quote becomes %' and ends the literal. The leading space keeps
                    ' the last word apart from the one before it.
                    oneElement = " " & oneElement.Replace("""", "%'")
                End If
                myCondition = myCondition & oneElement
                myPrevElement = oneElement
            ElseIf foundQuote = True Then
                ' Inside a phrase, words such as or and not are copied as text, because this
                ' branch is tested before the operator branches.
                myCondition = myCondition & " " & oneElement
                myPrevElement = oneElement
            ElseIf oneElement.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                ' An explicit or/and is emitted as typed and marks the text as having operators,
                ' which the outer wrap at the end depends on.
                myCondition = myCondition & " OR "
                myPrevElement = " OR "
                didAddOrAnd = True
            ElseIf oneElement.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                myCondition = myCondition & " AND "
                myPrevElement = " AND "
                didAddOrAnd = True
            ElseIf oneElement.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                ' NOT goes before the next term without setting didAddOrAnd, so a pattern whose
                ' only operator is not is never wrapped. "not spam" gives NOT Subject LIKE
                ' '%spam%'.
                myCondition = myCondition & " NOT "
                myPrevElement = " NOT "
            Else
                ' Two terms with no operator between them are joined with AND.
                If myPrevElement <> "" And myPrevElement <> " OR " And myPrevElement <> " AND " And myPrevElement <> " NOT " Then
                    myCondition = myCondition & " AND "
                End If
                ' A token holds either an opening or a closing parenthesis. The parenthesis is
                ' moved outside the LIKE literal so it groups terms instead of becoming part of
                ' the search text.
                If oneElement.Contains("(") Then
                    oneElement = oneElement.Replace("(", "")
                    ' "(a" gives (Subject LIKE '%a%', with the parenthesis now outside the
                    ' literal.
                    myCondition = myCondition & "(" & columnName & " LIKE '%" & oneElement & "%'"
                ElseIf oneElement.Contains(")") Then
                    oneElement = oneElement.Replace(")", "")
                    ' "b)" gives Subject LIKE '%b%'), closing the group opened by an earlier "("
                    ' token.
                    myCondition = myCondition & columnName & " LIKE '%" & oneElement & "%')"
                Else
                    myCondition = myCondition & columnName & " LIKE '%" & oneElement & "%'"
                End If
                myPrevElement = oneElement
            End If
        Next
        ' AND binds tighter than OR. Without these parentheses, "a OR b" would loosen the other
        ' conditions ANDed to it by FilterBy. Count is read from the rule's main Condition even
        ' when this call builds the exception filter.
        If didAddOrAnd = True AndAlso Me.Condition.Count() > 1 Then
            myCondition = "(" & myCondition & ")"
        End If

        ' On success the built text is returned. An empty or all-space pattern produces no tokens
        ' and so an empty string.
        PrepareSQLMatch = myCondition
        Exit Function

' The function value is never set on this path, so an error returns Nothing.
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.PrepareSQLMatch")
        YSUtil_MsgBox("More Information: ConditionElement: " & columnName & "; condition: " & rawCondition, _
                MsgBoxResult.Ok, "TimedEmailOrganizer.PrepareSQLMatch")

    End Function

    ''' <summary>
    ''' ErrorText is passed ByVal. Everything appended to it here stays local, and the caller's
    ''' string is unchanged.
    ''' </summary>
    Public Function MeetsConditions(ByVal myRDOMail As Redemption.RDOMail, ByVal ErrorText As String, Optional ByVal fromDate As Date = Nothing) As Boolean
        Dim myAnswer As Boolean
        Dim matchedAge As Boolean
        Dim matchedSubject As Boolean
        Dim matchedBody As Boolean
        Dim matchedFromList As Boolean
        Dim matchedToOrCCList As Boolean
        Dim matchedSentOnBehalfOfList As Boolean
        Dim matchedAttachmentNameContainsList As Boolean
        Dim matchedHasAttachments As Boolean
        Dim matchedRecipientsCount As Boolean
        Dim matchedUnread As Boolean
        Dim matchedCategory As Boolean
        Dim matchedRepliedTo As Boolean
        Dim matchedLastModificationTime As Boolean
        Dim matchedFlagStatus As Boolean
        Dim matchedFlagDueDateOver As Boolean
        Dim matchedFlagDueDateUnder As Boolean
        Dim matchedAllCondition As Boolean

        Dim matchedExceptionAge As Boolean
        Dim matchedExceptionSubject As Boolean
        Dim matchedExceptionBody As Boolean
        Dim matchedExceptionFromList As Boolean
        Dim matchedExceptionToOrCCList As Boolean
        Dim matchedExceptionSentOnBehalfOfList As Boolean
        Dim matchedExceptionAttachmentNameContainsList As Boolean
        Dim matchedExceptionHasAttachments As Boolean
        Dim matchedExceptionRepliedTo As Boolean
        Dim matchedExceptionRecipientsCount As Boolean
        Dim matchedExceptionUnread As Boolean
        Dim matchedExceptionLastModificationTime As Boolean
        Dim matchedExceptionFlagStatus As Boolean
        Dim matchedExceptionFlagDueDateOver As Boolean
        Dim matchedExceptionFlagDueDateUnder As Boolean
        Dim matchedAllExceptionCondition As Boolean

        On Error GoTo PROC_ERR

        ' myAnswer starts False and becomes True only after every condition check has passed, so
        ' any path that skips that assignment reports no match.
        myAnswer = False
        ' Every check runs, because the results are combined with And, not AndAlso. Each Match*
        ' helper returns True when its own Wanted flag is off, so unused criteria never block a
        ' match.
        matchedAge = MatchAge(m_condition, myRDOMail)
        matchedSubject = MatchSubject(m_condition, myRDOMail)
        matchedBody = MatchBody(m_condition, myRDOMail)
        matchedFromList = MatchFrom(m_condition, myRDOMail)
        matchedToOrCCList = MatchToOrCC(m_condition, myRDOMail)
        matchedSentOnBehalfOfList = MatchSentOnBehalfOf(m_condition, myRDOMail)
        matchedAttachmentNameContainsList = MatchAttachmentNameContains(m_condition, myRDOMail)
        matchedHasAttachments = MatchHasAttachments(m_condition, myRDOMail)
        matchedRecipientsCount = MatchRecipientsCount(m_condition, myRDOMail)
        matchedUnread = MatchUnread(m_condition, myRDOMail)
        matchedCategory = MatchCategory(m_condition, myRDOMail)
        matchedRepliedTo = MatchRepliedTo(m_condition, myRDOMail)
        matchedLastModificationTime = MatchLastModificationTime(m_condition, myRDOMail, fromDate)
        matchedFlagStatus = MatchFlagStatus(m_condition, myRDOMail)
        matchedFlagDueDateOver = MatchFlagDueDateOver(m_condition, myRDOMail)
        matchedFlagDueDateUnder = MatchFlagDueDateUnder(m_condition, myRDOMail)

        ' Sixteen condition results feed this And. Leaving one out of the expression would stop
        ' that criterion from filtering, even though its check still runs above.
        matchedAllCondition = matchedAge And matchedSubject And matchedBody And matchedFromList And matchedToOrCCList _
            And matchedSentOnBehalfOfList And matchedAttachmentNameContainsList And matchedHasAttachments _
            And matchedUnread And matchedCategory And matchedRepliedTo And matchedLastModificationTime And matchedFlagStatus _
            And matchedFlagDueDateOver And matchedFlagDueDateUnder And matchedRecipientsCount
        If matchedAllCondition = True Then
            myAnswer = True
            ' Exceptions are only evaluated after all conditions pass. An empty exception text
            ' means there is no exception, and the answer stays True.
            If m_exception.AsText() <> "" Then
                ' Category is not among the exception checks, even though it is among the
                ' condition checks.
                matchedExceptionAge = MatchAge(m_exception, myRDOMail)
                matchedExceptionSubject = MatchSubject(m_exception, myRDOMail)
                matchedExceptionBody = MatchBody(m_exception, myRDOMail)
                matchedExceptionFromList = MatchFrom(m_exception, myRDOMail)
                matchedExceptionToOrCCList = MatchToOrCC(m_exception, myRDOMail)
                matchedExceptionSentOnBehalfOfList = MatchSentOnBehalfOf(m_exception, myRDOMail)
                matchedExceptionAttachmentNameContainsList = MatchAttachmentNameContains(m_exception, myRDOMail)
                matchedExceptionHasAttachments = MatchHasAttachments(m_exception, myRDOMail)
                matchedExceptionRecipientsCount = MatchRecipientsCount(m_exception, myRDOMail)
                matchedExceptionUnread = MatchUnread(m_exception, myRDOMail)
                matchedExceptionRepliedTo = MatchRepliedTo(m_exception, myRDOMail)
                matchedExceptionLastModificationTime = MatchLastModificationTime(m_exception, myRDOMail, fromDate)
                matchedExceptionFlagStatus = MatchFlagStatus(m_exception, myRDOMail)
                matchedExceptionFlagDueDateOver = MatchFlagDueDateOver(m_exception, myRDOMail)
                matchedExceptionFlagDueDateUnder = MatchFlagDueDateUnder(m_exception, myRDOMail)
                ' Fifteen exception results are combined the same way. Unwanted exception criteria
                ' return True, so this value depends only on the criteria the exception set turns
                ' on.
                matchedAllExceptionCondition = matchedExceptionAge And matchedExceptionSubject And matchedExceptionBody _
                    And matchedExceptionFromList And matchedExceptionToOrCCList And matchedExceptionSentOnBehalfOfList _
                    And matchedExceptionAttachmentNameContainsList And matchedExceptionHasAttachments _
                    And matchedExceptionUnread And matchedExceptionRepliedTo And matchedExceptionLastModificationTime _
                    And matchedExceptionFlagStatus And matchedExceptionFlagDueDateOver And matchedExceptionFlagDueDateUnder _
                    And matchedExceptionRecipientsCount
                ' An exception cancels the match only when every wanted exception criterion
                ' matches.
                If matchedAllExceptionCondition Then
                    myAnswer = False
                End If
            End If
        End If

        ' A failing message falls through to logging that records which condition checks were
        ' False. The return value is still myAnswer.
        If matchedAllCondition = True Then
            ' Only the passing-conditions path returns here. The value is False when an exception
            ' cancelled the match.
            WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer)
            Return myAnswer
        Else
            ' ErrorText collects the names of the failed checks separated by spaces, for example
            ' "Meets Conditions = False for matchedSubject matchedUnread ".
            ErrorText = "Meets Conditions = False for "
            If matchedAge = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedAge: " & matchedAge)
                ErrorText = ErrorText & "matchedAge "
            End If
            If matchedSubject = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedSubject: " & matchedSubject)
                ErrorText = ErrorText & "matchedSubject "
            End If
            If matchedBody = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedBody: " & matchedBody)
                ErrorText = ErrorText & "matchedBody "
            End If
            If matchedFromList = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedFrom: " & matchedFromList)
                ErrorText = ErrorText & "matchedFrom "
            End If
            If matchedToOrCCList = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedToOrCC: " & matchedToOrCCList)
                ErrorText = ErrorText & "matchedToOrCC "
            End If
            If matchedSentOnBehalfOfList = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedSentOnBehalfOf: " & matchedSentOnBehalfOfList)
                ErrorText = ErrorText & "matchedSentOnBehalfOf "
            End If
            If matchedAttachmentNameContainsList = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedAttachmentNameContains: " & matchedAttachmentNameContainsList)
                ErrorText = ErrorText & "matchedAttachmentNameContains "
            End If
            If matchedHasAttachments = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedHasAttachments: " & matchedHasAttachments)
                ErrorText = ErrorText & "matchedHasAttachments "
            End If
            If matchedRecipientsCount = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedRecipientsCount: " & matchedRecipientsCount)
                ErrorText = ErrorText & "matchedRecipientsCount "
            End If
            If matchedUnread = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedUnread: " & matchedUnread)
                ErrorText = ErrorText & "matchedUnread "
            End If
            If matchedRepliedTo = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedRepliedTo: " & matchedRepliedTo)
                ErrorText = ErrorText & "matchedRepliedTo "
            End If
            If matchedLastModificationTime = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedLastModificationTime: " & matchedLastModificationTime)
                ErrorText = ErrorText & "matchedLastModificationTime "
            End If
            If matchedFlagStatus = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedFlagStatus: " & matchedFlagStatus)
                ErrorText = ErrorText & "matchedFlagStatus "
            End If
            If matchedFlagDueDateOver = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedFlagDueDateOver: " & matchedFlagDueDateOver)
                ErrorText = ErrorText & "matchedFlagDueDateOver "
            End If
            If matchedFlagDueDateUnder = False Then
                WriteToDebugLog("MeetsConditions", "MeetsConditions: " & myAnswer & "; matchedFlagDueDateUnder: " & matchedFlagDueDateUnder)
                ErrorText = ErrorText & "matchedFlagDueDateUnder "
            End If

            ' With no exception set, the function ends here with False.
            If m_exception.AsText() = "" Then
                Return myAnswer
            Else
                ErrorText = ErrorText & "Meets Exception Conditions = False for "
                If matchedAge = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionAge: " & matchedExceptionAge)
                    ErrorText = ErrorText & "matchedExceptionAge "
                End If
                If matchedSubject = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionSubject: " & matchedExceptionSubject)
                    ErrorText = ErrorText & "matchedExceptionSubject "
                End If
                If matchedBody = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionBody: " & matchedExceptionBody)
                    ErrorText = ErrorText & "matchedExceptionBody "
                End If
                If matchedFromList = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionFrom: " & matchedExceptionFromList)
                    ErrorText = ErrorText & "matchedExceptionFrom "
                End If
                If matchedToOrCCList = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionToOrCC: " & matchedExceptionToOrCCList)
                    ErrorText = ErrorText & "matchedExceptionToOrCC "
                End If
                If matchedSentOnBehalfOfList = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionSentOnBehalfOf: " & matchedExceptionSentOnBehalfOfList)
                    ErrorText = ErrorText & "matchedExceptionSentOnBehalfOf "
                End If
                If matchedAttachmentNameContainsList = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionAttachmentNameContains: " & matchedExceptionAttachmentNameContainsList)
                    ErrorText = ErrorText & "matchedExceptionAttachmentNameContains "
                End If
                If matchedHasAttachments = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionHasAttachments: " & matchedExceptionHasAttachments)
                    ErrorText = ErrorText & "matchedExceptionHasAttachments "
                End If
                If matchedRecipientsCount = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionRecipientsCount: " & matchedExceptionRecipientsCount)
                    ErrorText = ErrorText & "matchedExceptionRecipientsCount "
                End If
                If matchedUnread = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionUnread: " & matchedExceptionUnread)
                    ErrorText = ErrorText & "matchedExceptionUnread "
                End If
                If matchedRepliedTo = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionRepliedTo: " & matchedExceptionRepliedTo)
                    ErrorText = ErrorText & "matchedExceptionRepliedTo "
                End If
                If matchedLastModificationTime = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionLastModificationTime: " & matchedExceptionLastModificationTime)
                    ErrorText = ErrorText & "matchedExceptionLastModificationTime "
                End If
                If matchedFlagStatus = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionFlagStatus: " & matchedExceptionFlagStatus)
                    ErrorText = ErrorText & "matchedExceptionFlagStatus "
                End If
                If matchedFlagDueDateOver = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionFlagDueDateOver: " & matchedExceptionFlagDueDateOver)
                    ErrorText = ErrorText & "matchedExceptionFlagDueDateOver "
                End If
                If matchedFlagDueDateUnder = False Then
                    WriteToDebugLog("MeetsConditions", "MeetsExceptionConditions " & matchedAllExceptionCondition & "; matchedExceptionFlagDueDateUnder: " & matchedExceptionFlagDueDateUnder)
                    ErrorText = ErrorText & "matchedExceptionFlagDueDateUnder "
                End If
                ' Every path through this branch returns myAnswer, which is still False.
                Return myAnswer
            End If
        End If

' An error before myAnswer is set returns False, so the message is treated as not matching.
PROC_ERR:
        ' The error box shows the reason and, when a message is at hand, its subject, so the user
        ' can find the message that broke the check.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.MeetsConditions")
        If myRDOMail IsNot Nothing Then
            YSUtil_MsgBox("More Information: Working on email with subject '" & myRDOMail.Subject & "'", MsgBoxResult.Ok, _
                "TimedEmailOrganizer.MeetsConditions")
        End If
        Return myAnswer
    End Function

    ''' <summary>
    ''' Each Match* function below that uses Exit Function never assigns its own function name, so
    ''' Exit Function returns the Boolean default, False. Only "Return True" or PROC_EXIT give True.
    ''' </summary>
    Private Function MatchAge(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim myDate As Date
        Dim myOtherDate As Date

        On Error GoTo PROC_ERR

        ' Starting at True makes an unwanted criterion pass. The wanted branch sets False first,
        ' so an error inside it returns a failure through PROC_EXIT. The other Match* functions
        ' follow the same pattern.
        myAnswer = True
        If myCondition.AgeWanted = True Then
            myAnswer = False
            ' A message without ReceivedByEntryID, such as a sent item, is dated by SentOn instead
            ' of ReceivedTime.
            If myRDOMail.ReceivedByEntryID <> "" Then
                myDate = myRDOMail.ReceivedTime()
            Else
                myDate = myRDOMail.SentOn()
            End If
            ' The cutoff is now minus Age in AgeUnits. With Age 7 days at 20 Mar 12:00, the cutoff
            ' is 13 Mar 12:00. A message from 14 Mar fails and one from 12 Mar passes, so only
            ' messages at least Age old match.
            myOtherDate = DateAdd(myCondition.AgeUnits, _
                Convert.ToDouble(-myCondition.Age), Now)
            If myDate > myOtherDate Then
                Exit Function
            End If
        End If
        ' Reached when Age is not wanted or the message is old enough.
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchAge")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Only one leading '*' is removed. The rest of the pattern goes to Match.
    ''' </summary>
    Private Function MatchSubject(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim theCriteria As String
        Dim myValue As String

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.SubjectWanted = True Then
            myAnswer = False
            theCriteria = myCondition.Subject
            If theCriteria.StartsWith("*") Then
                theCriteria = theCriteria.Substring(1)
            End If
            ' Match returns False for empty text, so a message with an empty subject fails any
            ' wanted subject condition.
            myValue = myRDOMail.Subject
            Return Match(myValue, theCriteria)
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchSubject")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Checks the Body criterion against the message text chosen by its body format, after the same
    ''' leading-'*' trim as MatchSubject. Returns True when Body is not wanted, False on an error
    ''' once it is wanted, and otherwise the result of Match.
    ''' </summary>
    Private Function MatchBody(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim theCriteria As String
        Dim myValue As String
        Dim lineNumber As Integer

        On Error GoTo PROC_ERR

        lineNumber = 2
        myAnswer = True
        If myCondition.BodyWanted = True Then
            lineNumber = 4
            myAnswer = False
            theCriteria = myCondition.Body
            lineNumber = 6
            If theCriteria.StartsWith("*") Then
                theCriteria = theCriteria.Substring(1)
            End If

            lineNumber = 8
            ' The text of the message's own format is searched. For HTML and RTF this includes
            ' markup, so a phrase split by a tag or control word is not found.
            If myRDOMail.BodyFormat = Redemption.rdoBodyFormat.olFormatPlain Then
                myValue = myRDOMail.Body
            ElseIf myRDOMail.BodyFormat = Redemption.rdoBodyFormat.olFormatHTML Then
                myValue = myRDOMail.HTMLBody
            ElseIf myRDOMail.BodyFormat = Redemption.rdoBodyFormat.olFormatRichText Then
                myValue = myRDOMail.RTFBody
            Else
                ' An unrecognised body format falls back to the plain Body text.
                myValue = myRDOMail.Body
            End If

            lineNumber = 10
            Return Match(myValue, theCriteria)
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ". Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchBody")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Tries each rule address in order, against SenderName (A), SenderEmailAddress (B, D) and the
    ''' sender's SMTP address (C, E), and stops at the first Match hit.
    ''' </summary>
    Private Function MatchFrom(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim theCriteria As String
        Dim myValue As String
        Dim myEmailAddress As CRDORecipient
        Dim myEmailAddresses As CRDORecipients

        On Error GoTo PROC_ERR

        ' True when no sender criterion is wanted. Once it is wanted, an empty rule list leaves
        ' the answer False because the loop never runs.
        myAnswer = True
        If myCondition.EmailFromWanted = False Then
            GoTo PROC_EXIT
        End If
        myAnswer = False
        myEmailAddresses = myCondition.EmailFrom
        For i = 0 To myEmailAddresses.Count - 1
            myEmailAddress = myEmailAddresses.Item(i)
            ' The display name is tried against all the sender values first. The stored address is
            ' tried only after that.
            theCriteria = myEmailAddress.DisplayName

            '   SenderName
            myValue = myRDOMail.SenderName()
            ' Step A compares the display name with the sender's display name. A hit ends the
            ' search over all entries at once.
            WriteToLog("MatchFrom", "A) Now examining " & myValue & " vs " & theCriteria)
            If Match(myValue, theCriteria) Then
                myAnswer = True
                Exit For
            End If

            '   Sender.Address()
            myValue = myRDOMail.SenderEmailAddress()
            WriteToLog("MatchFrom", "B) Now examining " & myValue & " vs " & theCriteria)
            ' When CompareFilter fails, myAnswer keeps this Match result. After the loop, the
            ' function returns the Match result of the last step that ran.
            myAnswer = Match(myValue, theCriteria)
            If Match(myValue, theCriteria) Then
                myAnswer = True
                Exit For
            End If
            ' Sender can be Nothing, so the SMTP steps are skipped rather than dereferenced.
            If myRDOMail.Sender IsNot Nothing Then
                ' Step C compares against the sender's SMTPAddress, a second form of the address
                ' besides SenderEmailAddress.
                myValue = myRDOMail.Sender.SMTPAddress()
                WriteToLog("MatchFrom", "C) Now examining " & myValue & " vs " & theCriteria)
                myAnswer = Match(myValue, theCriteria)
                If Match(myValue, theCriteria) Then
                    myAnswer = True
                    Exit For
                End If
            End If

            ' Steps D and E repeat B and C with the stored address in place of the display name,
            ' and run only when an address was stored.
            If myEmailAddress.EmailAddress <> "" Then
                theCriteria = myEmailAddress.EmailAddress

                '   Sender.Address()
                myValue = myRDOMail.SenderEmailAddress()
                WriteToLog("MatchFrom", "D) Now examining " & myValue & " vs " & theCriteria)
                myAnswer = Match(myValue, theCriteria)
                If Match(myValue, theCriteria) Then
                    myAnswer = True
                    Exit For
                End If
                If myRDOMail.Sender IsNot Nothing Then
                    myValue = myRDOMail.Sender.SMTPAddress()
                    WriteToLog("MatchFrom", "E) Now examining " & myValue & " vs " & theCriteria)
                    myAnswer = Match(myValue, theCriteria)
                    If Match(myValue, theCriteria) Then
                        myAnswer = True
                        Exit For
                    End If
                End If
            End If

            myEmailAddress = Nothing
        Next
        myEmailAddresses = Nothing

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchFrom")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Passes when any recipient matches any rule entry by display name or SMTP address, subject to
    ''' EmailToOrCCType. Type 0 accepts any recipient; types 1 and 2 must equal the recipient's
    ''' Type.
    ''' </summary>
    Private Function MatchToOrCC(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim theCriteria As String
        Dim theEmailAddress As String
        Dim myValue As String
        Dim myEmailAddress As CRDORecipient
        Dim myEmailAddresses As CRDORecipients
        Dim oneRecipient As Redemption.RDORecipient
        Dim oneRecipients As Redemption.RDORecipients

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.EmailToOrCCWanted = False Then
            GoTo PROC_EXIT
        End If

        myAnswer = False
        myEmailAddresses = myCondition.EmailToOrCC
        For i = 0 To myEmailAddresses.Count - 1
            myEmailAddress = myEmailAddresses.Item(i)
            theCriteria = myEmailAddress.DisplayName
            ' A name without wildcards becomes a contains pattern: "Smith" turns into "*Smith*".
            If theCriteria.Contains("*") = False And theCriteria.Contains("?") = False Then theCriteria = "*" & theCriteria & "*"
            theEmailAddress = myEmailAddress.EmailAddress
            ' With no stored address, the address test reuses the display-name pattern.
            If theEmailAddress = "" Then theEmailAddress = theCriteria
            ' The message's recipients are re-read for every rule entry. Each recipient is tested
            ' by name first and then by address.
            oneRecipients = myRDOMail.Recipients
            ' Redemption recipient collections are 1-based.
            For j = 1 To oneRecipients.Count
                oneRecipient = oneRecipients.Item(j)
                myValue = oneRecipient.Name
                WriteToLog("MatchToOrCC", "Email Recipient: " & myValue & "; ; Type: " & oneRecipient.Type)
                If Match(myValue, theCriteria) Then
                    ' Type 1 requires olTo and type 2 requires olCC. A name hit on a recipient of
                    ' the wrong type falls through to the address test and then to the next
                    ' recipient.
                    If myCondition.EmailToOrCCType = 0 Then
                        myAnswer = True
                        Exit For
                    ElseIf myCondition.EmailToOrCCType = 1 AndAlso oneRecipient.Type = Redemption.rdoMailRecipientType.olTo Then
                        myAnswer = True
                        Exit For
                    ElseIf myCondition.EmailToOrCCType = 2 AndAlso oneRecipient.Type = Redemption.rdoMailRecipientType.olCC Then
                        myAnswer = True
                        Exit For
                    End If
                End If
                ' The address comes from GetRecipientSMTPAddress, which falls back to the
                ' recipient's name, so this second test can also hit on a name.
                myValue = Me.GetRecipientSMTPAddress(oneRecipient)
                WriteToLog("MatchToOrCC", "Email Address: " & myValue & "; Rule Address: " & theEmailAddress)
                If Match(myValue, theEmailAddress) Then
                    If myCondition.EmailToOrCCType = 0 Then
                        myAnswer = True
                        Exit For
                    ElseIf myCondition.EmailToOrCCType = 1 AndAlso oneRecipient.Type = Redemption.rdoMailRecipientType.olTo Then
                        myAnswer = True
                        Exit For
                    ElseIf myCondition.EmailToOrCCType = 2 AndAlso oneRecipient.Type = Redemption.rdoMailRecipientType.olCC Then
                        myAnswer = True
                        Exit For
                    End If
                End If
                oneRecipient = Nothing
            Next
            oneRecipients = Nothing
            ' Stops after the first rule address that matched. The inner Exit For only leaves the
            ' recipient loop.
            If myAnswer = True Then
                Exit For
            End If
        Next
        myEmailAddresses = Nothing

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchToOrCC")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Same pattern rules as MatchToOrCC, applied to SentOnBehalfOfName and
    ''' SentOnBehalfOfEmailAddress.
    ''' </summary>
    Private Function MatchSentOnBehalfOf(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim theCriteria As String
        Dim theEmailAddress As String
        Dim myValue As String
        Dim myEmailAddress As CRDORecipient
        Dim myEmailAddresses As CRDORecipients


        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.EmailSentOnBehalfOfWanted = False Then
            GoTo PROC_EXIT
        End If

        myAnswer = False
        myEmailAddresses = myCondition.EmailSentOnBehalfOf
        For i = 0 To myEmailAddresses.Count - 1
            myEmailAddress = myEmailAddresses.Item(i)
            theCriteria = myEmailAddress.DisplayName
            If theCriteria.Contains("*") = False And theCriteria.Contains("?") = False Then theCriteria = "*" & theCriteria & "*"
            theEmailAddress = myEmailAddress.EmailAddress
            ' An empty address falls back to the name pattern, which is never empty after
            ' wrapping, so the address test below always runs.
            If theEmailAddress = "" Then theEmailAddress = theCriteria
            '   SentOnBehalfOfName
            myValue = myRDOMail.SentOnBehalfOfName()
            ' Name first. A hit here ends the search over all entries.
            If Match(myValue, theCriteria) Then
                myAnswer = True
                Exit For
            End If

            If theEmailAddress <> "" Then
                '   SentOnBehalfOfEmailAddress
                myValue = myRDOMail.SentOnBehalfOfEmailAddress
                If Match(myValue, theEmailAddress) Then
                    myAnswer = True
                    Exit For
                End If
            End If
        Next
        myEmailAddresses = Nothing

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchSentOnBehalfOf")
        GoTo PROC_EXIT

    End Function
    ''' <summary>
    ''' Passes when any visible attachment's name matches the pattern. DisplayName is used, and
    ''' FileName when DisplayName is empty.
    ''' </summary>
    Private Function MatchAttachmentNameContains(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim theCriteria As String
        Dim theName As String
        Dim oneAttachment As Redemption.RDOAttachment
        Dim oneAttachments As Redemption.RDOAttachments

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.AttachmentNameWanted = False Then
            GoTo PROC_EXIT
        End If
        myAnswer = False

        theCriteria = myCondition.AttachmentName
        ' Same leading-'*' trim as MatchSubject, so "*.pdf" and ".pdf" act the same. Match escapes
        ' the dot, so it matches only a literal ".pdf".
        If theCriteria.StartsWith("*") Then
            theCriteria = theCriteria.Substring(1)
        End If
        oneAttachments = myRDOMail.Attachments
        ' Attachments are numbered from 1. With none, the loop does not run and a wanted condition
        ' fails.
        For i = 1 To oneAttachments.Count
            oneAttachment = oneAttachments.Item(i)
            ' Hidden attachments are left out here and in MatchHasAttachments.
            If oneAttachment.Hidden = False Then
                If oneAttachment.DisplayName <> "" Then
                    theName = oneAttachment.DisplayName
                Else
                    theName = oneAttachment.FileName
                End If
                ' myAnswer holds the result for the last visible attachment tested, so True is
                ' returned only when the loop stopped on a hit.
                myAnswer = Match(theName, theCriteria)
                If myAnswer = True Then
                    oneAttachment = Nothing
                    Exit For
                End If
            End If
            oneAttachment = Nothing
        Next
        oneAttachments = Nothing

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchAttachmentNameContains")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' HasAttachments selects the comparison: 0 means at least, 1 at most, 2 exactly
    ''' HasAttachmentsCount visible attachments. With 2 attachments and a count of 3, only case 1
    ''' passes. Any other value gives False.
    ''' </summary>
    Private Function MatchHasAttachments(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim attachmentCount As Integer
        Dim wantedAttachmentCount As Integer
        Dim oneAttachments As Redemption.RDOAttachments

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.HasAttachmentsWanted = False Then
            GoTo PROC_EXIT
        End If
        myAnswer = False

        oneAttachments = myRDOMail.Attachments
        wantedAttachmentCount = myCondition.HasAttachmentsCount
        ' Only visible attachments are counted. Three attachments with one Hidden give a count of
        ' 2.
        For i = 1 To oneAttachments.Count
            If oneAttachments.Item(i).Hidden = False Then
                attachmentCount = attachmentCount + 1
            End If
        Next

        ' attachmentCount starts at 0, so a message with no visible attachments meets case 0 only
        ' when HasAttachmentsCount is 0 or less.
        Select Case myCondition.HasAttachments
            Case 0
                If attachmentCount >= wantedAttachmentCount Then
                    myAnswer = True
                End If
            Case 1
                If attachmentCount <= wantedAttachmentCount Then
                    myAnswer = True
                End If
            Case 2
                If attachmentCount = wantedAttachmentCount Then
                    myAnswer = True
                End If
        End Select
        oneAttachments = Nothing

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchHasAttachments")
        GoTo PROC_EXIT

    End Function
    ''' <summary>
    ''' RecipientsCount selects the comparison: 0 means at least, 1 at most, 2 exactly
    ''' RecipientsCountNum. A message with no recipients never passes, whatever the comparison.
    ''' </summary>
    Private Function MatchRecipientsCount(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim recipientListCount As Integer

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.RecipientsCountWanted = False Then
            GoTo PROC_EXIT
        End If
        myAnswer = False

        ' RecipientsDLCount chooses between expanded list members and the raw recipient count.
        If myCondition.RecipientsDLCount = True Then
            ' With DL counting on, each distribution list counts as its members rather than as one
            ' recipient.
            recipientListCount = CountEmailAdressesInDLs(myRDOMail)
        Else
            recipientListCount = myRDOMail.Recipients.Count()
        End If
        If recipientListCount = 0 Then GoTo PROC_EXIT
        ' With RecipientsCountNum 5 and 3 recipients, case 0 fails, case 1 passes and case 2
        ' fails. A value other than 0, 1 or 2 falls through to PROC_EXIT with False.
        Select Case myCondition.RecipientsCount
            Case 0
                If recipientListCount < myCondition.RecipientsCountNum Then
                    Exit Function
                End If
                Return True

            Case 1
                If recipientListCount > myCondition.RecipientsCountNum Then
                    Exit Function
                End If
                Return True

            Case 2
                If recipientListCount <> myCondition.RecipientsCountNum Then
                    Exit Function
                End If
                Return True
        End Select

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchHasAttachments")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Counts recipients with distribution lists expanded to their members. Results are cached by
    ''' list display name in SharedGlobals.m_DLcache and shared across rules and messages.
    ''' </summary>
    Private Function CountEmailAdressesInDLs(ByVal myRDOMail As Redemption.RDOMail) As Integer
        Dim myRDORecipients As Redemption.RDORecipients = Nothing
        Dim totalCount As Integer = 0
        Dim i As Integer
        Dim j As Integer
        Dim myLineNumber As Integer

        Try
            myLineNumber = 2

            ' Recipients are read once. Each entry's AddressEntry is then asked whether it has
            ' Members.
            myRDORecipients = myRDOMail.Recipients()
            myLineNumber = 6

            ' The loop runs from the last recipient to the first. The order does not change the
            ' total.
            For i = myRDORecipients.Count To 1 Step -1
                myLineNumber = 8

                myLineNumber = 10

                ' A recipient whose address entry has a Members collection is expanded. Any other
                ' recipient counts as one.
                If myRDORecipients.Item(i).AddressEntry.Members IsNot Nothing Then
                    ' The cache is keyed by the recipient's display name, so a later recipient
                    ' with the same name reuses the stored count, even in another message.
                    If SharedGlobals.m_DLcache.ContainsKey(myRDORecipients.Item(i).Name) = False Then
                        myLineNumber = 12
                        ' countBefore separates this list's share from the running total. After
                        ' one plain recipient the total is 1; a list of 3 plain members plus a
                        ' nested list of 2 raises it to 7, and 6 is cached.
                        Dim countBefore As Integer = totalCount

                        ' A member that is itself a list is counted by FindTotalDLAdressesCount,
                        ' which adds one for the nested list as well as its members.
                        For j = 1 To myRDORecipients.Item(i).AddressEntry.Members.Count
                            Dim myMember As Redemption.RDOAddressEntry = myRDORecipients.Item(i).AddressEntry.Members.Item(j)
                            If myMember.Members() IsNot Nothing Then
                                totalCount += Me.FindTotalDLAdressesCount(myMember)
                            Else
                                totalCount += 1
                            End If
                        Next

                        ' TryAdd stores the list's own count, without the recipients counted
                        ' earlier in this loop. A name already in the cache is not overwritten.
                        SharedGlobals.m_DLcache.TryAdd(myRDORecipients.Item(i).Name, totalCount - countBefore)
                    Else
                        Dim savedValue As Integer

                        SharedGlobals.m_DLcache.TryGetValue(myRDORecipients.Item(i).Name, savedValue)
                        ' A cached list adds its stored count without reading the address book. If
                        ' the key is missing, TryGetValue leaves savedValue at 0.
                        totalCount += savedValue
                    End If

                    myLineNumber = 16
                Else
                    ' A recipient whose address entry has no Members collection counts as one.
                    totalCount += 1
                End If
            Next
            myLineNumber = 18
            myRDORecipients = Nothing

            Return totalCount

        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, _
                MsgBoxResult.Ok, _
                "TimedEmailOrganizer.ExpandAllContactGroupsInToField")
            myRDORecipients = Nothing
            ' On any failure the plain recipient count is returned, so every list then counts as a
            ' single recipient.
            Return myRDOMail.Recipients.Count()
        End Try

    End Function
    ''' <summary>
    ''' total starts at 1, so the nested list itself is counted. A nested list with 3 plain members
    ''' returns 4, and with one more nested list of 2 members it returns 1 + 3 + 3 = 7.
    ''' </summary>
    Public Function FindTotalDLAdressesCount(ByVal MemberAddressEntry As Redemption.RDOAddressEntry) As Integer
        Dim i As Integer
        Dim total As Integer = 1
        Dim myLineNumber As Integer

        Try
            myLineNumber = 2
            ' Each nested list recurses, so the depth of the call chain follows the depth of list
            ' nesting.
            For i = 1 To MemberAddressEntry.Members.Count
                myLineNumber = 4
                If MemberAddressEntry.Members.Item(i).Members Is Nothing = False Then
                    myLineNumber = 6
                    total += FindTotalDLAdressesCount(MemberAddressEntry.Members.Item(i))
                Else
                    myLineNumber = 8
                    total += 1
                End If
            Next

        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, _
                MsgBoxResult.Ok, _
                "TimedEmailOrganizer.FindTotalDLAdressesCount")
            ' On error the partial total is returned, with the nested list itself still counted.
            Return total
        End Try

        Return total

    End Function

    Private Function MatchUnread(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.UnreadWanted = True Then
            myAnswer = False
            ' Boolean comparison with the message's UnRead flag: a rule that asks for unread
            ' rejects a read message, and a rule that asks for read rejects an unread one.
            If myCondition.Unread <> myRDOMail.UnRead Then
                Return myAnswer
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchUnread")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' The substring test is case-sensitive and unanchored. Category "Red" matches "Red, Urgent"
    ''' and also "Reddish".
    ''' </summary>
    Private Function MatchCategory(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim rdoCategories As String

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.CategoryWanted = True Then
            myAnswer = False
            rdoCategories = myRDOMail.Categories
            ' A message whose Categories is Nothing fails without Contains being called.
            If rdoCategories Is Nothing OrElse rdoCategories.Contains(myCondition.Category) = False Then
                Return myAnswer
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchUnread")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' The property is read by its proptag URL. A missing or non-numeric value leaves
    ''' lastVerbExecuted at 0.
    ''' </summary>
    Private Function MatchRepliedTo(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim myProperty As Object
        Dim lastVerbExecuted As Integer

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.RepliedToWanted = True Then
            myAnswer = False
            myProperty = myRDOMail("http://schemas.microsoft.com/mapi/proptag/0x" & _
                Redemption.MAPITags.PR_LAST_VERB_EXECUTED.ToString("X"))
            If IsNumeric(myProperty) Then
                lastVerbExecuted = CInt(myProperty)
            End If

            ' "Replied" needs the last verb to equal either reply constant. "Not replied" passes
            ' for any other value, including 0 when the property is missing.
            If myCondition.RepliedTo Then
                If Not (lastVerbExecuted = CTimedRuleAction.m_lastVerbReplyToSender Or lastVerbExecuted = CTimedRuleAction.m_lastVerbReplyToAll) Then
                    Return myAnswer
                End If
            Else
                If lastVerbExecuted = CTimedRuleAction.m_lastVerbReplyToSender Or lastVerbExecuted = CTimedRuleAction.m_lastVerbReplyToAll Then
                    Return myAnswer
                End If
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchRepliedTo")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Passes when LastModificationTime is at or after fromDate or, without a fromDate, within the
    ''' last 24 hours. Returns True when the criterion is not wanted.
    ''' </summary>
    Private Function MatchLastModificationTime(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail, Optional ByVal fromDate As Date = Nothing) As Boolean
        Dim myAnswer As Boolean

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.LastModificationTimeWanted = True Then
            myAnswer = False
            If fromDate <> Nothing Then
                ' Only a strictly earlier time fails, so a modification exactly at fromDate
                ' passes, in line with the >= term in FilterBy.
                If myRDOMail.LastModificationTime < fromDate Then
                    Exit Function
                End If
            Else
                If myRDOMail.LastModificationTime < Now.AddDays(-1) Then
                    Exit Function
                End If
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchLastModificationTimes")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Requires exact equality with the condition's value.
    ''' </summary>
    Private Function MatchFlagStatus(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.FlagStatusWanted = True Then
            myAnswer = False
            If myRDOMail.FlagStatus <> myCondition.FlagStatus Then
                Exit Function
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchFlagStatus")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Mirrors the SQL overdue term: passes only when FlagDueBy is before now minus the age.
    ''' </summary>
    Private Function MatchFlagDueDateOver(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim myDate As Date

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.FlagDueDateOverWanted = True Then
            myAnswer = False
            myDate = DateAdd(myCondition.FlagDueDateOverAgeUnits, _
                Convert.ToDouble(-myCondition.FlagDueDateOverAge), Now)
            ' A due date exactly at the cutoff fails. With Age 2 days at 10 Jun 12:00, a due date
            ' of 8 Jun 11:59 passes and one of 8 Jun 12:00 fails.
            If myRDOMail.FlagDueBy >= myDate Then
                Exit Function
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchFlagDueDateOver")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Mirrors the SQL due-soon term: now &lt; FlagDueBy &lt;= now plus the age.
    ''' </summary>
    Private Function MatchFlagDueDateUnder(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim myDate As Date

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.FlagDueDateUnderWanted = True Then
            myAnswer = False
            myDate = DateAdd(myCondition.FlagDueDateUnderAgeUnits, _
                Convert.ToDouble(myCondition.FlagDueDateUnderAge), Now)
            ' The empty Then branch means pass. Both bounds use the live clock, so a due date
            ' exactly now fails and one exactly at now plus the age passes.
            If myRDOMail.FlagDueBy > Now() And myRDOMail.FlagDueBy <= myDate Then
            Else
                Exit Function
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchFlagDueDateUnder")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' For the Within form, HasNotBeenReceivedWithinTime is compared with itself shifted by the age
    ''' in the chosen unit. The By form fails while the current time of day is earlier than the time
    ''' of day in HasNotBeenReceivedByTime. Returns True when neither form is wanted.
    ''' </summary>
    Private Function MatchHasNotBeenReceived(ByVal myCondition As CTimedRuleCondition, ByVal myRDOMail As Redemption.RDOMail) As Boolean
        Dim myAnswer As Boolean
        Dim myComparisonTime As Date
        Dim myComparisonTimeOfDay As TimeSpan
        Dim myCurrentTime As TimeSpan

        On Error GoTo PROC_ERR

        myAnswer = True
        If myCondition.HasNotBeenReceivedWithinWanted = True Or _
            myCondition.HasNotBeenReceivedByWanted = True Then

            myAnswer = False
            ' When both forms are wanted, only the Within form is evaluated.
            If myCondition.HasNotBeenReceivedWithinWanted = True Then
                Select Case myCondition.HasNotBeenReceivedWithinAgeUnits
                    Case DateInterval.Minute
                        myComparisonTime = myCondition.HasNotBeenReceivedWithinTime.AddMinutes(Convert.ToDouble(myCondition.HasNotBeenReceivedWithinAge))
                        If myCondition.HasNotBeenReceivedWithinTime <= myComparisonTime Then
                            Exit Function
                        End If
                    Case DateInterval.Hour
                        myComparisonTime = myCondition.HasNotBeenReceivedWithinTime.AddHours(Convert.ToDouble(myCondition.HasNotBeenReceivedWithinAge))
                        If myCondition.HasNotBeenReceivedWithinTime <= myComparisonTime Then
                            Exit Function
                        End If
                    Case DateInterval.Day
                        myComparisonTime = myCondition.HasNotBeenReceivedWithinTime.AddDays(Convert.ToDouble(myCondition.HasNotBeenReceivedWithinAge))
                        If myCondition.HasNotBeenReceivedWithinTime <= myComparisonTime Then
                            Exit Function
                        End If
                    Case DateInterval.Month
                        ' AddMonths takes a whole number, so this case passes the age without the
                        ' Double conversion used by the other units.
                        myComparisonTime = myCondition.HasNotBeenReceivedWithinTime.AddMonths(myCondition.HasNotBeenReceivedWithinAge)
                        If myCondition.HasNotBeenReceivedWithinTime <= myComparisonTime Then
                            Exit Function
                        End If
                    Case Else
                        ' A unit other than minute, hour, day or month returns False.
                        Return myAnswer
                End Select
            Else
                ' Only the time of day is compared, so the date part of HasNotBeenReceivedByTime
                ' is ignored. With 17:00 stored, the check fails at 16:59 and passes from 17:00
                ' on.
                myComparisonTimeOfDay = myCondition.HasNotBeenReceivedByTime.TimeOfDay()
                myCurrentTime = Date.Now.TimeOfDay()
                If myCurrentTime < myComparisonTimeOfDay Then
                    Exit Function
                End If
            End If
        End If
        Return True

PROC_EXIT:
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , _
            "TimedEmailOrganizer.MatchFlagDueDateUnder")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Turns a rule pattern into one case-insensitive regular expression built from lookaheads, so
    ''' words can match in any order. "budget report" becomes ^((?=.*?budget)(?=.*?report)), which
    ''' needs both words somewhere in the text. "a or b" becomes ^((?=.*?a)|(?=.*?b)). "not spam"
    ''' becomes ^((?!.*?spam)). An empty findIn returns False before any regex is built.
    ''' </summary>
    Private Function Match(ByVal findIn As String, ByVal pattern As String) As Boolean
        Dim Expression As String        '   Used to build regular expression
        Dim myArray() As String
        Dim oneElement As String
        Dim previousElement As String   '   Used to add appropriate code for " AND " or "NOT"
        Dim foundQuote As Boolean       '   Indicates whether or not we are in the middle of AND'ing those quoted elements
        Dim matched As Boolean
        Dim sqlNormalSeparators() As String = {" "}
        Dim i As Integer
        Dim hitCount As Integer
        Dim openParenCount As Integer
        Dim srchString As String
        Dim fixString As String

        On Error GoTo PROC_ERR

        ' Match is set False first, so both the empty-text exit and the error path return False.
        Match = False
        WriteToLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern)

        If findIn = "" Then
            Exit Function
        End If

        ' '*', '?', '(', ')' and the double quote are not escaped here, because the token loop
        ' below reads them as syntax.
        fixString = pattern
        ' The backslash is escaped first. Otherwise the backslashes added by the later
        ' replacements would be doubled again.
        fixString = fixString.Replace("\", "\\")
        fixString = fixString.Replace("+", "\+")
        fixString = fixString.Replace("|", "\|")
        fixString = fixString.Replace("{", "\{")
        fixString = fixString.Replace("}", "\}")
        fixString = fixString.Replace("[", "\[")
        fixString = fixString.Replace("]", "\]")
        fixString = fixString.Replace("^", "\^")
        fixString = fixString.Replace("$", "\$")
        fixString = fixString.Replace(".", "\.")
        fixString = fixString.Replace("#", "\#")

        foundQuote = False
        ' Tokens are split on single spaces only, with empty tokens dropped. A tab or line break
        ' stays inside a word.
        myArray = fixString.Split(sqlNormalSeparators, StringSplitOptions.RemoveEmptyEntries)
        ' Every term is a lookahead of the form .*?word tested from the start of the string, so
        ' each term may occur anywhere in findIn and in any order.
        Expression = "^("
        previousElement = ""
        srchString = ""
        For i = myArray.GetLowerBound(0) To myArray.GetUpperBound(0)
            oneElement = myArray(i)
            ' Whether a quote opens or closes a phrase depends on how many quotes came before it,
            ' not on which side of the word it sits.
            If oneElement.Contains(""""c) Then
                If foundQuote = True Then
                    foundQuote = False
                Else
                    foundQuote = True
                End If
                If foundQuote Then
                    ' A token quoted on both sides is a whole one-word phrase. It becomes a single
                    ' lookahead and foundQuote is cleared again at once.
                    If oneElement.EndsWith("""") Then
                        oneElement = oneElement.Replace("""", "")
                        srchString = srchString & oneElement
                        oneElement = "(?=.*?" & oneElement  '   this whole element has been surrounded by quotes.  Fix it up and forget we are in a sub-expression
                        foundQuote = False
                    Else
                        ' Substring(1) drops only the first character, so an opening quote must
                        ' lead its token.
                        oneElement = oneElement.Substring(1)
                        srchString = srchString & oneElement
                        oneElement = "(?=.*?" & oneElement
                    End If
                Else
                    oneElement = oneElement.Replace("""", "")
                    srchString = srchString & " " & oneElement
                    ' The closing word of a phrase is appended with a space, so '"big deal"'
                    ' builds the single lookahead (?=.*?big deal) and srchString "big deal".
                    oneElement = " " & oneElement
                End If
                Expression = Expression & oneElement
                previousElement = oneElement
            ElseIf foundQuote = True Then
                ' Words between the quoted ends are appended with a space, both to the expression
                ' and to srchString, so one phrase serves the lookahead and the later exact test.
                Expression = Expression & " " & oneElement
                srchString = srchString & " " & oneElement
                previousElement = oneElement
            ElseIf oneElement.Equals("or", StringComparison.CurrentCultureIgnoreCase) Then
                ' Closing the open group before '|' splits the expression into alternatives at the
                ' top level of ^( ... ).
                Expression = Expression & ")|"
                previousElement = " OR "
            ElseIf oneElement.Equals("and", StringComparison.CurrentCultureIgnoreCase) Then
                ' An explicit and closes the current lookahead. The next word sees previousElement
                ' " AND " and opens its own, giving the same regex as two adjacent words.
                Expression = Expression & ")"
                previousElement = " AND "
            ElseIf oneElement.Equals("not", StringComparison.CurrentCultureIgnoreCase) Then
                ' A leading NOT needs no group break. A NOT after other terms closes the current
                ' group and opens a new one for the negative lookahead.
                If Expression <> "^(" Then
                    Expression = Expression & ")("
                End If
                previousElement = " NOT "
            Else
                If oneElement.Contains("("c) Then
                    ' Counts the '(' characters in the token by comparing its length before and
                    ' after they are removed, then emits that many '('. "((a" adds two.
                    openParenCount = oneElement.Length
                    oneElement = oneElement.Replace("(", "")
                    hitCount = oneElement.Length
                    openParenCount = openParenCount - hitCount
                    For hitCount = 1 To openParenCount
                        Expression = Expression & "("
                    Next
                End If
                ' Drops one leading '*' so that "*invoice" and "invoice" build the same lookahead.
                If oneElement.StartsWith("*") Then oneElement = oneElement.Substring(1)
                If previousElement = " NOT " Then
                    ' After not, the term becomes a negative lookahead, which holds only when the
                    ' word appears nowhere in findIn.
                    Expression = Expression & "(?!.*?" & oneElement
                Else
                    ' Two plain words in a row get an implicit AND: the previous lookahead is
                    ' closed before the next one opens.
                    If previousElement <> "" And previousElement <> " OR " And previousElement <> " AND " And previousElement <> " NOT " Then
                        Expression = Expression & ")"
                    End If
                    Expression = Expression & "(?=.*?" & oneElement
                End If
                previousElement = oneElement
            End If
        Next
        ' Closes the last lookahead and the outer group opened at "^(".
        Expression = Expression & "))"
        WriteToLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern & vbNewLine & "Regex: " & Expression)
        ' IgnoreCase covers the whole expression, so every lookahead matches regardless of letter
        ' case.
        Dim r As New System.Text.RegularExpressions.Regex(Expression, _
        System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        matched = r.IsMatch(findIn)
        WriteToDebugLog("Match", "FindIn: " & findIn & vbNewLine & "Pattern: " & pattern & vbNewLine & "Regex: " & Expression & vbNewLine & _
            "Found: " & matched)
        If matched = False Then
            ' When the regex fails and the pattern has no operators or quotes, the whole pattern
            ' is tried as a case-insensitive substring. Only uppercase " AND ", " OR " and "NOT "
            ' block this fallback.
            If pattern.Contains(" AND ") = False And pattern.Contains(" OR ") = False And pattern.Contains("NOT ") = False And pattern.Contains("""") = False Then
                If findIn.ToLower.Contains(pattern.ToLower()) Then matched = True
                WriteToLog("Match", "Straight line compare matched: " & matched)
            End If
        End If
        ' The regex ignores case, but this phrase test uses String.Contains, which is
        ' case-sensitive. A quoted "Big Deal" therefore passes only when the text has that exact
        ' casing.
        If matched = True AndAlso pattern.Contains("""") Then
            matched = False
            If findIn.Contains(srchString) = True Then
                matched = True
            End If
        End If
        Return matched

PROC_EXIT:
        Exit Function

PROC_ERR:
        ' An error, including an expression the regex engine refuses to compile, shows a message
        ' box and returns the False set at the start.
        MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "Match")
        GoTo PROC_EXIT

    End Function

    '   Make sure we only call this if the target string contains quotes and does not contain the words" AND ", " OR " or "NOT"
    Private Function OldMatch(ByVal findIn As String, ByVal pattern As String) As Boolean
        Dim Expression As String        '   Used to build regular expression
        Dim foundQuote As Boolean       '   Indicates whether or not we are in the middle of AND'ing those quoted elements
        Dim onePart As String
        Dim remainingPart As String
        Dim quotePosition As Integer
        Dim startPosition As Integer
        Dim newExpression As String

        On Error GoTo PROC_ERR

        ' OldMatch stays False unless the final IsMatch runs. An error shows a box and returns
        ' that False.
        OldMatch = False
        Expression = pattern
        Expression = Expression.Replace("\", "\\")
        Expression = Expression.Replace("\", "\+")
        Expression = Expression.Replace("\", "\|")
        Expression = Expression.Replace("\", "\{")
        Expression = Expression.Replace("\", "\[")
        Expression = Expression.Replace("\", "\^")
        Expression = Expression.Replace("\", "\$")
        Expression = Expression.Replace("\", "\.")
        Expression = Expression.Replace("\", "\#")

        startPosition = 0
        foundQuote = False
        newExpression = ""
        remainingPart = Expression
        ' The loop walks the pattern quote by quote. Text before an opening quote is converted by
        ' ReplaceAndOrs and a group is opened; text up to the closing quote is copied as is and
        ' the group is closed.
        quotePosition = Expression.IndexOf(""""c)
        Do While quotePosition >= 0
            onePart = Expression.Substring(startPosition, quotePosition - startPosition)
            remainingPart = Expression.Substring(quotePosition + 1, Expression.Length - (quotePosition + 1))
            If foundQuote = False Then
                newExpression = newExpression & ReplaceAndOrs(onePart) & "("
                foundQuote = True
            Else
                newExpression = newExpression & onePart & ")"
                foundQuote = False
            End If
            startPosition = quotePosition + 1
            quotePosition = Expression.IndexOf(""""c, quotePosition + 1)
        Loop
        ' Whatever follows the last quote is converted by ReplaceAndOrs. With no quotes at all,
        ' this is the whole pattern.
        newExpression = newExpression & ReplaceAndOrs(remainingPart)

        Dim r As New System.Text.RegularExpressions.Regex(newExpression, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return r.IsMatch(findIn)

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.OldMatch")

    End Function

    Private Function ReplaceAndOrs(ByVal rawPattern As String) As String
        Dim myAnswer As String
        Dim myReplacement As String

        On Error GoTo PROC_ERR

        myAnswer = rawPattern
        myReplacement = rawPattern

        ' An empty pattern is returned unchanged.
        If myReplacement <> "" Then
            ' A text with no wildcard becomes a contains pattern: "foo" turns into "*foo*" and
            ' then ".*foo.*", while "?" stands for any one character.
            If myReplacement.Contains("*") = False And myReplacement.Contains("?") = False Then myReplacement = "*" & myReplacement & "*"
            myReplacement = myReplacement.Replace("*", ".*")
            myReplacement = myReplacement.Replace("?", ".")
            ' Only uppercase AND and OR with spaces around them count. "foo AND bar" ends as
            ' ".*foo.*bar.*" and "foo OR bar" as ".*foo|bar.*".
            If myReplacement.Contains(" AND ") = True Or myReplacement.Contains(" OR ") = True Then
                ' The longer forms are replaced before the bare " AND " and " OR ", so an operator
                ' next to a wildcard merges with the existing ".*" instead of adding another.
                myReplacement = myReplacement.Replace(".* AND ", ".*")
                myReplacement = myReplacement.Replace("* AND ", ".*")
                myReplacement = myReplacement.Replace(".* OR ", ".*|")
                myReplacement = myReplacement.Replace("* OR ", ".*|")
                myReplacement = myReplacement.Replace(" AND *", ".*")
                myReplacement = myReplacement.Replace(" OR *", "|.*")
                myReplacement = myReplacement.Replace(" AND .*", ".*")
                myReplacement = myReplacement.Replace(" OR .*", "|.*")
                myReplacement = myReplacement.Replace(" AND ", ".*")
                myReplacement = myReplacement.Replace(" OR ", "|")
            End If
        End If

        Return myReplacement

PROC_EXIT:
        ' Reached only from the error path, which returns the input unchanged.
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.ReplaceAndOrs")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Falls back through the address entry's SMTP address, the recipient's SMTP address, its raw
    ''' Address, and finally its display Name.
    ''' </summary>
    Private Function GetRecipientSMTPAddress(ByVal recip As Redemption.RDORecipient) As String
        Dim addrEntry As Redemption.RDOAddressEntry
        Dim smtpAddress As String = ""

        On Error GoTo PROC_ERR

        ' An address entry takes precedence. When one exists, its SMTPAddress is the only address
        ' tried before the fallback to the name.
        addrEntry = recip.AddressEntry()
        If addrEntry IsNot Nothing Then
            smtpAddress = addrEntry.SMTPAddress()
        Else
            smtpAddress = recip.SMTPAddress
            If smtpAddress = "" Then
                smtpAddress = recip.Address
            End If
        End If
        addrEntry = Nothing

        If smtpAddress = "" Then
            smtpAddress = recip.Name
        End If
        Return smtpAddress

' The function value is not set on this path, so an error returns Nothing after the message boxes.
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CPowerRule.GetRecipientSMTPAddress")
        If addrEntry IsNot Nothing Then
            YSUtil_MsgBox("More information: AddressEntryType: " & CObj(addrEntry).AddressEntryUserType.ToString & "; Address: " & addrEntry.Address, MsgBoxResult.Ok, _
                "TimedEmailOrganizer.CPowerRule.GetRecipientInformation")
        End If
        ' Err.Clear resets the error state, so the failure does not remain in Err after the
        ' function returns.
        Err.Clear()

    End Function

    ''' <summary>
    ''' Plain string comparison of both IDs. Unlike PerformActions, it does not use
    ''' RDOSession.CompareEntryIDs.
    ''' </summary>
    Public Function MeetsMonitoredFolders(ByVal myEntryId As String, ByVal myStoreId As String) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim myRDOFolder As CRDOFolder

        On Error GoTo PROC_ERR

        myAnswer = False
        For i = 0 To m_monitoredFolderList.Count - 1
            myRDOFolder = m_monitoredFolderList.Item(i)
            ' Both IDs must equal the stored strings character for character. And evaluates both
            ' comparisons.
            If myRDOFolder.EntryId = myEntryId And myRDOFolder.StoreId = myStoreId Then
                myAnswer = True
                Exit For
            End If
            myRDOFolder = Nothing
        Next
        myRDOFolder = Nothing

PROC_EXIT:
        MeetsMonitoredFolders = myAnswer
        Exit Function

PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, _
            "TimedEmailOrganizer.CTimedRule.MeetsMonitoredFolder")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Runs the rule's actions in a fixed order: the notification prompt, then in-place changes and
    ''' a single Save, then outgoing mail, then copy, then move, prompt or delete last. The return
    ''' value is the result of the last action that ran, or False if none ran. myRDOEmail may be
    ''' Nothing when called from ExecuteHasNotBeenReceived.
    ''' </summary>
    Public Function PerformActions(ByVal myRDOSession As Redemption.RDOSession, ByVal myRDOEmail As Redemption.RDOMail, Optional ByVal TargetTime As DateTime = Nothing) As Boolean
        Dim myAnswer As Boolean
        Dim actionSuccess As Boolean
        Dim somethingPerformed As Boolean
        Dim myNotificationForm As frmNotification
        Dim tempNotificationBody As String
        Dim lineNumber As Integer

        On Error GoTo PROC_ERR

        lineNumber = 2
        lineNumber = 4
        ' The report header is written before the notification, so a message whose dialog is
        ' cancelled still appears in the report.
        WriteToReport("  Result of actions taken for rule " & Me.m_name & " on email:", True)
        ' With no message, as from ExecuteHasNotBeenReceived, only the header line is written.
        If myRDOEmail IsNot Nothing Then
            WriteToReport("  From: " & myRDOEmail.SenderName, True)
            WriteToReport("  To: " & myRDOEmail.To, True)
            If myRDOEmail.CC <> "" Then
                WriteToReport("  CC: " & myRDOEmail.CC, True)
            End If
            If myRDOEmail.BCC <> "" Then
                WriteToReport("  BCC: " & myRDOEmail.BCC, True)
            End If
            ' The same ReceivedByEntryID test as MatchAge picks the sent or received time for the
            ' report.
            If myRDOEmail.ReceivedByEntryID = "" Then
                WriteToReport("  Sent: " & myRDOEmail.SentOn, True)
            Else
                WriteToReport("  Received: " & myRDOEmail.ReceivedTime, True)
            End If
            WriteToReport("  Subject: " & myRDOEmail.Subject, True)
        End If

        lineNumber = 6
        If m_action.NotificationWanted Then
            ' m_RepeatActionForRule: 0 shows the dialog for each message, 1 means a remembered OK
            ' (no dialog), 2 means a remembered Cancel (skip). Execute resets it to 0 at the start
            ' of each run.
            If m_RepeatActionForRule = 0 Then
                ' A new dialog is built for each message. ReplaceKeywords fills in the body text
                ' from the message, with TargetTime also passed in.
                myNotificationForm = New frmNotification
                tempNotificationBody = m_action.ReplaceKeywords(myRDOEmail, m_action.NotificationBody, TargetTime)
                myNotificationForm.RTFMessage = tempNotificationBody
                myNotificationForm.Title = m_action.NotificationTitle
                myNotificationForm.TopMost = True
                ' ShowDialog blocks the run until the user answers. TopMost keeps the dialog in
                ' front of other windows.
                myNotificationForm.ShowDialog()
                ' Cancel skips every action for this message. With the repeat option ticked, it
                ' also skips the rest of this run.
                If myNotificationForm.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                    If myNotificationForm.RepeatActionForRule Then
                        m_RepeatActionForRule = 2
                    End If
                    Return False
                Else
                    If myNotificationForm.RepeatActionForRule Then
                        m_RepeatActionForRule = 1
                    End If
                End If
            ElseIf m_RepeatActionForRule = 2 Then
                ' A remembered Cancel skips the message without showing the dialog.
                Return False
            End If
        End If

        ' The in-place actions run in this order: clear categories, change category, read state,
        ' importance, flag status, flag due date, subject. Each one sets somethingPerformed so the
        ' single Save below runs.
        If m_action.ClearAllCategoriesWanted = True Then
            actionSuccess = m_action.ClearAllCategories(myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 8
        If m_action.CategoryChangeWanted = True Then
            actionSuccess = m_action.CategoryChangeTo(myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 10
        If m_action.MarkAsUnreadWanted = True Then
            actionSuccess = m_action.MarkAsReadOrUnread(myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 12
        If m_action.SetImportanceWanted Then
            actionSuccess = m_action.SetImportanceTo(myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 14
        If m_action.FlagStatusWanted = True Then
            actionSuccess = m_action.SetFlagStatusTo(myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 16
        If m_action.FlagDueDateWanted = True Then
            actionSuccess = m_action.SetFlagDueDateTo(myRDOEmail)
            DateAdd(m_action.FlagDueDateAgeUnits, _
                Convert.ToDouble(m_action.FlagDueDateAge), Now)
            somethingPerformed = True
        End If

        lineNumber = 26
        If m_action.ModifySubjectWanted Then
            actionSuccess = m_action.ModifyEmailSubject(myRDOSession, myRDOEmail)
            somethingPerformed = True
        End If

        lineNumber = 18
        ' One Save covers all the in-place changes, and it comes before forwarding, copying and
        ' moving, so those work from the updated message.
        If somethingPerformed Then
            myRDOEmail.Save()
        End If

        lineNumber = 20
        ' The outgoing actions run after Save, and each overwrites actionSuccess. None of them
        ' sets somethingPerformed, because Save has already run.
        If m_action.ForwardWanted Then
            actionSuccess = m_action.ForwardEmail(myRDOSession, myRDOEmail)
        End If

        lineNumber = 22
        If m_action.ForwardAsAttachmentWanted Then
            actionSuccess = m_action.ForwardEmailAsAttachment(myRDOSession, myRDOEmail)
        End If

        If m_action.SendEmailWanted Then
            actionSuccess = m_action.SendEmail(myRDOSession, myRDOEmail)
        End If

        lineNumber = 24
        If m_action.ReplyWanted Then
            actionSuccess = m_action.ReplyToTheEmail(myRDOSession, myRDOEmail)
        End If

        lineNumber = 28
        ' Copying comes before moving, so the message is still in the monitored folder when it is
        ' copied.
        If m_action.CopyToFoldersWanted Then
            actionSuccess = m_action.CopyEmail(myRDOSession, myRDOEmail, Nothing)
        End If

        ' Move, prompt and delete set StopProcessingMoreRules, since the message may have left the
        ' folder.
        lineNumber = 30
        If m_action.MoveToFoldersWanted Then
            actionSuccess = m_action.MoveEmail(myRDOSession, myRDOEmail)
            m_stopProcessingMoreRules = True
        End If

        lineNumber = 32
        If m_action.PromptForFolderWanted Then
            ' Only the first monitored folder is compared with the default Sent Mail folder. The
            ' third argument tells PromptForFolder which case applies.
            If m_monitoredFolderList.Count > 0 Then
                ' GetDefaultFolder supplies the session's Sent Mail folder, and CompareEntryIDs
                ' decides whether the two IDs refer to the same folder.
                Dim sentMailEntryId As String = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail).EntryID()
                Dim monitoredEntryId As String = m_monitoredFolderList.Item(0).EntryId()

                If myRDOSession.CompareEntryIDs(sentMailEntryId, monitoredEntryId) Then
                    WriteToLog("PerformActions", "Prompting user for folder ***")
                    actionSuccess = m_action.PromptForFolder(myRDOSession, myRDOEmail, True, False)
                    ' In the Sent Mail case, a prompt that returns False leaves
                    ' StopProcessingMoreRules unchanged.
                    If actionSuccess = True Then
                        m_stopProcessingMoreRules = True
                    End If
                Else
                    actionSuccess = m_action.PromptForFolder(myRDOSession, myRDOEmail, False, False)
                    m_stopProcessingMoreRules = True
                End If
            End If
        End If

        lineNumber = 34
        ' Delete and permanent delete come last in the sequence, and each sets the stop flag.
        If m_action.DeleteWanted = True Then
            actionSuccess = m_action.DeleteEmail(myRDOEmail)
            m_stopProcessingMoreRules = True
        End If

        lineNumber = 36
        If m_action.PermanentlyDeleteWanted = True Then
            actionSuccess = m_action.PermanentlyDeleteEmail(myRDOEmail)
            m_stopProcessingMoreRules = True
        End If

        ' Earlier action results are overwritten, so a failed copy followed by a successful move
        ' returns True.
        Return actionSuccess

PROC_EXIT:
        ' Only the error path reaches this line, and myAnswer is never assigned, so an error
        ' returns False.
        Return myAnswer

PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, , _
            "TimedEmailOrganizer.PerformActions")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Writes the rule as hand-built XML. Booleans are written as True/False, and dates use the
    ''' current culture's ToString format.
    ''' </summary>
    Public Function ToXML() As String
        Dim myAnswer As String
        Dim myEmailAddress As CRDORecipient
        Dim myEmailAddresses As CRDORecipients
        Dim rdoFolder As CRDOFolder
        Dim oneRDOFolders As CRDOFolders
        Dim i As Integer

        ' The XML is built by concatenation, one element per line, indented with tabs.
        myAnswer = "<TimedRule>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<TimedRuleId>" & m_timedRuleId & "</TimedRuleId>" & vbNewLine
        ' Free text goes through XMLEncode. Numbers and Booleans are concatenated directly.
        myAnswer = myAnswer & vbTab & "<Name>" & XMLEncode(m_name) & "</Name>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<Enabled>" & m_enabled.ToString & "</Enabled>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<UseEmailFolderEvents>" & m_UseEmailFolderEvents.ToString & "</UseEmailFolderEvents>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<ExecutionOrder>" & m_executionOrder & "</ExecutionOrder>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<Tag>" & XMLEncode(m_tag) & "</Tag>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<DateCreated>" & XMLEncode(m_dateCreated.ToString) & "</DateCreated>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<DateModified>" & XMLEncode(m_dateModified.ToString) & "</DateModified>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<DateLastUsed>" & XMLEncode(m_dateLastUsed.ToString) & "</DateLastUsed>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<MonitoredFolders>" & vbNewLine
        oneRDOFolders = Me.m_monitoredFolderList
        For i = 0 To oneRDOFolders.Count() - 1
            rdoFolder = oneRDOFolders.Item(i)
            ' Element names carry the list index, as in <MonitoredFolder0 entryId="..."
            ' storeId="...">, so a reader must look them up by name plus index.
            myAnswer = myAnswer & vbTab & vbTab & "<MonitoredFolder" & i & " entryId=" & Chr(34) & rdoFolder.EntryId & Chr(34) & " storeId=" & Chr(34) & rdoFolder.StoreId & Chr(34) & ">" & XMLEncode(rdoFolder.FullPathName) & "</MonitoredFolder" & i & ">" & vbNewLine
        Next
        myAnswer = myAnswer & vbTab & "</MonitoredFolders>" & vbNewLine
        myAnswer = myAnswer & vbTab & "<Conditions>" & vbNewLine
        ' Each condition field is written as its Wanted flag followed by its value, under element
        ' names that begin with Condition.
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionAgeWanted>" & m_condition.AgeWanted & "</ConditionAgeWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionAge>" & m_condition.Age() & "</ConditionAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionAgeUnits>" & m_condition.AgeUnits.ToString & "</ConditionAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionSubjectWanted>" & m_condition.SubjectWanted & "</ConditionSubjectWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionSubject>" & XMLEncode(m_condition.Subject) & "</ConditionSubject>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionBodyWanted>" & m_condition.BodyWanted & "</ConditionBodyWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionBody>" & XMLEncode(m_condition.Body) & "</ConditionBody>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailFromWanted>" & m_condition.EmailFromWanted & "</ConditionEmailFromWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailFrom>" & vbNewLine
        myEmailAddresses = Me.m_condition.EmailFrom
        ' A Nothing address list writes an empty wrapper element instead of failing.
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                ' Each address becomes an indexed element whose attributes hold the address, its
                ' address type and its entry ID, with the display name as the element text.
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ConditionEmailFromData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ConditionEmailFromData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ConditionEmailFrom>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailToOrCCWanted>" & m_condition.EmailToOrCCWanted & "</ConditionEmailToOrCCWanted>" & vbNewLine
        ' The To/CC type is written as the number that MatchToOrCC reads: 0, 1 or 2.
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailToOrCCType>" & m_condition.EmailToOrCCType & "</ConditionEmailToOrCCType>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailToOrCC>" & vbNewLine
        myEmailAddresses = Me.m_condition.EmailToOrCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ConditionEmailToOrCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ConditionEmailToOrCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ConditionEmailToOrCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailSentOnBehalfOfWanted>" & m_condition.EmailSentOnBehalfOfWanted & "</ConditionEmailSentOnBehalfOfWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionEmailSentOnBehalfOf>" & vbNewLine
        myEmailAddresses = Me.m_condition.EmailSentOnBehalfOf
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ConditionEmailSentOnBehalfOfData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ConditionEmailSentOnBehalfOfData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ConditionEmailSentOnBehalfOf>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionAttachmentNameWanted>" & m_condition.AttachmentNameWanted & "</ConditionAttachmentNameWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionAttachmentName>" & XMLEncode(m_condition.AttachmentName) & "</ConditionAttachmentName>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasAttachmentsWanted>" & m_condition.HasAttachmentsWanted & "</ConditionHasAttachmentsWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasAttachments>" & m_condition.HasAttachments.ToString & "</ConditionHasAttachments>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasAttachmentsCount>" & m_condition.HasAttachmentsCount() & "</ConditionHasAttachmentsCount>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRecipientsCountWanted>" & m_condition.RecipientsCountWanted & "</ConditionRecipientsCountWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRecipientsCount>" & m_condition.RecipientsCount.ToString & "</ConditionRecipientsCount>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRecipientsCountNum>" & m_condition.RecipientsCountNum.ToString & "</ConditionRecipientsCountNum>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRecipientsDLCount>" & m_condition.RecipientsDLCount & "</ConditionRecipientsDLCount>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionUnreadWanted>" & m_condition.UnreadWanted & "</ConditionUnreadWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionUnread>" & m_condition.Unread.ToString() & "</ConditionUnread>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionCategoryWanted>" & m_condition.CategoryWanted & "</ConditionCategoryWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionCategory>" & XMLEncode(m_condition.Category) & "</ConditionCategory>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRepliedToWanted>" & m_condition.RepliedToWanted & "</ConditionRepliedToWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionRepliedTo>" & m_condition.RepliedTo.ToString() & "</ConditionRepliedTo>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionLastModificationTimeWanted>" & m_condition.LastModificationTimeWanted.ToString() & "</ConditionLastModificationTimeWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagStatusWanted>" & m_condition.FlagStatusWanted.ToString() & "</ConditionFlagStatusWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagStatus>" & m_condition.FlagStatus.ToString() & "</ConditionFlagStatus>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateOverWanted>" & m_condition.FlagDueDateOverWanted.ToString() & "</ConditionFlagDueDateOverWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateOverAge>" & m_condition.FlagDueDateOverAge() & "</ConditionFlagDueDateOverAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateOverAgeUnits>" & m_condition.FlagDueDateOverAgeUnits.ToString & "</ConditionFlagDueDateOverAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateUnderWanted>" & m_condition.FlagDueDateUnderWanted.ToString() & "</ConditionFlagDueDateUnderWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateUnderAge>" & m_condition.FlagDueDateUnderAge() & "</ConditionFlagDueDateUnderAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionFlagDueDateUnderAgeUnits>" & m_condition.FlagDueDateUnderAgeUnits.ToString & "</ConditionFlagDueDateUnderAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedWithinWanted>" & m_condition.HasNotBeenReceivedWithinWanted.ToString() & "</ConditionHasNotBeenReceivedWithinWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedWithinAge>" & m_condition.HasNotBeenReceivedWithinAge.ToString & "</ConditionHasNotBeenReceivedWithinAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedWithinAgeUnits>" & m_condition.HasNotBeenReceivedWithinAgeUnits.ToString() & "</ConditionHasNotBeenReceivedWithinAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedWithinTime>" & m_condition.HasNotBeenReceivedWithinTime.ToString() & "</ConditionHasNotBeenReceivedWithinTime>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedByWanted>" & m_condition.HasNotBeenReceivedByWanted.ToString() & "</ConditionHasNotBeenReceivedByWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedByHours>" & m_condition.HasNotBeenReceivedByHours.ToString & "</ConditionHasNotBeenReceivedByHours>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ConditionHasNotBeenReceivedByTime>" & m_condition.HasNotBeenReceivedByTime.ToString() & "</ConditionHasNotBeenReceivedByTime>" & vbNewLine
        myAnswer = myAnswer & vbTab & "</Conditions>" & vbNewLine
        ' The action block uses the same Wanted/value pairing, with element names that begin with
        ' Action.
        myAnswer = myAnswer & vbTab & "<Actions>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionNotificationWanted>" & m_action.NotificationWanted & "</ActionNotificationWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionNotificationTitle>" & XMLEncode(m_action.NotificationTitle) & "</ActionNotificationTitle>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionNotificationBody>" & XMLEncode(m_action.NotificationBody) & "</ActionNotificationBody>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionCategoryChangeWanted>" & m_action.CategoryChangeWanted & "</ActionCategoryChangeWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionCategoryName>" & XMLEncode(m_action.CategoryName) & "</ActionCategoryName>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionReplacementCategoryName>" & XMLEncode(m_action.ReplacementCategoryName) & "</ActionReplacementCategoryName>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionClearAllCategoriesWanted>" & m_action.ClearAllCategoriesWanted & "</ActionClearAllCategoriesWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionModifySubjectWanted>" & m_action.ModifySubjectWanted & "</ActionModifySubjectWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionModifySubject>" & m_action.ModifySubject & "</ActionModifySubject>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionModifySubjectText>" & XMLEncode(m_action.ModifySubjectText()) & "</ActionModifySubjectText>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionCopyToFoldersWanted>" & m_action.CopyToFoldersWanted & "</ActionCopyToFoldersWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionCopyToFolders>" & vbNewLine
        ' Copy and move targets are written like monitored folders: indexed elements with entryId
        ' and storeId attributes and the full path as the text.
        oneRDOFolders = m_action.CopyToFolders
        For i = 0 To oneRDOFolders.Count() - 1
            rdoFolder = oneRDOFolders.Item(i)
            myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionCopyToFolderLocation" & i & " entryId=" & Chr(34) & rdoFolder.EntryId & Chr(34) & " storeId=" & Chr(34) & rdoFolder.StoreId & Chr(34) & ">" & XMLEncode(rdoFolder.FullPathName) & "</ActionCopyToFolderLocation" & i & ">" & vbNewLine
        Next
        myAnswer = myAnswer & vbTab & vbTab & "</ActionCopyToFolders>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionMoveToFoldersWanted>" & m_action.MoveToFoldersWanted & "</ActionMoveToFoldersWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionMoveToFolders>" & vbNewLine
        oneRDOFolders = m_action.MoveToFolders
        For i = 0 To oneRDOFolders.Count() - 1
            rdoFolder = oneRDOFolders.Item(i)
            myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionMoveToFolderLocation" & i & " entryId=" & Chr(34) & rdoFolder.EntryId & Chr(34) & " storeId=" & Chr(34) & rdoFolder.StoreId & Chr(34) & ">" & XMLEncode(rdoFolder.FullPathName) & "</ActionMoveToFolderLocation" & i & ">" & vbNewLine
        Next
        myAnswer = myAnswer & vbTab & vbTab & "</ActionMoveToFolders>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionPromptForFolderWanted>" & m_action.PromptForFolderWanted & "</ActionPromptForFolderWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionDeleteWanted>" & m_action.DeleteWanted & "</ActionDeleteWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionPermanentlyDeleteWanted>" & m_action.PermanentlyDeleteWanted & "</ActionPermanentlyDeleteWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardWanted>" & m_action.ForwardWanted & "</ActionForwardWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardTo>" & vbNewLine
        ' Forward, forward as attachment and send email each write three address lists (To, CC and
        ' BCC) in the same indexed form as the condition lists.
        myEmailAddresses = m_action.ForwardTo
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardToData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardToData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardTo>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardCC>" & vbNewLine
        myEmailAddresses = m_action.ForwardCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardBCC>" & vbNewLine
        myEmailAddresses = m_action.ForwardBCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardBCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardBCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardBCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentWanted>" & m_action.ForwardAsAttachmentWanted & "</ActionForwardAsAttachmentWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentTo>" & vbNewLine
        myEmailAddresses = m_action.ForwardAsAttachmentTo
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardAsAttachmentToData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardAsAttachmentToData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardAsAttachmentTo>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentCC>" & vbNewLine
        myEmailAddresses = m_action.ForwardAsAttachmentCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardAsAttachmentCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardAsAttachmentCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardAsAttachmentCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentBCC>" & vbNewLine
        myEmailAddresses = m_action.ForwardAsAttachmentBCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionForwardAsAttachmentBCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionForwardAsAttachmentBCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionForwardAsAttachmentBCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentSubject>" & XMLEncode(m_action.ForwardAsAttachmentSubject) & "</ActionForwardAsAttachmentSubject>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionForwardAsAttachmentBody>" & XMLEncode(m_action.ForwardAsAttachmentBody) & "</ActionForwardAsAttachmentBody>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionReplyWanted>" & m_action.ReplyWanted & "</ActionReplyWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionReplyBody>" & XMLEncode(m_action.ReplyBody) & "</ActionReplyBody>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailWanted>" & m_action.SendEmailWanted & "</ActionSendEmailWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailTo>" & vbNewLine
        myEmailAddresses = m_action.SendEmailTo
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionSendEmailToData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionSendEmailToData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionSendEmailTo>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailCC>" & vbNewLine
        myEmailAddresses = m_action.SendEmailCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionSendEmailCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionSendEmailCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionSendEmailCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailBCC>" & vbNewLine
        myEmailAddresses = m_action.SendEmailBCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ActionSendEmailBCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ActionSendEmailBCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & "</ActionSendEmailBCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailSubject>" & XMLEncode(m_action.SendEmailSubject) & "</ActionSendEmailSubject>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSendEmailBody>" & XMLEncode(m_action.SendEmailBody) & "</ActionSendEmailBody>" & vbNewLine
        ' These two elements are named MarkAsRead but hold MarkAsUnreadWanted and
        ' MarkAsUnreadValue, so a reader must map them back to those properties.
        myAnswer = myAnswer & vbTab & vbTab & "<ActionMarkAsReadWanted>" & m_action.MarkAsUnreadWanted & "</ActionMarkAsReadWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionMarkAsRead>" & m_action.MarkAsUnreadValue & "</ActionMarkAsRead>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSetImportanceWanted>" & m_action.SetImportanceWanted & "</ActionSetImportanceWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionSetImportance>" & m_action.SetImportance & "</ActionSetImportance>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionFlagStatusWanted>" & m_action.FlagStatusWanted.ToString() & "</ActionFlagStatusWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionFlagStatus>" & m_action.FlagStatus & "</ActionFlagStatus>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionFlagDueDateWanted>" & m_action.FlagDueDateWanted.ToString() & "</ActionFlagDueDateWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionFlagDueDateAge>" & m_action.FlagDueDateAge() & "</ActionFlagDueDateAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ActionFlagDueDateAgeUnits>" & m_action.FlagDueDateAgeUnits.ToString & "</ActionFlagDueDateAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & "</Actions>" & vbNewLine
        ' The exception block writes fewer fields than the condition block. There are no
        ' attachment-count, recipient-count, category or not-received fields here.
        myAnswer = myAnswer & vbTab & "<Exceptions>" & vbNewLine
        ' Exception elements reuse the condition element names with an Exception prefix.
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionAgeWanted>" & m_exception.AgeWanted & "</ExceptionAgeWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionAge>" & m_exception.Age() & "</ExceptionAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionAgeUnits>" & m_exception.AgeUnits.ToString & "</ExceptionAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionSubjectWanted>" & m_exception.SubjectWanted & "</ExceptionSubjectWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionSubject>" & XMLEncode(m_exception.Subject) & "</ExceptionSubject>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionBodyWanted>" & m_exception.BodyWanted & "</ExceptionBodyWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionBody>" & XMLEncode(m_exception.Body) & "</ExceptionBody>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailFromWanted>" & m_exception.EmailFromWanted & "</ExceptionEmailFromWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailFrom>" & vbNewLine
        myEmailAddresses = Me.m_exception.EmailFrom
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ExceptionEmailFromData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ExceptionEmailFromData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ExceptionEmailFrom>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailToOrCCWanted>" & m_exception.EmailToOrCCWanted & "</ExceptionEmailToOrCCWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailToOrCCType>" & m_exception.EmailToOrCCType & "</ExceptionEmailToOrCCType>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailToOrCC>" & vbNewLine
        myEmailAddresses = Me.m_exception.EmailToOrCC
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ExceptionEmailToOrCCData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ExceptionEmailToOrCCData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ExceptionEmailToOrCC>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailSentOnBehalfOfWanted>" & m_exception.EmailSentOnBehalfOfWanted & "</ExceptionEmailSentOnBehalfOfWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionEmailSentOnBehalfOf>" & vbNewLine
        myEmailAddresses = Me.m_exception.EmailSentOnBehalfOf
        If myEmailAddresses IsNot Nothing Then
            For i = 0 To myEmailAddresses.Count() - 1
                myEmailAddress = myEmailAddresses.Item(i)
                myAnswer = myAnswer & vbTab & vbTab & vbTab & "<ExceptionEmailSentOnBehalfOfData" & i & " emailAddress=" & Chr(34) & XMLEncode(myEmailAddress.EmailAddress) & Chr(34) & " recipType=" & Chr(34) & XMLEncode(myEmailAddress.RecipAddressType()) & Chr(34) & " addressEntryId=" & Chr(34) & myEmailAddress.AddressEntryId & Chr(34) & ">" & XMLEncode(myEmailAddress.DisplayName) & "</ExceptionEmailSentOnBehalfOfData" & i & ">" & vbNewLine
                myEmailAddress = Nothing
            Next
        End If
        myEmailAddresses = Nothing
        myAnswer = myAnswer & vbTab & vbTab & "</ExceptionEmailSentOnBehalfOf>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionAttachmentNameWanted>" & m_exception.AttachmentNameWanted & "</ExceptionAttachmentNameWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionAttachmentName>" & XMLEncode(m_exception.AttachmentName) & "</ExceptionAttachmentName>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionHasAttachmentsWanted>" & m_exception.HasAttachmentsWanted & "</ExceptionHasAttachmentsWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionUnreadWanted>" & m_exception.UnreadWanted & "</ExceptionUnreadWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionUnread>" & m_exception.Unread.ToString() & "</ExceptionUnread>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionRepliedToWanted>" & m_exception.RepliedToWanted & "</ExceptionRepliedToWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionRepliedTo>" & m_exception.RepliedTo.ToString() & "</ExceptionRepliedTo>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionLastModificationTimeWanted>" & m_exception.LastModificationTimeWanted.ToString() & "</ExceptionLastModificationTimeWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagStatusWanted>" & m_exception.FlagStatusWanted.ToString() & "</ExceptionFlagStatusWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagStatus>" & m_exception.FlagStatus & "</ExceptionFlagStatus>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateOverWanted>" & m_exception.FlagDueDateOverWanted.ToString() & "</ExceptionFlagDueDateOverWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateOverAge>" & m_exception.FlagDueDateOverAge & "</ExceptionFlagDueDateOverAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateOverAgeUnits>" & m_exception.FlagDueDateOverAgeUnits.ToString & "</ExceptionFlagDueDateOverAgeUnits>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateUnderWanted>" & m_exception.FlagDueDateUnderWanted.ToString() & "</ExceptionFlagDueDateUnderWanted>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateUnderAge>" & m_exception.FlagDueDateUnderAge() & "</ExceptionFlagDueDateUnderAge>" & vbNewLine
        myAnswer = myAnswer & vbTab & vbTab & "<ExceptionFlagDueDateUnderAgeUnits>" & m_exception.FlagDueDateUnderAgeUnits.ToString & "</ExceptionFlagDueDateUnderAgeUnits>" & vbNewLine

        myAnswer = myAnswer & vbTab & "</Exceptions>" & vbNewLine
        myAnswer = myAnswer & "</TimedRule>" & vbNewLine
        ' The text ends with a newline after the closing TimedRule tag.
        Return myAnswer

    End Function

    ''' <summary>
    ''' folderIndex starts at 0 and emailIndex starts at 1.
    ''' </summary>
    Public Delegate Sub FolderNameUpdateEventHandler(ByVal folderIndex As Integer, ByVal folderCount As Integer, ByVal folderName As String)
    ''' <summary>
    ''' emailCount is the folder's RecordCount. In single-prompt mode the loop can stop before
    ''' emailIndex reaches it.
    ''' </summary>
    Public Delegate Sub WorkingEmailUpdateEventHandler(ByVal emailIndex As Integer, ByVal emailCount As Integer)

    ''' <summary>
    ''' Queries each monitored folder with the rule's SQL and walks the hits newest first,
    ''' re-checking them when needed and running the actions. Returns True when all folders were
    ''' walked, and False if an error stopped it.
    ''' </summary>
    Public Function Execute(ByVal myRDOSession As Redemption.RDOSession) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim oneRDOFolders As CRDOFolders
        Dim oneRDOFolder As CRDOFolder
        Dim myRDOFolder As Redemption.RDOFolder
        Dim StartDate As Date
        Dim EndDate As Date
        Dim myFilter As String
        Dim myRecordset As ADODB.Recordset
        Dim isSentMailFolder As Boolean
        Dim myEntryId As String
        Dim myRDOMail As Redemption.RDOMail
        Dim foundOne As Boolean
        Dim WorkingEmailCount As Integer
        Dim emailIndex As Integer
        Dim startTime As DateTime
        Dim myAction As CTimedRuleAction
        Dim myLineNumber As Integer
        Dim folderName As String
        Dim ErrorText As String = String.Empty


        On Error GoTo PROC_ERR

        myLineNumber = 2
        myAnswer = False
        ' Starts each run with the notification dialog enabled, so a "repeat for all" choice lasts
        ' only one run.
        m_RepeatActionForRule = 0

        ' A full garbage collection is forced before any folder is opened.
        GC.Collect()

        oneRDOFolders = m_monitoredFolderList
        ' Folders are processed in list order. A folder that cannot be opened is skipped after its
        ' progress event.
        For i = 0 To oneRDOFolders.Count - 1
            myLineNumber = 4
            oneRDOFolder = oneRDOFolders.Item(i)
            myRDOFolder = oneRDOFolder.FetchRDOFolder(myRDOSession)
            folderName = oneRDOFolder.FullPathName
            ' The event fires before the folder is known to open, so listeners see every folder,
            ' including skipped ones.
            RaiseEvent FolderNameUpdate(i, oneRDOFolders.Count, folderName)
            If myRDOFolder IsNot Nothing Then
                myLineNumber = 6
                ' Only the Items collection is kept and the folder reference is dropped. The
                ' MAPITable built from Items runs the SQL.
                Dim rdoItems As Redemption.RDOItems = myRDOFolder.Items()
                myRDOFolder = Nothing
                myLineNumber = 8
                Dim table As Redemption.MAPITable = rdoItems.MAPITable()
                Dim usingTable As Integer = 0
                myLineNumber = 12
                isSentMailFolder = False
                ' Sent folders are recognised only by "Sent Items" in the path text. They are
                ' queried and ordered by SentOn instead of ReceivedTime.
                If folderName.Contains("Sent Items") Then
                    isSentMailFolder = True
                End If
                If isSentMailFolder = True Then
                    ' The selected columns are the ones the loop reads. The sent-folder query has
                    ' no SenderName, so the loop reads SenderName only for received mail.
                    myFilter = "SELECT SentOn, Subject, EntryId FROM Folder WHERE "
                Else
                    myFilter = "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder WHERE "
                End If
                ' With DoDateRange, the fixed From/To dates are used. Otherwise the window runs
                ' from DateLastUsed to now, or to now minus Age when Age is wanted.
                If DoDateRange Then
                    ' A fixed range ignores DateLastUsed and Age, so the same window is queried on
                    ' every run until the dates change.
                    StartDate = Me.ModifiedFromDate
                    EndDate = Me.ModifiedToDate
                Else
                    ' A rule whose DateLastUsed was never set holds Date.MinValue, which FilterBy
                    ' reads as no lower bound, so the first run covers all mail up to the end
                    ' date.
                    StartDate = m_dateLastUsed
                    If m_condition.AgeWanted Then
                        ' With Age 3 days at 10 Jun 12:00, EndDate is 7 Jun 12:00, so the query
                        ' never returns messages younger than the age.
                        EndDate = DateAdd(m_condition.AgeUnits, -m_condition.Age, Now)
                    Else
                        EndDate = Now
                    End If

                    ' Outside a fixed date range, the folder prompt is shown for only one message
                    ' per folder; see the check at emailIndex = 2 below.
                    If m_action.PromptForFolderWanted = True Then
                        ' The flag is set on the action object used for every folder. The loop
                        ' below clears it after the first message.
                        m_action.RunOnePromptForFolder = True
                    End If

                End If
                ' Filter also sets m_postProcessingWanted, which the loop below reads, so it must
                ' run before the loop.
                myFilter = myFilter & Filter(StartDate, EndDate, isSentMailFolder)
                If isSentMailFolder = True Then
                    myFilter = myFilter & " ORDER BY SentOn"
                Else
                    myFilter = myFilter & " ORDER BY ReceivedTime"
                End If
                myLineNumber = 14
                WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                ' ExecSQL returns an object that is cast to ADODB.Recordset. Its RecordCount then
                ' sets the loop bound.
                myRecordset = CType(table.ExecSQL(myFilter), ADODB.Recordset)
                ' A Nothing recordset shows a message box and moves on to the next folder instead
                ' of ending the run.
                If myRecordset Is Nothing Then
                    YSUtil_MsgBox("Error occurred. The recordset is nothing for query: " & myFilter, MsgBoxResult.Ok, "Execute")
                ElseIf myRecordset.RecordCount = 0 Then
                    WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                    WriteToDebugLog("Execute", "Rule '" & m_name & "' found " & myRecordset.RecordCount & " emails in folder " & folderName)
                Else
                    WriteToLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                    WriteToLog("Execute", "Rule '" & m_name & "' found " & myRecordset.RecordCount & " emails in folder " & folderName)
                    WorkingEmailCount = myRecordset.RecordCount
                    myLineNumber = 26
                    If myRecordset.RecordCount > 0 Then
                        myLineNumber = 28
                        ' The query is sorted oldest first and walked from the end with
                        ' MovePrevious, so the newest message is handled first.
                        myRecordset.MoveLast()
                        For emailIndex = 1 To myRecordset.RecordCount
                            ' The single-prompt mode handles only the newest message, then clears
                            ' the flag.
                            If emailIndex = 2 AndAlso m_action.RunOnePromptForFolder Then
                                m_action.RunOnePromptForFolder = False
                                Exit For
                            End If
                            myLineNumber = 30
                            WriteToLog("Execute", "In folder " & folderName & ", considering email with:")
                            myLineNumber = 32
                            WriteToLog("Execute", "Subject: " & myRecordset.Fields("Subject").Value)
                            myLineNumber = 34
                            If isSentMailFolder = True Then
                                WriteToLog("Execute", "Sent On: " & myRecordset.Fields("SentOn").Value)
                            Else
                                WriteToLog("Execute", "ReceivedTime: " & myRecordset.Fields("ReceivedTime").Value)
                                myLineNumber = 36
                                WriteToLog("Execute", "Sender: " & myRecordset.Fields("SenderName").Value)
                            End If
                            myLineNumber = 40
                            ' foundOne is reset for every row and narrowed by three gates in turn:
                            ' the message must open, pass MeetsConditions when post-processing is
                            ' wanted, and have an action to perform.
                            foundOne = True
                            myEntryId = myRecordset.Fields("EntryId").Value

                            myRDOMail = FetchRDOMail(myRDOSession, myEntryId)
                            ' A row whose message cannot be opened is logged and skipped. It does
                            ' not stop the folder.
                            If myRDOMail Is Nothing Then
                                WriteToLog("Execute", "Error fetching RDOMail...skipping over it")
                                foundOne = False
                            End If

                            myLineNumber = 42
                            If foundOne AndAlso Me.m_postProcessingWanted Then
                                ' MeetsConditions gets no fromDate here, so a LastModificationTime
                                ' criterion is checked against the last 24 hours.
                                foundOne = Me.MeetsConditions(myRDOMail, ErrorText)
                            End If

                            myLineNumber = 44
                            If foundOne Then
                                ' AnyActionsToPerform can still reject a message that matched the
                                ' conditions.
                                foundOne = m_action.AnyActionsToPerform(myRDOMail)
                                If foundOne = False Then
                                    ErrorText = ErrorText & "No Action found"
                                End If
                            End If

                            myLineNumber = 46
                            ' The progress event fires for every row, matched or not, with
                            ' emailIndex counting from 1.
                            RaiseEvent WorkingEmailUpdate(emailIndex, WorkingEmailCount)

                            If foundOne Then
                                myLineNumber = 48
                                ' The result of PerformActions is not read. The date bookkeeping
                                ' below runs whether or not the actions succeeded.
                                PerformActions(myRDOSession, myRDOMail)
                                ' DateLastUsed only moves forward, and only for messages whose
                                ' actions ran. Messages skipped here are still inside the next
                                ' run's window.
                                If isSentMailFolder = True Then
                                    If Me.m_dateLastUsed < myRDOMail.SentOn() Then
                                        m_dateLastUsed = myRDOMail.SentOn()
                                    End If
                                Else
                                    If Me.m_dateLastUsed < myRDOMail.ReceivedTime() Then
                                        m_dateLastUsed = myRDOMail.ReceivedTime()
                                    End If
                                End If
                            Else
                                myLineNumber = 50
                                If myRDOMail IsNot Nothing Then
                                    WriteToLog("Execute", "Email '" & myRDOMail.Subject & "' " & folderName & " " & ErrorText)
                                    WriteToReport("Email '" & myRDOMail.Subject & "' " & folderName & " " & ErrorText, True)
                                Else
                                    WriteToReport("Error fetching RDOMail...skipping over it", True)
                                End If
                            End If
                            myLineNumber = 64
                            myRDOMail = Nothing

                            ' MovePrevious steps toward older rows. The For bound keeps it from
                            ' moving past the first row.
                            myRecordset.MovePrevious()
                            ' DoEvents lets the form repaint and handle input between messages.
                            ' Any handler that runs here can reach this rule while the loop is in
                            ' progress.
                            System.Windows.Forms.Application.DoEvents()
                            ' The 10 ms pause per row adds about 10 seconds over 1000 rows.
                            System.Threading.Thread.Sleep(10)
                        Next
                    End If
                End If
                myRecordset = Nothing
            End If
        Next
        Execute = True

PROC_EXIT:
        Exit Function

PROC_ERR:
        ' When the failure came from running the query, the folder and SQL are logged before the
        ' message box, so the failing text can be inspected.
        If myLineNumber = 14 Then
            WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
        End If
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, _
           "TimedEmailOrganizer.Execute")
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Reports a missing message. Within fromDate to toDate, if a folder has no matching message,
    ''' the actions run once with no message and toDate as the target time. Scanning stops at the
    ''' first folder where a matching message exists or the actions ran.
    ''' </summary>
    Public Function ExecuteHasNotBeenReceived(ByVal myRDOSession As Redemption.RDOSession, _
        ByVal fromDate As Date, ByVal toDate As Date) As Boolean
        Dim myAnswer As Boolean
        Dim i As Integer
        Dim oneRDOFolders As CRDOFolders
        Dim oneRDOFolder As CRDOFolder
        Dim myRDOFolder As Redemption.RDOFolder
        Dim myFilter As String
        Dim myRecordset As ADODB.Recordset
        Dim isSentMailFolder As Boolean
        Dim myEntryId As String
        Dim myRDOMail As Redemption.RDOMail
        Dim foundOne As Boolean
        Dim emailIndex As Integer
        Dim myAction As CTimedRuleAction
        Dim myLineNumber As Integer
        Dim folderName As String
        Dim ErrorText As String = String.Empty

        On Error GoTo PROC_ERR

        myLineNumber = 2
        myAnswer = False

        oneRDOFolders = m_monitoredFolderList
        ' foundOne carries over from one folder to the next and is tested after each one. It
        ' starts False, and a folder whose recordset is Nothing leaves it as the previous folder
        ' set it.
        For i = 0 To oneRDOFolders.Count - 1
            myLineNumber = 4
            oneRDOFolder = oneRDOFolders.Item(i)
            myRDOFolder = oneRDOFolder.FetchRDOFolder(myRDOSession)
            folderName = oneRDOFolder.FullPathName
            RaiseEvent FolderNameUpdate(i, oneRDOFolders.Count, folderName)
            If myRDOFolder IsNot Nothing Then
                myLineNumber = 6
                Dim rdoItems As Redemption.RDOItems = myRDOFolder.Items()
                myRDOFolder = Nothing
                myLineNumber = 8
                Dim table As Redemption.MAPITable = rdoItems.MAPITable()
                Dim usingTable As Integer = 0
                myLineNumber = 12
                isSentMailFolder = False
                If folderName.Contains("Sent Items") Then
                    isSentMailFolder = True
                End If
                If isSentMailFolder = True Then
                    myFilter = "SELECT SentOn, Subject, EntryId FROM Folder WHERE "
                Else
                    myFilter = "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder WHERE "
                End If
                ' The caller's fromDate and toDate go straight to Filter. DateLastUsed, Age and
                ' DoDateRange play no part here.
                myFilter = myFilter & Filter(fromDate, toDate, isSentMailFolder)
                If isSentMailFolder = True Then
                    myFilter = myFilter & " ORDER BY SentOn"
                Else
                    myFilter = myFilter & " ORDER BY ReceivedTime"
                End If
                myLineNumber = 14
                WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                myRecordset = CType(table.ExecSQL(myFilter), ADODB.Recordset)
                If myRecordset Is Nothing Then
                    YSUtil_MsgBox("Error occurred. The recordset is nothing for query: " & myFilter, MsgBoxResult.Ok, "Execute")
                ElseIf myRecordset.RecordCount = 0 Then
                    ' Zero rows means nothing arrived in the window, so the actions run with
                    ' Nothing as the message.
                    foundOne = Me.m_action.AnyActionsToPerform(Nothing)
                    If foundOne Then
                        ' toDate is passed as the target time for the action keywords.
                        PerformActions(myRDOSession, Nothing, toDate)
                    Else
                        ErrorText = ErrorText & "No Action found"
                    End If
                    WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                    WriteToDebugLog("Execute", "Rule '" & m_name & "' found " & myRecordset.RecordCount & " emails in folder " & folderName)
                Else
                    WriteToLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
                    WriteToLog("Execute", "Rule '" & m_name & "' found " & myRecordset.RecordCount & " emails in folder " & folderName)
                    Dim WorkingEmailCount As Integer = myRecordset.RecordCount
                    myLineNumber = 26
                    If myRecordset.RecordCount > 0 Then
                        myLineNumber = 28
                        ' Rows are again walked newest first. Without post-processing, every row
                        ' that opens keeps foundOne True and the loop runs to the end.
                        myRecordset.MoveLast()
                        For emailIndex = 1 To myRecordset.RecordCount
                            myLineNumber = 30
                            WriteToLog("Execute", "In folder " & folderName & ", considering email with:")
                            myLineNumber = 32
                            WriteToLog("Execute", "Subject: " & myRecordset.Fields("Subject").Value)
                            myLineNumber = 34
                            If isSentMailFolder = True Then
                                WriteToLog("Execute", "Sent On: " & myRecordset.Fields("SentOn").Value)
                            Else
                                WriteToLog("Execute", "ReceivedTime: " & myRecordset.Fields("ReceivedTime").Value)
                                myLineNumber = 36
                                WriteToLog("Execute", "Sender: " & myRecordset.Fields("SenderName").Value)
                            End If
                            myLineNumber = 40
                            ' A row whose message cannot be opened sets foundOne False, so below
                            ' it is treated like a row that failed the check.
                            foundOne = True
                            myEntryId = myRecordset.Fields("EntryId").Value
                            myRDOMail = FetchRDOMail(myRDOSession, myEntryId)

                            If myRDOMail Is Nothing Then
                                WriteToLog("Execute", "Error fetching RDOMail...skipping over it")
                                foundOne = False
                            End If

                            myLineNumber = 42
                            If foundOne AndAlso Me.m_postProcessingWanted Then
                                foundOne = Me.MeetsConditions(myRDOMail, ErrorText)
                            End If

                            myLineNumber = 50
                            ' Every row, matching or not, is written to the log and the report
                            ' together with the accumulated ErrorText.
                            If myRDOMail IsNot Nothing Then
                                WriteToLog("Execute", "Email '" & myRDOMail.Subject & "' " & folderName & " " & ErrorText)
                                WriteToReport("Email '" & myRDOMail.Subject & "' " & folderName & " " & ErrorText, True)
                            Else
                                WriteToReport("Error fetching RDOMail...skipping over it", True)
                            End If

                            ' A row that fails the post-query check triggers the actions without a
                            ' message and ends this folder's scan.
                            If foundOne = False Then
                                foundOne = Me.m_action.AnyActionsToPerform(Nothing)
                                If foundOne = False Then
                                    ErrorText = ErrorText & "No Action found"
                                End If
                                If foundOne = True Then
                                    PerformActions(myRDOSession, Nothing, toDate)
                                End If
                                ' Exit For leaves only the row loop. The folder loop then stops as
                                ' well if the actions ran, and moves on to the next folder if none
                                ' were wanted.
                                Exit For
                            End If

                            myLineNumber = 64
                            myRDOMail = Nothing

                            myRecordset.MovePrevious()
                            System.Windows.Forms.Application.DoEvents()
                            System.Threading.Thread.Sleep(10)
                        Next
                    End If
                End If
                myRecordset = Nothing
            End If
            ' foundOne still True here means a matching message was found or the actions already
            ' ran, so the remaining folders are skipped.
            If foundOne Then
                Exit For
            End If
        Next
        ' True means the scan finished without an error. It does not say whether any action ran.
        ExecuteHasNotBeenReceived = True

PROC_EXIT:
        Exit Function

PROC_ERR:
        ' Same query-failure logging as Execute. The error box title here also reads Execute.
        If myLineNumber = 14 Then
            WriteToDebugLog("Execute", "Folder: " & folderName & "; Filter: " & myFilter)
        End If
        YSUtil_MsgBox("Error occurred at line " & myLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, _
           "TimedEmailOrganizer.Execute")
        GoTo PROC_EXIT

    End Function

End Class
