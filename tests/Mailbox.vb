Imports System.Threading
Imports TEOShared

' The example host, started once for the whole run on a thread of its own that runs the message
' loop, as the mail client's UI thread does. Tests hand it commands and read what it recorded.
Public NotInheritable Class Mailbox
    Public Shared ReadOnly Output As New IO.StringWriter
    Private Shared s_host As Host
    Private Shared s_window As Form

    ' Starts the host on first use (not in a type initializer, which the host's thread would wait on).
    Private Shared Sub Start()
        SyncLock Output
            If s_window IsNot Nothing Then Return
            Dim ready As New ManualResetEvent(False)
            Dim uiThread As New Thread(Sub()
                                           Dim window As New Form
                                           Dim handle As IntPtr = window.Handle
                                           s_host = New Host() With {.Output = Output}
                                           s_host.Execute("start")
                                           s_window = window
                                           ready.Set()
                                           Application.Run()
                                       End Sub)
            uiThread.SetApartmentState(ApartmentState.STA)
            uiThread.IsBackground = True
            uiThread.Start()
            ready.WaitOne()
        End SyncLock
    End Sub

    Public Shared ReadOnly Property Host As Host
        Get
            Start()
            Return s_host
        End Get
    End Property

    ' Runs the commands on the host's thread.
    Public Shared Sub Run(ParamArray commands As String())
        Start()
        s_window.Invoke(Sub()
                            For Each command As String In commands
                                s_host.Execute(command)
                            Next
                        End Sub)
    End Sub

    ' Runs code on the host's thread.
    Public Shared Function Run(Of T)(work As Func(Of T)) As T
        Start()
        Return CType(s_window.Invoke(work), T)
    End Function

    Public Shared Function Setting(key As String) As String
        Return GetSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", key, "")
    End Function

    Public Shared Function Folder(path As String) As Redemption.RDOFolder
        Return New Redemption.RDOSession().GetFolderFromPath(path)
    End Function

    Public Shared Function Mail(folderPath As String, subject As String) As Redemption.RDOMail
        Dim items As Redemption.RDOItems = Folder(folderPath).Items
        For i As Integer = 1 To items.Count
            If items.Item(i).Subject = subject Then Return items.Item(i)
        Next
        Return Nothing
    End Function

    ' The folders with these paths, as a rule keeps them.
    Public Shared Function Folders(ParamArray paths As String()) As CRDOFolders
        Dim result As New CRDOFolders
        For Each path As String In paths
            Run("folder " & path)
            Dim theFolder As Redemption.RDOFolder = Folder(path)
            result.Add(New CRDOFolder With {.Name = theFolder.Name, .EntryId = theFolder.EntryID, .StoreId = theFolder.StoreID,
                                            .FullPathName = theFolder.FolderPath, .UseEmailFolderEvents = True})
        Next
        Return result
    End Function

    ' An enabled rule on these monitored folders.
    Public Shared Function NewRule(name As String, ParamArray monitoredPaths As String()) As CTimedRule
        Dim rule As New CTimedRule With {.Name = name, .Enabled = True, .DateCreated = Now, .DateModified = Now}
        Dim monitored As CRDOFolders = Folders(monitoredPaths)
        For i As Integer = 0 To monitored.Count - 1
            rule.MonitoredFolderList.Add(monitored(i))
        Next
        Return rule
    End Function

    ' The rules file holds exactly these rules.
    Public Shared Sub SaveRules(ParamArray rules As CTimedRule())
        Run(Function()
                Dim all As New CTimedRules
                For Each rule As CTimedRule In rules
                    all.Add(rule)
                Next
                Return all.Save("")
            End Function)
    End Sub

    Public Shared Function From(address As String) As CRDORecipients
        Dim result As New CRDORecipients
        result.Add(New CRDORecipient With {.DisplayName = address, .EmailAddress = address})
        Return result
    End Function
End Class
