Imports TEOShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ModuleTests

    <Fact>
    Public Sub StartAddsButtonsSubscribesFoldersAndWritesTheRulesFile()
        Dim theHost As Host = Mailbox.Host
        Assert.Contains("1 Timed Email Organizer", theHost.Buttons)
        Assert.Contains("2 TEO Create Rule", theHost.Buttons)
        Assert.Equal("Mailbox", Mailbox.Setting("RDOChosenProfile"))
        Assert.True(IO.File.Exists(SharedGlobals.YSUtil_GetAppDataFolder() & "TimedEmailOrganizerRules - Mailbox.xml"))
        Assert.Contains("subscribed \\Mailbox\Inbox", Mailbox.Output.ToString())
        Assert.NotNull(TimedEmailOrganizer.TimedEmailOrganizerShared.GlobalShared.m_myFrmTimer)
        Mailbox.Run("mail \\Mailbox\Inbox|Open me|Ann|ann@example.com|me@example.com||", "open Open me")
        Assert.Contains("3 Close and File", theHost.Buttons)
        Assert.Contains("4 Send and File", theHost.Buttons)
    End Sub

    <Fact>
    Public Sub ArrivingMailMeetingARuleIsActedOnAndReported()
        Dim rule As CTimedRule = Mailbox.NewRule("Invoices", "\\Mailbox\Inbox")
        rule.Condition.EmailFromWanted = True
        rule.Condition.EmailFrom = Mailbox.From("billing@example.com")
        rule.Action.MoveToFoldersWanted = True
        rule.Action.MoveToFolders = Mailbox.Folders("\\Mailbox\Inbox\Invoices")
        rule.Action.CategoryChangeWanted = True
        rule.Action.CategoryName = "Bills"
        Mailbox.SaveRules(rule)
        Mailbox.Run("mail \\Mailbox\Inbox|Invoice 7|Billing|billing@example.com|me@example.com||",
                    "mail \\Mailbox\Inbox|Lunch?|Bob|bob@example.com|me@example.com||")
        Dim moved As Redemption.RDOMail = Mailbox.Mail("\\Mailbox\Inbox\Invoices", "Invoice 7")
        Assert.NotNull(moved)
        Assert.Equal("Bills", moved.Categories)
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Inbox", "Lunch?"))
        Assert.Contains(Mailbox.Host.Messages, Function(m) m.Contains("Status:Done") AndAlso m.EndsWith("Complete"))
    End Sub

End Class
