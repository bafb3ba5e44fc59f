Imports TEOShared

''' <summary>
''' These tests drive the timed-rule engine through the shared Mailbox host. Each test builds rules
''' with Mailbox.NewRule or WatchRule and writes them with Mailbox.SaveRules. It then feeds mail
''' through host commands and triggers a step: a full rules run, a reflected tick of the module's
''' time-of-day timer, or a direct CTimeOfDay check. Afterwards it reads Sent Items, target folders
''' or freshly reloaded rules. Most tests end with an argumentless SaveRules, which empties the
''' rules file so the real timer cannot act on a finished test's rules. Work that touches rules or
''' the module runs on the host's thread through Mailbox.Run.
''' </summary>
Public Class EngineTests

    <Fact>
    Public Sub TheEngineRunMovesOnlyOldMailMeetingTheAgeRule()
        Dim rule As CTimedRule = Mailbox.NewRule("Old reports", "\\Mailbox\Inbox\Reports")
        rule.Condition.AgeWanted = True
        rule.Condition.Age = 1
        rule.Condition.AgeUnits = DateInterval.Day
        rule.Condition.EmailFromWanted = True
        rule.Condition.EmailFrom = Mailbox.From("boss@example.com")
        rule.Action.MoveToFoldersWanted = True
        rule.Action.MoveToFolders = Mailbox.Folders("\\Mailbox\Old reports")
        Mailbox.SaveRules(rule)
        ' Only the first mail is both from the boss and dated long ago. The second has no date
        ' field and the test expects it to stay, and the third is old but from another sender, so
        ' only one mail should move.
        Mailbox.Run("mail \\Mailbox\Inbox\Reports|Q1 report|Boss|boss@example.com|me@example.com|2020-04-01 09:00|",
                    "mail \\Mailbox\Inbox\Reports|Q4 report|Boss|boss@example.com|me@example.com||",
                    "mail \\Mailbox\Inbox\Reports|Old flyer|Shop|shop@example.com|me@example.com|2020-04-01 09:00|")
        ' As frmTimer's tick runs it.
        Dim lastUsed As Date = Mailbox.Run(Function()
                                               Dim rules As New CTimedRules
                                               ' The reload below reads DateLastUsed from the file,
                                               ' so the timer's rule-saving setting is turned on
                                               ' before the run, just as the timer would have it.
                                               SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "True")
                                               Assert.True(rules.Load("") AndAlso rules.ExecuteAllRules(SharedGlobals.m_engine, True))
                                               ' A new collection, so DateLastUsed comes from what
                                               ' the run saved and not from the object it changed
                                               ' in memory.
                                               rules = New CTimedRules
                                               rules.Load("")
                                               Return rules(0).DateLastUsed
                                           End Function)
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Old reports", "Q1 report"))
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Inbox\Reports", "Q4 report"))
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Inbox\Reports", "Old flyer"))
        ' DateLastUsed is expected to be the moved mail's received time (2020-04-01 09:00), not
        ' the time the run happened.
        Assert.Equal(#4/1/2020 9:00:00 AM#, lastUsed)
    End Sub

    <Fact>
    Public Sub AnEmptyWindowSendsTheMailOnceAndMovesTheWindowOn()
        ' The window from WatchRule ended a minute ago, and the Night folder holds no mail, so the
        ' rule's condition is met.
        Mailbox.SaveRules(WatchRule("Night status", "\\Mailbox\Inbox\Night"))
        CheckTimeOfDayRules()
        ' A second tick over the same window must not send again; Assert.Single below only passes
        ' if the first tick moved the window on.
        CheckTimeOfDayRules()
        Mailbox.SaveRules()
        Dim sent As List(Of Redemption.RDOMail) = SentMail("No Night status")
        Assert.Single(sent)
        Assert.Equal("ops@example.com", sent(0).To)
        ' The RTF body's <today date;yyyy> keyword is expected to become the current year, for
        ' example "Nothing arrived in 2025".
        Assert.StartsWith("Nothing arrived in " & Now.Year, sent(0).Body)
    End Sub

    <Fact>
    Public Sub AWindowHoldingMatchingMailSendsNothing()
        ' Received 20 minutes ago, inside the window running from 61 to 1 minute ago, and its
        ' subject contains "Day status", so the rule finds matching mail.
        Mailbox.Run("mail \\Mailbox\Inbox\Day|Day status 3|Robot|robot@example.com|me@example.com|" & Now.AddMinutes(-20).ToString("s") & "|")
        Mailbox.SaveRules(WatchRule("Day status", "\\Mailbox\Inbox\Day"))
        CheckTimeOfDayRules()
        Mailbox.SaveRules()
        Assert.Empty(SentMail("No Day status"))
    End Sub

    <Fact>
    Public Sub ARememberedOkLeavesTheNextDaysByTimeWindowAlone()
        Dim rule As CTimedRule = WatchRule("Morning status", "\\Mailbox\Inbox\Morning")
        rule.Condition.HasNotBeenReceivedWithinWanted = False
        rule.Condition.HasNotBeenReceivedByWanted = True
        rule.Condition.HasNotBeenReceivedByHours = 2
        ' A by-time window at the start of the current hour, lasting 2 hours, replaces the
        ' hour-long window.
        rule.Condition.HasNotBeenReceivedByTime = Now.Date.AddHours(Now.Hour)
        ' As after a notification answered OK with "repeat for this rule".
        SharedGlobals.m_RepeatActionForRule = 1
        Mailbox.SaveRules(rule)
        ' Run off the test thread and bounded to 30 seconds, so a check that never returns fails
        ' the assert instead of hanging the run.
        Dim ended As Boolean = Task.Run(Sub() CheckTimeOfDayRules()).Wait(30000)
        ' Reset before asserting, so a failed assert cannot leave the repeat flag set for later
        ' tests.
        SharedGlobals.m_RepeatActionForRule = 0
        Mailbox.SaveRules()
        Assert.True(ended, "the check is still running")
        Assert.Single(SentMail("No Morning status"))
    End Sub

    <Fact>
    Public Sub ARepeatLeftByAnEarlierRuleRunsOnlyTheDueByTimeWindow()
        Dim rule As CTimedRule = WatchRule("Evening status", "\\Mailbox\Inbox\Evening")
        rule.Condition.HasNotBeenReceivedWithinWanted = False
        rule.Condition.HasNotBeenReceivedByWanted = True
        rule.Condition.HasNotBeenReceivedByHours = 2
        ' Yesterday at this hour, so the overdue window is the one that should send, once.
        rule.Condition.HasNotBeenReceivedByTime = Now.Date.AddDays(-1).AddHours(Now.Hour)
        ' In one call on the host's thread, so that the timer's own tick cannot run today's window
        ' in between.
        Dim sent As Integer = Mailbox.Run(Function()
                                              SharedGlobals.m_RepeatActionForRule = 1
                                              Mailbox.SaveRules(rule)
                                              CheckTimeOfDayRules()
                                              SharedGlobals.m_RepeatActionForRule = 0
                                              Mailbox.SaveRules()
                                              Return SentMail("No Evening status").Count
                                          End Function)
        Assert.Equal(1, sent)
    End Sub

    <Fact>
    Public Sub AByTimeInTheLastHalfHourMovesToTheNextDayAt23()
        Dim rule As CTimedRule = WatchRule("Late status", "\\Mailbox\Inbox\Late")
        rule.Condition.HasNotBeenReceivedWithinWanted = False
        rule.Condition.HasNotBeenReceivedByWanted = True
        rule.Condition.HasNotBeenReceivedByHours = 2
        ' 23:45 yesterday falls in the day's last half hour. The next window is expected at today
        ' 23:00, not today 23:45.
        rule.Condition.HasNotBeenReceivedByTime = Now.Date.AddDays(-1).AddHours(23).AddMinutes(45)
        Dim nextCheck As Date = Mailbox.Run(Function()
                                                Mailbox.SaveRules(rule)
                                                CheckTimeOfDayRules()
                                                Dim rules As New CTimedRules
                                                ' Reloaded after the tick so the moved by-time comes
                                                ' from the saved file. The file is emptied only
                                                ' after this load.
                                                rules.Load("")
                                                Mailbox.SaveRules()
                                                Return rules(0).Condition.HasNotBeenReceivedByTime
                                            End Function)
        Assert.Equal(Now.Date.AddHours(23), nextCheck)
    End Sub

    <Fact>
    Public Sub AnHourWindowEndingInAMinuteIsCheckedWhenItEnds()
        Dim rule As CTimedRule = WatchRule("Noon status", "\\Mailbox\Inbox\Noon")
        ' Started 59 minutes ago with WatchRule's one-hour length, so the window ends in about a
        ' minute. The next timer interval should be 1 to 60000 ms.
        rule.Condition.HasNotBeenReceivedWithinTime = Now.AddMinutes(-59)
        Dim wait As Integer = Mailbox.Run(Function()
                                              Mailbox.SaveRules(rule)
                                              CheckTimeOfDayRules()
                                              Mailbox.SaveRules()
                                              ' The interval lives in a private field of the
                                              ' module, read by reflection on the host's thread
                                              ' right after the tick set it.
                                              Return CInt(HostModule().GetType().GetField("m_TimeOfDayTimerInterval", Hidden).GetValue(HostModule()))
                                          End Function)
        Assert.InRange(wait, 1, 60000)
    End Sub

    <Fact>
    Public Sub ASecondCheckOnTheSameObjectReadsTheRulesAgain()
        Mailbox.SaveRules()
        Dim check As New TimedEmailOrganizer.CTimeOfDay
        ' The same object is checked twice on an empty rules file. Both calls must return True, so
        ' the second call cannot rely on state left by the first.
        Assert.True(Mailbox.Run(Function() check.DoTimeofDayRules()))
        Assert.True(Mailbox.Run(Function() check.DoTimeofDayRules()))
    End Sub

    <Fact>
    Public Sub ArrivingMailIsForwardedAndAnsweredWithTheRulesText()
        Dim rule As CTimedRule = Mailbox.NewRule("Orders", "\\Mailbox\Inbox")
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = "Purchase order"
        rule.Action.ForwardWanted = True
        rule.Action.ForwardTo = Mailbox.From("sales@example.com")
        rule.Action.ReplyWanted = True
        ' <subject> in the RTF reply body is expected to become the mail's subject, so the reply
        ' starts "Thanks for Purchase order 9.".
        rule.Action.ReplyBody = "{\rtf1 Thanks for <subject>.}"
        Dim copyRule As CTimedRule = Mailbox.NewRule("Order copies", "\\Mailbox\Inbox")
        copyRule.Condition.SubjectWanted = True
        copyRule.Condition.Subject = "Purchase order"
        copyRule.Action.ForwardAsAttachmentWanted = True
        copyRule.Action.ForwardAsAttachmentTo = Mailbox.From("archive@example.com")
        copyRule.Action.ForwardAsAttachmentSubject = "Order copy"
        copyRule.Action.ForwardAsAttachmentBody = "{\rtf1 Copy of <subject> for <to name>}"
        Mailbox.SaveRules(copyRule, rule)
        ' The last field is the body. The forward and the reply are both expected to carry "Two
        ' boxes please".
        Mailbox.Run("mail \\Mailbox\Inbox|Purchase order 9|Carol|carol@example.com|me@example.com; ann@example.com||Two boxes please")
        Mailbox.SaveRules()
        Dim forward As Redemption.RDOMail = Mailbox.Mail("\\Mailbox\Sent Items", "FW: Purchase order 9")
        Assert.Equal("sales@example.com", forward.To)
        Assert.Contains("Two boxes please", forward.Body)
        Dim reply As String = Mailbox.Mail("\\Mailbox\Sent Items", "RE: Purchase order 9").Body
        Assert.StartsWith("Thanks for Purchase order 9.", reply)
        Assert.Contains("Two boxes please", reply)
        Assert.StartsWith("Copy of Purchase order 9 for me@example.com; ann@example.com", Mailbox.Mail("\\Mailbox\Sent Items", "Order copy").Body)
        ' A keyword with no closing ">" and no mail must still return within 30 seconds rather
        ' than loop.
        Dim unclosed As Task(Of String) = Task.Run(Function() rule.Action.ReplaceKeywords(Nothing, "Sent <received date"))
        Assert.True(unclosed.Wait(30000), "the keywords are still being replaced")
    End Sub

    ' A rule that mails ops when no "<subject>" mail came into the folder in the hour that ended a
    ' minute ago.
    Private Shared Function WatchRule(subject As String, folderPath As String) As CTimedRule
        Dim rule As CTimedRule = Mailbox.NewRule(subject, folderPath)
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = subject
        rule.Condition.HasNotBeenReceivedWithinWanted = True
        rule.Condition.HasNotBeenReceivedWithinAge = 1
        rule.Condition.HasNotBeenReceivedWithinAgeUnits = DateInterval.Hour
        rule.Condition.HasNotBeenReceivedWithinTime = Now.AddMinutes(-61)
        rule.Action.SendEmailWanted = True
        rule.Action.SendEmailTo = Mailbox.From("ops@example.com")
        rule.Action.SendEmailSubject = "No " & subject
        rule.Action.SendEmailBody = "{\rtf1 Nothing arrived in <today date;yyyy>}"
        Return rule
    End Function

    ''' <summary>
    ''' Private instance members: the host's module field, the module's timer field and its tick
    ''' handler.
    ''' </summary>
    Private Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    ' The module the host created.
    Private Shared Function HostModule() As Object
        ' Reads the module from the private m_module field of the single host Mailbox started.
        Return GetType(Host).GetField("m_module", Hidden).GetValue(Mailbox.Host)
    End Function

    ' One tick of the module's time-of-day timer: it runs DoTimeofDayRules on its worker thread and
    ' returns when the worker is done; the timer itself may tick too, but never beside it.
    Private Shared Sub CheckTimeOfDayRules()
        Mailbox.Run(Function()
                        Dim theModule As Object = HostModule()
                        ' The tick handler is a Sub, so Invoke returns Nothing; it is wrapped in a
                        ' Func only because Mailbox.Run takes one.
                        Return theModule.GetType().GetMethod("m_TimeOfDayTimer_Tick", Hidden).Invoke(theModule, {Nothing, EventArgs.Empty})
                    End Function)
    End Sub

    Private Shared Function SentMail(subject As String) As List(Of Redemption.RDOMail)
        Dim items As Redemption.RDOItems = Mailbox.Folder("\\Mailbox\Sent Items").Items
        ' RDO item collections are 1-based, hence Range(1, Count). Every Sent Items mail whose
        ' subject equals the given one exactly is returned.
        Return Enumerable.Range(1, items.Count).Select(Function(i) items.Item(i)).Where(Function(m) m.Subject = subject).ToList()
    End Function

End Class
