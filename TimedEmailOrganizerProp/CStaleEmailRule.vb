Imports ElnetoInterfaceEngine.CIEXMLReader
Imports ElnetoShared.CYSUtil
Imports TEOShared.SharedGlobals
Imports System.IO

''' <summary>
''' Plain data for one rule that moves stale conversations from a sender; XMLText turns it into a
''' Rule element. None of the setters check their values.
''' </summary>
Public Class CStaleEmailRule
    Private m_enabled As Boolean

    Public Sub New()
    End Sub

    Public Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' The order that this rule should be run.  TEO can sort rules this way.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_executionOrder As Integer
    Public Property ExecutionOrder() As Integer
        Get
            Return m_executionOrder
        End Get
        Set(ByVal Value As Integer)
            m_executionOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' The age (in units of ExecutionAgeUnits) at which this rule should run.
    ''' In other words, this rule says move all conversations from this sender
    ''' in this folder that have not been updated in this many days/weeks/months
    ''' to the folder identified by the Destination entity.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_executionAge As Integer
    ''' <summary>
    ''' Any integer is accepted, including zero or negative. With ExecutionAge 3 and
    ''' ExecutionAgeUnits "weeks", the rule targets conversations not updated for 3 weeks.
    ''' </summary>
    Public Property ExecutionAge() As Integer
        Get
            Return m_executionAge
        End Get
        Set(ByVal Value As Integer)
            m_executionAge = Value
        End Set
    End Property

    ''' <summary>
    ''' The unit of measurement for the ExecutionAge. Valid values for this field
    ''' are "days", "weeks" and "months".
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_executionAgeUnits As String
    ''' <summary>
    ''' The setter does not enforce the three listed values; whatever is stored is written unchanged
    ''' to the XML.
    ''' </summary>
    Public Property ExecutionAgeUnits() As String
        Get
            Return m_executionAgeUnits
        End Get
        Set(ByVal Value As String)
            m_executionAgeUnits = Value
        End Set
    End Property

    ''' <summary>
    ''' The user-given name for this rule.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_name As String
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    ''' <summary>
    ''' The display path name of the Source folder.  This element has attribute
    ''' entryId; it is the MAPI Properties.EntryId value of the folder.  It also
    ''' has attribute storeId; it is the MAPI Properties.StoreEntryId value of the
    ''' folder's store or parent. This is the folder that will be scanned for stale
    ''' mail.  Any messages in this folder that meet the Sender criterion will be
    ''' checked for the age criterion.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_folderPath As String
    Public Property FolderPath() As String
        Get
            Return m_folderPath
        End Get
        Set(ByVal Value As String)
            m_folderPath = Value
        End Set
    End Property
    Private m_folderEntryId As String
    Public Property FolderEntryId() As String
        Get
            Return m_folderEntryId
        End Get
        Set(ByVal Value As String)
            m_folderEntryId = Value
        End Set
    End Property
    Private m_folderStoreId As String
    Public Property FolderStoreId() As String
        Get
            Return m_folderStoreId
        End Get
        Set(ByVal Value As String)
            m_folderStoreId = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the text after the last path separator: with the Windows separator,
    ''' "Mailbox\Inbox\Vendors" gives "Vendors". With no separator LastIndexOf gives -1 and the
    ''' whole path comes back. A Nothing path raises an error.
    ''' </summary>
    Public Function FolderName() As String
        Dim charIndex As Integer = _
            m_folderPath.LastIndexOf(Path.DirectorySeparatorChar)
        Return m_folderPath.Substring(charIndex + 1)
    End Function

    ''' <summary>
    ''' The name to be used for the sender.  This information is used to look for matches with
    ''' the parsed email address sender name or in the parsed email address.  It is text contained
    ''' by a Sender element. This element has attribute senderEmailAddressType, which records the
    ''' type of the sender; it is initially "EX" or "SMTP".  This element also has attribute
    ''' senderAddress; it is initially the email address, in SMTP format.  It is necessary because
    ''' Outlook stores instances of EX addresses as email addresses with different formats. This element
    ''' has attribute senderEntryId, it is the MAPI Properties.EntryId of the sender folder.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private m_senderName As String
    Public Property SenderName() As String
        Get
            Return m_senderName
        End Get
        Set(ByVal Value As String)
            m_senderName = Value
        End Set
    End Property
    Private m_senderAddress As String
    Public Property SenderAddress() As String
        Get
            Return m_senderAddress
        End Get
        Set(ByVal Value As String)
            m_senderAddress = Value
        End Set
    End Property
    Private m_senderEmailAddressType As String
    Public Property SenderEmailAddressType() As String
        Get
            Return m_senderEmailAddressType
        End Get
        Set(ByVal Value As String)
            m_senderEmailAddressType = Value
        End Set
    End Property
    Private m_senderEntryId As String
    Public Property SenderEntryId() As String
        Get
            Return m_senderEntryId
        End Get
        Set(ByVal Value As String)
            m_senderEntryId = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one Rule element with CRLF-terminated lines indented two spaces. Name, FolderName and
    ''' SenderName pass through XMLEncode.
    ''' </summary>
    Public Function XMLText() As String
        On Error GoTo ErrorHandler
        ' Makes the result an empty string when any step raises and the handler runs.
        XMLText = ""

        Dim returnString As String
        returnString = ""

        returnString = returnString & "<Rule>" & vbCrLf
        ' Concatenating a Boolean yields "True" or "False" as the element text.
        returnString = returnString & "  <Enabled>" & Enabled & "</Enabled>" & vbCrLf
        returnString = returnString & "  <ExecutionOrder>" & ExecutionOrder & "</ExecutionOrder>" & vbCrLf
        returnString = returnString & "  <ExecutionAge>" & ExecutionAge & "</ExecutionAge>" & vbCrLf
        returnString = returnString & "  <ExecutionAgeUnits>" & ExecutionAgeUnits & "</ExecutionAgeUnits>" & vbCrLf
        returnString = returnString & "  <Name>" & XMLEncode(Name) & "</Name>" & vbCrLf
        ' The element text is only the last path segment, from FolderName; entryId and storeId are
        ' what identify the folder.
        returnString = returnString & "  <FolderName entryId=" & Chr(34) & FolderEntryId & Chr(34) & " storeId=" & Chr(34) & FolderStoreId & Chr(34) & ">" & XMLEncode(FolderName) & "</FolderName>" & vbCrLf
        returnString = returnString & "  <Sender senderEmailAddressType=" & Chr(34) & SenderEmailAddressType & Chr(34) & " senderEntryId=" & Chr(34) & SenderEntryId & Chr(34) & " senderAddress=" & Chr(34) & SenderAddress & Chr(34) & ">" & XMLEncode(SenderName) & "</Sender>" & vbCrLf
        returnString = returnString & "</Rule>" & vbCrLf

        Return returnString

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailRule.XMLText")
        Exit Function

    End Function

End Class
