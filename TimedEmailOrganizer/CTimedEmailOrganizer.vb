' Plugs the Timed Email Organizer into a host engine that drives Outlook, filing mail and running
' timed rules through a Redemption RDO session. YSStartup keeps the engine reference;
' YSExplorerOpen then builds the RDO session on Outlook's MAPI logon, writes profile settings,
' adds the toolbar and context-menu buttons, subscribes folders to arrival events and starts two
' 15-second timers. YSItemEvent copies sent mail to folders named in "TEO:Folder" properties and
' runs the matching enabled rules. YSButtonAction handles the rule grid, close-and-file,
' send-and-file and create-rule buttons. The time-of-day timer runs CTimeOfDay on an STA worker
' thread, and CTimeOfDay's SetTimer event only records a new interval, which the check timer later
' applies.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.Office.Interop
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports Microsoft.Office.Interop.Outlook
Imports TEOShared
Imports TEOShared.SharedGlobals
Imports TimedEmailOrganizer.TimedEmailOrganizerShared
Imports TEOEmbedded
Imports ElnetoTimers

<ProgIdAttribute("CTimedEmailOrganizer_NET.CTimedEmailOrganizer")>
Partial Public Class CTimedEmailOrganizer
    Implements IModuleAPI

    ''' <summary>
    ''' Edit form opened by CreateNewRuleRightButtonClick; its AllDone event decides whether
    ''' m_timedRule is added to m_timedRules and saved.
    ''' </summary>
    Private WithEvents m_frmEditTimedRule As frmEditTimedRule
    ''' <summary>
    ''' Rule grid form, created only when the EmbeddedWanted setting is True; its events reset the
    ''' desired time-of-day interval to 15000 ms.
    ''' </summary>
    Private WithEvents m_FrmGridRules As frmGridRules
    ''' <summary>
    ''' Each tick starts one time-of-day pass on a worker thread; its Interval is changed only by
    ''' m_TimeOfDayCheckTimer_Tick, never directly by the worker.
    ''' </summary>
    Private WithEvents m_TimeOfDayTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Fires every 15 seconds to copy m_TimeOfDayTimerInterval into m_TimeOfDayTimer when the two
    ''' differ.
    ''' </summary>
    Private WithEvents m_TimeOfDayCheckTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Created anew for each tick and declared WithEvents so its SetTimer event reaches
    ''' CTimeOfDayPro_SetTimer; TimeOfDayWork sets it back to Nothing when the pass ends.
    ''' </summary>
    Private WithEvents CTimeOfDayPro As CTimeOfDay

    ''' <summary>
    ''' YSButtonAction dispatches on these ids; the create-rule id is registered for two
    ''' context-menu entries, so both open the same new-rule editor.
    ''' </summary>
    Private Const m_explorerButtonId As Integer = 1
    Private Const m_explorerCreateNewRuleButtonId As Integer = 2

    ''' <summary>
    ''' Ids for the two buttons added to every inspector in YSInspectorOpen.
    ''' </summary>
    Private Const m_inspectorCloseAndFileButtonId As Integer = 3
    Private Const m_inspectorSendAndFileButtonId As Integer = 4

    ''' <summary>
    ''' Created in YSExplorerOpen and shared by every handler and by the time-of-day worker, through
    ''' _WorkStruct; it stays Nothing until an explorer has opened.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession

    ''' <summary>
    ''' Set only in MapFolders, and only when the rules load; YSItemEvent compares each event's
    ''' folder id against it to decide whether to file sent mail.
    ''' </summary>
    Private m_sentItemsFolderEntryId As String
    Private m_sentItemsFolderStoreId As String

    Private m_sentMessageEntryId As String
    Private m_sentMessageStoreId As String

    ''' <summary>
    ''' Loaded fresh for each new rule in CreateNewRuleRightButtonClick and saved in
    ''' m_frmEditTimedRule_AllDone.
    ''' </summary>
    Private m_timedRules As TEOShared.CTimedRules

    ''' <summary>
    ''' Desired main-timer interval in milliseconds, written by TimerStart and the grid form
    ''' handlers.
    ''' </summary>
    Private m_TimeOfDayTimerInterval As Integer
    ''' <summary>
    ''' Interval last applied to m_TimeOfDayTimer; when it differs from m_TimeOfDayTimerInterval,
    ''' the check timer restarts the main timer.
    ''' </summary>
    Private m_TimeOfDayTimerCheckInterval As Integer
    ''' <summary>
    ''' Worker thread of the current time-of-day pass; ProcessTimeOfDay aborts it if it is still
    ''' alive before starting a new one.
    ''' </summary>
    Private _CTimeOfDayThread As System.Threading.Thread
    ''' <summary>
    ''' Carries the RDO session from the UI thread to TimeOfDayWork.
    ''' </summary>
    Private _WorkStruct As CTimeOfDay.PassProcessStruct
    ''' <summary>
    ''' True from the start of a tick until TimeOfDayWork finishes, so ticks never overlap.
    ''' </summary>
    Private _CTimeOfDayBusy As Boolean

    Private Declare Function GetFocus Lib "user32" () As Integer

    ''' <summary>
    ''' Signature used by CTimeOfDayPro_SetTimer to call TimerStart.
    ''' </summary>
    Private Delegate Sub DoTimerStart(ByVal NextTime As Integer)

    ''' <summary>
    ''' Drops the engine reference.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        m_engine = Nothing
    End Sub

    ''' <summary>
    ''' Returns the same id, 55, that YSStartup stores as AddInId.
    ''' </summary>
    Private ReadOnly Property ElnetoInterfaceEngine_IModuleAPI_Key() As String Implements IModuleAPI.Key
        Get
            Return CStr(55)
        End Get
    End Property

    Private ReadOnly Property ElnetoInterfaceEngine_IModuleAPI_RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            Return "TimedEmailOrganizer"
        End Get
    End Property

    Private ReadOnly Property ElnetoInterfaceEngine_IModuleAPI_FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            Return "Timed Email Organizer"
        End Get
    End Property

    ''' <summary>
    ''' Registry user name; EnsureDefaultSettings compares it against fixed names to choose
    ''' user-specific defaults.
    ''' </summary>
    Private ReadOnly Property ElnetoInterfaceEngine_IModuleAPI_User() As String Implements IModuleAPI.User
        Get
            Return GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserName")
        End Get
    End Property

    Private ReadOnly Property ElnetoInterfaceEngine_IModuleAPI_Version() As String Implements IModuleAPI.Version
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the first engine passed in, so a repeated startup does not replace it, then
    ''' records the add-in id; errors are shown and cleared, and the result stays 0.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo E_Handler
        If m_engine Is Nothing Then
            m_engine = Engine
        End If
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "AddInId", CStr(55))

        Exit Function
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.Startup")
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Both timers are stopped before the session and engine are released, so no later tick starts
    ''' a pass with a Nothing session.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo E_Handler
        Dim myLog As New CLog
        myLog.SaveMessage("TimedEmailOrganizer", "Shutdown", "TimedEmailOrganizer is stopping", False)
        myLog = Nothing
        m_TimeOfDayTimer.Stop()
        m_TimeOfDayCheckTimer.Stop()
        m_rdoSession = Nothing
        m_engine = Nothing
        Exit Function
E_Handler:
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " & Err.Description, , "TimedEmailOrganizer.YSShutdown")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores the message and always answers "No Error".
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        Return "No Error"
    End Function

    ''' <summary>
    ''' iStep only marks progress, so the error box can report how far setup got. Every call
    ''' replaces m_rdoSession, adds the buttons again, subscribes again and opens a new frmTimer.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSExplorerOpen(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo E_Handler
        Dim iStep As Integer = 2
        Dim myOlApp As Outlook.Application = m_engine.olApp
        Dim myOlNamespace As Outlook.NameSpace = myOlApp.GetNamespace("MAPI")
        m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        ' Assigning Outlook's MAPIOBJECT makes the RDO session reuse Outlook's existing logon
        ' instead of opening its own.
        m_rdoSession.MAPIOBJECT = myOlNamespace.MAPIOBJECT
        iStep = 3
        Dim myUserName As String = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserName")
        Dim myUserSMTPAddress As String = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "UserSMTPAddress")
        iStep = 4
        WriteToLog("YSExplorerOpen", "Profile: " & m_rdoSession.ProfileName)
        WriteToLog("YSExplorerOpen", "ConnectionMode: " & m_rdoSession.ExchangeConnectionMode.ToString())
        WriteToLog("YSExplorerOpen", "MailboxUserName: " & myUserName)
        WriteToLog("YSExplorerOpen", "MailboxEmailAddress: " & myUserSMTPAddress)
        iStep = 5
        ' Exchange server details are read only when the profile is connected to Exchange.
        If m_rdoSession.ExchangeConnectionMode <> Redemption.rdoExchangeConnectionMode.olNoExchange Then
            WriteToLog("YSExplorerOpen", "ExchangeMailboxServerName: " & m_rdoSession.ExchangeMailboxServerName)
            WriteToLog("YSExplorerOpen", "ExchangeMailboxServerVersion: " & m_rdoSession.ExchangeMailboxServerVersion)
        End If
        iStep = 6
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", m_rdoSession.ProfileName)
        iStep = 8
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeUserName", myUserSMTPAddress)
        iStep = 10
        ' An empty name is saved when there is no Exchange server, so a value left by an earlier
        ' Exchange profile does not survive.
        If m_rdoSession.ExchangeConnectionMode <> Redemption.rdoExchangeConnectionMode.olNoExchange AndAlso m_rdoSession.ExchangeMailboxServerName <> "" Then
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeMailboxServerName", m_rdoSession.ExchangeMailboxServerName)
        Else
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOExchangeMailboxServerName", "")
        End If
        iStep = 12
        ' Must run after RDOChosenProfile is saved above, because EnsureDefaultSettings builds the
        ' rules file name from that profile.
        EnsureDefaultSettings()
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "ProcessingRulesNow", "False")
        iStep = 16
        ' Main toolbar button first, then the create-rule entries for the two context menus, which
        ' share one button id.
        m_engine.YSAddButtonExplorer(Me, m_explorerButtonId, 160, "View or edit timed email rules", True, explorer, "TimedEmailOrganizer", "Timed Email Organizer")
        m_engine.YSAddButtonExplorer(Me, m_explorerCreateNewRuleButtonId, 0, "Timed Email Organizer", False, explorer, "TimedEmailOrganizer-ExplorerContextMenuCreateRule", "TEO Create Rule")
        m_engine.YSAddButtonExplorer(Me, m_explorerCreateNewRuleButtonId, 0, "Timed Email Organizer", False, explorer, "TimedEmailOrganizer-ExplorerContextMenuCreateRuleNewMailItem", "TEO Create Rule")
        iStep = 18
        ' Arrival subscriptions depend on the saved rules, so a failed rule load leaves no folder
        ' subscribed and the sent-items ids unset.
        MapFolders(myOlNamespace)
        iStep = 24
        GlobalShared.m_myFrmTimer = New frmTimer()
        GlobalShared.m_myFrmTimer.Engine = m_engine
        GlobalShared.m_myFrmTimer.Show()
        ' Main and check intervals start equal at 15000 ms (15 s), so the check timer changes
        ' nothing until a new interval is requested.
        m_TimeOfDayTimer.Interval = 15000
        m_TimeOfDayTimerInterval = 15000
        m_TimeOfDayTimerCheckInterval = 15000
        m_TimeOfDayCheckTimer.Interval = 15000
        m_TimeOfDayTimer.Start()
        m_TimeOfDayCheckTimer.Start()

        myOlNamespace = Nothing
        myOlApp = Nothing
        Exit Function
E_Handler:
        Call YSUtil_MsgBox("Error occurred at line " & CStr(iStep) & ".  Reason: " & Err.Description, , "TimedEmailOrganizer.YSExplorerOpen")
        Exit Function
    End Function

    ''' <summary>
    ''' Subscribes the Inbox and Sent Items to arrival events, then every rule folder flagged
    ''' UseEmailFolderEvents. The Inbox and Sent Items are skipped in the loop so they are not
    ''' subscribed twice. Nothing is subscribed when Load returns False.
    ''' </summary>
    Private Sub MapFolders(olNamespace As Outlook.NameSpace)
        On Error GoTo E_Handler
        Dim myRules As New CTimedRules
        If myRules.Load("") Then
            Dim myFolders As CRDOFolders = myRules.Folders()
            Dim myRDOFolder As CRDOFolder
            Dim iLoop As Integer
            Dim retval As Integer
            Dim myInbox As Outlook.MAPIFolder = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            Dim mySentItems As Outlook.MAPIFolder = olNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderSentMail)
            retval = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.MyTypeEmailArrived, mySentItems.EntryID, mySentItems.StoreID)
            retval = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.MyTypeEmailArrived, myInbox.EntryID, myInbox.StoreID)
            m_sentItemsFolderEntryId = mySentItems.EntryID
            m_sentItemsFolderStoreId = mySentItems.StoreID
            For iLoop = 0 To myFolders.Count - 1
                myRDOFolder = myFolders(iLoop)
                Dim mySubscribe As Boolean = True
                If myInbox.EntryID = myRDOFolder.EntryId Or mySentItems.EntryID = myRDOFolder.EntryId Then mySubscribe = False
                If myRDOFolder.UseEmailFolderEvents = False Then mySubscribe = False
                If mySubscribe = True Then
                    retval = m_engine.YSSubscribeToItemEvent(Me, EventSelectorType.MyTypeEmailArrived, myRDOFolder.EntryId, myRDOFolder.StoreId)
                End If
                myRDOFolder = Nothing
            Next
            WriteToLog("MapFolders", "Folders mapped")
            myInbox = Nothing
            mySentItems = Nothing
            myFolders = Nothing
        End If
        myRules = Nothing
        Exit Sub
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.MapFolders")
    End Sub

    ''' <summary>
    ''' Explorer close, activate and deactivate need no work and return 0.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSExplorerClose(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSExplorerActivate(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSExplorerDeactivate(explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
    End Function

    Private Function YSInspectorDeactivate(inspector As Outlook.Inspector) As Integer
    End Function

    ''' <summary>
    ''' Runs for every inspector opened, adding the Close and File and Send and File buttons to each
    ''' one.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSInspectorOpen(inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        On Error GoTo E_Handler
        m_engine.YSAddButtonInspector(Me, m_inspectorCloseAndFileButtonId, 0, "Close and file this email", True, inspector, "TimedEmailOrganizer-CloseAndFile", "Close and File")
        m_engine.YSAddButtonInspector(Me, m_inspectorSendAndFileButtonId, 0, "Send and file this email", True, inspector, "TimedEmailOrganizer-SendAndFile", "Send and File")
        Exit Function
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.YSInspectorOpen")
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSInspectorClose(inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSInspectorActivate(inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSInspectorDeactivate(inspector As Microsoft.Office.Interop.Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
    End Function

    ''' <summary>
    ''' "Busy" is posted before dispatch and "Ready" after it; the error handler also posts "Ready",
    ''' so a failed action does not leave the queue status at Busy.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        On Error GoTo E_Handler
        Dim iStep As Integer
        m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Busy")
        If buttonId = m_explorerButtonId Then
            ' The string setting is converted to Boolean here. EnsureDefaultSettings writes "True"
            ' at every explorer open, so the embedded grid is the normal path, and TEO.exe in the
            ' add-in folder is the fallback.
            If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EmbeddedWanted", "False") Then
                m_FrmGridRules = New frmGridRules
                m_FrmGridRules.Show()
            Else
                Dim myExeString As String = My.Application.Info.DirectoryPath & "\" & "TEO.exe"
                SharedGlobals.Execute(myExeString, 1)
            End If
        ElseIf buttonId = m_inspectorCloseAndFileButtonId Then
            WriteToLog("YSButtonAction", "Close and file button clicked")
            Dim myOLApp As Outlook.Application = m_engine.olApp
            Dim myActiveInspector As Outlook.Inspector = myOLApp.ActiveInspector()
            Dim myMailItem As Outlook.MailItem = myActiveInspector.CurrentItem
            Dim myTimedRuleAction As New TEOShared.CTimedRuleAction
            Dim myRDOMailItem As Redemption.RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(myMailItem)

            ' After the folder prompt, a saved item is closed with save; an unsaved one makes
            ' Outlook ask the user.
            myTimedRuleAction.PromptForFolder(m_rdoSession, myRDOMailItem, False, True)
            If myMailItem.Saved Then
                myMailItem.Close(OlInspectorClose.olSave)
            Else
                myMailItem.Close(OlInspectorClose.olPromptForSave)
            End If
            myActiveInspector = Nothing
            myOLApp = Nothing
        ElseIf buttonId = m_explorerCreateNewRuleButtonId Then
            Dim myOLApp As Outlook.Application = m_engine.olApp
            Dim myCurrentItem As Outlook.MailItem = Nothing
            If myOLApp.ActiveExplorer IsNot Nothing Then
                ' Selection is 1-based. With no active explorer, Nothing is passed, and the
                ' EntryID access in CreateNewRuleRightButtonClick then raises an error handled
                ' there.
                myCurrentItem = myOLApp.ActiveExplorer.Selection.Item(1)    'should only be one item selected
            End If
            CreateNewRuleRightButtonClick(myCurrentItem)
        ElseIf buttonId = m_inspectorSendAndFileButtonId Then
            WriteToLog("YSButtonAction", "Send and file button clicked")
            Dim myOLApp As Outlook.Application = m_engine.olApp
            Dim myActiveInspector As Outlook.Inspector = myOLApp.ActiveInspector()
            Dim myCurrentItem As Outlook.MailItem = myActiveInspector.CurrentItem
            ' An unsaved compose item is saved first, so it exists in the store before it is
            ' wrapped as an RDO item.
            If myCurrentItem.Saved = False Then
                myCurrentItem.Save()
            End If
            myActiveInspector = Nothing
            myOLApp = Nothing
            Dim myTimedRuleAction As New TEOShared.CTimedRuleAction
            Dim myRDOMailItem As Redemption.RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(myCurrentItem)
            ' The item is closed and PerformAutoCompleteAddition is called only when
            ' PromptForFolder returns True; a False result is logged as a cancel.
            Dim myFolderChosen As Boolean = myTimedRuleAction.PromptForFolder(m_rdoSession, myRDOMailItem, True, True)
            WriteToLog("YSButtonAction", "User cancelled: " & Not myFolderChosen)
            If myFolderChosen = True Then
                If myCurrentItem.Saved Then
                    myCurrentItem.Close(OlInspectorClose.olSave)
                Else
                    myCurrentItem.Close(OlInspectorClose.olPromptForSave)
                End If
                Call PerformAutoCompleteAddition(myRDOMailItem)
            Else
                WriteToLog("YSButtonAction", "User cancelled during prompt for folder")
            End If
        End If
        ElnetoInterfaceEngine_IModuleAPI_YSButtonAction = 0
        m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Ready")
        Exit Function
E_Handler:
        m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Ready")
        YSUtil_MsgBox("Error occurred at line " & CStr(iStep) & ".  Reason: " & Err.Description, , "TimedEmailOrganizer.YSButtonAction")
    End Function

    Private Function ElnetoInterfaceEngine_IModuleAPI_YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
    End Function

    ''' <summary>
    ''' theHotkey is never examined, so when HotkeyExecuteRulesEnabled is True any hotkey the engine
    ''' passes here runs the rules; the setting defaults to False.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
        On Error GoTo E_Handler
        ' The execute-rules hotkey runs all rules, as the rules engine's timer does.
        If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "HotkeyExecuteRulesEnabled", CStr(False)) Then
            Dim myRules As New CTimedRules
            If myRules.Load("") Then myRules.ExecuteAllRules(m_engine)
        End If
        Exit Function
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.YSHotkeyAction")
    End Function

    ''' <summary>
    ''' Handles only MyTypeEmailArrived; any other selector returns 0 without work. A GUID tags the
    ''' "Processing" message and the matching "Done" or "Error" message. Mail in Sent Items is filed
    ''' first, then the saved rules run on the item in load order.
    ''' </summary>
    Private Function ElnetoInterfaceEngine_IModuleAPI_YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        On Error GoTo E_Handler
        ElnetoInterfaceEngine_IModuleAPI_YSItemEvent = 0
        'EMAIL ARRIVAL PARAMETERS
        'folder - the folder which receives the new mail item
        'folderStore - the folder store which receives the new mail item
        'item - item which is new in the system
        Dim iStep As Integer
        Dim myStatusQueueMessage As String
        Dim myItemEventGuid As Guid
        Dim myRules As CTimedRules
        If EventSelector = EventSelectorType.MyTypeEmailArrived Then
            Dim myItemClass As String = OutlookTypeName(item)
            WriteToLog("IModuleAPI_YSItemEvent", "Outlook Type Name: " & myItemClass)
            If myItemClass = "MailItem" Then
                iStep = 1
                ' The GUID is the MD5 of "TimedEmailOrganizer" + folder id + subject + received
                ' time + entry id. Non-mail items have no ReceivedTime in their key, so for them
                ' folder, subject and entry id alone decide it.
                myItemEventGuid = YSUtil_GetMD5FromStringConvertToGUID("TimedEmailOrganizer" + folderEntryId + item.subject + item.ReceivedTime.ToString + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Processing; " & myItemEventGuid.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Busy")
            Else
                iStep = 2
                myItemEventGuid = YSUtil_GetMD5FromStringConvertToGUID("TimedEmailOrganizer" + folderEntryId + item.subject + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Processing; " & myItemEventGuid.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Busy")
            End If
            If folderEntryId = m_sentItemsFolderEntryId Then
                WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived in Sent Items folder")
            Else
                WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived")
            End If
            ' Sent-mail filing runs before the rules loop, so the rules below can see an item this
            ' block has already deleted from Sent Items.
            If folderEntryId = m_sentItemsFolderEntryId Then
                iStep = 4
                Dim myMoved As Boolean = False
                Dim myRDOMail As Redemption.RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(item)
                If myRDOMail IsNot Nothing Then
                    Dim userProperties As Redemption.RDOUserProperties = myRDOMail.UserProperties
                    Dim totUserProperties As Integer = userProperties.Count
                    WriteToLog("IModuleAPI_YSItemEvent", "userProperties.Count: " & totUserProperties)
                    Dim userProperty As Redemption.RDOUserProperty
                    Dim inx As Integer
                    ' Each text property whose name starts with "TEO:Folder" holds a folder path.
                    ' The mail is copied to every path that resolves, so two such properties give
                    ' two copies; paths that do not resolve are skipped silently.
                    For inx = userProperties.Count To 1 Step -1
                        userProperty = userProperties.Item(inx)
                        If userProperty.Type = Redemption.rdoUserPropertyType.olText Then
                            Dim userPropertyName As String = userProperty.Name
                            WriteToLog("IModuleAPI_YSItemEvent", "userProperty.Name: " & userPropertyName)
                            If userPropertyName.StartsWith("TEO:Folder") Then
                                Dim userPropertyValue As String = userProperty.Value
                                WriteToLog("IModuleAPI_YSItemEvent", "userProperty.Value: " & userPropertyValue)
                                Dim myFolder As Redemption.RDOFolder = m_rdoSession.GetFolderFromPath(userPropertyValue)
                                If myFolder IsNot Nothing Then
                                    myRDOMail.CopyTo(myFolder)
                                    myMoved = True
                                    WriteToLog("IModuleAPI_YSItemEvent", "Email copied to " & userPropertyValue)
                                End If
                            End If
                        End If
                    Next
                    ' Filed mail is deleted from Sent Items unless OutgoingCopyWanted is True;
                    ' otherwise, and also when nothing was copied, it is only marked read.
                    If myMoved = True Then
                        'if wanted, we will keep outgoing email in sent items.  if not wanted, it gets deleted
                        If GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "OutgoingCopyWanted", CStr(False)) = False Then
                            myRDOMail.Delete()
                            WriteToLog("IModuleAPI_YSItemEvent", "Move wanted, so email deleted out of Sent Items")
                        Else
                            myRDOMail.UnRead = False
                        End If
                    Else
                        myRDOMail.UnRead = False
                    End If
                End If
                myRDOMail = Nothing
            End If
            iStep = 10
            ' Rules are reloaded from storage on every arrival, so a rule saved a moment ago
            ' applies to the next email.
            myRules = New CTimedRules
            If myRules.Load("") Then
                Dim myTimedRule As CTimedRule
                Dim iLoop As Integer
                For iLoop = 0 To myRules.Count - 1
                    myTimedRule = myRules.Item(iLoop)
                    ' Only enabled rules without an age condition are checked here, and only when
                    ' the event's folder is one the rule monitors.
                    If myTimedRule.Enabled = True Then
                        If myTimedRule.Condition.AgeWanted = False Then
                            iStep = 20
                            If myTimedRule.MeetsMonitoredFolders(folderEntryId, folderStoreId) = True Then
                                'email arrived in a monitored folder
                                If item.MessageClass <> "IPM.Activity" Then
                                    WriteToLog("IModuleAPI_YSItemEvent", "New email '" & item.Subject & "' arrived in monitored folder")
                                    iStep = 22
                                    Dim myRDOMail As Redemption.RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(item)
                                    If myRDOMail IsNot Nothing Then
                                        WriteToLog("IModuleAPI_YSItemEvent", "Checking conditions of timed rule: " & myTimedRule.Name)
                                        Dim myReason As String = String.Empty
                                        iStep = 24
                                        ' Rules with either "has not been received" condition are
                                        ' skipped entirely on arrival.
                                        If myTimedRule.Condition.HasNotBeenReceivedByWanted = False And myTimedRule.Condition.HasNotBeenReceivedWithinWanted = False Then
                                            'don't check for attachment types if polling
                                            iStep = 26
                                            If myTimedRule.MeetsConditions(myRDOMail, myReason, Date.MinValue) Then
                                                WriteToLog("IModuleAPI_YSItemEvent", "New email " & item.Subject & " met conditions")
                                                WriteToReport("New email '" & item.Subject & "' met conditions", True)
                                                If myTimedRule.Action.PromptForFolderWanted = True Then
                                                    ' A Date compared with Nothing is compared with
                                                    ' Date.MinValue, so this is True only for a rule
                                                    ' that has a recorded last use.
                                                    If myTimedRule.DateLastUsed <> Nothing Then
                                                        myTimedRule.Action.RunOnePromptForFolder = True
                                                    End If
                                                End If
                                                iStep = 28
                                                If myTimedRule.PerformActions(m_rdoSession, myRDOMail, Date.MinValue) Then
                                                    iStep = 30
                                                    iStep = 32
                                                    WriteToLog("IModuleAPI_YSItemEvent", "New email " & item.Subject & " performed actions successfully.")
                                                    ' Only a successful action run can stop the loop; a
                                                    ' failed PerformActions or an unmet condition moves
                                                    ' on to the next rule.
                                                    If myTimedRule.StopProcessingMoreRules Then
                                                        WriteToLog("IModuleAPI_YSItemEvent", "Stop processing more rules on this email: " & CStr(myTimedRule.StopProcessingMoreRules))
                                                        myRDOMail = Nothing
                                                        myTimedRule = Nothing
                                                        Exit For
                                                    End If
                                                End If
                                            Else
                                                WriteToLog("IModuleAPI_YSItemEvent", "'" & myRDOMail.Subject & "' " & myReason)
                                            End If
                                        End If
                                    End If
                                    myRDOMail = Nothing
                                End If
                            End If
                        End If
                    End If
                    myTimedRule = Nothing
                Next
            End If
            iStep = 34
            ' "Done" carries the same GUID as the earlier "Processing" message, then the status
            ' returns to "Ready".
            m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Done; " & myItemEventGuid.ToString() & "; Complete")
            m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Ready")
        End If
        myRules = Nothing
        Exit Function
E_Handler:
        ' The GUID keeps its default value if the failure came before it was computed.
        myStatusQueueMessage = Err.Description
        m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Error; " & myItemEventGuid.ToString() & "; Error " & myStatusQueueMessage)
        m_engine.YSSendMessageToModule("EngineQueue", "TimedEmailOrganizer; Status:Ready")
        YSUtil_MsgBox("Error occurred at line " & CStr(iStep) & ".  Reason: " & myStatusQueueMessage, , "TimedEmailOrganizer.IModuleAPI_YSItemEvent")
    End Function

    ''' <summary>
    ''' EmbeddedWanted is forced to True on every call. The other defaults are written only when
    ''' TimerGranularity is missing, which GetSetting reports as -1, so they run once per machine
    ''' and user.
    ''' </summary>
    Private Sub EnsureDefaultSettings()
        On Error GoTo E_Handler
        Dim iStep As Integer = 4
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EmbeddedWanted", "True")
        Dim myTimerGranularity As Integer = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerGranularity", CStr(-1))
        If myTimerGranularity = -1 Then
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerGranularity", "15")
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", CStr(True))
            Dim myXmlFile As String
            Dim myChosenProfile As String
            'get the currently selected profile
            myChosenProfile = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "RDOChosenProfile", "Default")
            ' For example, profile "Outlook" gives "<app data folder>TimedEmailOrganizerRules -
            ' Outlook.xml"; an empty rules set is saved only if that file is absent.
            myXmlFile = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & myChosenProfile & ".xml"
            WriteToLog("EnsureDefaultSettings", "Looking for " & myXmlFile)
            If My.Computer.FileSystem.FileExists(myXmlFile) = False Then
                Dim myRules As New CTimedRules
                myRules.Save("")
                myRules = Nothing
            End If
            ' One of the two fixed user names gets a trial notice and AddressEntryAdjustmentWanted
            ' set to "True"; the other returns early.
            If ElnetoInterfaceEngine_IModuleAPI_User = "Example Corp" Then
                MsgBox("This is trial software for testing purposes only.  The final version will not have this message.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "AddressEntryAdjustmentWanted", "True")
            ElseIf ElnetoInterfaceEngine_IModuleAPI_User = "Example Agency" Then
                Exit Sub
            End If
        End If
        Exit Sub
E_Handler:
        YSUtil_MsgBox("Error occurred at line " & CStr(iStep) & ".  Reason:" & Err.Description, , "TimedEmailOrganizer.EnsureDefaultSettings")
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Asks every running TEO process to close its main window, then releases each Process object
    ''' in a second pass. Close frees the handle only; it does not end the process.
    ''' </summary>
    Private Sub CloseTEO()
        On Error GoTo Err_Handler
        Dim myProcesses() As Process
        Dim myProcess As Process
        Dim i As Integer
        myProcesses = System.Diagnostics.Process.GetProcessesByName("TEO")
        For i = myProcesses.GetLowerBound(0) To myProcesses.GetUpperBound(0)
            myProcess = myProcesses(i)
            myProcess.CloseMainWindow()
            myProcess = Nothing
        Next

        For i = myProcesses.GetLowerBound(0) To myProcesses.GetUpperBound(0)
            myProcess = myProcesses(i)
            myProcess.Close()
            myProcess = Nothing
        Next
        Exit Sub
Err_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(9, MsgBoxResult), "TimedEmailOrganizer.CloseTEO")
    End Sub

    ''' <summary>
    ''' Creates a new CLog for each message, always under the "TimedEmailOrganizer" source.
    ''' </summary>
    Public Sub WriteToLog(ByVal title As String, ByVal msg As String)
        Dim myLog As New CLog
        myLog.SaveMessage("TimedEmailOrganizer", title, msg, False)
        myLog = Nothing
    End Sub

    ''' <summary>
    ''' Builds a rule from the selected email and opens the editor without waiting; the rule is
    ''' stored only if the editor reports Ok in AllDone. With 4 saved rules, the new rule gets id 5,
    ''' name "Rule 5" and execution order 5.
    ''' </summary>
    Private Sub CreateNewRuleRightButtonClick(ByVal theCurrentItem As Outlook.MailItem)
        On Error GoTo E_Handler
        Dim iStep As Integer = 2
        Dim myRDOEmail As Redemption.RDOMail = FetchRDOMail(m_rdoSession, theCurrentItem.EntryID)
        iStep = 4
        m_timedRule = New CTimedRule
        m_timedRules = New CTimedRules
        m_timedRules.Load("")
        m_timedRule.TimedRuleId = m_timedRules.Count + 1
        m_timedRule.Name = "Rule " & m_timedRule.TimedRuleId
        m_timedRule.ExecutionOrder = m_timedRules.Count + 1
        m_timedRule.Enabled = True
        m_timedRule.Condition.EmailFrom = GetEmailFrom(myRDOEmail)
        m_timedRule.Condition.EmailToOrCC = GetEmailRecipients(myRDOEmail)
        m_timedRule.Condition.Subject = GetEmailSubject(myRDOEmail)
        m_timedRule.DateCreated = Now
        m_timedRule.DateModified = Now
        iStep = 6
        m_frmEditTimedRule = New frmEditTimedRule
        iStep = 8
        m_frmEditTimedRule.RDOSession = m_rdoSession
        iStep = 10
        m_frmEditTimedRule.TimedRule = m_timedRule
        iStep = 12
        m_frmEditTimedRule.NewRulePromptWanted = True
        iStep = 14
        m_frmEditTimedRule.CreateRuleButton = True
        iStep = 16
        m_frmEditTimedRule.Show()
        Exit Sub
E_Handler:
        YSUtil_MsgBox("Error occurred at line number " & CStr(iStep) & ".  Reason: " & Err.Description, , "TEO.RibbonButtonAdd")
    End Sub

    ''' <summary>
    ''' Uses the sender entry's SMTP address when a sender entry exists, otherwise
    ''' SenderEmailAddress, and an empty string if either read fails. The address is stored as the
    ''' DisplayName of a single recipient; the result is Nothing only if building the collection
    ''' fails.
    ''' </summary>
    Private Function GetEmailFrom(myRDOEmail As Redemption.RDOMail) As CRDORecipients
        Dim myRDORecipients As New CRDORecipients
        Dim myRDORecipient As CRDORecipient
        Dim mySenderEmailAddress As String
        Try
            If myRDOEmail.Sender IsNot Nothing Then
                Dim myRDOAddressEntry As Redemption.RDOAddressEntry = myRDOEmail.Sender
                mySenderEmailAddress = myRDOAddressEntry.SMTPAddress
                myRDOAddressEntry = Nothing
            Else
                mySenderEmailAddress = myRDOEmail.SenderEmailAddress
            End If
        Catch ex As System.Exception
            mySenderEmailAddress = ""
        End Try
        Try
            'check to see if we have the email in our recipient list
            Dim myFound As Boolean = myRDORecipients.FindByName(mySenderEmailAddress)
            If myFound = False Then
                'add the recipient to the collection
                myRDORecipient = New CRDORecipient
                myRDORecipient.DisplayName = mySenderEmailAddress
                myRDORecipients.Add(myRDORecipient)
                myRDORecipient = Nothing
            End If
            Return myRDORecipients
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Any exception discards the whole list and returns Nothing, not a partial list.
    ''' </summary>
    Private Function GetEmailRecipients(myRDOEmail As Redemption.RDOMail) As CRDORecipients
        Dim myRDORecipients As New CRDORecipients
        Try
            Dim myRecipients As Redemption.RDORecipients = myRDOEmail.Recipients
            Dim iLoop As Integer
            Dim myRecipient As CRDORecipient
            Dim myRDORecipient As Redemption.RDORecipient
            For iLoop = 1 To myRecipients.Count
                myRDORecipient = myRecipients.Item(iLoop)
                myRecipient = New CRDORecipient
                myRecipient.DisplayName = myRDORecipient.Name
                If myRDORecipient.Address = "" Then
                    'hopefully reduce number of SMTP addresses by getting them out of Exchange
                    If myRDORecipient.AddressEntry IsNot Nothing Then
                        Dim myAddressEntry As Redemption.RDOAddressEntry = myRDORecipient.AddressEntry
                        myRecipient.EmailAddress = myAddressEntry.Address
                        myRecipient.RecipAddressType = myAddressEntry.Type
                        myRecipient.AddressEntryId = CObj(myAddressEntry).ID
                        myAddressEntry = Nothing
                    Else
                        If myRecipient.DisplayName.Length > 0 Then
                            If myRecipient.DisplayName.Contains("(") And myRecipient.DisplayName.Contains("@") Then
                                Dim myStartIndex As Integer = myRecipient.DisplayName.IndexOf("(") + 1
                                myRecipient.EmailAddress = myRecipient.DisplayName.Substring(myStartIndex, myRecipient.DisplayName.Length - myStartIndex - 1)   'disregard last ")"
                                myRecipient.RecipAddressType = "SMTP"
                            End If
                        End If
                    End If
                Else
                    If myRDORecipient.Address <> "" Then
                        myRecipient.EmailAddress = myRDORecipient.Address
                        myRecipient.RecipAddressType = "SMTP"
                    End If
                    ' When an address entry exists, its address and type replace the "SMTP" values
                    ' set just above.
                    If myRDORecipient.AddressEntry IsNot Nothing Then
                        Dim myAddressEntry As Redemption.RDOAddressEntry = myRDORecipient.AddressEntry
                        myRecipient.EmailAddress = myAddressEntry.Address
                        myRecipient.RecipAddressType = myAddressEntry.Type
                        myAddressEntry = Nothing
                    End If
                End If
                myRDORecipients.Add(myRecipient)
                myRecipient = Nothing
                myRDORecipient = Nothing
            Next
            Return myRDORecipients
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string instead of failing when the subject cannot be read.
    ''' </summary>
    Private Function GetEmailSubject(myRDOEmail As Redemption.RDOMail) As String
        Try
            Return myRDOEmail.Subject
        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Ok adds the rule to the collection loaded when the editor opened and saves it; any other
    ''' result discards it. Both references are cleared either way, so the next create-rule click
    ''' starts clean.
    ''' </summary>
    Private Sub m_frmEditTimedRule_AllDone(results As MsgBoxResult) Handles m_frmEditTimedRule.AllDone
        On Error GoTo E_Handler
        If results = MsgBoxResult.Ok Then
            'add to collection and save data
            m_timedRules.Add(m_timedRule)
            m_timedRules.Save("")
            If m_FrmGridRules IsNot Nothing Then
                m_FrmGridRules.ReloadGrid()     'this call oddly scrambles the Working Collection - probably due to sorting
            End If
        End If
        m_frmEditTimedRule = Nothing
        m_timedRule = Nothing
        Exit Sub
E_Handler:
        YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, , "TimedEmailOrganizer.frmGridRules.Done")
    End Sub

    ''' <summary>
    ''' Closing the grid resets the desired interval to 15000 ms; the check timer applies it on its
    ''' next tick.
    ''' </summary>
    Private Sub m_FrmGridRules_AllDone() Handles m_FrmGridRules.AllDone
        m_FrmGridRules = Nothing
        m_TimeOfDayTimerInterval = 15000
    End Sub

    Private Sub m_FrmGridRules_CheckHasNotBeenReceivedTimer() Handles m_FrmGridRules.CheckHasNotBeenReceivedTimer
        m_TimeOfDayTimerInterval = 15000
    End Sub

    ''' <summary>
    ''' Blocks in a DoEvents loop, sleeping 100 ms per turn, until the worker clears the busy flag.
    ''' Ticks that fire during the loop see the flag set and return at once.
    ''' </summary>
    Private Sub m_TimeOfDayTimer_Tick(sender As Object, e As EventArgs) Handles m_TimeOfDayTimer.Tick
        If _CTimeOfDayBusy = False Then
            ' The session is stored in _WorkStruct before the worker starts, because TimeOfDayWork
            ' reads it from there rather than from m_rdoSession.
            _WorkStruct.RdoSession = m_rdoSession
            CTimeOfDayPro = New CTimeOfDay
            _CTimeOfDayBusy = True
            ' The session is copied into _WorkStruct above before the worker starts, because
            ' TimeOfDayWork takes it from there.
            Call ProcessTimeOfDay()
            Do While _CTimeOfDayBusy
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Aborts any previous worker still running, then starts a new STA worker; both steps report
    ''' their own errors, and the function returns True either way.
    ''' </summary>
    Private Function ProcessTimeOfDay() As Boolean
        Try
            If _CTimeOfDayThread IsNot Nothing Then
                If _CTimeOfDayThread.IsAlive Then
                    _CTimeOfDayThread.Abort()
                End If
            End If
            _CTimeOfDayThread = Nothing
        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "TimedEmailOrganizer.ProcessPDFFile0")
        End Try
        Try
            _CTimeOfDayThread = New System.Threading.Thread(AddressOf TimeOfDayWork)
            _CTimeOfDayThread.SetApartmentState(System.Threading.ApartmentState.STA)
            _CTimeOfDayThread.Start()
        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "TimedEmailOrganizer.ProcessPDFFile0")
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A local copy is taken of CTimeOfDayPro before the pass runs. The busy flag is cleared after
    ''' the Try, so even a failed pass lets the UI loop in the tick handler end.
    ''' </summary>
    Private Sub TimeOfDayWork()
        Try
            Dim myCTimeOfDayPro As CTimeOfDay = CTimeOfDayPro
            myCTimeOfDayPro.ProcessInfo.RdoSession = _WorkStruct.RdoSession
            myCTimeOfDayPro.DoTimeofDayRules()
            myCTimeOfDayPro = Nothing
        Catch ex As System.Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, , "TimedEmailOrganizer.DoPDFWork_0")
        End Try

        _CTimeOfDayBusy = False
        CTimeOfDayPro = Nothing
    End Sub

    ''' <summary>
    ''' Raised during DoTimeofDayRules, so it can run on the worker thread; Invoke calls TimerStart
    ''' on that same thread, which only stores the value and never touches the timer.
    ''' </summary>
    Private Sub CTimeOfDayPro_SetTimer(ByVal NextTime As Integer) Handles CTimeOfDayPro.SetTimer
        Dim myDelegate As New DoTimerStart(AddressOf TimerStart)
        myDelegate.Invoke(NextTime)
    End Sub

    ''' <summary>
    ''' Stores the requested interval in milliseconds; for example, 60000 is applied by the check
    ''' timer within 15 seconds, after which passes run every 60 seconds.
    ''' </summary>
    Public Sub TimerStart(ByVal NextTime As Integer)
        m_TimeOfDayTimerInterval = NextTime
    End Sub

    ''' <summary>
    ''' Stopping and starting the main timer also restarts its countdown from the new interval; the
    ''' applied value is recorded so the restart happens once per change.
    ''' </summary>
    Private Sub m_TimeOfDayCheckTimer_Tick(sender As Object, e As EventArgs) Handles m_TimeOfDayCheckTimer.Tick
        If m_TimeOfDayTimerCheckInterval <> m_TimeOfDayTimerInterval Then
            m_TimeOfDayTimer.Stop()
            m_TimeOfDayTimer.Interval = m_TimeOfDayTimerInterval
            m_TimeOfDayTimer.Start()
            m_TimeOfDayTimerCheckInterval = m_TimeOfDayTimerInterval
        End If
    End Sub
End Class
