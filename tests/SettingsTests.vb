Imports System.Reflection
Imports TEOShared
Imports TimedEmailOrganizer.TimedEmailOrganizerShared

Public Class SettingsTests

    ' The settings page the last "settings" command opened (call on the host's thread).
    Private Shared Function Page() As TimedEmailOrganizerProp.UC1
        ' Takes the most recently opened form captioned "Settings" and returns its first child
        ' control as the page. It works only after a "settings" command has opened such a form.
        Return Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Text = "Settings").Controls(0)
    End Function

    Private Shared Sub Restore(key As String, value As String)
        ' Writes straight through VB SaveSetting under the app title and the TimedEmailOrganizer
        ' section, so a test can put back values it changed through the page.
        SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", key, value)
    End Sub

    <Fact>
    Public Sub ApplySavesEachValueAndARestartedEngineUsesThem()
        ' Changing three controls and choosing a hotkey marks the page dirty before anything is
        ' saved.
        Mailbox.Run("settings", "set txtTimerGranularity 7", "set chkReportWanted False", "set chkHotkeyEnabled True",
                    "choose Ctrl+Shift+R", "press cmdChooseHotkeyEx")
        Assert.True(Mailbox.Run(Function() Page().Dirty))
        Try
            Mailbox.Run("apply")
            ' Counts the RefreshHotkeyExecuteRules messages the host has received so far.
            ' Comparing the count before and after later steps shows whether those steps sent
            ' another one.
            Dim refreshes As Func(Of Integer) = Function() Mailbox.Host.Messages.Where(Function(m) m = "TimedEmailOrganizer: RefreshHotkeyExecuteRules").Count()
            Dim sent As Integer = refreshes()
            ' A second apply with nothing changed, followed by stopping and starting the engine,
            ' must add no refresh message, as the next assert checks.
            Mailbox.Run("apply", "press cmdStopEngine", "press cmdStartEngine")
            Assert.Equal(sent, refreshes())
            Assert.False(Mailbox.Run(Function() Page().Dirty))
            Assert.Equal("7", Mailbox.Setting("TimerGranularity"))
            Assert.Equal("False", Mailbox.Setting("ReportWanted"))
            Assert.Equal("True", Mailbox.Setting("HotkeyExecuteRulesEnabled"))
            Assert.Equal("Ctrl+Shift+R", Mailbox.Setting("HotkeyExecuteRules"))
            Assert.True(sent > 0)
            ' The engine's timer is private to the shared timer form, so reflection reads its live
            ' interval. A granularity of 7 gives 7 * 60000 = 420000 ms, so the setting counts
            ' minutes.
            Dim timer As ElnetoTimers.COutlookTimer = GetType(TimedEmailOrganizer.frmTimer).GetProperty("m_timer",
                BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(GlobalShared.m_myFrmTimer)
            Assert.Equal(7 * 60000, timer.Interval)
        Finally
            ' The Finally block restores 15, True and False even when an assert fails. The chosen
            ' hotkey text itself is not put back.
            Restore("TimerGranularity", "15")
            Restore("ReportWanted", "True")
            Restore("HotkeyExecuteRulesEnabled", "False")
        End Try
    End Sub

    <Fact>
    Public Sub PageHasItsLanguageCaptionsAndSendsHotHelpOncePerControlUntilReset()
        Dim help As String = "help: When ticked, every action a rule takes is written to the report."
        Mailbox.Run("settings")
        ' Splitting on the help text yields one more piece than there are occurrences, so the
        ' difference between two Split lengths counts the newly written help lines.
        Dim before As Integer = Split(Mailbox.Output.ToString(), help).Length
        Dim caption As String = Mailbox.Run(Function()
                                                 Dim box As Control = Page().Controls.Find("chkReportWanted", True)(0)
                                                 ' OnMouseMove is protected, so it is invoked by
                                                 ' reflection with a plain mouse-move at point (1,
                                                 ' 1).
                                                 Dim move As Action = Sub() box.GetType().InvokeMember("OnMouseMove", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod,
                                                                                                   Nothing, box, {New MouseEventArgs(MouseButtons.None, 0, 1, 1, 0)})
                                                 ' The second move over the same control must not
                                                 ' repeat the help. After ResetHelpText, the third
                                                 ' move sends it again, so the output gains exactly
                                                 ' two copies.
                                                 move() : move()
                                                 Page().SendPropMessage("ResetHelpText", "")
                                                 move()
                                                 Return Page().Controls.Find("lblTimerGranularity", True)(0).Text
                                             End Function)
        Assert.Equal("Check emails every", caption)
        Assert.Equal(before + 2, Split(Mailbox.Output.ToString(), help).Length)
    End Sub

    <Fact>
    Public Sub HotkeyRunsAllRulesOnlyWhenEnabled()
        Dim rule As CTimedRule = Mailbox.NewRule("Hotkey sweep", "\\Mailbox\Hotkey")
        rule.Condition.AgeWanted = True
        rule.Condition.Age = 1
        rule.Condition.AgeUnits = DateInterval.Day
        rule.Action.MoveToFoldersWanted = True
        rule.Action.MoveToFolders = Mailbox.Folders("\\Mailbox\Hotkey\Old")
        Mailbox.SaveRules(rule)
        ' Mail dated three days back is older than the rule's one-day age. Pressing the hotkey
        ' while it is still disabled must leave the mail in place.
        Mailbox.Run("mail \\Mailbox\Hotkey|Stale note|Ann|ann@example.com|me@example.com|" & Now.AddDays(-3).ToString("s") & "|", "hotkey")
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Hotkey", "Stale note"))
        Try
            ' Once the hotkey is enabled and applied, pressing it runs the rule and the mail moves
            ' to Old.
            Mailbox.Run("settings", "set chkHotkeyEnabled True", "apply", "hotkey")
            Assert.NotNull(Mailbox.Mail("\\Mailbox\Hotkey\Old", "Stale note"))
        Finally
            Restore("HotkeyExecuteRulesEnabled", "False")
            ' Saving an empty rule list removes the test rule so that later tests start without
            ' it.
            Mailbox.SaveRules()
        End Try
    End Sub

    ' Empties the rules file, lets the page offer that add-in's import, presses its button on the
    ' Import tab (answering the closing message) and returns the rules file's rules.
    Private Shared Function Import(addInSection As String, buttonName As String) As List(Of CTimedRule)
        Mailbox.SaveRules()
        SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), addInSection, "AddInId", "1")
        ' Switches the docking tab to Import and queues "ok" as the answer to the closing message
        ' before the import button is pressed.
        Mailbox.Run("settings", "set C1DockingTab1 &Import", "choose ok", "press " & buttonName)
        Return Mailbox.Run(Function()
                               Dim rules As New CTimedRules
                               ' The rules are read into a fresh CTimedRules on the host's thread,
                               ' so only what the import wrote to the rules file is returned.
                               rules.Load("")
                               Return Enumerable.Range(0, rules.Count).Select(Function(i) rules(i)).ToList()
                           End Function)
    End Function

    Private Shared Function StaleRule(name As String, folder As CRDOFolder, sender As String) As String
        ' Builds one rule element in the stale-mail add-in's XML. It has an age of 3 Hours, a
        ' folder given by entry and store ids, and an SMTP sender.
        Return "<Rule><Enabled>True</Enabled><ExecutionOrder>0</ExecutionOrder><ExecutionAge>3</ExecutionAge>" &
               "<ExecutionAgeUnits>Hours</ExecutionAgeUnits><Name>" & name & "</Name><FolderName entryId=""" & folder.EntryId &
               """ storeId=""" & folder.StoreId & """>" & folder.Name & "</FolderName><Sender senderEmailAddressType=""SMTP"" " &
               "senderEntryId="""" senderAddress=""" & sender & """>" & sender & "</Sender></Rule>"
    End Function

    <Fact>
    Public Sub StaleMailImportMakesAnAgedDeleteRuleForEachRuleWhoseFolderExists()
        Dim stale As CRDOFolder = Mailbox.Folders("\\Mailbox\Stale")(0)
        ' "Gone" is a folder record made up in the test, sharing the real store id, so the rule
        ' that names it must be skipped on import.
        Dim gone As New CRDOFolder With {.Name = "Gone", .EntryId = "0", .StoreId = stale.StoreId}
        IO.File.WriteAllText(SharedGlobals.YSUtil_GetAppDataFolder() & "DeleteStaleEmailRules.xml", "<?xml version=""1.0""?><Rules><FileVersion>4.0</FileVersion>" &
                             StaleRule("Old news", stale, "news@example.com") & StaleRule("Lost", gone, "lost@example.com") & "</Rules>")
        ' Assert.Single expects only "Old news" to become a rule, since "Lost" points at the
        ' made-up folder.
        Dim rule As CTimedRule = Assert.Single(Import("DeleteStaleEmails", "cmdImportDSE"))
        Assert.Equal(stale.EntryId, rule.MonitoredFolderList(0).EntryId)
        Assert.True(rule.Condition.AgeWanted)
        ' ExecutionAge 3 with ExecutionAgeUnits Hours must become Age 3 with DateInterval.Hour.
        Assert.Equal(3, rule.Condition.Age)
        Assert.Equal(DateInterval.Hour, rule.Condition.AgeUnits)
        Assert.Equal("news@example.com", rule.Condition.EmailFrom(0).EmailAddress)
        Assert.True(rule.Action.DeleteWanted)
    End Sub

    <Fact>
    Public Sub MailOrganizerImportMakesAKeywordRuleAndAContactsRuleOnTheInbox()
        ' The target folders must exist before the import refers to them by path.
        Mailbox.Folders("\\Mailbox\Inbox\Bills", "\\Mailbox\Inbox\Carol")
        Dim title As String = SharedGlobals.YSUtil_GetAppTitle()
        ' The KWD001 keyword pair and the ASC001 contact pair each yield one rule, giving the two
        ' rules asserted below.
        SaveSetting(title, "MailOrganizer", "KWD001KeywordFolderName", "\\Mailbox\Inbox\Bills")
        SaveSetting(title, "MailOrganizer", "KWD001Keywords", "invoice,receipt")
        SaveSetting(title, "MailOrganizer", "ASC001AssocFolderName", "\\Mailbox\Inbox\Carol")
        SaveSetting(title, "MailOrganizer", "ASC001AssocContactName1", "Carol Jones")
        Dim rules As List(Of CTimedRule) = Import("MailOrganizer", "cmdImportIMO")
        Assert.Equal(2, rules.Count)
        Dim keywords As CTimedRule = rules.Single(Function(r) r.Tag.EndsWith("(based on keywords)"))
        ' The comma list "invoice,receipt" is turned into the subject query "invoice OR receipt".
        Assert.Equal("invoice OR receipt", keywords.Condition.Subject)
        Assert.Equal("\\Mailbox\Inbox\Bills", keywords.Action.MoveToFolders(0).FullPathName)
        Assert.Equal("\\Mailbox\Inbox", keywords.MonitoredFolderList(0).FullPathName)
        Dim contacts As CTimedRule = rules.Single(Function(r) r.Tag.EndsWith("(based on contacts)"))
        ' The contact name is used both as a sender and as a To or CC recipient of the same rule.
        Assert.Equal("Carol Jones", contacts.Condition.EmailFrom(0).DisplayName)
        Assert.Equal("Carol Jones", contacts.Condition.EmailToOrCC(0).DisplayName)
        Assert.Equal("\\Mailbox\Inbox\Carol", contacts.Action.MoveToFolders(0).FullPathName)
    End Sub

    <Fact>
    Public Sub SentOrganizerImportMakesARecipientRuleOnSentItems()
        Mailbox.Folders("\\Mailbox\Sent Items\To Dave")
        Dim title As String = SharedGlobals.YSUtil_GetAppTitle()
        SaveSetting(title, "SentOrganizer", "ASC001AssocFolderName", "\\Mailbox\Sent Items\To Dave")
        SaveSetting(title, "SentOrganizer", "ASC001AssocContactName1", "Dave")
        Dim rule As CTimedRule = Assert.Single(Import("SentOrganizer", "cmdImportSIO"))
        ' Unlike the Inbox import, this rule watches Sent Items and tests only recipients, with
        ' the sender test left off.
        Assert.Equal("\\Mailbox\Sent Items", rule.MonitoredFolderList(0).FullPathName)
        Assert.False(rule.Condition.EmailFromWanted)
        Assert.Equal("Dave", rule.Condition.EmailToOrCC(0).DisplayName)
        Assert.Equal("\\Mailbox\Sent Items\To Dave", rule.Action.MoveToFolders(0).FullPathName)
    End Sub

End Class
