' Holds one recipient's details in CRDORecipient and keeps an ordered, zero-based list of them in
' CRDORecipients. The list supports appending, removal by position, lookup by display name and
' joining display names into one string. Nothing here is persisted. As in the folder list, each
' list member traps errors, reports them through YSUtil_MsgBox and returns a neutral value.
Option Explicit On
Imports System.Collections.ObjectModel

Public Class CRDORecipient
    Private m_displayName As String
    Private m_emailAddress As String
    Private m_recipAddressType As String
    Private m_addressEntryId As String
    Private m_recipType As Integer
    '
    Public Property DisplayName As String
        Get
            ' The display name is trimmed on both set and get. Trim turns Nothing into an empty
            ' string, so this getter never returns Nothing, which FindByName relies on when it
            ' calls Equals.
            Return Trim(m_displayName)
        End Get
        Set(value As String)
            m_displayName = Trim(value)
        End Set
    End Property
    Public Property EmailAddress As String
        Get
            Return Trim(m_emailAddress)
        End Get
        Set(value As String)
            m_emailAddress = Trim(value)
        End Set
    End Property
    ''' <summary>
    ''' Unlike the name and address, the address type and entry id are stored exactly as given,
    ''' untrimmed.
    ''' </summary>
    Public Property RecipAddressType As String
        Get
            Return m_recipAddressType
        End Get
        Set(value As String)
            m_recipAddressType = value
        End Set
    End Property
    Public Property AddressEntryId As String
        Get
            Return m_addressEntryId
        End Get
        Set(value As String)
            m_addressEntryId = value
        End Set
    End Property
    Public Property RecipType As Integer
        Get
            Return m_recipType
        End Get
        Set(value As Integer)
            m_recipType = value
        End Set
    End Property
End Class
Public Class CRDORecipients
    '-----
    ' Implement a collection of CRDORecipients objects
    '-----
    Private m_rdoRecipients As Collection(Of CRDORecipient)
    Public Sub New()
        '-----
        ' Collection instantiation
        '-----
        m_rdoRecipients = New Collection(Of CRDORecipient)
    End Sub
    ''' <summary>
    ''' Example: recipients Ann and Bob with delimiter ", " give "Ann, Bob", and an empty list gives
    ''' "".
    ''' </summary>
    Public Function AsAList(Optional delimiter As String = "; ") As String
        '-----
        ' Return the list of DisplayNames of stored recipients, delimited
        '-----
        On Error GoTo PROC_ERR
        '
        Dim i As Integer
        Dim myRecip As CRDORecipient
        Dim myMsg As String = ""
        '
        For i = 0 To m_rdoRecipients.Count - 1
            '
            If i > 0 Then myMsg = myMsg & delimiter
            '
            myRecip = m_rdoRecipients.Item(i)
            myMsg = myMsg & myRecip.DisplayName
            '
        Next i
        '
        Return myMsg
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.AsAList")
        Return ""
        '
    End Function
    ''' <summary>
    ''' Compares case-insensitively under the current culture and returns at the first match. Stored
    ''' names are trimmed but the argument is not, so " Ann" does not match a stored "Ann".
    ''' </summary>
    Public Function FindByName(myDisplayName As String) As Boolean
        '-----
        ' Check for this DisplayName in the collection
        '-----
        On Error GoTo PROC_ERR
        '
        Dim i As Integer
        '
        For i = 0 To m_rdoRecipients.Count - 1
            '
            With m_rdoRecipients.Item(i)
                If .DisplayName.Equals(myDisplayName, StringComparison.CurrentCultureIgnoreCase) Then
                    Return True
                End If
            End With
            '
        Next i
        '
        Return False
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.FindByName")
        Return False
        '
    End Function
    Public ReadOnly Property Count As Integer
        Get
            On Error GoTo PROC_ERR
            '
            Return m_rdoRecipients.Count
            '
PROC_ERR:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.Count")
            Return 0
            '
        End Get
    End Property
    ''' <summary>
    ''' Zero-based index. An out-of-range index is reported and Nothing is returned.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As CRDORecipient
        Get
            On Error GoTo PROC_ERR
            '
            Return m_rdoRecipients.Item(index)
            '
PROC_ERR:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.Item")
            Return Nothing
            '
        End Get
    End Property
    ''' <summary>
    ''' Does not check for duplicate names, so use FindByName first if a name must appear only once.
    ''' </summary>
    Public Function Add(myRDORecipient As CRDORecipient) As Boolean
        '-----
        ' Add the passed rdoRecipient to the collection
        '-----
        On Error GoTo PROC_ERR
        '
        m_rdoRecipients.Add(myRDORecipient)
        '
        Return True
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.Add")
        Return False
        '
    End Function
    ''' <summary>
    ''' Removing an item shifts every later recipient down by one, so callers removing several by
    ''' index should work from the highest index down. An out-of-range index is reported and False
    ''' is returned.
    ''' </summary>
    Public Function Remove(index As Integer) As Boolean
        '-----
        ' Remove the rdoRecipient item based on it's collection element index
        '-----
        On Error GoTo PROC_ERR
        '
        m_rdoRecipients.RemoveAt(index)
        '
        Return True
        '
PROC_ERR:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CRDORecipients.Remove")
        Return False
        '
    End Function
End Class
