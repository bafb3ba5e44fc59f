' Stand-in for the Redemption library (outside code that cannot be had here): messages of the shared
' store (RDOMail) with their recipients, address entries, attachments and user properties.
Namespace Redemption

    Public Class RDOMail
        Private m_entryId As String = MailDb.NewId()
        Private m_parent As RDOFolder
        Private m_stored As Boolean
        Private m_sent As Boolean
        Private m_body As String = ""
        Private m_htmlBody As String = ""
        Private m_rtfBody As String = ""
        Private m_topic As String
        Private m_receivedBy As String
        Private m_recipients As New RDORecipients()
        Private m_attachments As New RDOAttachments()
        Private m_userProperties As New RDOUserProperties()
        Private m_props As New Dictionary(Of String, Object)
        Private m_source As RDOMail
        Private m_sourceVerb As Integer

        Friend Sub New(folder As RDOFolder)
            m_parent = folder
        End Sub

        Public ReadOnly Property EntryID As String
            Get
                Return m_entryId
            End Get
        End Property

        ''' <summary>The folder the message is in (or will be saved in).</summary>
        Public ReadOnly Property Parent As RDOFolder
            Get
                Return m_parent
            End Get
        End Property

        Public ReadOnly Property Session As RDOSession
            Get
                ' Each read builds a new RDOSession object around this message; in Redemption,
                ' Session gives the session the message was opened from.
                Dim s As New RDOSession()
                s.MAPIOBJECT = Me
                Return s
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return m_sent
            End Get
        End Property

        Public Property Subject As String = ""
        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property SentOnBehalfOfName As String = ""
        Public Property SentOnBehalfOfEmailAddress As String = ""
        Public Property ReceivedTime As Date = MailDb.Unset
        Public Property SentOn As Date = MailDb.Unset
        Public Property CreationTime As Date = Now
        Public Property LastModificationTime As Date = Now
        Public Property LastModifierName As String = ""
        Public Property BodyFormat As rdoBodyFormat = rdoBodyFormat.olFormatPlain
        Public Property Categories As String = ""
        Public Property UnRead As Boolean
        Public Property Importance As rdoImportance = rdoImportance.olImportanceNormal
        Public Property FlagStatus As Integer
        Public Property FlagDueBy As Date = MailDb.Unset
        Public Property ReminderTime As Date = MailDb.Unset

        ''' <summary>The plain text; from an HTML-only message, its text without tags.</summary>
        Public Property Body As String
            Get
                If m_body = "" AndAlso m_htmlBody <> "" Then Return Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(m_htmlBody, "<[^>]*>", ""))
                Return m_body
            End Get
            Set(value As String)
                m_body = If(value, "")
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return m_htmlBody
            End Get
            Set(value As String)
                m_htmlBody = If(value, "")
                BodyFormat = rdoBodyFormat.olFormatHTML
            End Set
        End Property

        Public Property RTFBody As String
            Get
                Return m_rtfBody
            End Get
            Set(value As String)
                m_rtfBody = If(value, "")
                BodyFormat = rdoBodyFormat.olFormatRichText
            End Set
        End Property

        ''' <summary>The subject without RE:/FW: prefixes unless set.</summary>
        Public Property ConversationTopic As String
            Get
                If m_topic IsNot Nothing Then Return m_topic
                Return Text.RegularExpressions.Regex.Replace(Subject, "^\s*((RE|FW|FWD)\s*:\s*)*", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
            End Get
            Set(value As String)
                m_topic = value
            End Set
        End Property

        ''' <summary>Unless set: non-empty for a received (unsent, ReceivedTime set) message, else "".</summary>
        Public Property ReceivedByEntryID As String
            Get
                If m_receivedBy IsNot Nothing Then Return m_receivedBy
                If Not m_sent AndAlso ReceivedTime <> MailDb.Unset Then Return MailDb.Store.EntryID
                Return ""
            End Get
            Set(value As String)
                m_receivedBy = value
            End Set
        End Property

        ''' <summary>Nothing when the message has no sender.</summary>
        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                If SenderName = "" AndAlso SenderEmailAddress = "" Then Return Nothing
                Return RDOAddressEntry.Lookup(SenderName, SenderEmailAddress, "SMTP")
            End Get
        End Property

        Public ReadOnly Property SenderEntryID As String
            Get
                Dim entry As RDOAddressEntry = Sender
                Return If(entry Is Nothing, "", entry.ID)
            End Get
        End Property

        ''' <summary>Never Nothing: the on-behalf-of entry, else the sender, else an empty entry.</summary>
        Public ReadOnly Property SentOnBehalfOf As RDOAddressEntry
            Get
                If SentOnBehalfOfName <> "" OrElse SentOnBehalfOfEmailAddress <> "" Then Return RDOAddressEntry.Lookup(SentOnBehalfOfName, SentOnBehalfOfEmailAddress, "SMTP")
                Return If(Sender, New RDOAddressEntry("", "", "SMTP"))
            End Get
        End Property

        Public ReadOnly Property Recipients As RDORecipients
            Get
                Return m_recipients
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return m_attachments
            End Get
        End Property

        Public ReadOnly Property UserProperties As RDOUserProperties
            Get
                Return m_userProperties
            End Get
        End Property

        ''' <summary>Display names of the To recipients joined by "; "; setting replaces them.</summary>
        Public Property [To] As String
            Get
                Return m_recipients.Names(rdoMailRecipientType.olTo)
            End Get
            Set(value As String)
                m_recipients.SetNames(value, rdoMailRecipientType.olTo)
            End Set
        End Property

        Public Property CC As String
            Get
                Return m_recipients.Names(rdoMailRecipientType.olCC)
            End Get
            Set(value As String)
                m_recipients.SetNames(value, rdoMailRecipientType.olCC)
            End Set
        End Property

        Public Property BCC As String
            Get
                Return m_recipients.Names(rdoMailRecipientType.olBCC)
            End Get
            Set(value As String)
                m_recipients.SetNames(value, rdoMailRecipientType.olBCC)
            End Set
        End Property

        ''' <summary>
        ''' Any other property by proptag ("http://schemas.microsoft.com/mapi/proptag/0x10810003",
        ''' "0x10810003" or the Integer tag); Nothing when absent.
        ''' </summary>
        Default Public Property Fields(PropTag As Object) As Object
            Get
                Dim value As Object = Nothing
                SyncLock MailDb.Lock
                    m_props.TryGetValue(TagKey(PropTag), value)
                End SyncLock
                Return value
            End Get
            Set(value As Object)
                SyncLock MailDb.Lock
                    m_props(TagKey(PropTag)) = value
                End SyncLock
            End Set
        End Property

        Private Shared Function TagKey(tag As Object) As String
            If Not TypeOf tag Is String Then Return CInt(tag).ToString("X8")
            Dim s As String = CStr(tag).Trim()
            Dim i As Integer = s.LastIndexOf("/proptag/0x", StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then Return s.Substring(i + 11).ToUpperInvariant()
            If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return s.Substring(2).ToUpperInvariant()
            Return s.ToUpperInvariant()
        End Function

        ''' <summary>
        ''' SuppressReceipt is ignored and no read receipt is ever sent here; in Redemption, marking
        ''' a message read sends a requested read receipt unless SuppressReceipt is True.
        ''' </summary>
        Public Sub MarkRead(Optional SuppressReceipt As Boolean = False)
            UnRead = False
        End Sub

        ''' <summary>Stores a new message in its folder (raising ItemAdd); stamps the modification time.</summary>
        Public Sub Save()
            LastModificationTime = Now
            LastModifierName = MailDb.Store.Name
            If Not m_stored AndAlso m_parent IsNot Nothing Then PutInto(m_parent)
        End Sub

        ''' <summary>Marks the message sent (SentOn = ReceivedTime = now) and files it in Sent Items.</summary>
        Public Sub Send()
            ' Nothing is delivered to the recipients here: the message is only stamped and filed
            ' in Sent Items, while Redemption submits it to the transport for delivery.
            m_sent = True
            SentOn = Now
            ReceivedTime = SentOn
            UnRead = False
            If m_source IsNot Nothing Then m_source.Fields(MAPITags.PR_LAST_VERB_EXECUTED) = m_sourceVerb
            PutInto(MailDb.Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail))
        End Sub

        ''' <summary>
        ''' dfMoveToDeletedItems moves the message to Deleted Items; otherwise it leaves the store.
        ''' The object stays readable either way.
        ''' </summary>
        Public Sub Delete(Optional DeleteFlags As redDeleteFlags = redDeleteFlags.dfSoftDelete)
            Dim deleted As RDOFolder = MailDb.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems)
            If DeleteFlags = redDeleteFlags.dfMoveToDeletedItems AndAlso m_parent IsNot deleted Then
                PutInto(deleted)
                Return
            End If
            SyncLock MailDb.Lock
                If m_parent IsNot Nothing Then m_parent.Messages.Remove(Me)
                MailDb.Messages.Remove(m_entryId)
                m_stored = False
                m_parent = Nothing
            End SyncLock
        End Sub

        ''' <summary>Moves this same object (same EntryID) into Folder.</summary>
        Public Function Move(DestFolder As RDOFolder) As RDOMail
            If DestFolder Is Nothing Then Throw New ArgumentNullException(NameOf(DestFolder))
            PutInto(DestFolder)
            Return Me
        End Function

        ''' <summary>Stores a copy with a new EntryID in Folder and returns it.</summary>
        Public Function CopyTo(DestFolder As RDOFolder) As RDOMail
            If DestFolder Is Nothing Then Throw New ArgumentNullException(NameOf(DestFolder))
            Dim copy As RDOMail = Clone()
            copy.PutInto(DestFolder)
            Return copy
        End Function

        ''' <summary>A new unsent draft "FW: ..." with the body and attachments; not stored until Save or Send.</summary>
        Public Function Forward() As RDOMail
            Dim fwd As RDOMail = Derive("FW: ", 104)
            For Each a As RDOAttachment In m_attachments
                fwd.m_attachments.List.Add(a.Clone())
            Next
            Return fwd
        End Function

        ''' <summary>A new unsent draft "RE: ..." addressed to the sender; not stored until Save or Send.</summary>
        Public Function Reply() As RDOMail
            Dim re As RDOMail = Derive("RE: ", 102)
            If SenderEmailAddress <> "" OrElse SenderName <> "" Then re.Recipients.AddEx(SenderName, SenderEmailAddress, "SMTP", rdoMailRecipientType.olTo)
            Return re
        End Function

        ''' <summary>Writes the message as text to Path (Type is ignored).</summary>
        Public Sub SaveAs(Path As String, Optional Type As Object = Nothing)
            ' Every Type gives this same plain-text header and body; Redemption writes the format
            ' Type names, an MSG file by default.
            IO.File.WriteAllText(Path, "From: " & SenderName & " <" & SenderEmailAddress & ">" & vbCrLf & "To: " & [To] & vbCrLf &
                                 "Subject: " & Subject & vbCrLf & "Date: " & SentOn.ToString("R") & vbCrLf & vbCrLf & Body)
        End Sub

        Private Function Derive(prefix As String, verb As Integer) As RDOMail
            Dim m As New RDOMail(MailDb.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts))
            m.Subject = prefix & Subject
            m.BodyFormat = BodyFormat
            m.m_body = vbCrLf & vbCrLf & "From: " & SenderName & vbCrLf & "Subject: " & Subject & vbCrLf & vbCrLf & Body
            m.m_source = Me
            m.m_sourceVerb = verb
            Return m
        End Function

        Private Function Clone() As RDOMail
            Dim c As RDOMail = DirectCast(MemberwiseClone(), RDOMail)
            c.m_entryId = MailDb.NewId()
            c.m_stored = False
            c.LastModificationTime = Now
            c.m_recipients = New RDORecipients()
            For Each r As RDORecipient In m_recipients
                c.m_recipients.List.Add(r.Clone())
            Next
            c.m_attachments = New RDOAttachments()
            For Each a As RDOAttachment In m_attachments
                c.m_attachments.List.Add(a.Clone())
            Next
            c.m_userProperties = New RDOUserProperties()
            For Each p As RDOUserProperty In m_userProperties
                c.m_userProperties.Add(p.Name, p.Type).Value = p.Value
            Next
            SyncLock MailDb.Lock
                c.m_props = New Dictionary(Of String, Object)(m_props)
            End SyncLock
            Return c
        End Function

        ''' <summary>Takes the message out of its folder, stores it in folder, then raises the events.</summary>
        Private Sub PutInto(folder As RDOFolder)
            SyncLock MailDb.Lock
                If m_stored AndAlso m_parent IsNot Nothing Then m_parent.Messages.Remove(Me)
                m_parent = folder
                folder.Messages.Add(Me)
                MailDb.Messages(m_entryId) = Me
                m_stored = True
            End SyncLock
            ' The event is raised at once on the calling thread; in Redemption, ItemAdd arrives
            ' later from the store's change notification.
            RDOSession.RaiseItemAdded(folder, Me)
        End Sub
    End Class

    Public Class RDORecipients
        Implements IEnumerable
        Friend ReadOnly List As New List(Of RDORecipient)

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return List.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RDORecipient
            Get
                SyncLock MailDb.Lock
                    Return List(Index - 1)
                End SyncLock
            End Get
        End Property

        Public Function Add(Name As String) As RDORecipient
            Return AddEx(Name, If(Name IsNot Nothing AndAlso Name.Contains("@"), Name, ""), "SMTP", rdoMailRecipientType.olTo)
        End Function

        Public Function AddEx(Name As String, Address As String, Optional AddressType As String = "SMTP",
                              Optional Type As rdoMailRecipientType = rdoMailRecipientType.olTo) As RDORecipient
            Dim r As New RDORecipient With {.Name = If(Name, ""), .Address = If(Address, ""), .AddressType = If(AddressType, "SMTP"), .Type = Type}
            SyncLock MailDb.Lock
                List.Add(r)
            End SyncLock
            Return r
        End Function

        Public Sub Remove(Index As Integer)
            SyncLock MailDb.Lock
                List.RemoveAt(Index - 1)
            End SyncLock
        End Sub

        ''' <summary>True when every recipient has an address or an address-book entry.</summary>
        Public Function ResolveAll(Optional ShowDialog As Object = Nothing, Optional ParentWndHandle As Object = Nothing) As Boolean
            ' ShowDialog and ParentWndHandle are ignored, so no resolve dialog ever appears; in
            ' Redemption, ShowDialog = True prompts the user about names that cannot be resolved.
            Dim all As Boolean = True
            For Each r As RDORecipient In Me
                r.Resolved = r.Address <> "" OrElse MailDb.AddressBook.Find(r.Name, "") IsNot Nothing
                all = all And r.Resolved
            Next
            Return all
        End Function

        Friend Function Names(type As Integer) As String
            SyncLock MailDb.Lock
                Return String.Join("; ", List.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
            End SyncLock
        End Function

        Friend Sub SetNames(value As String, type As Integer)
            SyncLock MailDb.Lock
                List.RemoveAll(Function(r) r.Type = type)
            End SyncLock
            For Each part As String In If(value, "").Split(";"c).Select(Function(p) p.Trim()).Where(Function(p) p <> "")
                AddEx(part, If(part.Contains("@"), part, ""), "SMTP", CType(type, rdoMailRecipientType))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock MailDb.Lock
                Return List.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class RDORecipient
        Public Property Name As String = ""
        Public Property Address As String = ""
        Public Property AddressType As String = "SMTP"
        ''' <summary>1 To, 2 CC, 3 BCC.</summary>
        Public Property Type As Integer = rdoMailRecipientType.olTo
        Public Property Resolved As Boolean

        ''' <summary>The address-book entry matching the address or name, else a one-off entry; never Nothing.</summary>
        Public ReadOnly Property AddressEntry As RDOAddressEntry
            Get
                Return RDOAddressEntry.Lookup(Name, Address, AddressType)
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return AddressEntry.SMTPAddress
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return AddressEntry.ID
            End Get
        End Property

        Friend Function Clone() As RDORecipient
            Return DirectCast(MemberwiseClone(), RDORecipient)
        End Function
    End Class

    Public Class RDOAddressEntry
        Private Const OneOffPrefix As String = "000000004F4E454F4646"
        Private m_smtp As String
        Private m_id As String

        Public Property Name As String
        Public Property Address As String
        ''' <summary>"SMTP" or "EX".</summary>
        Public Property Type As String
        ''' <summary>Nothing for a plain address; the members for a distribution list.</summary>
        Public Property Members As RDOAddressEntries

        Public Sub New(Name As String, Address As String, Optional Type As String = "SMTP")
            Me.Name = If(Name, "")
            Me.Address = If(Address, "")
            Me.Type = If(Type, "SMTP")
        End Sub

        Public Property SMTPAddress As String
            Get
                If m_smtp IsNot Nothing Then Return m_smtp
                Return If(Address.Contains("@"), Address, "")
            End Get
            Set(value As String)
                m_smtp = value
            End Set
        End Property

        ''' <summary>Unless set, the one-off entry ID of (Name, Type, Address).</summary>
        Public Property ID As String
            Get
                Return If(m_id, OneOffID(Name, Type, Address))
            End Get
            Set(value As String)
                m_id = value
            End Set
        End Property

        ''' <summary>1 distribution list, 0 Exchange user, 30 SMTP address (Outlook's values).</summary>
        Public ReadOnly Property AddressEntryUserType As Integer
            Get
                If Members IsNot Nothing Then Return 1
                Return If(String.Equals(Type, "EX", StringComparison.OrdinalIgnoreCase), 0, 30)
            End Get
        End Property

        Friend Shared Function OneOffID(name As String, type As String, address As String) As String
            Dim bytes = Text.Encoding.UTF8.GetBytes(If(name, "") & vbNullChar & If(type, "") & vbNullChar & If(address, ""))
            Return OneOffPrefix & BitConverter.ToString(bytes).Replace("-", "")
        End Function

        Friend Shared Function FromID(id As String) As RDOAddressEntry
            If id Is Nothing Then Return Nothing
            Dim known As RDOAddressEntry = MailDb.AddressBook.FindID(id)
            If known IsNot Nothing OrElse Not id.StartsWith(OneOffPrefix, StringComparison.OrdinalIgnoreCase) Then Return known
            Dim hex As String = id.Substring(OneOffPrefix.Length)
            Dim bytes(hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
            Dim parts = Text.Encoding.UTF8.GetString(bytes).Split(ChrW(0))
            If parts.Length <> 3 Then Return Nothing
            Return New RDOAddressEntry(parts(0), parts(2), parts(1))
        End Function

        ''' <summary>The address-book entry for the address (or else the name), or a new one-off entry.</summary>
        Friend Shared Function Lookup(name As String, address As String, type As String) As RDOAddressEntry
            Return If(MailDb.AddressBook.Find(name, address), New RDOAddressEntry(name, address, type))
        End Function
    End Class

    Public Class RDOAddressEntries
        Implements IEnumerable
        Private ReadOnly m_list As New List(Of RDOAddressEntry)

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return m_list.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RDOAddressEntry
            Get
                SyncLock MailDb.Lock
                    Return m_list(Index - 1)
                End SyncLock
            End Get
        End Property

        Public Function Add(Entry As RDOAddressEntry) As RDOAddressEntry
            SyncLock MailDb.Lock
                m_list.Add(Entry)
            End SyncLock
            Return Entry
        End Function

        Friend Function Find(name As String, address As String) As RDOAddressEntry
            SyncLock MailDb.Lock
                If address <> "" Then
                    Dim byAddress = m_list.FirstOrDefault(Function(e) String.Equals(e.Address, address, StringComparison.OrdinalIgnoreCase) OrElse
                                                                      String.Equals(e.SMTPAddress, address, StringComparison.OrdinalIgnoreCase))
                    If byAddress IsNot Nothing Then Return byAddress
                End If
                If name = "" Then Return Nothing
                Return m_list.FirstOrDefault(Function(e) String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Friend Function FindID(id As String) As RDOAddressEntry
            SyncLock MailDb.Lock
                Return m_list.FirstOrDefault(Function(e) String.Equals(e.ID, id, StringComparison.OrdinalIgnoreCase))
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock MailDb.Lock
                Return m_list.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class RDOAttachments
        Implements IEnumerable
        Friend ReadOnly List As New List(Of RDOAttachment)

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return List.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RDOAttachment
            Get
                SyncLock MailDb.Lock
                    Return List(Index - 1)
                End SyncLock
            End Get
        End Property

        ''' <summary>Attaches the file at Source (its content is read now).</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing,
                            Optional DisplayName As Object = Nothing) As RDOAttachment
            ' Source must be a file path here, and Type and Position are ignored; Redemption also
            ' accepts a message object as Source and attaches it as an embedded item.
            Dim path As String = CStr(Source)
            Dim fileName As String = path.Substring(Math.Max(path.LastIndexOf("\"c), path.LastIndexOf("/"c)) + 1)
            Dim a As New RDOAttachment With {.FileName = fileName, .DisplayName = If(DisplayName Is Nothing, fileName, CStr(DisplayName)),
                                             .Content = IO.File.ReadAllBytes(path)}
            SyncLock MailDb.Lock
                List.Add(a)
            End SyncLock
            Return a
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock MailDb.Lock
                Return List.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class RDOAttachment
        Public Property FileName As String = ""
        Public Property DisplayName As String = ""
        Public Property Hidden As Boolean
        Public Property Content As Byte() = New Byte() {}

        Friend Function Clone() As RDOAttachment
            Return DirectCast(MemberwiseClone(), RDOAttachment)
        End Function
    End Class

    Public Class RDOUserProperties
        Implements IEnumerable
        Private ReadOnly m_list As New List(Of RDOUserProperty)

        Public ReadOnly Property Count As Integer
            Get
                SyncLock MailDb.Lock
                    Return m_list.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>1-based index, or a property name (Nothing when absent).</summary>
        Default Public ReadOnly Property Item(Index As Object) As RDOUserProperty
            Get
                SyncLock MailDb.Lock
                    If TypeOf Index Is String Then Return m_list.FirstOrDefault(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    Return m_list(CInt(Index) - 1)
                End SyncLock
            End Get
        End Property

        Public Function Add(Name As String, Type As rdoUserPropertyType, Optional AddToFolderFields As Object = Nothing,
                            Optional DisplayFormat As Object = Nothing) As RDOUserProperty
            ' AddToFolderFields and DisplayFormat are ignored; in Redemption, AddToFolderFields =
            ' True also adds the property to the folder's field definitions.
            Dim p As New RDOUserProperty With {.Name = Name, .Type = Type, .Value = ""}
            SyncLock MailDb.Lock
                m_list.Add(p)
            End SyncLock
            Return p
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock MailDb.Lock
                Return m_list.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    Public Class RDOUserProperty
        Public Property Name As String
        Public Property Type As rdoUserPropertyType
        Public Property Value As Object
    End Class

End Namespace
