' Keeps an ordered, zero-based list of CRDOFolder objects and saves it between runs with Visual
' Basic's GetSetting and SaveSetting, under the application named by YSUtil_GetAppTitle and the
' "TimedEmailOrganizer" section. There are two independent sets, Outgoing and Incoming, and they
' share one key scheme. Each set has a count key plus four keys per slot, and each slot key ends
' with the set name and slot index, as in SavedFolderNameOutgoing0. SaveForNextTime writes the
' current list, and LoadFromLastTime appends the saved folders, so loading into a fresh instance
' rebuilds the saved order. Every member traps errors, reports them through YSUtil_MsgBox and
' returns a neutral value instead of throwing.
Option Explicit On
Imports System.Collections.ObjectModel

Public Class CRDOFolders
    '----- A list of folders -----
    Private m_rdoFolders As Collection(Of CRDOFolder)
    Public Sub New()
        '-----
        ' Collection instantiation
        '-----
        m_rdoFolders = New Collection(Of CRDOFolder)

    End Sub
    ''' <summary>
    ''' Appends the chosen set's saved folders to the current list without clearing it, so calling
    ''' it twice on one instance duplicates every entry. On error it reports and returns False, and
    ''' any folders added before the error stay in the list.
    ''' </summary>
    Public Function LoadFromLastTime(Optional OutgoingSetWanted As Boolean = True) As Boolean
        '-----
        ' Load values from last time from WinAPI "registry"
        '-----
        On Error GoTo PROC_ERR
        '
        Dim myRDOFolder As CRDOFolder
        '
        Dim entryId As String
        Dim StoreId As String
        Dim myName As String
        Dim myFullPathName As String
        Dim SetName As String
        Dim lastSlot As Integer
        Dim i As Integer
        '
        If OutgoingSetWanted Then
            SetName = "Outgoing"
        Else
            SetName = "Incoming"
        End If
        ' A missing count defaults to "0", which gives lastSlot -1, so the loop does not run. A
        ' stored count of 3 gives slots 0 to 2. A non-numeric stored count makes CInt raise, which
        ' jumps to PROC_ERR.
        lastSlot = CInt(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderCount" & SetName, "0")) - 1
        '
        For i = 0 To lastSlot

            myRDOFolder = New CRDOFolder
            '
            entryId = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderEntryId" & SetName & i, "")
            StoreId = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderStoreId" & SetName & i, "")
            myName = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderName" & SetName & i, "")
            myFullPathName = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderFullPathName" & SetName & i, "")
            '
            myRDOFolder.EntryId = entryId
            myRDOFolder.StoreId = StoreId
            myRDOFolder.Name = myName
            myRDOFolder.FullPathName = myFullPathName
            '
            m_rdoFolders.Add(myRDOFolder)
            myRDOFolder = Nothing
        Next i
        '
        Return True
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.CRDOFolders.LoadFromLastTime")
        Return False
        '
    End Function
    ''' <summary>
    ''' Writes the count first, then four keys per slot. Keys left from an earlier, longer save are
    ''' not deleted, but LoadFromLastTime ignores them because it reads only up to the new count. An
    ''' error partway through leaves the new count with only some slots rewritten, and the method
    ''' returns False.
    ''' </summary>
    Public Function SaveForNextTime(Optional OutgoingSetWanted As Boolean = True) As Boolean
        '-----
        ' Save Values for next time via WinAPI "registry"
        '-----
        On Error GoTo PROC_ERR
        '
        Dim myRDOFolder As CRDOFolder
        '
        Dim entryId As String
        Dim StoreId As String
        Dim myName As String
        Dim nCount As Integer
        Dim i As Integer
        Dim myFullPathName As String
        Dim SetName As String
        '
        If OutgoingSetWanted Then
            SetName = "Outgoing"
        Else
            SetName = "Incoming"
        End If
        '
        nCount = m_rdoFolders.Count
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderCount" & SetName, nCount)
        '
        For i = 0 To nCount - 1
            '
            myRDOFolder = m_rdoFolders.Item(i)
            '
            entryId = myRDOFolder.EntryId
            StoreId = myRDOFolder.StoreId
            myName = myRDOFolder.Name
            myFullPathName = myRDOFolder.FullPathName
            '
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderEntryId" & SetName & i, entryId)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderStoreId" & SetName & i, StoreId)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderName" & SetName & i, myName)
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "SavedFolderFullPathName" & SetName & i, myFullPathName)
            '
        Next i
        '
        Return True
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.CRDOFolders.SaveForNextTime")
        Return False
        '
    End Function
    ''' <summary>
    ''' Joins each folder's Name in list order, with the delimiter only between entries. For
    ''' example, Inbox and Archive give "Inbox; Archive", and an empty list gives "".
    ''' </summary>
    Public Function AsAList(Optional delimiter As String = "; ") As String
        '-----
        ' Return the list of folder short names delimited
        '-----
        On Error GoTo PROC_ERR
        '
        Dim i As Integer
        Dim myFolder As CRDOFolder
        Dim myMsg As String = ""
        '
        For i = 0 To m_rdoFolders.Count - 1
            '
            If i > 0 Then myMsg = myMsg & delimiter
            '
            myFolder = m_rdoFolders.Item(i)
            myMsg = myMsg & myFolder.Name
            myFolder = Nothing
            '
        Next i
        '
        Return myMsg
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDOFolders.AsAList")
        Return ""
        '
    End Function
    ''' <summary>
    ''' Matches on EntryId alone, ignoring StoreId, Name and path, and stops at the first match. A
    ''' listed folder with an empty EntryId never matches, even when the argument's EntryId is also
    ''' empty.
    ''' </summary>
    Public Function Find(myRDOFolder As CRDOFolder) As Boolean
        '-----
        ' Check for this rdoFolder in the collection
        '-----
        On Error GoTo PROC_ERR
        '
        Dim i As Integer
        Dim testFolder As CRDOFolder
        ' lineAt records progress for the error message: 2 before the loop, 4 after fetching an
        ' item and 6 after the empty check. If myRDOFolder is Nothing, the message reports 6.
        Dim lineAt As Integer = 2
        Dim found As Boolean = False
        '
        For i = 0 To m_rdoFolders.Count - 1
            '
            testFolder = m_rdoFolders.Item(i)
            lineAt = 4
            If testFolder.EntryId <> "" Then
                lineAt = 6
                If testFolder.EntryId = myRDOFolder.EntryId Then
                    found = True
                    Exit For
                End If
            End If
            '
            testFolder = Nothing
        Next i
        '
        Return found
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred at line " & lineAt & ". Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDOFolders.Find")
        Return False
        '
    End Function
    Public ReadOnly Property Count As Integer
        Get
            On Error GoTo PROC_ERR
            '
            Return m_rdoFolders.Count
            '
PROC_ERR:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDOFolders.Count")
            Return 0
            '
        End Get
    End Property
    ''' <summary>
    ''' Zero-based index. An out-of-range index is reported and Nothing is returned, so callers must
    ''' check the result.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As CRDOFolder
        Get
            On Error GoTo PROC_ERR
            '
            Return m_rdoFolders.Item(index)
            '
PROC_ERR:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDOFolders.Item")
            Return Nothing
            '
        End Get
    End Property
    ''' <summary>
    ''' Does not reject duplicates, so call Find first when an EntryId must appear only once.
    ''' </summary>
    Public Function Add(myRDOFolder As CRDOFolder) As Boolean
        '-----
        ' Add the passed rdo folder to the collection
        '-----
        On Error GoTo PROC_ERR
        '
        m_rdoFolders.Add(myRDOFolder)
        '
        Return True
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDOFolders.Add")
        Return False
        '
    End Function
End Class
