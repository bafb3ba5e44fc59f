Imports Microsoft.Office.Interop
Imports TEOShared
Imports TimedEmailOrganizerProp

Public Class ClientRulesTests

    ' A folder a rule once moved mail to, since gone from the store.
    Private Class GoneFolder
        Implements Outlook.MAPIFolder
        ''' <summary>
        ''' "GONE" matches no folder in the store, so a rule pointed here has a move target that
        ''' cannot be found; Folders is left as Nothing.
        ''' </summary>
        Public ReadOnly Property EntryID As String = "GONE" Implements Outlook.MAPIFolder.EntryID
        Public ReadOnly Property StoreID As String = "" Implements Outlook.MAPIFolder.StoreID
        Public ReadOnly Property Name As String = "Gone" Implements Outlook.MAPIFolder.Name
        Public ReadOnly Property FolderPath As String = "\\Mailbox\Gone" Implements Outlook.MAPIFolder.FolderPath
        Public ReadOnly Property Folders As Outlook.Folders Implements Outlook.MAPIFolder.Folders
    End Class

    ' The client's session, with stores that do not support rules.
    Private Class NoRulesNameSpace
        Implements Outlook.NameSpace
        ''' <summary>
        ''' Every member is forwarded to the host's real MAPI namespace except DefaultStore and
        ''' GetStoreFromID, which hand out a NoRulesStore instead.
        ''' </summary>
        Private ReadOnly m_ns As Outlook.NameSpace = Mailbox.Host.olApp.GetNamespace("MAPI")
        Private Class NoRulesStore
            Implements Outlook.Store
            Public Function GetRules() As Outlook.Rules Implements Outlook.Store.GetRules
                ' Throwing here is how the code under test meets a store without rules support, so
                ' its callers must catch this to offer another store.
                Throw New InvalidOperationException("This store does not support rules.")
            End Function
        End Class
        Public ReadOnly Property Application As Outlook.Application Implements Outlook.NameSpace.Application
            Get
                Return m_ns.Application
            End Get
        End Property
        Public ReadOnly Property MAPIOBJECT As Object Implements Outlook.NameSpace.MAPIOBJECT
            Get
                Return m_ns.MAPIOBJECT
            End Get
        End Property
        Public Function GetDefaultFolder(FolderType As Outlook.OlDefaultFolders) As Outlook.MAPIFolder Implements Outlook.NameSpace.GetDefaultFolder
            Return m_ns.GetDefaultFolder(FolderType)
        End Function
        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object Implements Outlook.NameSpace.GetItemFromID
            Return m_ns.GetItemFromID(EntryIDItem, EntryIDStore)
        End Function
        Public ReadOnly Property Categories As Outlook.Categories Implements Outlook.NameSpace.Categories
            Get
                Return m_ns.Categories
            End Get
        End Property
        Public Function GetAddressEntryFromID(ID As String) As Outlook.AddressEntry Implements Outlook.NameSpace.GetAddressEntryFromID
            Return m_ns.GetAddressEntryFromID(ID)
        End Function
        Public Function CompareEntryIDs(FirstEntryID As String, SecondEntryID As String) As Boolean Implements Outlook.NameSpace.CompareEntryIDs
            Return m_ns.CompareEntryIDs(FirstEntryID, SecondEntryID)
        End Function
        Public ReadOnly Property Accounts As Outlook.Accounts Implements Outlook.NameSpace.Accounts
            Get
                Return m_ns.Accounts
            End Get
        End Property
        Public ReadOnly Property AddressLists As Outlook.AddressLists Implements Outlook.NameSpace.AddressLists
            Get
                Return m_ns.AddressLists
            End Get
        End Property
        Public ReadOnly Property Folders As Outlook.Folders Implements Outlook.NameSpace.Folders
            Get
                Return m_ns.Folders
            End Get
        End Property
        Public ReadOnly Property DefaultStore As Outlook.Store Implements Outlook.NameSpace.DefaultStore
            Get
                ' A new store object on every call, and each one throws from GetRules.
                Return New NoRulesStore
            End Get
        End Property
        Public Function GetStoreFromID(ID As String) As Outlook.Store Implements Outlook.NameSpace.GetStoreFromID
            Return New NoRulesStore
        End Function
    End Class

    Private Shared Function ClientRules() As Outlook.Rules
        ' The rules are fetched anew on each call, so they reflect rules added or removed since
        ' the last call.
        Return Mailbox.Host.olApp.GetNamespace("MAPI").DefaultStore.GetRules
    End Function

    Private Shared Function Names() As List(Of String)
        Dim rules As Outlook.Rules = ClientRules()
        ' Outlook collections are 1-based, so the range starts at 1 and runs over Count items.
        Return Enumerable.Range(1, rules.Count).Select(Function(i) rules.Item(i).Name).ToList()
    End Function

    ' The settings page's "Import Outlook Rules" button opens the client's rules page.
    Private Shared Function OpenRulesPage() As frmGridPowerRules
        Mailbox.Run("settings", "set C1DockingTab1 &Import", "press cmdImportOutlookRules")
        ' Last() picks the page just opened, even when earlier instances are still open.
        Return Mailbox.Run(Function() Application.OpenForms.OfType(Of frmGridPowerRules)().Last())
    End Function

    <Fact>
    Public Sub BackupThenRestoreBringsBackADeletedRuleWithItsConditionsActionsAndException()
        ' The clientrule line makes a rule with subject "invoice", a move to CR Bills and a
        ' subject exception "draft", as the final assertions show; the lambda then adds
        ' address-list and RSS-feed conditions and exceptions, so the XML round trip must carry
        ' list and array values too.
        Mailbox.Run("clientrule CR Invoices|invoice|\\Mailbox\Inbox\CR Bills|draft")
        Mailbox.Run(Function()
                        Dim condition As Outlook.SenderInAddressListRuleCondition = ClientRules().Item("CR Invoices").Conditions.SenderInAddressList
                        condition.Enabled = True
                        condition.AddressList = Mailbox.Host.olApp.GetNamespace("MAPI").AddressLists.Item(1)
                        ClientRules().Item("CR Invoices").Conditions.FromRssFeed.Enabled = True
                        ClientRules().Item("CR Invoices").Conditions.FromRssFeed.FromRssFeed = {"Feed A", "Feed B"}
                        ClientRules().Item("CR Invoices").Exceptions.FromRssFeed.Enabled = True
                        ClientRules().Item("CR Invoices").Exceptions.FromRssFeed.FromRssFeed = {"Feed C"}
                        ClientRules().Item("CR Invoices").Exceptions.SenderInAddressList.Enabled = True
                        ClientRules().Item("CR Invoices").Exceptions.SenderInAddressList.AddressList = Mailbox.Host.olApp.GetNamespace("MAPI").AddressLists.Item(1)
                        Return True
                    End Function)
        Dim page As frmGridPowerRules = OpenRulesPage()
        Dim backup As String = SharedGlobals.YSUtil_GetAppDataFolder() & "CR backup.xml"
        Dim rule As Outlook.Rule = Mailbox.Run(Function()
                                                   ' Single fails the test if the page shows the rule
                                                   ' zero times or more than once; column 3 is expected
                                                   ' to show the subject word.
                                                   Dim row As ListViewItem = page.lvwRules.Items.Cast(Of ListViewItem)().Single(Function(r) r.Text = "CR Invoices")
                                                   Assert.Contains("invoice", row.SubItems(3).Text)
                                                   ' Backup comes before Remove and Restore after it,
                                                   ' and the rule is then fetched again by name, so the
                                                   ' assertions read the recreated rule and not the
                                                   ' deleted object.
                                                   page.BackupRules(backup)
                                                   ClientRules().Remove("CR Invoices")
                                                   page.RestoreRules(backup)
                                                   Return ClientRules().Item("CR Invoices")
                                               End Function)
        Assert.True(rule.Conditions.Subject.Enabled)
        Assert.Equal({"invoice"}, rule.Conditions.Subject.Text)
        Assert.True(rule.Conditions.SenderInAddressList.Enabled)
        ' The address list is compared by name: "Contacts" is what AddressLists.Item(1) is
        ' expected to be, for both the condition and the exception.
        Assert.Equal("Contacts", CType(rule.Conditions.SenderInAddressList.AddressList, Outlook.AddressList).Name)
        Assert.Equal({"Feed A", "Feed B"}, rule.Conditions.FromRssFeed.FromRssFeed)
        Assert.Equal({"Feed C"}, rule.Exceptions.FromRssFeed.FromRssFeed)
        Assert.True(rule.Exceptions.SenderInAddressList.Enabled)
        Assert.Equal("Contacts", CType(rule.Exceptions.SenderInAddressList.AddressList, Outlook.AddressList).Name)
        Assert.True(rule.Actions.MoveToFolder.Enabled)
        Assert.Equal("\\Mailbox\Inbox\CR Bills", rule.Actions.MoveToFolder.Folder.FolderPath)
        Assert.True(rule.Exceptions.Subject.Enabled)
        Assert.Equal({"draft"}, rule.Exceptions.Subject.Text)
    End Sub

    <Fact>
    Public Sub RuleTextOffersTheRecipientLinkForAForwardWithNoRecipientsAndRestoreReportsAFailure()
        Mailbox.Run("clientrule CR Forward|fwd|\\Mailbox\Inbox\CR Forward")
        Dim links As List(Of String) = Mailbox.Run(Function()
                                                       Dim rule As Outlook.Rule = ClientRules().Item("CR Forward")
                                                       ' With the forward action enabled and no recipients,
                                                       ' the rendered rule text must still hold a link for
                                                       ' adding a recipient, keyed by the action kind and
                                                       ' "New".
                                                       rule.Actions.Forward.Enabled = True
                                                       Using box As New RichTextBoxLinks.RichTextBoxEx
                                                           Call New CPowerRule(rule).RTFText(box)
                                                           Return box.Links.Select(Function(l) l.Hyperlink).ToList()
                                                       End Using
                                                   End Function)
        Assert.Contains("Action::Recipient::olRuleActionForward::New", links)
        ' A Rules element with no rule in it holds nothing to restore, so RestoreFromXML is
        ' expected to report False.
        Assert.False(Mailbox.Run(Function() New CPowerRule(ClientRules().Item("CR Forward")).RestoreFromXML("<Rules></Rules>")))
    End Sub

    <Fact>
    Public Sub GetStoreOffersAnotherStoreWhenTheChosenOneHasNoRules()
        ' Two answers are queued for the prompts GetStore shows, OK to the first and No to the
        ' offer of another store; because every store of this namespace lacks rules, GetStore is
        ' expected to return False.
        Mailbox.Run("choose OK", "choose No")
        Assert.False(Mailbox.Run(Function() New CRulesCleaner().GetStore(New NoRulesNameSpace)))
    End Sub

    <Fact>
    Public Sub DeleteInvalidRulesRemovesARuleWhoseFolderIsGoneAndWritesItToTheDatedFile()
        ' Both rules start with real folders; only Stale's target is swapped for a GoneFolder, so
        ' the invalid-rule check has exactly one rule to remove.
        Mailbox.Run("clientrule CR Keep|keep|\\Mailbox\Inbox\CR Keep", "clientrule CR Stale|stale|\\Mailbox\Inbox\CR Stale")
        Mailbox.Run(Function()
                        ClientRules().Item("CR Stale").Actions.MoveToFolder.Folder = New GoneFolder
                        Return True
                    End Function)
        Dim page As frmGridPowerRules = OpenRulesPage()
        Mailbox.Run("press cmdDeleteInvalid")
        Assert.Contains("CR Keep", Mailbox.Run(Function() Names()))
        Assert.DoesNotContain("CR Stale", Mailbox.Run(Function() Names()))
        ' The deleted rules go to a file in the app data folder named with today's date as
        ' four-digit year, month and day; it must hold Stale's Name element and nothing of Keep.
        Dim deleted As String = IO.File.ReadAllText(SharedGlobals.YSUtil_GetAppDataFolder() & "Deleted Rules - " & Date.Today.ToString("yyyy-MM-dd") & ".xml")
        Assert.Contains("<Name>CR Stale</Name>", deleted)
        Assert.DoesNotContain("CR Keep", deleted)
    End Sub

End Class
