' Stand-in for the mail client's object model (Microsoft.Office.Interop.Outlook), a host program that
' is not rebuilt here: the application with its explorer (selection) and inspectors (open items),
' the MAPI namespace, items, folders, stores, recipients and address entries. Everything mail and
' folder is the shared in-memory store of the Redemption stand-in, under the same entry IDs.
' The host creates an ApplicationClass, selects items with Explorer.AddToSelection and opens one with
' MailItemClass.Display.
Imports Redemption

Namespace Global.Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Mail items and folders wrap the messages and folders of the Redemption session that each
    ''' NameSpaceClass owns. An ApplicationClass holds one namespace and one explorer, and items
    ''' reach the host through NameSpaceClass.GetItemFromID or through the explorer's selection.
    ''' Subject and Body edits stay on the MailItemClass until Save, Send or a saving Close copies
    ''' them to the wrapped RDOMail. An item's inspector becomes the application's active inspector
    ''' on Display, and it stops being active when that item is closed or sent.
    ''' </summary>
    Public Interface Application
        Function GetNamespace(Type As String) As [NameSpace]
        Function ActiveExplorer() As Explorer
        Function ActiveInspector() As Inspector
    End Interface

    Public Interface [NameSpace]
        ReadOnly Property Application As Application
        ReadOnly Property MAPIOBJECT As Object
        Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
        Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object
        ReadOnly Property Categories As Categories
        Function GetAddressEntryFromID(ID As String) As AddressEntry
        Function CompareEntryIDs(FirstEntryID As String, SecondEntryID As String) As Boolean
        ReadOnly Property Accounts As Accounts
        ReadOnly Property AddressLists As AddressLists
        ReadOnly Property Folders As Folders
        ReadOnly Property DefaultStore As Store
        Function GetStoreFromID(ID As String) As Store
    End Interface

    Public Interface Explorer
        ReadOnly Property Selection As Selection
    End Interface

    Public Interface Selection
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As Object
    End Interface

    Public Interface Inspector
        ReadOnly Property CurrentItem As Object
        ReadOnly Property WordEditor As Object
        Sub Close(SaveMode As OlInspectorClose)
        Sub Activate()
    End Interface

    Public Interface MailItem
        ReadOnly Property [Class] As OlObjectClass
        ReadOnly Property EntryID As String
        ReadOnly Property MessageClass As String
        Property Subject As String
        Property Body As String
        ReadOnly Property BodyFormat As OlBodyFormat
        ReadOnly Property ReceivedTime As Date
        ReadOnly Property Saved As Boolean
        Sub Save()
        Sub Close(SaveMode As OlInspectorClose)
        Sub Send()
        Sub Display(Optional Modal As Object = Nothing)
        Function Reply() As MailItem
        ReadOnly Property GetInspector As Inspector
    End Interface

    Public Interface MAPIFolder
        ReadOnly Property EntryID As String
        ReadOnly Property StoreID As String
        ReadOnly Property Name As String
        ReadOnly Property FolderPath As String
        ReadOnly Property Folders As Folders
    End Interface

    Public Interface Folder
        Inherits MAPIFolder
    End Interface

    Public Interface Folders
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As MAPIFolder
        Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
    End Interface

    Public Interface Store
        Function GetRules() As Rules
    End Interface

    Public Interface Recipients
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Integer) As Recipient
        Function Add(Name As String) As Recipient
        Sub Remove(Index As Integer)
        Function ResolveAll() As Boolean
    End Interface

    Public Interface Recipient
        ReadOnly Property Name As String
        ReadOnly Property Address As String
        ReadOnly Property EntryID As String
        Property AddressEntry As AddressEntry
        ReadOnly Property Resolved As Boolean
        Function Resolve() As Boolean
        Property Type As Integer
        ReadOnly Property PropertyAccessor As PropertyAccessor
    End Interface

    Public Interface AddressEntry
        ReadOnly Property Name As String
        ReadOnly Property Type As String
        ReadOnly Property Address As String
        ReadOnly Property ID As String
        ReadOnly Property AddressEntryUserType As OlAddressEntryUserType
        Function GetExchangeUser() As ExchangeUser
    End Interface

    Public Interface ExchangeUser
        ReadOnly Property PrimarySmtpAddress As String
    End Interface

    Public Interface PropertyAccessor
        Function GetProperty(SchemaName As String) As Object
    End Interface

    Public Interface Account
        ReadOnly Property DisplayName As String
    End Interface

    Public Interface Accounts
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As Account
    End Interface

    Public Interface AddressList
        ReadOnly Property Name As String
    End Interface

    Public Interface AddressLists
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As AddressList
    End Interface

    Public Interface Category
        ReadOnly Property Name As String
    End Interface

    Public Interface Categories
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As Category
    End Interface

    ' The running mail client: one MAPI namespace, one explorer, at most one active inspector.
    Public Class ApplicationClass
        Implements Application
        Private ReadOnly m_namespace As NameSpaceClass
        Private ReadOnly m_explorer As New ExplorerClass()
        Friend m_inspector As InspectorClass

        Public Sub New()
            m_namespace = New NameSpaceClass(Me)
        End Sub

        Public Function GetNamespace(Type As String) As [NameSpace] Implements Application.GetNamespace
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Only the MAPI namespace exists.")
            Return m_namespace
        End Function

        ''' <summary>
        ''' This always returns the same explorer and never Nothing, unlike Outlook, which returns
        ''' Nothing when no explorer window is open.
        ''' </summary>
        Public Function ActiveExplorer() As Explorer Implements Application.ActiveExplorer
            Return m_explorer
        End Function

        Public Function ActiveInspector() As Inspector Implements Application.ActiveInspector
            Return m_inspector
        End Function
    End Class

    Public Class ExplorerClass
        Implements Explorer
        Private ReadOnly m_selection As New SelectionClass()

        Public ReadOnly Property Selection As Selection Implements Explorer.Selection
            Get
                Return m_selection
            End Get
        End Property

        Public Sub AddToSelection(Item As Object)
            m_selection.List.Add(Item)
        End Sub

        Public Sub ClearSelection()
            m_selection.List.Clear()
        End Sub
    End Class

    Public Class SelectionClass
        Implements Selection
        Friend ReadOnly List As New List(Of Object)

        Public ReadOnly Property Count As Integer Implements Selection.Count
            Get
                Return List.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Object Implements Selection.Item
            Return List(CInt(Index) - 1)
        End Function
    End Class

    ' An item open in its own window; its Word editor edits the item's body.
    Public Class InspectorClass
        Implements Inspector
        Private ReadOnly m_item As MailItemClass
        Private m_document As Word.DocumentClass

        Friend Sub New(item As MailItemClass)
            m_item = item
        End Sub

        Public ReadOnly Property CurrentItem As Object Implements Inspector.CurrentItem
            Get
                Return m_item
            End Get
        End Property

        Public ReadOnly Property WordEditor As Object Implements Inspector.WordEditor
            Get
                If m_document Is Nothing Then m_document = New Word.DocumentClass(m_item)
                Return m_document
            End Get
        End Property

        Public Sub Activate() Implements Inspector.Activate
            m_item.App.m_inspector = Me
        End Sub

        Public Sub Close(SaveMode As OlInspectorClose) Implements Inspector.Close
            m_item.Close(SaveMode)
        End Sub

        Friend Sub Closed()
            If m_item.App.m_inspector Is Me Then m_item.App.m_inspector = Nothing
        End Sub
    End Class

    ' A message of the store (or a new one not yet saved). Changes to Subject and Body are held here
    ' until Save, so closing without saving drops them.
    Public Class MailItemClass
        Implements MailItem
        Friend ReadOnly App As ApplicationClass
        Private ReadOnly m_mail As RDOMail
        Private m_subject As String
        Private m_body As String
        Private m_saved As Boolean
        Private m_inspector As InspectorClass

        Public Sub New(application As ApplicationClass, mail As RDOMail, Optional saved As Boolean = True)
            App = application
            m_mail = mail
            m_saved = saved
        End Sub

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return m_mail
            End Get
        End Property

        Public ReadOnly Property [Class] As OlObjectClass Implements MailItem.Class
            Get
                Return OlObjectClass.olMail
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements MailItem.EntryID
            Get
                Return m_mail.EntryID
            End Get
        End Property

        ' Every item of the stand-in store is a mail.
        Public ReadOnly Property MessageClass As String Implements MailItem.MessageClass
            Get
                ' The value is fixed, unlike Outlook, where an item reports its own message class
                ' and appointments, contacts and other item types give other values.
                Return "IPM.Note"
            End Get
        End Property

        Public Property Subject As String Implements MailItem.Subject
            Get
                Return If(m_subject, m_mail.Subject)
            End Get
            Set(value As String)
                m_subject = If(value, "")
                m_saved = False
            End Set
        End Property

        Public Property Body As String Implements MailItem.Body
            Get
                Return If(m_body, m_mail.Body)
            End Get
            Set(value As String)
                m_body = If(value, "")
                m_saved = False
            End Set
        End Property

        ' A new item with no body yet has no format until its editor gives it one.
        Public ReadOnly Property BodyFormat As OlBodyFormat Implements MailItem.BodyFormat
            Get
                If Body = "" AndAlso m_mail.HTMLBody = "" AndAlso m_mail.RTFBody = "" Then Return OlBodyFormat.olFormatUnspecified
                Return CType(m_mail.BodyFormat, OlBodyFormat)
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date Implements MailItem.ReceivedTime
            Get
                Return m_mail.ReceivedTime
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean Implements MailItem.Saved
            Get
                Return m_saved
            End Get
        End Property

        Public Sub Save() Implements MailItem.Save
            If m_subject IsNot Nothing Then m_mail.Subject = m_subject
            If m_body IsNot Nothing Then m_mail.Body = m_body
            m_subject = Nothing
            m_body = Nothing
            m_mail.Save()
            m_saved = True
        End Sub

        ' olPromptForSave asks only when there are unsaved changes; Cancel keeps the item open.
        Public Sub Close(SaveMode As OlInspectorClose) Implements MailItem.Close
            If SaveMode = OlInspectorClose.olPromptForSave AndAlso Not m_saved Then
                Select Case MsgBox("Do you want to save changes to '" & Subject & "'?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes : SaveMode = OlInspectorClose.olSave
                    Case MsgBoxResult.No : SaveMode = OlInspectorClose.olDiscard
                    Case Else : Return
                End Select
            End If
            If SaveMode = OlInspectorClose.olSave Then
                Save()
            ElseIf Not m_saved Then
                m_subject = Nothing
                m_body = Nothing
                m_saved = True
            End If
            If m_inspector IsNot Nothing Then m_inspector.Closed()
            m_inspector = Nothing
        End Sub

        Public Sub Send() Implements MailItem.Send
            If m_subject IsNot Nothing Then m_mail.Subject = m_subject
            If m_body IsNot Nothing Then m_mail.Body = m_body
            m_subject = Nothing
            m_body = Nothing
            m_mail.Send()
            m_saved = True
            If m_inspector IsNot Nothing Then m_inspector.Closed()
            m_inspector = Nothing
        End Sub

        ' Opens the item's inspector and makes it the active one.
        Public Sub Display(Optional Modal As Object = Nothing) Implements MailItem.Display
            ' Modal is ignored and no window is shown; the call only makes this item's inspector
            ' the active one. Outlook shows the item in a window, and shows it modally when Modal
            ' is True.
            GetInspector.Activate()
        End Sub

        Public Function Reply() As MailItem Implements MailItem.Reply
            Return New MailItemClass(App, m_mail.Reply(), False)
        End Function

        Public ReadOnly Property GetInspector As Inspector Implements MailItem.GetInspector
            Get
                If m_inspector Is Nothing Then m_inspector = New InspectorClass(Me)
                Return m_inspector
            End Get
        End Property
    End Class

    Public Class NameSpaceClass
        Implements [NameSpace]
        Private ReadOnly m_app As ApplicationClass
        Private ReadOnly m_session As New RDOSession()
        ''' <summary>
        ''' These lists are Shared, so every NameSpaceClass and every ApplicationClass in the
        ''' process sees the same categories, accounts and address lists, unlike Outlook, where they
        ''' belong to the profile of the session.
        ''' </summary>
        Private Shared ReadOnly s_categories As New CategoriesClass()
        Private Shared ReadOnly s_accounts As New AccountsClass()
        Private Shared ReadOnly s_addressLists As New AddressListsClass()

        Friend Sub New(app As ApplicationClass)
            m_app = app
            m_session.MAPIOBJECT = Me
        End Sub

        Public ReadOnly Property Application As Application Implements [NameSpace].Application
            Get
                Return m_app
            End Get
        End Property

        ' The session token a Redemption session attaches to.
        Public ReadOnly Property MAPIOBJECT As Object Implements [NameSpace].MAPIOBJECT
            Get
                Return m_session
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder Implements [NameSpace].GetDefaultFolder
            Return New MAPIFolderClass(Me, m_session.GetDefaultFolder(CType(FolderType, rdoDefaultFolders)))
        End Function

        ' The open item when it is the one asked for, else the stored message.
        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object Implements [NameSpace].GetItemFromID
            Dim open As MailItemClass = If(m_app.m_inspector Is Nothing, Nothing, DirectCast(m_app.m_inspector.CurrentItem, MailItemClass))
            If open IsNot Nothing AndAlso CompareEntryIDs(open.EntryID, EntryIDItem) Then Return open
            ' EntryIDStore is ignored and the message is looked up by its entry ID alone, whereas
            ' Outlook uses the store ID to search that store.
            Dim mail As RDOMail = m_session.GetMessageFromID(EntryIDItem)
            If mail Is Nothing Then Throw New ArgumentException("The item with entry ID '" & EntryIDItem & "' could not be found.")
            Return New MailItemClass(m_app, mail)
        End Function

        Public ReadOnly Property Categories As Categories Implements [NameSpace].Categories
            Get
                Return s_categories
            End Get
        End Property

        Public Function GetAddressEntryFromID(ID As String) As AddressEntry Implements [NameSpace].GetAddressEntryFromID
            Dim entry As RDOAddressEntry = m_session.GetAddressEntryFromID(ID)
            If entry Is Nothing Then Throw New ArgumentException("The address entry with ID '" & ID & "' could not be found.")
            Return New AddressEntryClass(entry)
        End Function

        Public Function CompareEntryIDs(FirstEntryID As String, SecondEntryID As String) As Boolean Implements [NameSpace].CompareEntryIDs
            Return m_session.CompareEntryIDs(FirstEntryID, SecondEntryID)
        End Function

        Public ReadOnly Property Accounts As Accounts Implements [NameSpace].Accounts
            Get
                If s_accounts.Count = 0 Then s_accounts.Add(m_session.ProfileName)
                Return s_accounts
            End Get
        End Property

        Public ReadOnly Property AddressLists As AddressLists Implements [NameSpace].AddressLists
            Get
                If s_addressLists.Count = 0 Then s_addressLists.Add("Contacts")
                Return s_addressLists
            End Get
        End Property

        ' The stores' root folders.
        Public ReadOnly Property Folders As Folders Implements [NameSpace].Folders
            Get
                Return New FoldersClass(Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property DefaultStore As Store Implements [NameSpace].DefaultStore
            Get
                Return New StoreClass(Me, m_session.DefaultStore)
            End Get
        End Property

        Public Function GetStoreFromID(ID As String) As Store Implements [NameSpace].GetStoreFromID
            For Each s As RDOStore In m_session.Stores
                If CompareEntryIDs(s.EntryID, ID) Then Return New StoreClass(Me, s)
            Next
            Throw New ArgumentException("The store with ID '" & ID & "' could not be found.")
        End Function

        Friend ReadOnly Property Rdo As RDOSession
            Get
                Return m_session
            End Get
        End Property

        Friend Function FindFolder(entryID As String) As RDOFolder
            Return m_session.GetFolderFromID(entryID)
        End Function
    End Class

    Public Class StoreClass
        Implements Store
        Private ReadOnly m_store As RDOStore
        Public ReadOnly Property Session As NameSpaceClass

        Public Sub New(owner As NameSpaceClass, store As RDOStore)
            Session = owner
            m_store = store
        End Sub

        Public ReadOnly Property StoreID As String
            Get
                Return m_store.EntryID
            End Get
        End Property

        Public Function GetRules() As Rules Implements Store.GetRules
            Return RulesClass.ForStore(Me)
        End Function
    End Class

    ' A folder of the store; it is both a MAPIFolder and a Folder.
    Public Class MAPIFolderClass
        Implements Folder
        Private ReadOnly m_session As NameSpaceClass
        Private ReadOnly m_folder As RDOFolder

        Public Sub New(session As NameSpaceClass, folder As RDOFolder)
            m_session = session
            m_folder = folder
        End Sub

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return m_folder
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements MAPIFolder.EntryID
            Get
                Return m_folder.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String Implements MAPIFolder.StoreID
            Get
                Return m_folder.StoreID
            End Get
        End Property

        Public ReadOnly Property Name As String Implements MAPIFolder.Name
            Get
                Return m_folder.Name
            End Get
        End Property

        Public ReadOnly Property FolderPath As String Implements MAPIFolder.FolderPath
            Get
                Return m_folder.FolderPath
            End Get
        End Property

        Public ReadOnly Property Folders As Folders Implements MAPIFolder.Folders
            Get
                Return New FoldersClass(m_session, m_folder)
            End Get
        End Property
    End Class

    ' The subfolders of a folder, or (parent Nothing) the stores' root folders.
    Public Class FoldersClass
        Implements Folders
        Private ReadOnly m_session As NameSpaceClass
        Private ReadOnly m_parent As RDOFolder

        Public Sub New(session As NameSpaceClass, parent As RDOFolder)
            m_session = session
            m_parent = parent
        End Sub

        Private Function All() As List(Of RDOFolder)
            If m_parent IsNot Nothing Then Return m_parent.Folders.Cast(Of RDOFolder)().ToList()
            Return m_session.Rdo.Stores.Cast(Of RDOStore)().Select(Function(s) s.RootFolder).ToList()
        End Function

        Public ReadOnly Property Count As Integer Implements Folders.Count
            Get
                Return All().Count
            End Get
        End Property

        ' A 1-based position or a folder name; a missing one raises, as in the client.
        Public Function Item(Index As Object) As MAPIFolder Implements Folders.Item
            Dim found As RDOFolder
            If TypeOf Index Is String Then
                found = All().FirstOrDefault(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Else
                found = All().ElementAtOrDefault(CInt(Index) - 1)
            End If
            If found Is Nothing Then Throw New ArgumentException("The folder '" & CStr(Index) & "' could not be found.")
            Return New MAPIFolderClass(m_session, found)
        End Function

        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder Implements Folders.Add
            If m_parent Is Nothing Then Throw New InvalidOperationException("A folder cannot be added beside the stores.")
            ' Type is ignored, so the new folder has the default kind. In Outlook the Type
            ' argument sets the folder's item type, such as contacts or calendar.
            Return New MAPIFolderClass(m_session, m_parent.Folders.Add(Name))
        End Function
    End Class

    ' Rule recipients: names resolve against the store's address book, or as SMTP addresses.
    Public Class RecipientsClass
        Implements Recipients
        Private ReadOnly m_list As New List(Of RecipientClass)

        Public ReadOnly Property Count As Integer Implements Recipients.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Recipient Implements Recipients.Item
            Get
                Return m_list(Index - 1)
            End Get
        End Property

        Public Function Add(Name As String) As Recipient Implements Recipients.Add
            Dim r As New RecipientClass(Name)
            m_list.Add(r)
            Return r
        End Function

        Public Sub Remove(Index As Integer) Implements Recipients.Remove
            m_list.RemoveAt(Index - 1)
        End Sub

        Public Function ResolveAll() As Boolean Implements Recipients.ResolveAll
            Dim all As Boolean = True
            For Each r In m_list
                all = r.Resolve() And all
            Next
            Return all
        End Function
    End Class

    Public Class RecipientClass
        Implements Recipient
        Private m_name As String
        Private m_entry As AddressEntry

        Public Sub New(name As String)
            m_name = If(name, "")
            Type = OlMailRecipientType.olTo
        End Sub

        Public ReadOnly Property Name As String Implements Recipient.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Address As String Implements Recipient.Address
            Get
                Return If(m_entry Is Nothing, "", m_entry.Address)
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements Recipient.EntryID
            Get
                Return If(m_entry Is Nothing, "", m_entry.ID)
            End Get
        End Property

        Public Property AddressEntry As AddressEntry Implements Recipient.AddressEntry
            Get
                Return m_entry
            End Get
            Set(value As AddressEntry)
                m_entry = value
                If value IsNot Nothing AndAlso value.Name <> "" Then m_name = value.Name
            End Set
        End Property

        Public ReadOnly Property Resolved As Boolean Implements Recipient.Resolved
            Get
                Return m_entry IsNot Nothing
            End Get
        End Property

        Public Property Type As Integer Implements Recipient.Type

        ' An address-book entry with this name or address, else an SMTP address as it is.
        Public Function Resolve() As Boolean Implements Recipient.Resolve
            If m_entry IsNot Nothing Then Return True
            For Each e As RDOAddressEntry In Redemption.RDOSession.AddressBook
                If String.Equals(e.Name, m_name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(e.Address, m_name, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(e.SMTPAddress, m_name, StringComparison.OrdinalIgnoreCase) Then
                    AddressEntry = New AddressEntryClass(e)
                    Return True
                End If
            Next
            If Text.RegularExpressions.Regex.IsMatch(m_name, "^[^@\s]+@[^@\s]+$") Then AddressEntry = New AddressEntryClass(New RDOAddressEntry(m_name, m_name, "SMTP"))
            Return Resolved
        End Function

        Public ReadOnly Property PropertyAccessor As PropertyAccessor Implements Recipient.PropertyAccessor
            Get
                Return New PropertyAccessorClass(Me)
            End Get
        End Property
    End Class

    ' A recipient's MAPI properties by "http://schemas.microsoft.com/mapi/proptag/0x...." name.
    Public Class PropertyAccessorClass
        Implements PropertyAccessor
        Private ReadOnly m_recipient As RecipientClass

        Public Sub New(recipient As RecipientClass)
            m_recipient = recipient
        End Sub

        Public Function GetProperty(SchemaName As String) As Object Implements PropertyAccessor.GetProperty
            Dim entry = TryCast(m_recipient.AddressEntry, AddressEntryClass)
            ' Only the text after the last slash of SchemaName is matched, and only these four
            ' tags are known. Any other name throws, unlike Outlook, which reads any property the
            ' recipient has.
            Select Case SchemaName.Substring(SchemaName.LastIndexOf("/"c) + 1).ToUpperInvariant()
                Case "0X3001001E" : Return m_recipient.Name
                Case "0X3002001E" : Return If(entry Is Nothing, "", entry.Type)
                Case "0X3003001E" : Return m_recipient.Address
                Case "0X39FE001E" : Return If(entry Is Nothing, "", entry.PrimarySmtpAddress)
            End Select
            Throw New ArgumentException("The property '" & SchemaName & "' is unknown or cannot be found.")
        End Function
    End Class

    ' An address-book or one-off entry; for an Exchange ("EX") entry it is also its ExchangeUser.
    Public Class AddressEntryClass
        Implements AddressEntry, ExchangeUser
        Private ReadOnly m_entry As RDOAddressEntry

        Public Sub New(entry As RDOAddressEntry)
            m_entry = entry
        End Sub

        Public ReadOnly Property Name As String Implements AddressEntry.Name
            Get
                Return m_entry.Name
            End Get
        End Property

        Public ReadOnly Property Type As String Implements AddressEntry.Type
            Get
                Return m_entry.Type
            End Get
        End Property

        Public ReadOnly Property Address As String Implements AddressEntry.Address
            Get
                Return m_entry.Address
            End Get
        End Property

        Public ReadOnly Property ID As String Implements AddressEntry.ID
            Get
                Return m_entry.ID
            End Get
        End Property

        Public ReadOnly Property AddressEntryUserType As OlAddressEntryUserType Implements AddressEntry.AddressEntryUserType
            Get
                Return CType(m_entry.AddressEntryUserType, OlAddressEntryUserType)
            End Get
        End Property

        Public Function GetExchangeUser() As ExchangeUser Implements AddressEntry.GetExchangeUser
            Return If(AddressEntryUserType = OlAddressEntryUserType.olExchangeUserAddressEntry, Me, Nothing)
        End Function

        Public ReadOnly Property PrimarySmtpAddress As String Implements ExchangeUser.PrimarySmtpAddress
            Get
                Return m_entry.SMTPAddress
            End Get
        End Property
    End Class

    Public Class AccountClass
        Implements Account
        Public Sub New(name As String)
            DisplayName = name
        End Sub
        Public ReadOnly Property DisplayName As String Implements Account.DisplayName
    End Class

    Public Class AddressListClass
        Implements AddressList
        Public Sub New(listName As String)
            Name = listName
        End Sub
        Public ReadOnly Property Name As String Implements AddressList.Name
    End Class

    Public Class CategoryClass
        Implements Category
        Public Sub New(categoryName As String)
            Name = categoryName
        End Sub
        Public ReadOnly Property Name As String Implements Category.Name
    End Class

    ' The mailbox's e-mail accounts (one, named after the profile, unless the host adds its own).
    Public Class AccountsClass
        Implements Accounts
        Private ReadOnly m_list As New List(Of AccountClass)

        Public ReadOnly Property Count As Integer Implements Accounts.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Account Implements Accounts.Item
            Return m_list(CInt(Index) - 1)
        End Function

        Public Function Add(DisplayName As String) As AccountClass
            m_list.Add(New AccountClass(DisplayName))
            Return m_list.Last()
        End Function
    End Class

    ' The address lists (one, "Contacts", unless the host adds its own).
    Public Class AddressListsClass
        Implements AddressLists
        Private ReadOnly m_list As New List(Of AddressListClass)

        Public ReadOnly Property Count As Integer Implements AddressLists.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(Index As Object) As AddressList Implements AddressLists.Item
            Return m_list(CInt(Index) - 1)
        End Function

        Public Function Add(Name As String) As AddressListClass
            m_list.Add(New AddressListClass(Name))
            Return m_list.Last()
        End Function
    End Class

    ' The mailbox's master category list.
    Public Class CategoriesClass
        Implements Categories
        Private ReadOnly m_list As New List(Of CategoryClass)

        Public ReadOnly Property Count As Integer Implements Categories.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public Function Item(Index As Object) As Category Implements Categories.Item
            If TypeOf Index Is String Then Return m_list.FirstOrDefault(Function(c) String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return m_list(CInt(Index) - 1)
        End Function

        Public Function Add(Name As String) As CategoryClass
            m_list.Add(New CategoryClass(Name))
            Return m_list.Last()
        End Function
    End Class

End Namespace
