Imports TEOShared

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests check what starting the module sets up, and how it handles mail that arrives in a
''' monitored folder. All test classes share one host, rules file and mailbox, which is why the
''' assembly attribute turns off parallel test runs. Rules are written with Mailbox.SaveRules and
''' mail is delivered through host commands or made directly on the host's thread. Results are then
''' read from the mail folders and the host's recorded buttons and messages.
''' </summary>
Public Class ModuleTests

    <Fact>
    Public Sub StartAddsButtonsSubscribesFoldersAndWritesTheRulesFile()
        Dim theHost As Host = Mailbox.Host
        ' Reading Host starts it if no earlier test did. Buttons are recorded with their position,
        ' so start is expected to add these two first.
        Assert.Contains("1 Timed Email Organizer", theHost.Buttons)
        Assert.Contains("2 TEO Create Rule", theHost.Buttons)
        Assert.Equal("Mailbox", Mailbox.Setting("RDOChosenProfile"))
        Assert.True(IO.File.Exists(SharedGlobals.YSUtil_GetAppDataFolder() & "TimedEmailOrganizerRules - Mailbox.xml"))
        Assert.Contains("subscribed \\Mailbox\Inbox", Mailbox.Output.ToString())
        Assert.NotNull(TimedEmailOrganizer.TimedEmailOrganizerShared.GlobalShared.m_myFrmTimer)
        ' Opening a mail is expected to add the two inspector buttons as the third and fourth.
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
        ' Two target folders. The mail is expected to end up in both Invoices and Paid bills,
        ' carrying the category.
        rule.Action.MoveToFolders = Mailbox.Folders("\\Mailbox\Inbox\Invoices", "\\Mailbox\Paid bills")
        rule.Action.CategoryChangeWanted = True
        rule.Action.CategoryName = "Bills"
        ' Mail already answered, and team news to at most three people, a list counting its members.
        Dim answered As CTimedRule = Mailbox.NewRule("Answered", "\\Mailbox\Inbox")
        answered.Condition.RepliedToWanted = True
        answered.Condition.RepliedTo = True
        answered.Action.CategoryChangeWanted = True
        answered.Action.CategoryName = "Answered"
        Dim fewReaders As CTimedRule = Mailbox.NewRule("Few readers", "\\Mailbox\Inbox")
        fewReaders.Condition.SubjectWanted = True
        fewReaders.Condition.Subject = "Team news"
        fewReaders.Condition.RecipientsCountWanted = True
        ' With list members counted and the comparison the comment above calls at most 3, "Team
        ' news 1" (three members plus dan, four) should get no category and "Team news 2" should
        ' get "Few".
        fewReaders.Condition.RecipientsDLCount = True
        fewReaders.Condition.RecipientsCount = 1
        fewReaders.Condition.RecipientsCountNum = 3
        fewReaders.Action.CategoryChangeWanted = True
        fewReaders.Action.CategoryName = "Few"
        Dim team As New Redemption.RDOAddressEntries
        For Each member As String In {"ann", "bob", "cy"}
            team.Add(New Redemption.RDOAddressEntry(member, member & "@example.com"))
        Next
        ' The list has no address of its own, only its three members.
        Redemption.RDOSession.AddressBook.Add(New Redemption.RDOAddressEntry("Module team", "") With {.Members = team})
        Mailbox.SaveRules(rule, answered, fewReaders)
        Mailbox.Run("mail \\Mailbox\Inbox|Invoice 7|Billing|billing@example.com|me@example.com||",
                    "mail \\Mailbox\Inbox|Lunch?|Bob|bob@example.com|me@example.com||")
        For Each subject As String In {"Team news 1", "Team news 2"}
            Mailbox.Run(Function()
                            ' Made directly in the Inbox on the host's thread, since the mail
                            ' command only takes plain addresses and cannot add the list.
                            Dim mail As Redemption.RDOMail = Mailbox.Folder("\\Mailbox\Inbox").Items.Add()
                            mail.Subject = subject
                            mail.Recipients.AddEx("Module team", "", "SMTP", 1)
                            If subject.EndsWith("1") Then mail.Recipients.AddEx("dan", "dan@example.com", "SMTP", 1)
                            mail.ReceivedTime = Now
                            mail.Save()
                            Return mail
                        End Function)
        Next
        Mailbox.Run("wait 0")
        Assert.Equal("|Few", Mailbox.Mail("\\Mailbox\Inbox", "Team news 1").Categories & "|" & Mailbox.Mail("\\Mailbox\Inbox", "Team news 2").Categories)
        Dim moved As Redemption.RDOMail = Mailbox.Mail("\\Mailbox\Inbox\Invoices", "Invoice 7")
        Assert.NotNull(moved)
        Assert.Equal("Bills", moved.Categories)
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Paid bills", "Invoice 7"))
        ' Setting the category again on mail that already has it is still expected to return True.
        Assert.True(Mailbox.Run(Function() rule.Action.CategoryChangeTo(moved)))
        ' "Lunch?" is not from billing, is not a reply and has no team subject, so no rule should
        ' give it a category.
        Assert.Equal("", Mailbox.Mail("\\Mailbox\Inbox", "Lunch?").Categories & "")
        Assert.Contains(Mailbox.Host.Messages, Function(m) m.Contains("Status:Done") AndAlso m.EndsWith("Complete"))
    End Sub

End Class
