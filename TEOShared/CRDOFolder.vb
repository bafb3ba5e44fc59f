''' <summary>
''' Remembers how to find one mail folder through a Redemption session and resolves it on demand.
''' Callers set any of entry ID, store ID, full path or name. FetchRDOFolder tries these in turn
''' and, once a folder is found, fills in whichever of them were still empty, so later fetches can
''' go straight to the entry ID. Name and FullPathName are trimmed on the way in and out, and
''' setting FullPathName can also replace Name with the last path segment.
''' </summary>
Public Class CRDOFolder
    Private m_name As String
    Private m_fullPathName As String
    Private m_entryId As String
    Private m_storeId As String
    Private m_UseEmailFolderEvents As Boolean

    Public Property Name() As String
        Get
            Name = Trim(m_name)
        End Get
        Set(ByVal value As String)
            m_name = Trim(value)
        End Set
    End Property

    Public Property UseEmailFolderEvents() As Boolean
        Get
            UseEmailFolderEvents = m_UseEmailFolderEvents
        End Get
        Set(ByVal value As Boolean)
            m_UseEmailFolderEvents = value
        End Set
    End Property

    Public Property FullPathName() As String
        Get
            FullPathName = Trim(m_fullPathName)
        End Get
        Set(ByVal value As String)
            ' Example: "\\Mailbox\Inbox" sets Name to "Inbox". A path with no backslash after
            ' position 0 leaves Name as it was.
            m_fullPathName = Trim(value)
            Dim lastPos As Integer
            lastPos = m_fullPathName.LastIndexOf("\")
            If lastPos > 0 Then
                m_name = m_fullPathName.Substring(lastPos + 1)
            End If
        End Set
    End Property
    Public Property EntryId() As String
        Get
            EntryId = m_entryId
        End Get
        Set(ByVal value As String)
            m_entryId = value
        End Set
    End Property
    Public Property StoreId() As String
        Get
            StoreId = m_storeId
        End Get
        Set(ByVal value As String)
            m_storeId = value
        End Set
    End Property

    ''' <summary>
    ''' Under On Error Resume Next, a failed lookup just leaves aRDOFolder as Nothing and the next
    ''' way is tried. The order is entry ID alone, then entry ID with store ID, then folder path,
    ''' then the default Inbox, Sent Items or Deleted Items folder when Name is exactly one of those
    ''' words. If every way fails, the result is Nothing.
    ''' </summary>
    Public Function FetchRDOFolder(ByVal myRDOSession As Redemption.RDOSession) As Redemption.RDOFolder
        On Error Resume Next

        FetchRDOFolder = Nothing

        Dim aRDOFolder As Redemption.RDOFolder
        Dim lineNum As Integer

        aRDOFolder = Nothing
        lineNum = 2

        If m_entryId <> "" Then
            aRDOFolder = myRDOSession.GetFolderFromID(m_entryId)
        End If
        lineNum = 4

        If aRDOFolder Is Nothing Then
            If m_entryId <> "" And m_storeId <> "" Then
                aRDOFolder = myRDOSession.GetFolderFromID(m_entryId, m_storeId)
            End If
        End If
        lineNum = 6

        If aRDOFolder Is Nothing Then
            If m_fullPathName <> "" Then
                aRDOFolder = myRDOSession.GetFolderFromPath(m_fullPathName)
            End If
        End If
        lineNum = 8

        If aRDOFolder Is Nothing Then
            If m_name = "Inbox" Then
                aRDOFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            ElseIf m_name = "Sent Items" Then
                aRDOFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
            ElseIf m_name = "Deleted Items" Then
                aRDOFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            End If
        End If

        If aRDOFolder IsNot Nothing Then
            lineNum = 10
            ' Only empty fields are filled, so values set by the caller are kept even when the
            ' folder was found another way.
            If m_entryId = "" Then
                m_entryId = aRDOFolder.EntryID
            End If
            lineNum = 12
            If m_storeId = "" Then
                m_storeId = aRDOFolder.StoreID
            End If
            lineNum = 14
            If m_name = "" Then
                m_name = aRDOFolder.Name
            End If
            lineNum = 16
            If m_fullPathName = "" Then
                Dim f As Redemption.RDOFolder2
                ' FolderPath is read through the RDOFolder2 interface, hence the cast; if the cast
                ' raises an error, Resume Next leaves the path empty.
                f = DirectCast(aRDOFolder, Redemption.RDOFolder2)

                m_fullPathName = f.FolderPath
            End If
        End If
        lineNum = 18

        FetchRDOFolder = aRDOFolder
    End Function
End Class
