Imports TEOShared
Imports TimedEmailOrganizer

' The module's buttons, clicked through the host as the user clicks them. The folder picker
' offers the folder history, so each filing test puts its folder there first.
Public Class ButtonTests

    <Fact>
    Public Sub GridEditsAddsAndDeletesRulesAndOkSavesTheRulesFile()
        Mailbox.SaveRules(Mailbox.NewRule("Grid rule", "\\Mailbox\Inbox"), Mailbox.NewRule("Unwanted", "\\Mailbox\Inbox"))
        ' Set to True first so the last assertion shows that OK in the grid turns it back to
        ' False.
        SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "True")
        Mailbox.Run("click 1")
        Mailbox.Run(Function()
                        ' Each form is taken as the last open one of its type, because every Edit
                        ' or New click opens another editor.
                        Dim grid As frmGridRules = Application.OpenForms.OfType(Of frmGridRules)().Last()
                        grid.lvwRules.Items(0).Selected = True
                        grid.cmdEdit.PerformClick()
                        Dim editor As frmEditTimedRule = Application.OpenForms.OfType(Of frmEditTimedRule)().Last()
                        editor.txtName.Text = "Grid rule renamed"
                        editor.cmdOk.PerformClick()
                        grid.cmdNew.PerformClick()
                        editor = Application.OpenForms.OfType(Of frmEditTimedRule)().Last()
                        Assert.Equal("Rule 3", editor.TimedRule.Name)
                        editor.txtName.Text = "Added in the grid"
                        editor.cmdOk.PerformClick()
                        grid.lvwRules.Items(1).Selected = True
                        grid.cmdDelete.PerformClick()
                        grid.cmdNew.PerformClick()
                        editor = Application.OpenForms.OfType(Of frmEditTimedRule)().Last()
                        editor.txtName.Text = "Fresh rule"
                        editor.cmdOk.PerformClick()
                        grid.lvwRules.Items(2).Selected = True
                        grid.cmdDelete.PerformClick()
                        grid.cmdOk.PerformClick()
                        Return True
                    End Function)
        Dim rules As New CTimedRules
        ' Loading with an empty argument reads back the rules file that the grid's OK wrote.
        Assert.True(Mailbox.Run(Function() rules.Load("")))
        Assert.Equal("Grid rule renamed; Added in the grid", String.Join("; ", rules(0).Name, rules(1).Name))
        Assert.Equal(2, rules.Count)
        Assert.Equal("False", Mailbox.Setting("TimerCanSaveRules"))
    End Sub

    <Fact>
    Public Sub RuleMadeFromAMailIsSavedAndMovesTheNextMatchingArrival()
        Mailbox.SaveRules()
        Dim inbox As CRDOFolders = Mailbox.Folders("\\Mailbox\Inbox")
        Dim target As CRDOFolders = Mailbox.Folders("\\Mailbox\Inbox\Shipping")
        ' The message is put in the Inbox and selected before button 2, so the editor opens on a
        ' rule made from that message; the lambda then adds the monitored folder, the From
        ' condition and the move to Shipping.
        Mailbox.Run("mail \\Mailbox\Inbox|B2 shipped 1|Shop|ship@example.com|me@example.com||", "select B2 shipped 1", "click 2")
        Mailbox.Run(Function()
                        Dim editor As frmEditTimedRule = Application.OpenForms.OfType(Of frmEditTimedRule)().Last()
                        editor.TimedRule.MonitoredFolderList = inbox
                        editor.TimedRule.Condition.EmailFromWanted = True
                        editor.TimedRule.Action.MoveToFoldersWanted = True
                        editor.TimedRule.Action.MoveToFolders = target
                        editor.cmdOk.PerformClick()
                        Return True
                    End Function)
        Dim rules As New CTimedRules
        Assert.True(Mailbox.Run(Function() rules.Load("")))
        ' The saved From entry is expected to show the sender's address as its display name.
        Assert.Equal("ship@example.com", rules(0).Condition.EmailFrom(0).DisplayName)
        ' A second message from the same sender must end up in Shipping, which shows that the
        ' saved rule acts on the next arrival.
        Mailbox.Run("mail \\Mailbox\Inbox|B2 shipped 2|Shop|ship@example.com|me@example.com||")
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Inbox\Shipping", "B2 shipped 2"))
    End Sub

    <Fact>
    Public Sub CloseAndFileMovesTheMailKeepsTheHistoryAndClosesIt()
        ' The history is saved with False and offers Old and Projects; after filing, reading that
        ' same history back is expected to give only Projects, and the inspector opened for the
        ' message must be closed.
        Mailbox.Folders("\\Mailbox\Inbox\Old", "\\Mailbox\Inbox\Projects").SaveForNextTime(False)
        Mailbox.Run("mail \\Mailbox\Inbox|B3 plan|Ann|ann@example.com|me@example.com||", "open B3 plan", "choose Projects", "click 3")
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Inbox\Projects", "B3 plan"))
        Assert.Null(Mailbox.Mail("\\Mailbox\Inbox", "B3 plan"))
        Dim history As New CRDOFolders
        history.LoadFromLastTime(False)
        Assert.Equal("Projects", history.AsAList())
        Assert.Null(Mailbox.Host.olApp.ActiveInspector())
    End Sub

    <Fact>
    Public Sub SendAndFileFilesTheSentMailFromSentItems()
        ' True saves the history that Send and File offers; the draft is opened, Clients is chosen
        ' and button 4 is clicked, and the sent copy must end in Clients and in neither Sent Items
        ' nor Drafts.
        Mailbox.Folders("\\Mailbox\Clients").SaveForNextTime(True)
        Mailbox.Run("mail \\Mailbox\Drafts|B4 quote|Me|me@example.com|bob@example.com||", "open B4 quote", "choose Clients", "click 4")
        Assert.NotNull(Mailbox.Mail("\\Mailbox\Clients", "B4 quote"))
        Assert.Null(Mailbox.Mail("\\Mailbox\Sent Items", "B4 quote"))
        Assert.Null(Mailbox.Mail("\\Mailbox\Drafts", "B4 quote"))
    End Sub

End Class
