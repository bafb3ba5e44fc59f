''' <summary>
''' Appends tab-separated lines to a shared text log file, and trims that file when it grows too
''' large. Both methods find the file the same way: a fixed file name in the application data
''' folder, which the LogFilePathName setting can override; GetSetting reads that setting under the
''' application title. SaveMessage writes only when the LogFileWanted setting is nonzero or the
''' caller forces it, and it serialises writers through a named mutex. Errors in either method go to
''' its handler and are not raised to the caller.
''' </summary>
Public Class CLog
    Public Sub SaveMessage(ByRef moduleName As String, ByRef title As String, ByRef message As String, Optional ByRef forceIt As Boolean = False)
        On Error GoTo ErrHnd
        Dim logging As Integer

        ' GetSetting returns text, and it is converted to Integer here, so a non-numeric value
        ' raises an error and the handler drops the message without writing it.
        logging = GetSetting(SharedGlobals.YSUtil_GetAppTitle, "ElnetoSoftware", "LogFileWanted", "0")
        If logging = 0 And forceIt = False Then Exit Sub

        Const ERRFILENAME As String = "ElnetoSoftwareLog.txt"
        Dim logFilePathName As String

        Dim strm As System.IO.StreamWriter
        Dim logLine As String

        logFilePathName = SharedGlobals.YSUtil_GetAppDataFolder(False) & ERRFILENAME
        logFilePathName = GetSetting(SharedGlobals.YSUtil_GetAppTitle, "ElnetoSoftware", "LogFilePathName", logFilePathName)

        ' Each line is the current time, module name, title and message, separated by tabs, so the
        ' file can be split into four columns.
        logLine = Now & vbTab & moduleName & vbTab & title & vbTab & message

        ' Every process that opens a mutex with this same name shares it, so WaitOne blocks until
        ' no other SaveMessage call holds the file.
        Dim logFileMutex As New System.Threading.Mutex(False, "D432EAFA-2C3C-4DDE-8807-DEBDFB152E3E")
        logFileMutex.WaitOne()
        ' Both constructors create a missing file; the flag only chooses between appending and
        ' overwriting.
        If My.Computer.FileSystem.FileExists(logFilePathName) Then
            strm = New System.IO.StreamWriter(logFilePathName, True)
        Else
            strm = New System.IO.StreamWriter(logFilePathName, False)
        End If
        strm.WriteLine(logLine)
        strm.Flush()

        strm.Close()
        strm.Dispose()
        strm = Nothing

        logFileMutex.ReleaseMutex()
        logFileMutex.Dispose()

        Exit Sub

ErrHnd:
        ' A failed write releases the mutex, or the next write would wait for it forever.
        If strm IsNot Nothing Then strm.Close()
        If logFileMutex IsNot Nothing Then logFileMutex.ReleaseMutex()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True when the file was checked without error, whether or not it was cut. Any error
    ''' leaves the False set below, including a missing log file whose Length cannot be read.
    ''' </summary>
    Public Function Truncate(Optional ByRef toFileLength As Integer = -1) As Boolean
        On Error GoTo ErrHnd
        Truncate = False

        Const ERRFILENAME As String = "ElnetoSoftwareLog.txt"
        Dim logFilePathName As String
        Dim pos As Integer

        logFilePathName = GetSetting(SharedGlobals.YSUtil_GetAppTitle, "ElnetoSoftware", "LogFilePathName", SharedGlobals.YSUtil_GetAppDataFolder(False) & ERRFILENAME)

        Dim oFileInfo As New System.IO.FileInfo(logFilePathName)
        ' check length
        Dim llLength As Long
        llLength = oFileInfo.Length
        Const llMAXLENGTH As Long = 2 * 1024 * 1024         'megabytes
        Const llTRUNCLENGTH As Long = 500 * 1024            'kilobytes
        Dim myText As String
        Dim llCut As Integer

        ' Above 2,097,152 bytes the file is cut back to roughly its last 512,000 characters; after
        ' the read, llLength counts characters rather than bytes.
        If llLength > llMAXLENGTH Then
            Dim strm As System.IO.StreamReader
            strm = New IO.StreamReader(logFilePathName)
            myText = strm.ReadToEnd
            strm.Close()
            strm.Dispose()
            llLength = myText.Length

            llCut = llLength - llTRUNCLENGTH

            ' Example: 3,000,000 characters gives llCut 2,488,000; if the first LF from there is
            ' at 2,488,040, the text from 2,488,041 onward is kept (511,959 characters), so the
            ' file starts on a whole line. If no LF is found, IndexOf returns -1 and the file is
            ' left unchanged.
            pos = myText.IndexOf(vbLf, llCut)   ' a line ends in LF whether written as CRLF or LF
            If pos > 0 Then
                'get rid of the newline
                pos = pos + Len(vbLf)
                myText = myText.Substring(pos, llLength - pos)

                Dim strm2 As System.IO.StreamWriter
                strm2 = New System.IO.StreamWriter(logFilePathName)
                strm2.Write(myText)
                strm2.Close()
                strm2.Dispose()
            End If

        End If

        Return True

ErrHnd:
        Err.Clear()
    End Function

End Class
