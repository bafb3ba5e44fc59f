Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Xml
Imports ElnetoShared
Imports TEOShared
Public Class CStaleEmailRules
    ''' <summary>
    ''' Stays Nothing until LoadFromXML runs, so members called before that raise an error into
    ''' their own handlers. The order of this list is the order in which Save numbers and writes the
    ''' rules.
    ''' </summary>
    Private m_staleEmailRules As System.Collections.ObjectModel.Collection(Of CStaleEmailRule)

    Public ReadOnly Property Count As Integer
        Get
            ' If the list was never loaded, the handler shows a message and the property falls
            ' through, yielding 0.
            On Error GoTo ErrorHandler
            Return m_staleEmailRules.Count
ErrorHandler:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailsRules.Count")
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As CStaleEmailRule
        Get
            ' The index is zero-based into the list; an index out of range shows a message and
            ' yields Nothing.
            On Error GoTo ErrorHandler
            Return m_staleEmailRules.Item(index)
ErrorHandler:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailsRules.Item")
        End Get
    End Property

    Public Function Add(ByVal staleEmailRule As CStaleEmailRule) As Boolean
        ' The success path returns before the handler. Any error falls through to the message and leaves
        ' the result False.
        On Error GoTo ErrorHandler
        Add = False
        m_staleEmailRules.Add(staleEmailRule)
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailsRules.Add")
    End Function

    Public Function Find(theExecutionOrder As Integer) As CStaleEmailRule
        ' Scans the list in order and returns the first rule whose ExecutionOrder matches, so
        ' duplicates after the first are unreachable; returns Nothing when none matches. After
        ' Save, Find(2) returns the third rule.
        On Error GoTo ErrorHandler
        Find = Nothing
        For i As Integer = 0 To m_staleEmailRules.Count - 1
            Dim r As CStaleEmailRule = m_staleEmailRules(i)
            If theExecutionOrder = r.ExecutionOrder Then
                Return r
            End If
            r = Nothing
        Next i
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailRules.Find")
    End Function

    Public Function Remove(ByVal theExecutionOrder As Integer) As Boolean
        ' The loop's upper bound is fixed when the loop starts, so returning right after RemoveAt
        ' keeps it from indexing past the shortened list. Only the first match is removed. The
        ' remaining rules keep their numbers until Save: removing 1 from 0,1,2 leaves 0,2.
        On Error GoTo ErrorHandler
        Remove = False
        For i As Integer = 0 To m_staleEmailRules.Count - 1
            Dim r As CStaleEmailRule = m_staleEmailRules(i)
            If theExecutionOrder = r.ExecutionOrder Then
                m_staleEmailRules.RemoveAt(i)
                Return True
            End If
            r = Nothing
        Next i
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CStaleEmailRules.Find")
    End Function

    Public Function LoadFromXML() As Boolean
        On Error GoTo ErrorHandler
        LoadFromXML = False
        ' A fresh list replaces any rules in memory. A missing file leaves it empty and still
        ' returns True.
        m_staleEmailRules = New Collection(Of CStaleEmailRule)

        'Load rules from XML file
        Dim xmlFile As String = YSUtil_GetAppDataFolder() & "DeleteStaleEmailRules.xml"
        WriteToLog("LoadFromXML", "Looking for " & xmlFile)
        If My.Computer.FileSystem.FileExists(xmlFile) Then
            Dim sr As StreamReader = New StreamReader(xmlFile)
            Dim xmlString As String = sr.ReadToEnd()
            sr.Close()
            ' A failed parse shows a message, but LoadFromXML still returns True, and rules added
            ' before the failure stay in the list.
            If Not ReadFromXML(xmlString) Then MsgBox("Could not read the stale email rules from this file.", , "Timed Email Organizer")
            sr.Dispose()
            sr = Nothing
        End If
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadFromXML")
    End Function

    Private Function ReadFromXML(ByVal xmlString As String) As Boolean
        On Error GoTo ErrorHandler
        ReadFromXML = False
        ' Checkpoint value that the handler reports to locate the failing step; 704 means the
        ' senderAddress attribute of the seventh field.
        Dim line As Integer = 2

        Dim xml As XmlDocument = New XmlDocument
        xml.LoadXml(xmlString)

        line = 4
        Dim nodeList As XmlNodeList = xml.GetElementsByTagName("Rules")
        ' Only the first Rules element is used; if there is none, this is Nothing and the next
        ' line errors into the handler, returning False.
        Dim rulesNode As XmlNode = nodeList.Item(0)
        Dim childNodes As XmlNodeList = rulesNode.ChildNodes
        rulesNode = Nothing
        nodeList = Nothing

        line = 6
        Dim childNodesCount As Integer = childNodes.Count
        For i As Integer = 0 To childNodesCount - 1
            WriteToLog("ReadFromXML", "Reading rule " & i & " of " & childNodesCount)

            line = 8
            Dim node As XmlNode = childNodes.Item(i)
            WriteToLog("ReadFromXML", "Node.nodename: " & node.Name)
            If node.Name = "FileVersion" Then
                Dim fileVersion As String = node.ChildNodes(0).InnerText
            Else
                If node.ChildNodes IsNot Nothing Then
                    Dim rule As CStaleEmailRule = New CStaleEmailRule

                    Dim childNode As XmlNode

                    line = 100
                    ' Fields are read by position, not by name: children 0 to 6 must be enabled,
                    ' order, age, units, name, folder and sender, in that order. A missing child
                    ' causes an error that abandons the remaining rules.
                    childNode = node.ChildNodes(0)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    ' CBool and CInt raise an error on text they cannot convert, ending the whole
                    ' read at this rule.
                    rule.Enabled = CBool(childNode.InnerText)
                    childNode = Nothing

                    line = 200
                    childNode = node.ChildNodes(1)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    rule.ExecutionOrder = CInt(childNode.InnerText)
                    childNode = Nothing

                    line = 300
                    childNode = node.ChildNodes(2)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    rule.ExecutionAge = CInt(childNode.InnerText)
                    childNode = Nothing

                    line = 400
                    childNode = node.ChildNodes(3)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    rule.ExecutionAgeUnits = childNode.InnerText
                    childNode = Nothing

                    line = 500
                    childNode = node.ChildNodes(4)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    rule.Name = XMLDecode(childNode.InnerText)
                    childNode = Nothing

                    line = 600
                    childNode = node.ChildNodes(5)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    rule.FolderPath = XMLDecode(childNode.InnerText)
                    ' The folder element must carry entryId and storeId attributes; GetNamedItem
                    ' returns Nothing for a missing one, and reading its InnerText then errors.
                    rule.FolderEntryId = childNode.Attributes.GetNamedItem("entryId").InnerText
                    rule.FolderStoreId = childNode.Attributes.GetNamedItem("storeId").InnerText
                    childNode = Nothing

                    line = 700
                    childNode = node.ChildNodes(6)
                    WriteToLog("ReadFromXML", childNode.Name & i & ": " & childNode.InnerText)
                    ' The sender attributes are logged before they are assigned, so the log shows
                    ' their values even if a later assignment fails.
                    WriteToLog("ReadFromXML", "SenderEmailAddressType: " & childNode.Attributes.GetNamedItem("senderEmailAddressType").InnerText)
                    WriteToLog("ReadFromXML", "SenderAddress: " & childNode.Attributes.GetNamedItem("senderAddress").InnerText)
                    WriteToLog("ReadFromXML", "SenderEntryId: " & childNode.Attributes.GetNamedItem("senderEntryId").InnerText)
                    rule.SenderName = XMLDecode(childNode.InnerText)
                    line = 702
                    rule.SenderEmailAddressType = childNode.Attributes.GetNamedItem("senderEmailAddressType").InnerText
                    line = 704
                    rule.SenderAddress = childNode.Attributes.GetNamedItem("senderAddress").InnerText
                    line = 706
                    rule.SenderEntryId = childNode.Attributes.GetNamedItem("senderEntryId").InnerText
                    childNode = Nothing

                    line = 800
                    ' A rule is added only after all seven fields are parsed, so a rule that fails
                    ' partway is never partly added.
                    Me.m_staleEmailRules.Add(rule)

                    rule = Nothing
                End If
            End If
        Next

        childNodes = Nothing
        rulesNode = Nothing
        nodeList = Nothing
        xml = Nothing
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & line & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ReadFromXML")
    End Function


    Public Function Save() As Boolean
        On Error GoTo ErrorHandler
        Dim line As Integer = 2
        ' Renumbers ExecutionOrder to match list position before writing, so the file and later
        ' Find or Remove calls agree; orders 0,2,5 become 0,1,2.
        For i As Integer = 0 To m_staleEmailRules.Count - 1
            Dim r As CStaleEmailRule = m_staleEmailRules(i)
            r.ExecutionOrder = i
            r = Nothing
        Next i

        line = 4
        Dim xmlContent As String
        xmlContent = "<?xml version=""1.0""?>" & vbNewLine
        xmlContent &= "<Rules>" & vbNewLine
        ' ReadFromXML recognizes the FileVersion child by name and does not turn it into a rule.
        xmlContent &= "<FileVersion>4.0</FileVersion>" & vbNewLine
        line = 6
        For i As Integer = 0 To m_staleEmailRules.Count - 1
            Dim r As CStaleEmailRule = m_staleEmailRules(i)
            ' The file reads back correctly only if each rule's XMLText emits its seven children
            ' in the order ReadFromXML reads them.
            xmlContent &= r.XMLText
            r = Nothing
        Next i
        xmlContent &= "</Rules>"
        line = 8
        ' A failed write is shown by WriteToXMLFile's own warning and returns False.
        Return WriteToXMLFile(xmlContent)
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.Save")
    End Function

    ''' <summary>
    ''' With append left False, as Save calls it, the file is overwritten rather than extended.
    ''' </summary>
    Private Function WriteToXMLFile(ByVal xmlContent As String, Optional ByVal append As Boolean = False) As Boolean
        On Error GoTo ErrorHandler
        WriteToXMLFile = False
        Dim xmlFile As String = YSUtil_GetAppDataFolder() & "DeleteStaleEmailRules.xml"
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(xmlFile, append)
        sw.Write(xmlContent)
        sw.Flush()
        sw.Close()
        Return True
ErrorHandler:
        ' xmlFile is assigned before the writer opens, so the warning can name the path. The error
        ' is then cleared and the result stays False.
        MsgBox("Warning: Could not write to file '" & xmlFile & "'.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "TimedEmailOrganizer.WriteToXMLFile")
        Err.Clear()
    End Function

End Class
