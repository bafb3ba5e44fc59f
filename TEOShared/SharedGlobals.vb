' Holds the add-in's shared constants, module-wide state and helper routines used across the
' program: registry value names, logging, folder lookup, process start, XML escaping and
' Redemption session setup. Settings are read with VB's GetSetting under an application name from
' YSUtil_GetAppTitle. That name is cached in m_AppTitle and built from the current Outlook
' profile, so stored preferences are kept apart per profile. Errors go through YSUtil_MsgBox,
' which shows a dialog only when the DisplayErrors setting is on but always records the message
' through CLog. StartRDOSession opens a mail session, and FetchRDOMail then loads messages from
' that session by entry ID.
Option Explicit On
Imports System.Collections.Concurrent

Public Module SharedGlobals
    Public Const m_addInId As Integer = 55

    ''' <summary>
    ''' Registry section, under the per-profile application title, that holds most of the
    ''' preferences named by the m_pref constants below.
    ''' </summary>
    Public Const m_section As String = "TimedEmailOrganizer"
    Public Const m_friendlyName As String = "Timed Email Organizer"
    ''' <summary>
    ''' Used as both application name and section for the stored CurrentProfile value, and as the
    ''' section for the DisplayErrors and AppDataFolder values.
    ''' </summary>
    Public Const m_elnetoSection As String = "ElnetoSoftware"

    ''' <summary>
    ''' Value names passed to GetSetting and SaveSetting; changing one of these strings leaves
    ''' values saved under the old name unread.
    ''' </summary>
    Public Const m_prefTimerGranularity As String = "TimerGranularity"
    Public Const m_prefTimerEnabled As String = "TimerEnabled"
    Public Const m_prefLateAfter As String = "LateAfter"
    Public Const m_prefLastTimeRun As String = "LastTimeRun"
    Public Const m_prefProcessingRules As String = "ProcessingRulesNow"
    Public Const m_prefEngineLastRanAt As String = "EngineLastRanAt"
    Public Const m_prefNotificationEmailSubject As String = "NotificationEmailSubject"
    Public Const m_prefNotificationEmailTo As String = "NotificationEmailTo"
    Public Const m_prefNotificationEmailToRecips As String = "NotificationEmailToRecips"
    Public Const m_prefSubjectLineEnabled As String = "EmailSubjectLineEnabled"
    Public Const m_prefSubjectLine As String = "EmailSubjectLine"
    Public Const m_prefEmailFromEnabled As String = "EmailFromEnabled"
    Public Const m_prefEmailFrom As String = "EmailFrom"
    Public Const m_prefBodyEnabled As String = "EmailBodyEnabled"
    Public Const m_prefBody As String = "EmailBody"
    Public Const m_prefAndOrSubject As String = "AndOrSubject"
    Public Const m_prefAndOrBody As String = "AndOrBody"
    Public Const m_prefFolderCount As String = "FolderCount"
    Public Const m_prefFolderName As String = "FolderName"
    Public Const m_prefFolderEntryId As String = "FolderEntryId"
    Public Const m_prefFolderStoreId As String = "FolderStoreId"
    Public Const m_prefGridEmailsWindowWidth As String = "GridEmailsWindowWidth"
    Public Const m_prefGridEmailsWindowHeight As String = "GridEmailsWindowHeight"
    Public Const m_prefWidthGridEmailsRuleName As String = "WidthGridEmailsRuleName"
    Public Const m_prefWidthGridEmailsFolderName As String = "WidthGridEmailsFolderName"
    Public Const m_prefWidthGridEmailsDate As String = "WidthGridEmailsDate"
    Public Const m_prefWidthGridEmailsFromTo As String = "WidthGridEmailsFromTo"
    Public Const m_prefWidthGridEmailsSubject As String = "WidthGridEmailsSubject"
    Public Const m_prefWidthGridEmailsActions As String = "WidthGridEmailsActions"
    Public Const m_prefGridRulesWindowWidth As String = "GridRulesWindowWidth"
    Public Const m_prefGridRulesWindowHeight As String = "GridRulesWindowHeight"
    Public Const m_prefWidthGridRulesOrder As String = "WidthGridRulesOrder"
    Public Const m_prefWidthGridRulesEnabled As String = "WidthGridRulesEnabled"
    Public Const m_prefWidthGridRulesName As String = "WidthGridRulesName"
    Public Const m_prefWidthGridRulesTag As String = "WidthGridRulesTag"
    Public Const m_prefWidthGridRulesFolderName As String = "WidthGridRulesFolderName"
    Public Const m_prefWidthGridRulesConditions As String = "WidthGridRulesConditions"
    Public Const m_prefWidthGridRulesActions As String = "WidthGridRulesActions"
    Public Const m_prefWidthGridRulesExceptions As String = "WidthGridRulesExceptions"
    Public Const m_prefGridRulesSortColumn As String = "GridRulesSortColumn"
    Public Const m_prefGridRulesSortFlags As String = "GridRulesSortFlags"
    Public Const m_prefOutgoingCopyWanted As String = "OutgoingCopyWanted"
    Public Const m_prefIncomingCopyWanted As String = "IncomingCopyWanted"
    Public Const m_prefReportWanted As String = "ReportWanted"
    Public Const m_prefDebugLogWanted As String = "DebugLogWanted"
    Public Const m_prefShowEngineWanted As String = "ShowEngineWanted"
    Public Const m_prefTimerCanSaveRules As String = "TimerCanSaveRules"
    Public Const m_prefRDOChosenProfile As String = "RDOChosenProfile"
    Public Const m_prefRDOExchangeUserName As String = "RDOExchangeUserName"
    Public Const m_prefRDOExchangeMailboxServerName As String = "RDOExchangeMailboxServerName"
    Public Const m_prefRDOExchangeMailboxServerVersion As String = "RDOExchangeMailboxServerVersion"
    Public Const m_prefROHExchangeSMTPAddress As String = "ROHExchangeSMTPAddress"
    Public Const m_prefROHExchangeUserName As String = "ROHExchangeUserName"
    Public Const m_prefROHExchangePassword As String = "ROHExchangePassword"
    ''' <summary>
    ''' Compared in StartRDOSession with the major version read from the stored mailbox server
    ''' version; only lower versions get the direct Exchange mailbox logon attempt.
    ''' </summary>
    Public Const m_exchangeServer2013MajorVersion As Integer = 15
    Public Const m_prefBoundaryLength As String = "BoundaryLength"
    Public Const m_prefSavedFolderCount As String = "SavedFolderCount"
    Public Const m_prefSavedFolderEntryId As String = "SavedFolderEntryId"
    Public Const m_prefSavedFolderStoreId As String = "SavedFolderStoreId"
    Public Const m_prefSavedFolderName As String = "SavedFolderName"
    Public Const m_prefSavedFolderFullPathName As String = "SavedFolderFullPathName"

    Public m_RepeatActionForRule As Integer

    Public m_CheckedFolderList As List(Of String) = New List(Of String)

    ''' <summary>
    ''' A ConcurrentDictionary, so entries can be read and added from more than one thread without
    ''' extra locking.
    ''' </summary>
    Public m_DLcache As ConcurrentDictionary(Of String, Integer) = New System.Collections.Concurrent.ConcurrentDictionary(Of String, Integer)

    Public m_engine As ElnetoInterfaceEngine.IEngineAPI

    ''' <summary>
    ''' Starts exeFile through the shell with no arguments, working in the application's own folder,
    ''' and returns whether a process object came back. A showCommand of 0 hides the window; any
    ''' other value shows it normally.
    ''' </summary>
    Public Function Execute(ByVal exeFile As String, ByVal showCommand As Integer) As Boolean
        On Error GoTo errHandler

        Dim startInfo As ProcessStartInfo
        Dim exeProcess As Process

        startInfo = New ProcessStartInfo()
        If showCommand = 0 Then
            startInfo.WindowStyle = ProcessWindowStyle.Hidden
        Else
            startInfo.WindowStyle = ProcessWindowStyle.Normal
        End If
        startInfo.Arguments = ""
        startInfo.FileName = exeFile
        ' With UseShellExecute True, the shell resolves the file name, so it need not be a plain
        ' executable path.
        startInfo.UseShellExecute = True
        startInfo.WorkingDirectory = My.Application.Info.DirectoryPath
        exeProcess = New Process()
        ' Process.Start returns Nothing when no new process was started; that case is logged as a
        ' warning and returns False rather than raising an error.
        exeProcess = Process.Start(startInfo)
        If exeProcess Is Nothing Then
            WriteToLog("Execute", "Warning: Failed to start " & exeFile)
            Return False
        Else
            WriteToLog("Execute", "Started " & exeFile & " successfully")
            Return True
        End If
        Exit Function

' An exception from the start lands here, shows the reason and the file name as two separate
' messages, and returns False.
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "TimedEmailOrganizer.Execute")
        YSUtil_MsgBox("Error occurred processing: " & exeFile, vbOKOnly, "TimedEmailOrganizer.Execute")
        Return False
    End Function

    Public Function XMLEncode(ByVal expression As String) As String
        ' "&" is replaced first so the "&" inside "&lt;" and "&gt;" is not encoded again. Quotes
        ' are left unchanged.
        Return Replace(Replace(Replace(expression, "&", "&amp;"), "<", "&lt;"), ">", "&gt;")
    End Function
    ''' <summary>
    ''' Reverses XMLEncode. "&amp;amp;" is decoded last so that "&amp;amp;lt;" becomes the literal
    ''' text "&amp;lt;" rather than "&lt;".
    ''' </summary>
    Public Function XMLDecode(ByVal expression As String) As String
        Return Replace(Replace(Replace(expression, "&lt;", "<"), "&gt;", ">"), "&amp;", "&")
    End Function

    ''' <summary>
    ''' Appends a line to the report file in the application data folder. With appendWanted False,
    ''' the file is deleted first, so the report starts over with this line.
    ''' </summary>
    Public Sub WriteToReport(ByVal msg As String, Optional ByVal appendWanted As Boolean = True)
        On Error GoTo errHandler

        ' Logged before the setting is checked, so every report message reaches the log even when
        ' the report file is turned off.
        WriteToLog("Report", msg)
        ' GetSetting returns a string that VB compares as a Boolean; the default "True" means the
        ' report is written when no value has been stored.
        If GetSetting(YSUtil_GetAppTitle(), m_section, m_prefReportWanted, "True") = False Then
            Exit Sub
        End If

        Dim dataFile As String
        dataFile = YSUtil_GetAppDataFolder() & "Timed Email Organizer Report.txt"
        If appendWanted = False Then
            If My.Computer.FileSystem.FileExists(dataFile) Then
                My.Computer.FileSystem.DeleteFile(dataFile)
            End If
        End If
        Dim dataStream As New System.IO.StreamWriter(dataFile, appendWanted)

        ' Each line is the current date and time from Now, a tab, and then the message.
        dataStream.WriteLine(Now & vbTab & msg)
        dataStream.Flush()
        dataStream.Close()
        Exit Sub

' Errors such as an unwritable folder show a message with the path and are then cleared, so the
' caller carries on.
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description & "; dataFile Path: " & dataFile, vbOKOnly, "TimedEmailOrganizer.WriteTodataFile")
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Writes to the log only when the DebugLogWanted setting is True; its default "False" keeps
    ''' debug messages off until someone turns them on.
    ''' </summary>
    Public Sub WriteToDebugLog(ByVal moduleName As String, ByVal message As String)
        If GetSetting(YSUtil_GetAppTitle(), m_section, m_prefDebugLogWanted, "False") = True Then
            Dim oLog As New CLog
            oLog.SaveMessage(m_section, moduleName, message, False)
        End If
    End Sub
    ''' <summary>
    ''' Unconditional counterpart of WriteToDebugLog; each call creates a new CLog and saves the
    ''' message under m_section.
    ''' </summary>
    Public Sub WriteToLog(ByVal moduleName As String, ByVal message As String)
        Dim oLog As New CLog
        oLog.SaveMessage(m_section, moduleName, message, False)
    End Sub

    ''' <summary>
    ''' Cache for YSUtil_GetAppTitle; it stays blank until the first lookup or until
    ''' YSUtil_SetAppTitle sets it.
    ''' </summary>
    Private m_AppTitle As String
    ''' <summary>
    ''' Returns the application name used as the first GetSetting argument throughout the program.
    ''' The lookup runs only while the cached title is blank. It starts from the stored
    ''' CurrentProfile value, which defaults to "ElnetoSoftware". If a Redemption session object
    ''' then reports a non-empty profile name, the title becomes "ElnetoSoftware - " plus that name
    ''' and is saved back. For a profile "Outlook", the title is "ElnetoSoftware - Outlook".
    ''' </summary>
    Public Function YSUtil_GetAppTitle() As String
        On Error GoTo errHandler

        If Trim$(m_AppTitle) = "" Then
            m_AppTitle = GetSetting(m_elnetoSection, m_elnetoSection, "CurrentProfile", m_elnetoSection)
            Dim rdoSession As Redemption.RDOSession
            rdoSession = CreateObject("SSOutlook.SSRDOSession")
            Dim profileName As String = rdoSession.ProfileName
            If profileName <> "" Then
                m_AppTitle = "ElnetoSoftware - " & profileName
                SaveSetting(m_elnetoSection, m_elnetoSection, "CurrentProfile", m_AppTitle)
            End If
        End If

' Reached both on normal completion and on any error, so a failed lookup still returns whatever
' was cached or read from the stored CurrentProfile so far.
errHandler:
        Return m_AppTitle
    End Function

    ''' <summary>
    ''' Overrides the cached title. Later YSUtil_GetAppTitle calls return it without the profile
    ''' lookup as long as it is not blank. Always returns True.
    ''' </summary>
    Public Function YSUtil_SetAppTitle(ByRef newAppTitle As String) As Boolean
        m_AppTitle = newAppTitle
        Return True
    End Function

    ''' <summary>
    ''' Shows the prompt only when the DisplayErrors value under m_elnetoSection is True (default
    ''' False). It always saves the message through CLog under "ErrorHandler", with the title as the
    ''' module name.
    ''' </summary>
    Public Sub YSUtil_MsgBox(ByRef msgPrompt As String, Optional ByRef msgButtons As MsgBoxResult = 0, Optional ByRef msgTitle As String = "")
        If GetSetting(YSUtil_GetAppTitle(), m_elnetoSection, "DisplayErrors", CStr(False)) Then
            MsgBox(msgPrompt, msgButtons, msgTitle)
        End If
        Dim Log As New CLog
        Log.SaveMessage("ErrorHandler", msgTitle, msgPrompt, True)
    End Sub

    ''' <summary>
    ''' A stored AppDataFolder value takes precedence over the computed folder. The default is still
    ''' computed on every call, because it is passed as GetSetting's default argument.
    ''' </summary>
    Public Function YSUtil_GetAppDataFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        Return GetSetting(YSUtil_GetAppTitle(), m_elnetoSection, "AppDataFolder", GetAppDataFolder(RawPathOnly))
    End Function
    ''' <summary>
    ''' Builds the default data folder from the user's documents folder, adding "Elneto Software\"
    ''' with exactly one separating backslash.
    ''' </summary>
    Private Function GetAppDataFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        On Error GoTo errHandler

        Dim appDataFolder As String = "C:\"

        Dim folderName As String
        folderName = GetUserDefaultFolder(False)

        ' RawPathOnly only drops the subfolder. The documents folder is always included, e.g.
        ' "C:\Users\Name\Documents\Elneto Software\".
        If RawPathOnly = False Then
            Dim subfolder As String
            If Right$(folderName, 1) = "\" Then
                subfolder = "Elneto Software\"
            Else
                subfolder = "\Elneto Software\"
            End If
            folderName &= subfolder
        End If


        Return folderName

        Exit Function

' On error, both a direct MsgBox and YSUtil_MsgBox are raised, and "C:\" is returned as the
' folder.
errHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, , "GetAppDataFolder")
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "YSUtil.GetAppDataFolder")

        Return appDataFolder
    End Function

    ''' <summary>
    ''' Returns the user's profile folder; with RawPathOnly False, it returns the documents folder
    ''' inside it, with a trailing backslash.
    ''' </summary>
    Public Function GetUserDefaultFolder(Optional ByRef RawPathOnly As Boolean = False) As String
        On Error GoTo errHandler

        Dim currentUserDefaultFolder As String = "C:\"

        Dim userProfilePath As String
        ' UserProfile is used when set; otherwise HomeDrive and HomePath are joined, so "C:" and
        ' "\Users\Name" give "C:\Users\Name".
        userProfilePath = Trim$(Environ$("UserProfile"))
        If userProfilePath = "" Then
            userProfilePath = Environ$("homedrive") & Environ$("homepath")
        End If

        ' With RawPathOnly True, the profile path is returned as found, without adding a trailing
        ' backslash.
        If RawPathOnly = False Then
            ' "Documents" is appended when that folder exists under the profile, and "My
            ' Documents" otherwise. For example, "C:\Users\Name" becomes
            ' "C:\Users\Name\Documents\".
            If My.Computer.FileSystem.DirectoryExists(userProfilePath & "\Documents") Then
                If Right$(userProfilePath, 1) = "\" Then
                    userProfilePath &= "Documents\"
                Else
                    userProfilePath &= "\Documents\"
                End If
            Else
                If Right$(userProfilePath, 1) = "\" Then
                    userProfilePath &= "My Documents\"
                Else
                    userProfilePath &= "\My Documents\"
                End If
            End If
        End If

        Return userProfilePath

        Exit Function

' Any error shows two messages and falls back to "C:\".
errHandler:
        MsgBox("Error occurred.  Reason: " & Err.Description, , "GetUserDefaultFolder")
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "YSUtil.GetUserDefaultFolder")

        Return currentUserDefaultFolder
    End Function
    ''' <summary>
    ''' Creates a Redemption session and tries up to three logons in turn. First comes the stored
    ''' profile, then a direct Exchange mailbox for servers below major version 15, then a hosted
    ''' Exchange mailbox with stored credentials. The session is returned even if every logon fails,
    ''' so callers must check LoggedOn. Nothing is returned only when the session object cannot be
    ''' created or an exception occurs.
    ''' </summary>
    Public Function StartRDOSession(ByVal caller As String) As Redemption.RDOSession
        Dim rdoSession As Redemption.RDOSession = Nothing

        Try
            rdoSession = Nothing

            Dim stage As Integer
            stage = 2
            rdoSession = Nothing
            Dim tempRdoSession As Redemption.RDOSession
            Try
                ' Creation failure is caught on its own, so it reports and returns Nothing before
                ' any logon is tried.
                tempRdoSession = CreateObject("SSOutlook.SSRDOSession")
            Catch ex As Exception
                YSUtil_MsgBox("Error occurred creating SSRDOSession in " & ex.Source & ": " & ex.Message, vbOKOnly, "TimedEmailOrganizer.StartRDOSession (from " & caller & ")")
                YSUtil_MsgBox("More Information => StackTrace: " & Err.GetException().StackTrace, vbOKOnly, "TimedEmailOrganizer.StartRDOSession")
                Return rdoSession
            End Try
            stage = 4
            ' MAPITimeoutShort is turned off on the new session before any logon.
            tempRdoSession.MAPITimeoutShort = False
            stage = 6
            Dim profileName As String
            profileName = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOChosenProfile)

            Dim profileLit As String
            ' A stored name of "Default" is passed to Logon as an empty profile name; any other
            ' stored name, including an empty one, is passed unchanged.
            If profileName = "Default" Then
                profileLit = ""
            Else
                profileLit = profileName
            End If
            stage = 8
            tempRdoSession.Logon(profileLit, , , True, , False)
            If tempRdoSession.LoggedOn = True Then
                WriteToLog("StartRDOSession", caller & " successfully logged on to '" & profileName & "'")
            Else
                WriteToLog("StartRDOSession", caller & " failed to logon to '" & profileName & "': " & Err.Description)
                Dim exchangeServerVersion As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeMailboxServerVersion)
                Dim versionMajor As Integer = 0
                ' A missing version leaves versionMajor at 0, which is below 15, so the direct
                ' mailbox logon is still tried. Otherwise the first two characters are the major
                ' version: "14.3.123" gives 14 and tries it, while "15.1.2" gives 15 and skips it.
                If exchangeServerVersion <> "" Then
                    versionMajor = CInt(exchangeServerVersion.Substring(0, 2))
                End If
                If versionMajor < m_exchangeServer2013MajorVersion Then
                    Dim exchangeUserName As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeUserName)
                    Dim exchangeMailboxServerName As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefRDOExchangeMailboxServerName)
                    tempRdoSession.LogonExchangeMailbox(exchangeUserName, exchangeMailboxServerName)
                    If tempRdoSession.LoggedOn = True Then
                        WriteToLog("StartRDOSession", caller & " successfully logged on to Exchange Server " & exchangeMailboxServerName & ": " & exchangeUserName)
                    Else
                        WriteToLog("StartRDOSession", caller & " failed to logon to Exchange Server " & exchangeMailboxServerName & ": " & exchangeUserName & " => " & Err.Description)
                        Err.Clear()
                    End If
                End If
                ' Runs whenever the earlier attempts left the session logged off, including when
                ' the direct attempt was skipped for version 15 and later.
                If tempRdoSession.LoggedOn = False Then
                    Dim exchangeSMTPAddress As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangeSMTPAddress)
                    Dim exchangeUserName As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangeUserName)
                    Dim exchangePassword As String = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefROHExchangePassword)
                    Dim decryptedPassword As String
                    ' The stored password goes through CEncryption.Decrypt with Section set to
                    ' caller; an empty stored value is passed on as an empty password.
                    If exchangePassword <> "" Then
                        Dim oEncrypt As New CEncryption
                        oEncrypt.Section = caller
                        decryptedPassword = oEncrypt.Decrypt(exchangePassword)
                    Else
                        decryptedPassword = ""
                    End If
                    tempRdoSession.LogonHostedExchangeMailbox(exchangeSMTPAddress, exchangeUserName, decryptedPassword)
                    If tempRdoSession.LoggedOn = True Then
                        WriteToLog("StartRDOSession", caller & " successfully logged on (ROH) with " & exchangeSMTPAddress & " as " & exchangeUserName)
                    Else
                        WriteToLog("StartRDOSession", caller & " failed to logon (ROH) with " & exchangeSMTPAddress & " as " & exchangeUserName)
                        Err.Clear()
                    End If
                End If
            End If
            ' Assigned whether or not any logon succeeded.
            rdoSession = tempRdoSession
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred creating SSRDOSession in " & ex.Source & ": " & ex.Message, vbOKOnly, "TimedEmailOrganizer.StartRDOSession (from " & caller & ")")
            YSUtil_MsgBox("More Information => StackTrace: " & Err.GetException().StackTrace, vbOKOnly, "TimedEmailOrganizer.StartRDOSession")
            rdoSession = Nothing
        End Try

        Return rdoSession
    End Function

    ''' <summary>
    ''' Loads a message by entry ID. If the first GetMessageFromID call yields Nothing, it retries
    ''' once, and it returns Nothing if both attempts fail.
    ''' </summary>
    Public Function FetchRDOMail(myRDOSession As Redemption.RDOSession, myEntryId As String) As Redemption.RDOMail
        ' Resume Next turns a failing GetMessageFromID into a Nothing result instead of an
        ' exception, which the Is Nothing checks below rely on.
        On Error Resume Next
        Dim rdoMail As Redemption.RDOMail = Nothing

        rdoMail = myRDOSession.GetMessageFromID(myEntryId)
        If rdoMail Is Nothing Then
            WriteToLog("FetchRDOMail", "Error occurred fetching email: " & Err.Description)
            Err.Clear()
            rdoMail = myRDOSession.GetMessageFromID(myEntryId)
            If rdoMail Is Nothing Then
                WriteToLog("FetchRDOMail", "Retry failed.  EntryId: " & myEntryId)
            Else
                WriteToLog("FetchRDOMail", "Retry succeeded.  Continuing...")
            End If
        End If
        ' Cleared so that no error from this lookup remains in Err for the caller to see.
        Err.Clear()

        Return rdoMail
    End Function
End Module
