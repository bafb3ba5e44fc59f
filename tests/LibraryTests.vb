Imports TEOShared

''' <summary>
''' These tests check the shared library classes on their own: encryption, rule files, rule text,
''' the log, folder histories and stale-mail rules. Tests that need the app's settings or data
''' folder first read Mailbox.Host, which starts the host. Tests that overwrite stored folder
''' histories or the stale-rules file save the old contents first and put them back in Finally,
''' since every test in the run shares them.
''' </summary>
Public Class LibraryTests

    <Fact>
    Public Sub EncryptThenDecryptGivesTheTextBack()
        Dim encryption As New CEncryption
        ' The text includes "$" and "&" so the round trip covers characters beyond plain letters.
        Dim secret As String = encryption.Encrypt("pa$$word & more")
        Assert.NotEqual("pa$$word & more", secret)
        Assert.Equal("pa$$word & more", encryption.Decrypt(secret))
    End Sub

    <Fact>
    Public Sub SavedRulesLoadBackInOrderWithTheirTextsAndFolderIdsRepairedInTheirOwnFile()
        ' The "&" and "<", ">" in the name, tag, category and subject text check that XML escaping
        ' survives a save and load.
        Dim rule As CTimedRule = Mailbox.NewRule("Tidy & file", "\\Mailbox\Library\Watched")
        ' Saved with order 2 ahead of a rule with order 1. The load is expected to return them
        ' sorted by ExecutionOrder, "First" at index 0.
        rule.ExecutionOrder = 2
        rule.Tag = "made by <test> & kept"
        rule.Condition.CategoryWanted = True
        rule.Condition.Category = "A&B"
        rule.Action.ModifySubjectWanted = True
        rule.Action.ModifySubjectText = "[R&D <done>]"
        ' The real entry id is kept here, because both rules are then saved with "stale" in its
        ' place.
        Dim realId As String = rule.MonitoredFolderList(0).EntryId
        rule.MonitoredFolderList(0).EntryId = "stale"     ' the folder was made again since the save
        Dim first As CTimedRule = Mailbox.NewRule("First", "\\Mailbox\Library\Watched")
        first.ExecutionOrder = 1
        first.MonitoredFolderList(0).EntryId = "stale"
        Mailbox.SaveRules(rule, first)
        Dim profileFile As String = SharedGlobals.YSUtil_GetAppDataFolder() & "TimedEmailOrganizerRules - " & Mailbox.Setting("RDOChosenProfile") & ".xml"
        Dim copyFile As String = SharedGlobals.YSUtil_GetAppDataFolder() & "Rules copy.xml"
        ' The load works on a copy, so any repair it saves lands in the copy. The last assert
        ' checks that the profile's own file still holds "stale".
        IO.File.Copy(profileFile, copyFile, True)
        ' A Func so the same load can run twice on the host's thread, once to check the repair and
        ' once to see that it was saved.
        Dim load As Func(Of CTimedRules) = Function()
                                               Dim rules As New CTimedRules
                                               rules.Load(copyFile)
                                               Return rules
                                           End Function
        Dim loaded As CTimedRules = Mailbox.Run(load)
        Assert.Equal(2, loaded.Count)
        Assert.Equal("First", loaded(0).Name)
        Assert.Equal("Tidy & file", loaded(1).Name)
        Assert.Equal("made by <test> & kept", loaded(1).Tag)
        Assert.Equal("A&B", loaded(1).Condition.Category)
        Assert.Equal("[R&D <done>]", loaded(1).Action.ModifySubjectText)
        Assert.Equal(realId, loaded(1).MonitoredFolderList(0).EntryId)
        ' The rule ordered first was saved with "stale" as well, and is expected to come back with
        ' the folder's real id.
        Assert.Equal(realId, loaded(0).MonitoredFolderList(0).EntryId)
        Assert.Equal(realId, Mailbox.Run(load)(1).MonitoredFolderList(0).EntryId)     ' the repair was saved in the copy
        Assert.Contains("stale", IO.File.ReadAllText(profileFile))
    End Sub

    <Fact>
    Public Sub RuleTextJoinsEveryConditionExceptionAndAction()
        Dim rule As New CTimedRule
        rule.Condition.SubjectWanted = True
        rule.Condition.Subject = "budget"
        rule.Condition.UnreadWanted = True
        rule.Condition.Unread = True
        rule.Exception.SubjectWanted = True
        rule.Exception.Subject = "draft"
        rule.Action.CategoryChangeWanted = True
        rule.Action.CategoryName = "Bills"
        rule.Action.ModifySubjectWanted = True
        ' With ModifySubject 0 the text is expected to read "replace email subject with Paid".
        rule.Action.ModifySubject = 0
        rule.Action.ModifySubjectText = "Paid"
        rule.Action.MoveToFoldersWanted = True
        rule.Action.MoveToFolders.Add(New CRDOFolder With {.Name = "Archive", .FullPathName = "\\Mailbox\Archive"})
        Assert.Equal("If subject contains budget and email is unread", rule.ConditionsAsText())
        Assert.Equal("Except when subject contains draft", rule.ExceptionsAsText())
        ' The category phrase carries "replacement ''" because no replacement category was set.
        ' The actions are joined by "and" in the order checked.
        Assert.Equal("add category 'Bills' replacement '' and replace email subject with Paid and move to \\Mailbox\Archive", rule.ActionsAsText())
    End Sub

    <Fact>
    Public Sub LogKeepsForcedMessagesAndTruncatesToTheNewestWholeLines()
        Dim started As Host = Mailbox.Host
        Dim log As New CLog
        Dim logFile As String = SharedGlobals.YSUtil_GetAppDataFolder() & "ElnetoSoftwareLog.txt"
        ' About 30000 lines of 99 characters plus a line break, roughly 3 MB. That is well over
        ' the 500 KB the truncated file must fit in.
        IO.File.WriteAllText(logFile, String.Concat(Enumerable.Repeat(New String("x"c, 99) & Environment.NewLine, 30000)))
        ' Without the force flag this message is expected to be left out of the file (last
        ' assert), while the forced one is kept.
        log.SaveMessage("Tests", "Log", "not wanted")
        log.SaveMessage("Tests", "Log", "kept", True)
        Assert.True(log.Truncate())
        Assert.InRange(New IO.FileInfo(logFile).Length, 1, 500 * 1024)
        Dim lines As String() = IO.File.ReadAllLines(logFile)
        ' A 99-character first line shows the cut landed on a line boundary rather than mid-line.
        Assert.Equal(99, lines(0).Length)
        Assert.Contains(lines, Function(line) line.EndsWith(vbTab & "Tests" & vbTab & "Log" & vbTab & "kept"))
        Assert.DoesNotContain(lines, Function(line) line.EndsWith("not wanted"))
    End Sub

    <Fact>
    Public Sub AFailedLogWriteDoesNotHoldUpTheNextWrite()
        Dim started As Host = Mailbox.Host
        Dim logFile As String = SharedGlobals.YSUtil_GetAppDataFolder() & "ElnetoSoftwareLog.txt"
        ' Points the log at a file inside a folder that does not exist, so the forced write below
        ' fails.
        SaveSetting(SharedGlobals.YSUtil_GetAppTitle, "ElnetoSoftware", "LogFilePathName", logFile & " folder\missing.txt")
        Call New CLog().SaveMessage("Tests", "Log", "lost", True)
        DeleteSetting(SharedGlobals.YSUtil_GetAppTitle, "ElnetoSoftware", "LogFilePathName")
        ' The next write runs on another thread with a 5-second limit, so anything the failed
        ' write left held shows up as a timeout.
        Dim otherThread As New Threading.Thread(Sub() Call New CLog().SaveMessage("Tests", "Log", "written after a failure", True))
        otherThread.Start()
        Assert.True(otherThread.Join(5000))
        Assert.Contains(IO.File.ReadAllLines(logFile), Function(line) line.EndsWith("written after a failure"))
    End Sub

    <Fact>
    Public Sub OutgoingAndIncomingFolderHistoriesAreKeptApart()
        Dim started As Host = Mailbox.Host
        Dim oldOutgoing As New CRDOFolders, oldIncoming As New CRDOFolders
        ' The current histories are read first so Finally can write them back after the test
        ' overwrites them.
        oldOutgoing.LoadFromLastTime(True)
        oldIncoming.LoadFromLastTime(False)
        Try
            Dim outgoing As New CRDOFolders, incoming As New CRDOFolders
            outgoing.Add(New CRDOFolder With {.Name = "Clients", .EntryId = "E1", .StoreId = "S1", .FullPathName = "\\Mailbox\Clients"})
            outgoing.Add(New CRDOFolder With {.Name = "Billing", .EntryId = "E2", .StoreId = "S1", .FullPathName = "\\Mailbox\Billing"})
            incoming.Add(New CRDOFolder With {.Name = "News", .EntryId = "E3", .StoreId = "S1", .FullPathName = "\\Mailbox\News"})
            outgoing.SaveForNextTime(True)
            incoming.SaveForNextTime(False)
            outgoing = New CRDOFolders
            incoming = New CRDOFolders
            ' And rather than AndAlso, so the incoming history is loaded even if the outgoing load
            ' returns False.
            Assert.True(outgoing.LoadFromLastTime(True) And incoming.LoadFromLastTime(False))
            ' Names are expected joined by "; " in the order they were added.
            Assert.Equal("Clients; Billing", outgoing.AsAList())
            Assert.Equal("News", incoming.AsAList())
            Assert.Equal("E2 S1 \\Mailbox\Billing", outgoing(1).EntryId & " " & outgoing(1).StoreId & " " & outgoing(1).FullPathName)
        Finally
            oldOutgoing.SaveForNextTime(True)
            oldIncoming.SaveForNextTime(False)
        End Try
    End Sub

    <Fact>
    Public Sub StaleEmailRulesSaveAndLoadBack()
        Dim started As Host = Mailbox.Host
        Dim rulesFile As String = SharedGlobals.YSUtil_GetAppDataFolder() & "DeleteStaleEmailRules.xml"
        ' Nothing marks that no file existed, so Finally deletes rather than rewrites it.
        Dim before As String = If(IO.File.Exists(rulesFile), IO.File.ReadAllText(rulesFile), Nothing)
        Try
            IO.File.Delete(rulesFile)
            Dim rules As New TimedEmailOrganizerProp.CStaleEmailRules
            ' A missing file must still load as success.
            Assert.True(rules.LoadFromXML())
            rules.Add(New TimedEmailOrganizerProp.CStaleEmailRule With {.Enabled = False, .ExecutionOrder = 5, .Name = "Other", .FolderPath = "Other", .SenderName = "x"})
            rules.Add(New TimedEmailOrganizerProp.CStaleEmailRule With {
                .Enabled = True, .ExecutionOrder = 9, .ExecutionAge = 3, .ExecutionAgeUnits = "Days", .Name = "Old <news> & more",
                .FolderPath = "Old", .FolderEntryId = "F1", .FolderStoreId = "S1",
                .SenderName = "Ann & Co", .SenderAddress = "ann@example.com", .SenderEmailAddressType = "SMTP", .SenderEntryId = "A1"})
            Assert.True(rules.Save())
            rules = New TimedEmailOrganizerProp.CStaleEmailRules
            Assert.True(rules.LoadFromXML())
            Assert.Equal(2, rules.Count)
            Dim rule As TimedEmailOrganizerProp.CStaleEmailRule = rules(1)
            ' The second rule, saved with ExecutionOrder 9, is expected back with 1. Name escaping
            ' and the folder ids must survive.
            Assert.Equal("True 1 3 Days Old <news> & more F1 S1", String.Join(" ", rule.Enabled, rule.ExecutionOrder, rule.ExecutionAge, rule.ExecutionAgeUnits, rule.Name, rule.FolderEntryId, rule.FolderStoreId))
            Assert.Equal("Ann & Co ann@example.com SMTP A1", String.Join(" ", rule.SenderName, rule.SenderAddress, rule.SenderEmailAddressType, rule.SenderEntryId))
        Finally
            If before Is Nothing Then IO.File.Delete(rulesFile) Else IO.File.WriteAllText(rulesFile, before)
        End Try
    End Sub

End Class
