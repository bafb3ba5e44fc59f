Imports TEOShared

' The age-based timer job picks its mail with the SQL that CTimedRule.Filter builds, run through
' the folder's MAPITable.ExecSQL as CTimedRule.Execute runs it.
Public Class QueryTests

    ' The subjects (sorted) of the folder's mail that the rule's query selects.
    Private Shared Function Selected(rule As CTimedRule, folderPath As String, Optional fromDate As Date = Nothing, Optional toDate As Date = Nothing) As String()
        ' The rule's Filter text is spliced between a fixed column list and an ORDER BY. fromDate
        ' and toDate reach Filter unchanged, and when the caller omits them they hold the Date
        ' default value.
        Dim rows As ADODB.Recordset = Mailbox.Folder(folderPath).Items.MAPITable.ExecSQL(
            "SELECT ReceivedTime, SenderName, Subject, EntryId FROM Folder WHERE " & rule.Filter(fromDate, toDate) & " ORDER BY ReceivedTime")
        Dim subjects As New List(Of String)
        ' Rows are read from the last one backwards, RecordCount times. The read order does not
        ' affect the result because the list is sorted before returning.
        rows.MoveLast()
        For i As Integer = 1 To rows.RecordCount
            subjects.Add(CStr(rows.Fields("Subject").Value))
            rows.MovePrevious()
        Next
        ' Sorting makes the array independent of ReceivedTime order, so the tests can compare it
        ' with fixed literal arrays.
        subjects.Sort()
        Return subjects.ToArray()
    End Function

    <Fact>
    Public Sub FilterSelectsTheMatchingMailButNeitherOthersNorExceptions()
        ' Of the five messages, "Budget Q3" and "Invoice 12" pass both tests. "Budget Q3 draft"
        ' passes them but hits the "draft" exception. "Holiday plans" fails the subject test.
        ' "Budget Q4" fails the sender test because Bob sent it.
        Mailbox.Run("mail \\Mailbox\Query\Match|Budget Q3|Ann O'Brien|ann@example.com|me@example.com||",
                    "mail \\Mailbox\Query\Match|Invoice 12|Ann O'Brien|ann@example.com|me@example.com||",
                    "mail \\Mailbox\Query\Match|Budget Q3 draft|Ann O'Brien|ann@example.com|me@example.com||",
                    "mail \\Mailbox\Query\Match|Holiday plans|Ann O'Brien|ann@example.com|me@example.com||",
                    "mail \\Mailbox\Query\Match|Budget Q4|Bob|bob@example.com|me@example.com||")
        Dim rule As New CTimedRule
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = "budget or invoice"
        rule.Condition.EmailFromWanted = True
        rule.Condition.EmailFrom = Mailbox.From("O'Brien")
        rule.Exception.SubjectWanted = True
        rule.Exception.Subject = "draft"
        Assert.Equal({"Budget Q3", "Invoice 12"}, Selected(rule, "\\Mailbox\Query\Match"))
        ' With a category as the only other test, the "or" still binds within the subject test.
        rule = New CTimedRule
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = "budget or invoice"
        rule.Condition.CategoryWanted = True
        rule.Condition.Category = "Paid"
        ' No message carries the "Paid" category, so nothing may be selected. If any budget or
        ' invoice mail came back, the "or" would have escaped the subject test.
        Assert.Empty(Selected(rule, "\\Mailbox\Query\Match"))
    End Sub

    <Fact>
    Public Sub FilterDateWindowIsOpenAtTheStartAndClosedAtTheEnd()
        ' Three messages on one day, received at 09:00, 10:00 and 11:00.
        For Each hour As String In {"09", "10", "11"}
            Mailbox.Run("mail \\Mailbox\Query\Window|At " & hour & "|Ann|ann@example.com|me@example.com|2024-03-05 " & hour & ":00:00|")
        Next
        Dim rule As New CTimedRule
        ' For the window 09:00 to 10:00, the 09:00 mail sits on the open start and is left out.
        ' The 10:00 mail sits on the closed end and is kept.
        Assert.Equal({"At 10"}, Selected(rule, "\\Mailbox\Query\Window", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#))
        ' Moving the window to 10:00 to Now puts the 10:00 mail on the open start, so only the
        ' 11:00 mail remains.
        Assert.Equal({"At 11"}, Selected(rule, "\\Mailbox\Query\Window", #3/5/2024 10:00:00 AM#, Now))
    End Sub

    <Fact>
    Public Sub ExecuteStillRechecksAQuotedPhraseWhenTheRuleHasAnException()
        ' Only "Big Deal signed" should be tagged. "big deal maybe" differs in case from the
        ' quoted phrase, and "Big Deal draft" hits the exception.
        For Each subject As String In {"Big Deal signed", "big deal maybe", "Big Deal draft"}
            Mailbox.Run("mail \\Mailbox\Query\Phrase|" & subject & "|Ann|ann@example.com|me@example.com|2024-03-05 09:00:00|")
        Next
        Dim rule As CTimedRule = Mailbox.NewRule("Deals", "\\Mailbox\Query\Phrase")
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = """Big Deal"""
        rule.Exception.SubjectWanted = True
        rule.Exception.Subject = "draft"
        rule.Action.CategoryChangeWanted = True
        rule.Action.CategoryName = "Deals"
        ' Execute runs through Mailbox.Run and must report True.
        Assert.True(Mailbox.Run(Function() rule.Execute(New Redemption.RDOSession)))
        ' Appending "" turns a Nothing Categories value into an empty string, so untouched mail
        ' compares equal to "".
        Assert.Equal({"Deals", "", ""}, {"Big Deal signed", "big deal maybe", "Big Deal draft"}.Select(
                     Function(subject) Mailbox.Mail("\\Mailbox\Query\Phrase", subject).Categories & ""))
    End Sub

End Class
