Imports Microsoft.Office.Interop
Imports TEOShared
Imports TimedEmailOrganizerProp

Public Class ClientRulesTests

    ' A folder a rule once moved mail to, since gone from the store.
    Private Class GoneFolder
        Implements Outlook.MAPIFolder
        Public ReadOnly Property EntryID As String = "GONE" Implements Outlook.MAPIFolder.EntryID
        Public ReadOnly Property StoreID As String = "" Implements Outlook.MAPIFolder.StoreID
        Public ReadOnly Property Name As String = "Gone" Implements Outlook.MAPIFolder.Name
        Public ReadOnly Property FolderPath As String = "\\Mailbox\Gone" Implements Outlook.MAPIFolder.FolderPath
        Public ReadOnly Property Folders As Outlook.Folders Implements Outlook.MAPIFolder.Folders
    End Class

    Private Shared Function ClientRules() As Outlook.Rules
        Return Mailbox.Host.olApp.GetNamespace("MAPI").DefaultStore.GetRules
    End Function

    Private Shared Function Names() As List(Of String)
        Dim rules As Outlook.Rules = ClientRules()
        Return Enumerable.Range(1, rules.Count).Select(Function(i) rules.Item(i).Name).ToList()
    End Function

    ' The settings page's "Import Outlook Rules" button opens the client's rules page.
    Private Shared Function OpenRulesPage() As frmGridPowerRules
        Mailbox.Run("settings", "set C1DockingTab1 &Import", "press cmdImportOutlookRules")
        Return Mailbox.Run(Function() Application.OpenForms.OfType(Of frmGridPowerRules)().Last())
    End Function

    <Fact>
    Public Sub BackupThenRestoreBringsBackADeletedRuleWithItsConditionsActionsAndException()
        Mailbox.Run("clientrule CR Invoices|invoice|\\Mailbox\Inbox\CR Bills|draft")
        Mailbox.Run(Function()
                        Dim condition As Outlook.SenderInAddressListRuleCondition = ClientRules().Item("CR Invoices").Conditions.SenderInAddressList
                        condition.Enabled = True
                        condition.AddressList = Mailbox.Host.olApp.GetNamespace("MAPI").AddressLists.Item(1)
                        Return True
                    End Function)
        Dim page As frmGridPowerRules = OpenRulesPage()
        Dim backup As String = SharedGlobals.YSUtil_GetAppDataFolder() & "CR backup.xml"
        Dim rule As Outlook.Rule = Mailbox.Run(Function()
                                                   Dim row As ListViewItem = page.lvwRules.Items.Cast(Of ListViewItem)().Single(Function(r) r.Text = "CR Invoices")
                                                   Assert.Contains("invoice", row.SubItems(3).Text)
                                                   page.BackupRules(backup)
                                                   ClientRules().Remove("CR Invoices")
                                                   page.RestoreRules(backup)
                                                   Return ClientRules().Item("CR Invoices")
                                               End Function)
        Assert.True(rule.Conditions.Subject.Enabled)
        Assert.Equal({"invoice"}, rule.Conditions.Subject.Text)
        Assert.True(rule.Conditions.SenderInAddressList.Enabled)
        Assert.Equal("Contacts", CType(rule.Conditions.SenderInAddressList.AddressList, Outlook.AddressList).Name)
        Assert.True(rule.Actions.MoveToFolder.Enabled)
        Assert.Equal("\\Mailbox\Inbox\CR Bills", rule.Actions.MoveToFolder.Folder.FolderPath)
        Assert.True(rule.Exceptions.Subject.Enabled)
        Assert.Equal({"draft"}, rule.Exceptions.Subject.Text)
    End Sub

    <Fact>
    Public Sub DeleteInvalidRulesRemovesARuleWhoseFolderIsGoneAndWritesItToTheDatedFile()
        Mailbox.Run("clientrule CR Keep|keep|\\Mailbox\Inbox\CR Keep", "clientrule CR Stale|stale|\\Mailbox\Inbox\CR Stale")
        Mailbox.Run(Function()
                        ClientRules().Item("CR Stale").Actions.MoveToFolder.Folder = New GoneFolder
                        Return True
                    End Function)
        Dim page As frmGridPowerRules = OpenRulesPage()
        Mailbox.Run("press cmdDeleteInvalid")
        Assert.Contains("CR Keep", Mailbox.Run(Function() Names()))
        Assert.DoesNotContain("CR Stale", Mailbox.Run(Function() Names()))
        Dim deleted As String = IO.File.ReadAllText(SharedGlobals.YSUtil_GetAppDataFolder() & "Deleted Rules - " & Date.Today.ToString("yyyy-MM-dd") & ".xml")
        Assert.Contains("<Name>CR Stale</Name>", deleted)
        Assert.DoesNotContain("CR Keep", deleted)
    End Sub

End Class
