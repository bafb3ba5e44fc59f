' Stand-in for the Redemption library (outside code that cannot be had here): MAPITable.ExecSQL, a
' small SQL engine over one folder's messages:
'   SELECT col {, col} FROM Folder [WHERE expr] [ORDER BY col [ASC|DESC]]
'   expr: OR / AND / NOT (usual precedence), ( ), col LIKE 'pat' (% and _ wildcards),
'   col = <> != < > <= >= 'text' | number | 'date in the current culture'. An empty operand
'   ("WHERE  ORDER BY", "WHERE  AND NOT (...)", "NOT ()") adds no condition. Anything else raises.
Namespace Redemption

    Public Class MAPITable
        Private ReadOnly m_folder As RDOFolder

        Friend Sub New(folder As RDOFolder)
            m_folder = folder
        End Sub

        ''' <summary>Runs the query over the folder's messages (not its subfolders).</summary>
        Public Function ExecSQL(SQLCommand As String) As ADODB.Recordset
            Return New SqlQuery(SQLCommand).Run(m_folder.Items.Snapshot())
        End Function
    End Class

    Friend NotInheritable Class SqlQuery
        Private Const TagPrefix As String = "http://schemas.microsoft.com/mapi/proptag/0x"
        Private Shared ReadOnly s_dateColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "ReceivedTime", "SentOn", "CreationTime", "LastModificationTime", "FlagDueBy", "ReminderTime"}
        Private Shared ReadOnly s_numberColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "UnRead", "FlagStatus", "Importance", "BodyFormat"}
        Private Shared ReadOnly s_textColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "EntryID", "Subject", "Body", "HTMLBody", "SenderName", "SenderEmailAddress", "SenderEntryID", "Recipients",
            "To", "CC", "BCC", "SentOnBehalfOfName", "SentOnBehalfOfEmailAddress", "Attachments", "Categories",
            "ConversationTopic", "ReceivedByEntryID"}

        Private ReadOnly m_sql As String
        Private ReadOnly m_tokens As New List(Of String)   ' words, 'strings' (with quotes), "names", numbers, symbols
        Private m_pos As Integer
        Private ReadOnly m_columns As New List(Of String)
        Private ReadOnly m_where As Func(Of RDOMail, Boolean)
        Private ReadOnly m_orderBy As String
        Private ReadOnly m_descending As Boolean

        Friend Sub New(sql As String)
            m_sql = If(sql, "")
            Tokenize()
            Expect("SELECT")
            Do
                m_columns.Add(ColumnName())
            Loop While Accept(",")
            Expect("FROM")
            If Not IsWord(Peek()) Then Fail("folder name expected")
            m_pos += 1
            If Accept("WHERE") Then m_where = ParseOr()
            If Accept("ORDER") Then
                Expect("BY")
                m_orderBy = ColumnName()
                m_descending = Accept("DESC")
                If Not m_descending Then Accept("ASC")
            End If
            If Peek() IsNot Nothing Then Fail("unexpected '" & Peek() & "'")
        End Sub

        Friend Function Run(messages As IEnumerable(Of RDOMail)) As ADODB.Recordset
            Dim rows As IEnumerable(Of RDOMail) = messages
            If m_where IsNot Nothing Then rows = rows.Where(m_where)
            If m_orderBy IsNot Nothing Then
                Dim cmp = Comparer(Of Object).Create(AddressOf CompareValues)
                rows = If(m_descending, rows.OrderByDescending(Function(m) Value(m, m_orderBy), cmp), rows.OrderBy(Function(m) Value(m, m_orderBy), cmp))
            End If
            Dim data = rows.Select(Function(m) m_columns.Select(Function(c) Value(m, c)).ToArray()).ToList()
            Return New ADODB.Recordset(m_columns.ToArray(), data)
        End Function

        ''' <summary>A column's value: Date, Integer or String (never Nothing for known columns).</summary>
        Private Shared Function Value(m As RDOMail, column As String) As Object
            If column.StartsWith(TagPrefix, StringComparison.OrdinalIgnoreCase) Then
                Return If(m.Fields(column), 0)
            End If
            Select Case column.ToLowerInvariant()
                Case "receivedtime" : Return m.ReceivedTime
                Case "senton" : Return m.SentOn
                Case "creationtime" : Return m.CreationTime
                Case "lastmodificationtime" : Return m.LastModificationTime
                Case "flagdueby" : Return m.FlagDueBy
                Case "remindertime" : Return m.ReminderTime
                Case "unread" : Return If(m.UnRead, 1, 0)
                Case "flagstatus" : Return m.FlagStatus
                Case "importance" : Return CInt(m.Importance)
                Case "bodyformat" : Return CInt(m.BodyFormat)
                Case "entryid" : Return m.EntryID
                Case "subject" : Return m.Subject
                Case "body" : Return m.Body
                Case "htmlbody" : Return m.HTMLBody
                Case "sendername" : Return m.SenderName
                Case "senderemailaddress" : Return m.SenderEmailAddress
                Case "senderentryid" : Return m.SenderEntryID
                Case "recipients"
                    Return String.Join("; ", m.Recipients.Cast(Of RDORecipient)().Select(Function(r) r.Name & " " & r.Address))
                Case "to" : Return m.To
                Case "cc" : Return m.CC
                Case "bcc" : Return m.BCC
                Case "sentonbehalfofname" : Return m.SentOnBehalfOfName
                Case "sentonbehalfofemailaddress" : Return m.SentOnBehalfOfEmailAddress
                Case "attachments"
                    Return String.Join("; ", m.Attachments.Cast(Of RDOAttachment)().Select(Function(a) a.FileName & " " & a.DisplayName))
                Case "categories" : Return If(m.Categories, "")
                Case "conversationtopic" : Return m.ConversationTopic
                Case "receivedbyentryid" : Return m.ReceivedByEntryID
            End Select
            Throw New ArgumentException("Unknown column " & column)
        End Function

        Private Shared Function CompareValues(a As Object, b As Object) As Integer
            If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return Date.Compare(CDate(a), CDate(b))
            If TypeOf a Is String OrElse TypeOf b Is String Then Return String.Compare(CStr(a), CStr(b), StringComparison.CurrentCultureIgnoreCase)
            Return CDbl(a).CompareTo(CDbl(b))
        End Function

        ' ---- parsing ----

        Private Sub Tokenize()
            Dim s As String = m_sql
            Dim i As Integer = 0
            While i < s.Length
                Dim c As Char = s(i)
                Dim start As Integer = i
                If Char.IsWhiteSpace(c) Then
                    i += 1
                    Continue While
                ElseIf c = "'"c Then
                    i += 1
                    Do
                        If i >= s.Length Then Fail("unterminated string at " & start)
                        If s(i) = "'"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then i += 2 Else Exit Do
                        Else
                            i += 1
                        End If
                    Loop
                    i += 1
                ElseIf c = """"c Then
                    i = s.IndexOf(""""c, i + 1) + 1
                    If i = 0 Then Fail("unterminated name at " & start)
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c)
                        i += 1
                    End While
                ElseIf Char.IsDigit(c) OrElse (c = "-"c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    i += 1
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                        i += 1
                    End While
                ElseIf c = "<"c OrElse c = ">"c OrElse c = "!"c Then
                    i += 1
                    If i < s.Length AndAlso (s(i) = "="c OrElse (c = "<"c AndAlso s(i) = ">"c)) Then i += 1
                    If c = "!"c AndAlso i = start + 1 Then Fail("unexpected '!'")
                ElseIf "=(),".IndexOf(c) >= 0 Then
                    i += 1
                Else
                    Fail("unexpected character '" & c & "' at " & i)
                End If
                m_tokens.Add(s.Substring(start, i - start))
            End While
        End Sub

        Private Sub Fail(reason As String)
            Throw New ArgumentException("ExecSQL: syntax error (" & reason & ") in: " & m_sql)
        End Sub

        Private Function Peek() As String
            Return If(m_pos < m_tokens.Count, m_tokens(m_pos), Nothing)
        End Function

        Private Shared Function IsWord(t As String) As Boolean
            Return t IsNot Nothing AndAlso (Char.IsLetter(t(0)) OrElse t(0) = "_"c)
        End Function

        Private Function Accept(keyword As String) As Boolean
            If Not String.Equals(Peek(), keyword, StringComparison.OrdinalIgnoreCase) Then Return False
            m_pos += 1
            Return True
        End Function

        Private Sub Expect(keyword As String)
            If Not Accept(keyword) Then Fail(keyword & " expected")
        End Sub

        Private Function ColumnName() As String
            Dim t As String = Peek()
            Dim name As String = Nothing
            If t IsNot Nothing AndAlso t.StartsWith("""") Then
                name = t.Substring(1, t.Length - 2)
                If Not name.StartsWith(TagPrefix, StringComparison.OrdinalIgnoreCase) Then name = Nothing
            ElseIf IsWord(t) AndAlso (s_dateColumns.Contains(t) OrElse s_numberColumns.Contains(t) OrElse s_textColumns.Contains(t)) Then
                name = t
            End If
            If name Is Nothing Then Fail("column expected at '" & t & "'")
            m_pos += 1
            Return name
        End Function

        Private Function AtEmptyOperand() As Boolean
            Dim t As String = Peek()
            Return t Is Nothing OrElse t = ")" OrElse {"AND", "OR", "ORDER"}.Contains(t.ToUpperInvariant())
        End Function

        Private Function ParseOr() As Func(Of RDOMail, Boolean)
            Dim left = ParseAnd()
            While Accept("OR")
                left = Combine(left, ParseAnd(), False)
            End While
            Return left
        End Function

        Private Function ParseAnd() As Func(Of RDOMail, Boolean)
            Dim left = ParseUnary()
            While Accept("AND")
                left = Combine(left, ParseUnary(), True)
            End While
            Return left
        End Function

        ''' <summary>Nothing stands for an empty operand, which adds no condition.</summary>
        Private Shared Function Combine(a As Func(Of RDOMail, Boolean), b As Func(Of RDOMail, Boolean), isAnd As Boolean) As Func(Of RDOMail, Boolean)
            If a Is Nothing Then Return b
            If b Is Nothing Then Return a
            If isAnd Then Return Function(m) a(m) AndAlso b(m)
            Return Function(m) a(m) OrElse b(m)
        End Function

        Private Function ParseUnary() As Func(Of RDOMail, Boolean)
            If AtEmptyOperand() Then Return Nothing
            If Accept("NOT") Then
                Dim inner = ParseUnary()
                If inner Is Nothing Then Return Nothing
                Return Function(m) Not inner(m)
            End If
            If Accept("(") Then
                Dim inner = ParseOr()
                Expect(")")
                Return inner
            End If
            Return ParsePredicate()
        End Function

        Private Function ParsePredicate() As Func(Of RDOMail, Boolean)
            Dim column As String = ColumnName()
            Dim op As String = Peek()
            If op Is Nothing Then Fail("operator expected")
            m_pos += 1
            Dim literal As String = Peek()
            If literal Is Nothing OrElse Not (literal.StartsWith("'") OrElse Char.IsDigit(literal(0)) OrElse literal(0) = "-"c) Then Fail("value expected after " & column & " " & op)
            m_pos += 1
            Dim lit As String = If(literal.StartsWith("'"), literal.Substring(1, literal.Length - 2).Replace("''", "'"), literal)

            If op.ToUpperInvariant() = "LIKE" Then
                Dim pattern As New Text.StringBuilder("^")
                For Each ch As Char In lit
                    pattern.Append(If(ch = "%"c, ".*", If(ch = "_"c, ".", Text.RegularExpressions.Regex.Escape(ch.ToString()))))
                Next
                Dim rx As New Text.RegularExpressions.Regex(pattern.Append("$").ToString(),
                    Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                Return Function(m) rx.IsMatch(CStr(Value(m, column)))
            End If
            If Not {"=", "<>", "!=", "<", ">", "<=", ">="}.Contains(op) Then Fail("unknown operator '" & op & "'")

            Dim target As Object
            If s_dateColumns.Contains(column) Then
                target = ParseDate(lit)
            ElseIf s_textColumns.Contains(column) Then
                target = lit
            Else
                Dim number As Double
                If Not Double.TryParse(lit, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then Fail("number expected for " & column)
                target = number
            End If
            Return Function(m) Holds(op, CompareValues(Value(m, column), target))
        End Function

        Private Shared Function Holds(op As String, c As Integer) As Boolean
            Select Case op
                Case "=" : Return c = 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case ">=" : Return c >= 0
                Case Else : Return c <> 0
            End Select
        End Function

        ''' <summary>Dates as Date.ToString("yyyy/MM/dd HH:mm:ss") writes them in the current culture, or any parseable form.</summary>
        Private Function ParseDate(lit As String) As Date
            Dim d As Date
            Dim culture = Globalization.CultureInfo.CurrentCulture
            If Date.TryParseExact(lit, "yyyy/MM/dd HH:mm:ss", culture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(lit, culture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(lit, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Fail("date expected: '" & lit & "'")
            Return d
        End Function
    End Class

End Namespace
