' Runs rules on a repeating timer: each tick loads the timed rules for the current profile, runs
' them against the engine, and shows status and progress on the form. Load reads the enabled flag
' and the interval in minutes from saved settings, starts the COutlookTimer and subscribes to
' power and session system events. FormClosing drops the timer and unsubscribes. Ticks share the
' m_processingRules flag and the TimerEnabled setting with the Pause and Resume buttons, which
' only change the setting and never stop the timer. Progress events from CTimedRules are passed to
' the UI thread through Invoke.
Imports TEOShared
Imports TEOShared.SharedGlobals
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElnetoTimers

Public Class frmTimer
#Region " Control handlers "
    ''' <summary>
    ''' Flags for SetThreadExecutionState. With ES_CONTINUOUS the requested state stays in force
    ''' until the next call, so a call with ES_CONTINUOUS alone clears any earlier system-required
    ''' request.
    ''' </summary>
    <Flags()> Private Enum EXECUTION_STATE As UInteger
        ES_SYSTEM_REQUIRED = &H1
        ES_DISPLAY_REQUIRED = &H2
        ES_AWAYMODE_REQUIRED = &H40
        ES_CONTINUOUS = &H80000000UI
    End Enum

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function SetThreadExecutionState(ByVal esFlags As EXECUTION_STATE) _
        As EXECUTION_STATE
    End Function
    Private Const WM_POWERBROADCAST As Integer = &H218   ' 536

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Const tcThisSub As String = "TEOEngine.WndProc"

        On Error GoTo ProcError

        Select Case m.Msg
            ' Power broadcasts are only logged here, then fall through to the base handler like
            ' every other message.
            Case WM_POWERBROADCAST
                WriteToLog(tcThisSub, "WM_POWERBROADCAST received")
        End Select

        ' Every message must reach the base WndProc, or the form's normal window handling stops.
        MyBase.WndProc(m)
        Return
    ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, tcThisSub)
    End Sub

    Private WithEvents m_timer As COutlookTimer

    Private Sub frmTimer_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) _
          Handles Me.FormClosing

        Const tcThisSub As String = "TEOEngine.frmMain.FormClosing"

        On Error GoTo ProcError

        m_timer = Nothing

        ' Handlers are removed only if Load reached the point of adding them, because an error in
        ' Load jumps to ProcError before the flag is set.
        If m_addedSystemEventHandlers Then
            RemoveHandler SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
            RemoveHandler SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
        End If
        Return

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, tcThisSub)
    End Sub

    Private Sub frmTimer_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        Const tcThisSub As String = "TEOEngine.frmMain.Load"

        On Error GoTo ProcError

        ' This text stays on screen if reading the setting below raises an error.
        lblStatusValue.Text = "Failed to start"
        If CBool(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", CStr(True))) Then
            lblStatusValue.Text = "Running"
            lblProgressValue.Text = "Idle"
        Else
            lblStatusValue.Text = "Paused"
            lblProgressValue.Text = "Idle"
        End If

        m_timer = New COutlookTimer

        ' The setting is in minutes. With the default of 15, the interval is 15 * 60000 = 900000
        ' ms. A value above 35791 overflows Integer, so control goes to ProcError before the timer
        ' starts.
        Dim iGranularity As Integer = CInt(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerGranularity", CStr(15)))

        m_timer.Interval = iGranularity * 60000

        m_timer.StartTimer()

        AddHandler SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
        AddHandler SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
        m_addedSystemEventHandlers = True

        Return

ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, tcThisSub)
    End Sub

    ''' <summary>
    ''' Stops ticks from overlapping. It is set just before the rules run and cleared after a normal
    ''' finish, in ProcError, and by Pause and Resume.
    ''' </summary>
    Private m_processingRules As Boolean = False
    ''' <summary>
    ''' Respond to our timer
    ''' </summary>
    Private Sub m_timer_TimerTick() Handles m_timer.TimerTick

        Const tcThisSub As String = "TEOEngine.Timer_Tick"

        On Error GoTo ProcError

        ' The enabled setting is checked on every tick, so a pause takes effect without stopping
        ' the timer.
        If Not CBool(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", CStr(True))) Then
            Return
        End If

        If m_processingRules Then
            WriteToLog("TEOEngine.TimerTick", "Timer ticked but still processing rules from last time")
            Return
        End If

        ' Keeps the system from sleeping while rules run. Both exit paths reset this to
        ' ES_CONTINUOUS alone.
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_SYSTEM_REQUIRED)

        m_processingRules = True

        Dim tcProfile As String
        tcProfile = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "")

        ' When the profile is empty, the tick does nothing, and the flag and execution state are
        ' still reset below.
        If tcProfile = "" Then
            'Looks like we'll need to wait until Outlook or the rules manager is initialized.  Come back next time.
        Else
            lblProgressValue.Text = "Loading Rules"
            ' m_timedRules is WithEvents, so assigning a new object hooks WorkingOnRule for this
            ' run, and setting it to Nothing later unhooks it.
            m_timedRules = New CTimedRules

            ' If Load returns False, no rules run and EngineLastRanAt keeps its previous value.
            If m_timedRules.Load("") Then

                SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "True")

                lblProgressValue.Text = "Executing rules"
                'Log that we're starting this timer process
                WriteToLog("TEOEngine.TimerTick", "Timer ticked for all " & m_timedRules.Count & " rules")
                ' Uses the Engine property, which code outside this form assigns. Progress arrives
                ' through m_timedRules_WorkingOnRule.
                m_timedRules.ExecuteAllRules(Engine, True)
                'Make log entry that timer has completed
                WriteToLog("TEOEngine.TimerTick", "Timer complete")

                Dim finishedAt As DateTime = Now
                lblProgressValue.Text = "Finished executing rules at " & CStr(finishedAt)

                ' The finish time is saved as the locale-formatted string of Now.
                SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "EngineLastRanAt", CStr(finishedAt))

            End If
            'Done with rules object, clean it up
            m_timedRules = Nothing
        End If
    
        m_processingRules = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)

        Return

' Resets the flag and execution state so the next tick is not rejected as still processing.
ProcError:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, tcThisSub)

        m_processingRules = False

        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)

        lblProgressValue.Text = "Idle"
    End Sub

    Private WithEvents m_timedRules As CTimedRules

    Private Sub m_timedRules_WorkingOnRule(ruleIndex As Integer) Handles m_timedRules.WorkingOnRule
        ' Invoke runs UpdateTotalPercent on the form's thread and waits until it returns.
        Dim delUpdate As New DoUpdate(AddressOf UpdateTotalPercent)
        Invoke(delUpdate, ruleIndex)
    End Sub

    Private m_Progress As Integer

    ''' <summary>
    ''' The engine that rules run against. It is not created in this form.
    ''' </summary>
    Private m_Engine As ElnetoInterfaceEngine.IEngineAPI

    Public Property Engine() As ElnetoInterfaceEngine.IEngineAPI
        Get
            Return m_Engine
        End Get
        Set(value As ElnetoInterfaceEngine.IEngineAPI)
            m_Engine = value
        End Set
    End Property

    Public Property Progress() As Integer
        Get
            Return m_Progress
        End Get
        Set(value As Integer)
            m_Progress = value
        End Set
    End Property

    ''' <summary>
    ''' Only the saved setting changes. The timer keeps ticking, but each tick returns early. The
    ''' flag and execution state are reset even if a run is still in progress.
    ''' </summary>
    Private Sub cmdPause_Click(sender As System.Object, e As System.EventArgs) Handles cmdPause.Click
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", CStr(False))
        lblStatusValue.Text = "Paused"
        m_processingRules = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Sub

    ''' <summary>
    ''' Turns ticks back on through the setting. Clearing the flag here lets the next tick start
    ''' even if an earlier run never reset it.
    ''' </summary>
    Private Sub cmdResume_Click(sender As System.Object, e As System.EventArgs) Handles cmdResume.Click
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", CStr(True))
        lblStatusValue.Text = "Running"
        m_processingRules = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Sub

    Private Sub cmdOk_Click(sender As System.Object, e As System.EventArgs) Handles cmdOk.Click
        ' The setting is saved before Hide, so the VisibleChanged handler keeps the form hidden.
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "ShowEngineWanted", "False")
        Me.Hide()
    End Sub

    Public Sub m_systemEvents_PowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        ' Reports each power mode change, such as suspend or resume.
        WriteToReport("Power mode changed: " & e.Mode.ToString, True)
    End Sub

    Public Sub m_systemEvents_SessionEnding(sender As Object, e As SessionEndingEventArgs)


        'Http://msdn.microsoft.com/en-us/library/microsoft.win32.systemevents.sessionending.aspx


        'When the SessionEnding event occurs, the VB runtime host will display the 
        'Application Busy dialog box if the application does not respond within the 
        'number of milliseconds that is specified by the WaitToKillAppTimeout key 
        'in the registry (the default is 5000, or 5 seconds). The WaitToKillAppTimeout 
        'key is typically found under the HKEY_LOCAL_MACHINE registry entry. Although 
        'you can modify the WaitToKillAppTimeout registry key, this is not recommended. 
        'Instead, in a LogOff situation, you should respond by calling ExitWindowsEx 
        'with uOptions set to EWX_Force. In this case, the Application Busy dialog 
        'box is not displayed and the user does not need to manually close 
        'the application.

        WriteToLog("TEOEngine.SystemEvents.SessionEngine", "User is logging off: " & CStr(CInt(e.Reason)))

    End Sub

    ''' <summary>
    ''' Set only after both AddHandler calls succeed in Load.
    ''' </summary>
    Private m_addedSystemEventHandlers As Boolean

    Private Sub frmTimer_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        ' Every visibility change is replaced by the stored ShowEngineWanted value, which defaults
        ' to False, so Show alone cannot keep the form on screen.
        Me.Visible = CBool(GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "ShowEngineWanted", "False"))
        WriteToLog("TEOEngine", "Embedded TEOEngine visible: " & CStr(Me.Visible))
    End Sub

    Public Sub UpdateTotalPercent(ruleIndex As Integer)
        On Error Resume Next
        lblProgressValue.Text = "Rule " & ruleIndex & " of " & m_timedRules.Count
        ' For example, rule 3 of 12 gives 3 / 12 * 100 = 25. A count of 0 makes CInt fail, and On
        ' Error Resume Next skips the line.
        Dim iPercent As Integer = CInt((ruleIndex / m_timedRules.Count) * 100)
        ProgressBar1.Value = iPercent
        Refresh()
    End Sub

    Private Delegate Sub DoUpdate(ByVal ruleIndex As Long)

#End Region

End Class
