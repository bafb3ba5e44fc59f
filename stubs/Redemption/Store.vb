' Stand-in for the Redemption library (outside code that cannot be had here): sessions, the one
' in-memory message store every session of the process shares, its folder tree, item collections,
' the "item added" events, the enums and constants, MAPIUtils and Strings.
Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum rdoImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum rdoBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum rdoUserPropertyType
        olText = 1
    End Enum

    Public Enum rdoFolderKind
        fkRoot = 0
        fkGeneric = 1
        fkSearch = 2
    End Enum

    Public Enum rdoExchangeConnectionMode
        olNoExchange = 0
        olOnline = 800
    End Enum

    Public Enum rdoItemType
        olMailItem = 0
    End Enum

    Public Enum rdoMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum redDeleteFlags
        dfSoftDelete = 0
        dfMoveToDeletedItems = 1
        dfHardDelete = 2
    End Enum

    Public Enum MAPITags As Integer
        PR_LAST_VERB_EXECUTED = &H10810003
    End Enum

    ''' <summary>The state every session shares: the one store, the ID indexes and the lock.</summary>
    Friend NotInheritable Class MailDb
        Friend Shared ReadOnly Lock As New Object()
        Friend Shared ReadOnly Unset As New Date(4501, 1, 1)
        Friend Shared ReadOnly Folders As New Dictionary(Of String, RDOFolder)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly Messages As New Dictionary(Of String, RDOMail)(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly AddressBook As New RDOAddressEntries()
        Private Shared s_store As RDOStore

        Friend Shared ReadOnly Property Store As RDOStore
            Get
                SyncLock Lock
                    If s_store Is Nothing Then s_store = New RDOStore("Mailbox")
                    Return s_store
                End SyncLock
            End Get
        End Property

        Friend Shared Function NewId() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>The same ID for the same text in every process, as a mailbox keeps its folders' IDs.</summary>
        Friend Shared Function IdFor(text As String) As String
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text.ToUpperInvariant()))).Replace("-", "")
            End Using
        End Function
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_loggedOn As Boolean

        ''' <summary>Raised (outside the store lock) after a message is stored in any folder.</summary>
        Public Shared Event ItemAdded(folder As RDOFolder, item As RDOMail)

        ''' <summary>Name of the shared store, also reported as the profile name.</summary>
        Public Shared Property StoreName As String
            Get
                Return MailDb.Store.Name
            End Get
            Set(value As String)
                MailDb.Store.Name = value
            End Set
        End Property

        ''' <summary>Address entries recipients resolve against (distribution lists carry Members).</summary>
        Public Shared ReadOnly Property AddressBook As RDOAddressEntries
            Get
                Return MailDb.AddressBook
            End Get
        End Property

        Friend Shared Sub RaiseItemAdded(folder As RDOFolder, item As RDOMail)
            RaiseEvent ItemAdded(folder, item)
            folder.Items.RaiseItemAdd(item)
        End Sub

        ''' <summary>Accepts any object: every session works on the one shared store.</summary>
        Public Property MAPIOBJECT As Object
            Get
                ' In this stub the getter returns the session itself and the setter ignores its
                ' value and only marks the session logged on, whereas in Redemption MAPIOBJECT
                ' carries the underlying MAPI session object.
                Return Me
            End Get
            Set(value As Object)
                m_loggedOn = True
            End Set
        End Property

        Public ReadOnly Property ProfileName As String
            Get
                Return MailDb.Store.Name
            End Get
        End Property

        Public ReadOnly Property ExchangeConnectionMode As rdoExchangeConnectionMode
            Get
                ' Always olNoExchange in this stub, whereas Redemption reports the actual
                ' connection mode of the logged-on profile.
                Return rdoExchangeConnectionMode.olNoExchange
            End Get
        End Property

        Public ReadOnly Property ExchangeMailboxServerName As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property ExchangeMailboxServerVersion As String
            Get
                Return ""
            End Get
        End Property

        Public Property MAPITimeoutShort As Boolean

        Public ReadOnly Property LoggedOn As Boolean
            Get
                Return m_loggedOn
            End Get
        End Property

        Public Sub Logon(Optional ProfileName As Object = Nothing, Optional Password As Object = Nothing, Optional ShowDialog As Object = Nothing,
                         Optional NewSession As Object = Nothing, Optional ParentWindow As Object = Nothing, Optional NoMail As Object = Nothing)
            ' This stub ignores every argument and only sets the flag, so it never fails;
            ' Redemption's Logon opens a MAPI profile and raises an error when it cannot.
            m_loggedOn = True
        End Sub

        Public Sub LogonExchangeMailbox(UserName As String, ServerName As String)
            m_loggedOn = True
        End Sub

        Public Sub LogonHostedExchangeMailbox(SMTPAddress As String, UserName As String, Password As String)
            m_loggedOn = True
        End Sub

        Public Sub Logoff()
            m_loggedOn = False
        End Sub

        Public ReadOnly Property Stores As RDOStores
            Get
                ' Always holds exactly the one shared store in this stub, whatever profile was
                ' named at logon; a Redemption session lists the stores of its own profile.
                Return New RDOStores()
            End Get
        End Property

        Public ReadOnly Property DefaultStore As RDOStore
            Get
                Return MailDb.Store
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            Return MailDb.Store.GetDefaultFolder(FolderType)
        End Function

        ''' <summary>The folder with that entry ID, or Nothing.</summary>
        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As String = "", Optional Flags As Object = Nothing) As RDOFolder
            Dim folder As RDOFolder = Nothing
            SyncLock MailDb.Lock
                ' An unknown or Nothing ID gives Nothing in this stub, whereas Redemption raises
                ' an error for an entry ID it cannot open.
                If EntryIDFolder IsNot Nothing Then MailDb.Folders.TryGetValue(EntryIDFolder, folder)
            End SyncLock
            Return folder
        End Function

        ''' <summary>Takes "\\Store\Folder\Sub" (case-insensitive); Nothing when not found.</summary>
        Public Function GetFolderFromPath(Path As String) As RDOFolder
            Return MailDb.Store.GetFolderFromPath(Path)
        End Function

        ''' <summary>The stored message with that entry ID, wherever it now is, or Nothing.</summary>
        Public Function GetMessageFromID(EntryIDMessage As String, Optional EntryIDStore As String = "", Optional Flags As Object = Nothing) As RDOMail
            Dim mail As RDOMail = Nothing
            SyncLock MailDb.Lock
                If EntryIDMessage IsNot Nothing Then MailDb.Messages.TryGetValue(EntryIDMessage, mail)
            End SyncLock
            Return mail
        End Function

        ''' <summary>
        ''' An RDO object is returned as is. Otherwise the object's MAPIOBJECT, when it is an RDO
        ''' object, or the message or folder whose entry ID equals the object's EntryID.
        ''' </summary>
        Public Function GetRDOObjectFromOutlookObject(OutlookObject As Object, Optional GetFolderObject As Boolean = False) As Object
            If OutlookObject Is Nothing Then Return Nothing
            If TypeOf OutlookObject Is RDOMail OrElse TypeOf OutlookObject Is RDOFolder Then Return OutlookObject
            Dim inner As Object = Nothing
            Try
                inner = CallByName(OutlookObject, "MAPIOBJECT", CallType.Get)
            Catch ex As Exception
            End Try
            If TypeOf inner Is RDOMail OrElse TypeOf inner Is RDOFolder Then Return inner
            Dim id As String = CStr(CallByName(OutlookObject, "EntryID", CallType.Get))
            Dim mail As RDOMail = GetMessageFromID(id)
            If mail IsNot Nothing Then Return mail
            Return GetFolderFromID(id)
        End Function

        Public Function CompareEntryIDs(EntryID1 As String, EntryID2 As String) As Boolean
            ' A plain case-insensitive string comparison in this stub; Redemption asks MAPI, which
            ' can report two differently written entry IDs as the same object.
            Return String.Equals(EntryID1, EntryID2, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function GetSelectFoldersDialog() As RDOSelectFoldersDialog
            Return New RDOSelectFoldersDialog()
        End Function

        ''' <summary>An entry ID that encodes the three values; GetAddressEntryFromID decodes it.</summary>
        Public Function CreateOneOffEntryID(Name As String, AddressType As String, Address As String,
                                            Optional SendRichInfo As Object = Nothing, Optional Unicode As Object = Nothing) As String
            Return RDOAddressEntry.OneOffID(Name, AddressType, Address)
        End Function

        ''' <summary>An address-book entry with that ID, or the entry a one-off ID encodes, or Nothing.</summary>
        Public Function GetAddressEntryFromID(EntryID As String) As RDOAddressEntry
            Return RDOAddressEntry.FromID(EntryID)
        End Function
    End Class

    Public Class RDOStores
        Implements IEnumerable

        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As RDOStore
            Get
                If TypeOf Index Is String AndAlso Not String.Equals(CStr(Index), MailDb.Store.Name, StringComparison.OrdinalIgnoreCase) Then Return Nothing
                If Not TypeOf Index Is String AndAlso CInt(Index) <> 1 Then Throw New ArgumentOutOfRangeException(NameOf(Index))
                Return MailDb.Store
            End Get
        End Property

        Public ReadOnly Property DefaultStore As RDOStore
            Get
                Return MailDb.Store
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New RDOStore() {MailDb.Store}.GetEnumerator()
        End Function
    End Class

    Public Class RDOStore
        Private ReadOnly m_defaults As New Dictionary(Of rdoDefaultFolders, RDOFolder)

        Public Property Name As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property RootFolder As RDOFolder

        Friend Sub New(storeName As String)
            Name = storeName
            EntryID = MailDb.IdFor("store " & storeName)
            RootFolder = New RDOFolder2(Me, Nothing, "", rdoFolderKind.fkRoot)
            m_defaults(rdoDefaultFolders.olFolderInbox) = RootFolder.Folders.Add("Inbox")
            m_defaults(rdoDefaultFolders.olFolderSentMail) = RootFolder.Folders.Add("Sent Items")
            m_defaults(rdoDefaultFolders.olFolderDeletedItems) = RootFolder.Folders.Add("Deleted Items")
            m_defaults(rdoDefaultFolders.olFolderDrafts) = RootFolder.Folders.Add("Drafts")
        End Sub

        Public ReadOnly Property StoreID As String
            Get
                Return EntryID
            End Get
        End Property

        Public ReadOnly Property IPMRootFolder As RDOFolder
            Get
                Return RootFolder
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            ' Only Inbox, Sent Items, Deleted Items and Drafts are created, so any other kind
            ' throws KeyNotFoundException here, whereas Redemption returns the store's folder of
            ' that kind.
            Return m_defaults(FolderType)
        End Function

        Public Function GetFolderFromPath(Path As String) As RDOFolder
            If Path Is Nothing Then Return Nothing
            Dim parts = Path.Split("\"c).Where(Function(p) p <> "").ToArray()
            If parts.Length = 0 OrElse Not String.Equals(parts(0), Name, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim folder As RDOFolder = RootFolder
            For i As Integer = 1 To parts.Length - 1
                folder = folder.Folders.Find(parts(i))
                If folder Is Nothing Then Return Nothing
            Next
            Return folder
        End Function
    End Class

    Public Class RDOFolder
        Private m_name As String
        Private m_items As RDOItems
        Friend ReadOnly Children As New List(Of RDOFolder)
        Friend ReadOnly Messages As New List(Of RDOMail)

        ''' <summary>Derived from the store's name and the folder's path when it is made; a move keeps it.</summary>
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property Store As RDOStore
        Public ReadOnly Property Parent As RDOFolder
        Public ReadOnly Property FolderKind As rdoFolderKind

        Friend Sub New(folderStore As RDOStore, folderParent As RDOFolder, folderName As String, kind As rdoFolderKind)
            Store = folderStore
            Parent = folderParent
            m_name = folderName
            FolderKind = kind
            ' The ID is hashed from the path once, when the folder is made, so a renamed folder
            ' keeps an ID of its old path and a new folder at a deleted folder's path gets the
            ' same ID; a real MAPI store assigns its own entry IDs.
            EntryID = MailDb.IdFor(FolderPath)
            SyncLock MailDb.Lock
                MailDb.Folders(EntryID) = Me
            End SyncLock
        End Sub

        ''' <summary>The store root is named after its store.</summary>
        Public Property Name As String
            Get
                Return If(Parent Is Nothing, Store.Name, m_name)
            End Get
            Set(value As String)
                If Parent Is Nothing Then Store.Name = value Else m_name = value
            End Set
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Store.EntryID
            End Get
        End Property

        ''' <summary>"\\Store" for the root, "\\Store\Inbox\Sub" below it.</summary>
        Public ReadOnly Property FolderPath As String
            Get
                Return If(Parent Is Nothing, "\\" & Store.Name, Parent.FolderPath & "\" & Name)
            End Get
        End Property

        Public ReadOnly Property Folders As RDOFolders
            Get
                Return New RDOFolders(Me)
            End Get
        End Property

        ''' <summary>Takes the folder, its subfolders and their messages out of the store.</summary>
        Public Sub Delete()
            SyncLock MailDb.Lock
                Parent.Children.Remove(Me)
                Forget(Me)
            End SyncLock
        End Sub

        Private Shared Sub Forget(folder As RDOFolder)
            MailDb.Folders.Remove(folder.EntryID)
            For Each mail As RDOMail In folder.Messages
                MailDb.Messages.Remove(mail.EntryID)
            Next
            For Each child As RDOFolder In folder.Children
                Forget(child)
            Next
        End Sub

        ''' <summary>The same RDOItems object every time, so its ItemAdd handlers stay attached.</summary>
        Public ReadOnly Property Items As RDOItems
            Get
                SyncLock MailDb.Lock
                    If m_items Is Nothing Then m_items = New RDOItems(Me)
                    Return m_items
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>Every folder object is an RDOFolder2.</summary>
    Public Class RDOFolder2
        Inherits RDOFolder

        Friend Sub New(folderStore As RDOStore, folderParent As RDOFolder, folderName As String, kind As rdoFolderKind)
            MyBase.New(folderStore, folderParent, folderName, kind)
        End Sub
    End Class

    Public Class RDOFolders
        Implements IEnumerable
        Private ReadOnly m_owner As RDOFolder

        Friend Sub New(owner As RDOFolder)
            m_owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return m_owner.Children.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>1-based index, or a folder name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As RDOFolder
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                SyncLock MailDb.Lock
                    Return m_owner.Children(CInt(Index) - 1)
                End SyncLock
            End Get
        End Property

        Public Function Add(Name As String, Optional FolderType As Object = Nothing) As RDOFolder
            SyncLock MailDb.Lock
                If Find(Name) IsNot Nothing Then Throw New InvalidOperationException("A folder named '" & Name & "' already exists in " & m_owner.FolderPath)
                Dim folder As New RDOFolder2(m_owner.Store, m_owner, Name, rdoFolderKind.fkGeneric)
                m_owner.Children.Add(folder)
                Return folder
            End SyncLock
        End Function

        Friend Function Find(Name As String) As RDOFolder
            SyncLock MailDb.Lock
                Return m_owner.Children.FirstOrDefault(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock MailDb.Lock
                Return m_owner.Children.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class RDOItems
        Implements IEnumerable
        Private ReadOnly m_folder As RDOFolder

        ''' <summary>Raised (outside the store lock) after a message is stored in this folder.</summary>
        Public Event ItemAdd(Item As RDOMail)

        Friend Sub New(folder As RDOFolder)
            m_folder = folder
        End Sub

        Friend Sub RaiseItemAdd(item As RDOMail)
            RaiseEvent ItemAdd(item)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return m_folder.Messages.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RDOMail
            Get
                SyncLock MailDb.Lock
                    Return m_folder.Messages(Index - 1)
                End SyncLock
            End Get
        End Property

        ''' <summary>A new unsent, unread=False message of this folder; it is stored by Save.</summary>
        Public Function Add(Optional Type As Object = Nothing) As RDOMail
            Return New RDOMail(m_folder)
        End Function

        Public ReadOnly Property MAPITable As MAPITable
            Get
                Return New MAPITable(m_folder)
            End Get
        End Property

        Friend Function Snapshot() As RDOMail()
            SyncLock MailDb.Lock
                Return m_folder.Messages.ToArray()
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Snapshot().GetEnumerator()
        End Function
    End Class

    ''' <summary>An ordered list of strings, 1-based.</summary>
    Public Class Strings
        Implements IEnumerable
        Private ReadOnly m_list As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As String
            Get
                Return m_list(Index - 1)
            End Get
        End Property

        Public Sub Add(Value As String)
            m_list.Add(Value)
        End Sub

        Public Sub Clear()
            m_list.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSMAPIUtils")>
    Public Class MAPIUtils
        ''' <summary>A message property by tag; 16378 (&amp;H3FFA, last modifier name) gives a String.</summary>
        Public Function HrGetOneProp(MAPIProp As Object, PropTag As Integer) As Object
            Dim mail As RDOMail = TryCast(MAPIProp, RDOMail)
            ' Only messages of this stub answer; any other object gives Nothing, whereas
            ' HrGetOneProp reads properties from any MAPI object.
            If mail Is Nothing Then Return Nothing
            Dim propId As Integer = If((PropTag And &HFFFF0000) = 0, PropTag, (PropTag >> 16) And &HFFFF)
            If propId = &H3FFA Then Return mail.LastModifierName
            Return mail.Fields(PropTag)
        End Function
    End Class

End Namespace
