<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC1
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.C1DockingTab1 = New C1.Win.C1Command.C1DockingTab()
        Me.C1DockingTabPageSettings = New C1.Win.C1Command.C1DockingTabPage()
        Me.grpHotkey = New System.Windows.Forms.GroupBox()
        Me.chkHotkeyEnabled = New System.Windows.Forms.CheckBox()
        Me.lblHotkeyExecuteRules = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.cmdChooseHotkeyEx = New C1.Win.C1Input.C1Button()
        Me.grpToolbarButtonOptions = New System.Windows.Forms.GroupBox()
        Me.chkIncomingCopyWanted = New System.Windows.Forms.CheckBox()
        Me.chkOutgoingCopyWanted = New System.Windows.Forms.CheckBox()
        Me.grpDebugging = New System.Windows.Forms.GroupBox()
        Me.chkDebugLog = New System.Windows.Forms.CheckBox()
        Me.grpReports = New System.Windows.Forms.GroupBox()
        Me.cmdViewReport = New C1.Win.C1Input.C1Button()
        Me.chkReportWanted = New System.Windows.Forms.CheckBox()
        Me.grpTimerControl = New System.Windows.Forms.GroupBox()
        Me.chkShowEngine = New System.Windows.Forms.CheckBox()
        Me.cmdStopEngine = New C1.Win.C1Input.C1Button()
        Me.cmdStartEngine = New C1.Win.C1Input.C1Button()
        Me.lblEngineProcess = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.lblEngineLastRanAt = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.chkTimerEnabled = New System.Windows.Forms.CheckBox()
        Me.lblTimerGranularityUnits = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.txtTimerGranularity = New System.Windows.Forms.TextBox()
        Me.lblTimerGranularity = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1DockingTabPageImport = New C1.Win.C1Command.C1DockingTabPage()
        Me.grpImportSIO = New System.Windows.Forms.GroupBox()
        Me.cmdImportSIO = New C1.Win.C1Input.C1Button()
        Me.lblImportSIO = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.grpImportIMO = New System.Windows.Forms.GroupBox()
        Me.cmdImportIMO = New C1.Win.C1Input.C1Button()
        Me.lblImportIMO = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.grpImportDSE = New System.Windows.Forms.GroupBox()
        Me.cmdImportDSE = New C1.Win.C1Input.C1Button()
        Me.lblImportDSE = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.grpImportOutlookRules = New System.Windows.Forms.GroupBox()
        Me.cmdImportOutlookRules = New C1.Win.C1Input.C1Button()
        Me.lblImportOutlookRules = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        CType(Me.C1DockingTab1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.C1DockingTab1.SuspendLayout()
        Me.C1DockingTabPageSettings.SuspendLayout()
        Me.grpHotkey.SuspendLayout()
        CType(Me.cmdChooseHotkeyEx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpToolbarButtonOptions.SuspendLayout()
        Me.grpDebugging.SuspendLayout()
        Me.grpReports.SuspendLayout()
        CType(Me.cmdViewReport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpTimerControl.SuspendLayout()
        CType(Me.cmdStopEngine, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdStartEngine, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.C1DockingTabPageImport.SuspendLayout()
        Me.grpImportSIO.SuspendLayout()
        CType(Me.cmdImportSIO, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpImportIMO.SuspendLayout()
        CType(Me.cmdImportIMO, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpImportDSE.SuspendLayout()
        CType(Me.cmdImportDSE, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpImportOutlookRules.SuspendLayout()
        CType(Me.cmdImportOutlookRules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'C1DockingTab1
        '
        Me.C1DockingTab1.Controls.Add(Me.C1DockingTabPageSettings)
        Me.C1DockingTab1.Controls.Add(Me.C1DockingTabPageImport)
        Me.C1DockingTab1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.C1DockingTab1.Location = New System.Drawing.Point(0, 0)
        Me.C1DockingTab1.Name = "C1DockingTab1"
        Me.C1DockingTab1.SelectedIndex = 2
        Me.C1DockingTab1.Size = New System.Drawing.Size(480, 400)
        Me.C1DockingTab1.TabIndex = 0
        Me.C1DockingTab1.TabsSpacing = 5
        Me.C1DockingTab1.TabTextAlignment = System.Drawing.StringAlignment.Near
        Me.C1DockingTab1.VisualStyle = C1.Win.C1Command.VisualStyle.Office2007Blue
        Me.C1DockingTab1.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue
        '
        'C1DockingTabPageSettings
        '
        Me.C1DockingTabPageSettings.Controls.Add(Me.grpHotkey)
        Me.C1DockingTabPageSettings.Controls.Add(Me.grpToolbarButtonOptions)
        Me.C1DockingTabPageSettings.Controls.Add(Me.grpDebugging)
        Me.C1DockingTabPageSettings.Controls.Add(Me.grpReports)
        Me.C1DockingTabPageSettings.Controls.Add(Me.grpTimerControl)
        Me.C1DockingTabPageSettings.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPageSettings.Name = "C1DockingTabPageSettings"
        Me.C1DockingTabPageSettings.Size = New System.Drawing.Size(478, 375)
        Me.C1DockingTabPageSettings.TabIndex = 1
        Me.C1DockingTabPageSettings.Text = "&Settings"
        '
        'grpHotkey
        '
        Me.grpHotkey.Controls.Add(Me.chkHotkeyEnabled)
        Me.grpHotkey.Controls.Add(Me.lblHotkeyExecuteRules)
        Me.grpHotkey.Controls.Add(Me.cmdChooseHotkeyEx)
        Me.grpHotkey.ForeColor = System.Drawing.Color.Black
        Me.grpHotkey.Location = New System.Drawing.Point(8, 116)
        Me.grpHotkey.Name = "grpHotkey"
        Me.grpHotkey.Size = New System.Drawing.Size(461, 56)
        Me.grpHotkey.TabIndex = 6
        Me.grpHotkey.TabStop = False
        Me.grpHotkey.Text = "Hotkey"
        '
        'chkHotkeyEnabled
        '
        Me.chkHotkeyEnabled.AutoSize = True
        Me.chkHotkeyEnabled.ForeColor = System.Drawing.Color.Black
        Me.chkHotkeyEnabled.Location = New System.Drawing.Point(10, 23)
        Me.chkHotkeyEnabled.Name = "chkHotkeyEnabled"
        Me.chkHotkeyEnabled.Size = New System.Drawing.Size(236, 17)
        Me.chkHotkeyEnabled.TabIndex = 14
        Me.chkHotkeyEnabled.Text = "Execute all rules when this hotkey is clicked:"
        Me.chkHotkeyEnabled.UseVisualStyleBackColor = True
        '
        'lblHotkeyExecuteRules
        '
        Me.lblHotkeyExecuteRules.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblHotkeyExecuteRules.Location = New System.Drawing.Point(264, 22)
        Me.lblHotkeyExecuteRules.Name = "lblHotkeyExecuteRules"
        Me.lblHotkeyExecuteRules.Size = New System.Drawing.Size(77, 22)
        Me.lblHotkeyExecuteRules.TabIndex = 13
        Me.lblHotkeyExecuteRules.Text = "F8"
        Me.lblHotkeyExecuteRules.UseMnemonic = True
        '
        'cmdChooseHotkeyEx
        '
        Me.cmdChooseHotkeyEx.AutoSize = True
        Me.cmdChooseHotkeyEx.Location = New System.Drawing.Point(347, 21)
        Me.cmdChooseHotkeyEx.Name = "cmdChooseHotkeyEx"
        Me.cmdChooseHotkeyEx.Size = New System.Drawing.Size(108, 23)
        Me.cmdChooseHotkeyEx.TabIndex = 1
        Me.cmdChooseHotkeyEx.Text = "&Choose Hotkey..."
        Me.cmdChooseHotkeyEx.UseVisualStyleBackColor = True
        '
        'grpToolbarButtonOptions
        '
        Me.grpToolbarButtonOptions.Controls.Add(Me.chkIncomingCopyWanted)
        Me.grpToolbarButtonOptions.Controls.Add(Me.chkOutgoingCopyWanted)
        Me.grpToolbarButtonOptions.Location = New System.Drawing.Point(8, 178)
        Me.grpToolbarButtonOptions.Name = "grpToolbarButtonOptions"
        Me.grpToolbarButtonOptions.Size = New System.Drawing.Size(461, 83)
        Me.grpToolbarButtonOptions.TabIndex = 5
        Me.grpToolbarButtonOptions.TabStop = False
        Me.grpToolbarButtonOptions.Text = "Toolbar Button Options"
        '
        'chkIncomingCopyWanted
        '
        Me.chkIncomingCopyWanted.AutoSize = True
        Me.chkIncomingCopyWanted.ForeColor = System.Drawing.Color.Black
        Me.chkIncomingCopyWanted.Location = New System.Drawing.Point(11, 51)
        Me.chkIncomingCopyWanted.Name = "chkIncomingCopyWanted"
        Me.chkIncomingCopyWanted.Size = New System.Drawing.Size(421, 17)
        Me.chkIncomingCopyWanted.TabIndex = 2
        Me.chkIncomingCopyWanted.Text = "When using the Close And File button, always leave a copy of the email in the Inb" &
    "ox"
        Me.chkIncomingCopyWanted.UseVisualStyleBackColor = True
        '
        'chkOutgoingCopyWanted
        '
        Me.chkOutgoingCopyWanted.AutoSize = True
        Me.chkOutgoingCopyWanted.ForeColor = System.Drawing.Color.Black
        Me.chkOutgoingCopyWanted.Location = New System.Drawing.Point(11, 26)
        Me.chkOutgoingCopyWanted.Name = "chkOutgoingCopyWanted"
        Me.chkOutgoingCopyWanted.Size = New System.Drawing.Size(426, 17)
        Me.chkOutgoingCopyWanted.TabIndex = 1
        Me.chkOutgoingCopyWanted.Text = "When using the Send And File button, always leave a copy of the email in Sent Ite" &
    "ms"
        Me.chkOutgoingCopyWanted.UseVisualStyleBackColor = True
        '
        'grpDebugging
        '
        Me.grpDebugging.Controls.Add(Me.chkDebugLog)
        Me.grpDebugging.ForeColor = System.Drawing.Color.Black
        Me.grpDebugging.Location = New System.Drawing.Point(7, 323)
        Me.grpDebugging.Name = "grpDebugging"
        Me.grpDebugging.Size = New System.Drawing.Size(461, 49)
        Me.grpDebugging.TabIndex = 4
        Me.grpDebugging.TabStop = False
        Me.grpDebugging.Text = "Debugging"
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.ForeColor = System.Drawing.Color.Black
        Me.chkDebugLog.Location = New System.Drawing.Point(13, 22)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(137, 17)
        Me.chkDebugLog.TabIndex = 1
        Me.chkDebugLog.Text = "Enable verbose logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'grpReports
        '
        Me.grpReports.Controls.Add(Me.cmdViewReport)
        Me.grpReports.Controls.Add(Me.chkReportWanted)
        Me.grpReports.ForeColor = System.Drawing.Color.Black
        Me.grpReports.Location = New System.Drawing.Point(8, 264)
        Me.grpReports.Name = "grpReports"
        Me.grpReports.Size = New System.Drawing.Size(461, 56)
        Me.grpReports.TabIndex = 3
        Me.grpReports.TabStop = False
        Me.grpReports.Text = "Reports"
        '
        'cmdViewReport
        '
        Me.cmdViewReport.AutoSize = True
        Me.cmdViewReport.Location = New System.Drawing.Point(198, 18)
        Me.cmdViewReport.Name = "cmdViewReport"
        Me.cmdViewReport.Size = New System.Drawing.Size(120, 23)
        Me.cmdViewReport.TabIndex = 1
        Me.cmdViewReport.Text = "&View Reports Folder"
        Me.cmdViewReport.UseVisualStyleBackColor = True
        '
        'chkReportWanted
        '
        Me.chkReportWanted.AutoSize = True
        Me.chkReportWanted.ForeColor = System.Drawing.Color.Black
        Me.chkReportWanted.Location = New System.Drawing.Point(12, 22)
        Me.chkReportWanted.Name = "chkReportWanted"
        Me.chkReportWanted.Size = New System.Drawing.Size(109, 17)
        Me.chkReportWanted.TabIndex = 0
        Me.chkReportWanted.Text = "Generate a report"
        Me.chkReportWanted.UseVisualStyleBackColor = True
        '
        'grpTimerControl
        '
        Me.grpTimerControl.Controls.Add(Me.chkShowEngine)
        Me.grpTimerControl.Controls.Add(Me.cmdStopEngine)
        Me.grpTimerControl.Controls.Add(Me.cmdStartEngine)
        Me.grpTimerControl.Controls.Add(Me.lblEngineProcess)
        Me.grpTimerControl.Controls.Add(Me.lblEngineLastRanAt)
        Me.grpTimerControl.Controls.Add(Me.chkTimerEnabled)
        Me.grpTimerControl.Controls.Add(Me.lblTimerGranularityUnits)
        Me.grpTimerControl.Controls.Add(Me.txtTimerGranularity)
        Me.grpTimerControl.Controls.Add(Me.lblTimerGranularity)
        Me.grpTimerControl.ForeColor = System.Drawing.Color.Black
        Me.grpTimerControl.Location = New System.Drawing.Point(8, 10)
        Me.grpTimerControl.Name = "grpTimerControl"
        Me.grpTimerControl.Size = New System.Drawing.Size(461, 103)
        Me.grpTimerControl.TabIndex = 0
        Me.grpTimerControl.TabStop = False
        Me.grpTimerControl.Text = "Timer Control"
        '
        'chkShowEngine
        '
        Me.chkShowEngine.AutoSize = True
        Me.chkShowEngine.ForeColor = System.Drawing.Color.Black
        Me.chkShowEngine.Location = New System.Drawing.Point(13, 22)
        Me.chkShowEngine.Name = "chkShowEngine"
        Me.chkShowEngine.Size = New System.Drawing.Size(145, 17)
        Me.chkShowEngine.TabIndex = 8
        Me.chkShowEngine.Text = "Show the engine window"
        Me.chkShowEngine.UseVisualStyleBackColor = True
        '
        'cmdStopEngine
        '
        Me.cmdStopEngine.AutoSize = True
        Me.cmdStopEngine.Location = New System.Drawing.Point(332, 71)
        Me.cmdStopEngine.Name = "cmdStopEngine"
        Me.cmdStopEngine.Size = New System.Drawing.Size(98, 23)
        Me.cmdStopEngine.TabIndex = 7
        Me.cmdStopEngine.Text = "Stop &Engine"
        Me.cmdStopEngine.UseVisualStyleBackColor = True
        '
        'cmdStartEngine
        '
        Me.cmdStartEngine.AutoSize = True
        Me.cmdStartEngine.Location = New System.Drawing.Point(218, 71)
        Me.cmdStartEngine.Name = "cmdStartEngine"
        Me.cmdStartEngine.Size = New System.Drawing.Size(98, 23)
        Me.cmdStartEngine.TabIndex = 6
        Me.cmdStartEngine.Text = "&Start Engine"
        Me.cmdStartEngine.UseVisualStyleBackColor = True
        '
        'lblEngineProcess
        '
        Me.lblEngineProcess.Location = New System.Drawing.Point(217, 20)
        Me.lblEngineProcess.Name = "lblEngineProcess"
        Me.lblEngineProcess.Size = New System.Drawing.Size(230, 19)
        Me.lblEngineProcess.TabIndex = 5
        Me.lblEngineProcess.Text = "Engine process:"
        Me.lblEngineProcess.UseMnemonic = True
        '
        'lblEngineLastRanAt
        '
        Me.lblEngineLastRanAt.Location = New System.Drawing.Point(217, 43)
        Me.lblEngineLastRanAt.Name = "lblEngineLastRanAt"
        Me.lblEngineLastRanAt.Size = New System.Drawing.Size(230, 19)
        Me.lblEngineLastRanAt.TabIndex = 4
        Me.lblEngineLastRanAt.Text = "Engine last ran at:"
        Me.lblEngineLastRanAt.UseMnemonic = True
        '
        'chkTimerEnabled
        '
        Me.chkTimerEnabled.AutoSize = True
        Me.chkTimerEnabled.Location = New System.Drawing.Point(13, 44)
        Me.chkTimerEnabled.Name = "chkTimerEnabled"
        Me.chkTimerEnabled.Size = New System.Drawing.Size(100, 17)
        Me.chkTimerEnabled.TabIndex = 3
        Me.chkTimerEnabled.Text = "Timer is running"
        Me.chkTimerEnabled.UseVisualStyleBackColor = True
        '
        'lblTimerGranularityUnits
        '
        Me.lblTimerGranularityUnits.Location = New System.Drawing.Point(144, 66)
        Me.lblTimerGranularityUnits.Name = "lblTimerGranularityUnits"
        Me.lblTimerGranularityUnits.Size = New System.Drawing.Size(68, 19)
        Me.lblTimerGranularityUnits.TabIndex = 2
        Me.lblTimerGranularityUnits.Text = "minutes"
        Me.lblTimerGranularityUnits.UseMnemonic = True
        '
        'txtTimerGranularity
        '
        Me.txtTimerGranularity.Location = New System.Drawing.Point(117, 67)
        Me.txtTimerGranularity.Name = "txtTimerGranularity"
        Me.txtTimerGranularity.Size = New System.Drawing.Size(24, 20)
        Me.txtTimerGranularity.TabIndex = 1
        Me.txtTimerGranularity.Text = "30"
        '
        'lblTimerGranularity
        '
        Me.lblTimerGranularity.Location = New System.Drawing.Point(10, 67)
        Me.lblTimerGranularity.Name = "lblTimerGranularity"
        Me.lblTimerGranularity.Size = New System.Drawing.Size(107, 19)
        Me.lblTimerGranularity.TabIndex = 0
        Me.lblTimerGranularity.Text = "Check emails every"
        Me.lblTimerGranularity.UseMnemonic = True
        '
        'C1DockingTabPageImport
        '
        Me.C1DockingTabPageImport.Controls.Add(Me.grpImportSIO)
        Me.C1DockingTabPageImport.Controls.Add(Me.grpImportIMO)
        Me.C1DockingTabPageImport.Controls.Add(Me.grpImportDSE)
        Me.C1DockingTabPageImport.Controls.Add(Me.grpImportOutlookRules)
        Me.C1DockingTabPageImport.Location = New System.Drawing.Point(1, 24)
        Me.C1DockingTabPageImport.Name = "C1DockingTabPageImport"
        Me.C1DockingTabPageImport.Size = New System.Drawing.Size(478, 375)
        Me.C1DockingTabPageImport.TabIndex = 0
        Me.C1DockingTabPageImport.Text = "&Import"
        '
        'grpImportSIO
        '
        Me.grpImportSIO.Controls.Add(Me.cmdImportSIO)
        Me.grpImportSIO.Controls.Add(Me.lblImportSIO)
        Me.grpImportSIO.Location = New System.Drawing.Point(5, 218)
        Me.grpImportSIO.Name = "grpImportSIO"
        Me.grpImportSIO.Size = New System.Drawing.Size(451, 57)
        Me.grpImportSIO.TabIndex = 3
        Me.grpImportSIO.TabStop = False
        Me.grpImportSIO.Text = "Import From Sent Items Organizer Add-In"
        '
        'cmdImportSIO
        '
        Me.cmdImportSIO.Location = New System.Drawing.Point(299, 15)
        Me.cmdImportSIO.Name = "cmdImportSIO"
        Me.cmdImportSIO.Size = New System.Drawing.Size(136, 25)
        Me.cmdImportSIO.TabIndex = 1
        Me.cmdImportSIO.Text = "Import Rules"
        Me.cmdImportSIO.UseVisualStyleBackColor = True
        '
        'lblImportSIO
        '
        Me.lblImportSIO.Location = New System.Drawing.Point(8, 18)
        Me.lblImportSIO.Name = "lblImportSIO"
        Me.lblImportSIO.Size = New System.Drawing.Size(289, 27)
        Me.lblImportSIO.TabIndex = 0
        Me.lblImportSIO.Text = "Import rules from the Sent Items Organizer add-in:"
        Me.lblImportSIO.UseMnemonic = True
        '
        'grpImportIMO
        '
        Me.grpImportIMO.Controls.Add(Me.cmdImportIMO)
        Me.grpImportIMO.Controls.Add(Me.lblImportIMO)
        Me.grpImportIMO.Location = New System.Drawing.Point(5, 150)
        Me.grpImportIMO.Name = "grpImportIMO"
        Me.grpImportIMO.Size = New System.Drawing.Size(451, 57)
        Me.grpImportIMO.TabIndex = 2
        Me.grpImportIMO.TabStop = False
        Me.grpImportIMO.Text = "Import From Incoming Mail Organizer Add-In"
        '
        'cmdImportIMO
        '
        Me.cmdImportIMO.Location = New System.Drawing.Point(299, 15)
        Me.cmdImportIMO.Name = "cmdImportIMO"
        Me.cmdImportIMO.Size = New System.Drawing.Size(136, 25)
        Me.cmdImportIMO.TabIndex = 1
        Me.cmdImportIMO.Text = "Import Rules"
        Me.cmdImportIMO.UseVisualStyleBackColor = True
        '
        'lblImportIMO
        '
        Me.lblImportIMO.Location = New System.Drawing.Point(8, 18)
        Me.lblImportIMO.Name = "lblImportIMO"
        Me.lblImportIMO.Size = New System.Drawing.Size(289, 27)
        Me.lblImportIMO.TabIndex = 0
        Me.lblImportIMO.Text = "Import rules from the Incoming Mail Organizer add-in:"
        Me.lblImportIMO.UseMnemonic = True
        '
        'grpImportDSE
        '
        Me.grpImportDSE.Controls.Add(Me.cmdImportDSE)
        Me.grpImportDSE.Controls.Add(Me.lblImportDSE)
        Me.grpImportDSE.Location = New System.Drawing.Point(5, 82)
        Me.grpImportDSE.Name = "grpImportDSE"
        Me.grpImportDSE.Size = New System.Drawing.Size(451, 57)
        Me.grpImportDSE.TabIndex = 1
        Me.grpImportDSE.TabStop = False
        Me.grpImportDSE.Text = "Import From Delete Stale Emails Add-In"
        '
        'cmdImportDSE
        '
        Me.cmdImportDSE.Location = New System.Drawing.Point(299, 15)
        Me.cmdImportDSE.Name = "cmdImportDSE"
        Me.cmdImportDSE.Size = New System.Drawing.Size(136, 25)
        Me.cmdImportDSE.TabIndex = 1
        Me.cmdImportDSE.Text = "Import Rules"
        Me.cmdImportDSE.UseVisualStyleBackColor = True
        '
        'lblImportDSE
        '
        Me.lblImportDSE.Location = New System.Drawing.Point(8, 18)
        Me.lblImportDSE.Name = "lblImportDSE"
        Me.lblImportDSE.Size = New System.Drawing.Size(289, 27)
        Me.lblImportDSE.TabIndex = 0
        Me.lblImportDSE.Text = "Import rules from the Delete Stale Emails add-in:"
        Me.lblImportDSE.UseMnemonic = True
        '
        'grpImportOutlookRules
        '
        Me.grpImportOutlookRules.Controls.Add(Me.cmdImportOutlookRules)
        Me.grpImportOutlookRules.Controls.Add(Me.lblImportOutlookRules)
        Me.grpImportOutlookRules.Location = New System.Drawing.Point(5, 14)
        Me.grpImportOutlookRules.Name = "grpImportOutlookRules"
        Me.grpImportOutlookRules.Size = New System.Drawing.Size(451, 57)
        Me.grpImportOutlookRules.TabIndex = 0
        Me.grpImportOutlookRules.TabStop = False
        Me.grpImportOutlookRules.Text = "Import From Outlook Rules"
        '
        'cmdImportOutlookRules
        '
        Me.cmdImportOutlookRules.Location = New System.Drawing.Point(299, 15)
        Me.cmdImportOutlookRules.Name = "cmdImportOutlookRules"
        Me.cmdImportOutlookRules.Size = New System.Drawing.Size(136, 25)
        Me.cmdImportOutlookRules.TabIndex = 1
        Me.cmdImportOutlookRules.Text = "Import Outlook Rules"
        Me.cmdImportOutlookRules.UseVisualStyleBackColor = True
        '
        'lblImportOutlookRules
        '
        Me.lblImportOutlookRules.Location = New System.Drawing.Point(8, 18)
        Me.lblImportOutlookRules.Name = "lblImportOutlookRules"
        Me.lblImportOutlookRules.Size = New System.Drawing.Size(289, 27)
        Me.lblImportOutlookRules.TabIndex = 0
        Me.lblImportOutlookRules.Text = "You can import rules straight from Outlook with this utility:"
        Me.lblImportOutlookRules.UseMnemonic = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'UC1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.Controls.Add(Me.C1DockingTab1)
        Me.Name = "UC1"
        Me.Size = New System.Drawing.Size(480, 400)
        CType(Me.C1DockingTab1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.C1DockingTab1.ResumeLayout(False)
        Me.C1DockingTabPageSettings.ResumeLayout(False)
        Me.grpHotkey.ResumeLayout(False)
        Me.grpHotkey.PerformLayout()
        CType(Me.cmdChooseHotkeyEx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpToolbarButtonOptions.ResumeLayout(False)
        Me.grpToolbarButtonOptions.PerformLayout()
        Me.grpDebugging.ResumeLayout(False)
        Me.grpDebugging.PerformLayout()
        Me.grpReports.ResumeLayout(False)
        Me.grpReports.PerformLayout()
        CType(Me.cmdViewReport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpTimerControl.ResumeLayout(False)
        Me.grpTimerControl.PerformLayout()
        CType(Me.cmdStopEngine, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdStartEngine, System.ComponentModel.ISupportInitialize).EndInit()
        Me.C1DockingTabPageImport.ResumeLayout(False)
        Me.grpImportSIO.ResumeLayout(False)
        CType(Me.cmdImportSIO, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpImportIMO.ResumeLayout(False)
        CType(Me.cmdImportIMO, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpImportDSE.ResumeLayout(False)
        CType(Me.cmdImportDSE, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpImportOutlookRules.ResumeLayout(False)
        CType(Me.cmdImportOutlookRules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents C1DockingTab1 As C1.Win.C1Command.C1DockingTab
    Friend WithEvents C1DockingTabPageImport As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents C1DockingTabPageSettings As C1.Win.C1Command.C1DockingTabPage
    Friend WithEvents grpTimerControl As GroupBox
    Friend WithEvents lblTimerGranularityUnits As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents txtTimerGranularity As TextBox
    Friend WithEvents lblTimerGranularity As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpReports As GroupBox
    Friend WithEvents cmdViewReport As C1.Win.C1Input.C1Button
    Friend WithEvents chkReportWanted As CheckBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents chkTimerEnabled As CheckBox
    Friend WithEvents grpImportSIO As GroupBox
    Friend WithEvents cmdImportSIO As C1.Win.C1Input.C1Button
    Friend WithEvents lblImportSIO As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpImportIMO As GroupBox
    Friend WithEvents cmdImportIMO As C1.Win.C1Input.C1Button
    Friend WithEvents lblImportIMO As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpImportDSE As GroupBox
    Friend WithEvents cmdImportDSE As C1.Win.C1Input.C1Button
    Friend WithEvents lblImportDSE As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpImportOutlookRules As GroupBox
    Friend WithEvents cmdImportOutlookRules As C1.Win.C1Input.C1Button
    Friend WithEvents lblImportOutlookRules As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpDebugging As GroupBox
    Friend WithEvents chkDebugLog As CheckBox
    Friend WithEvents lblEngineLastRanAt As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents grpToolbarButtonOptions As GroupBox
    Friend WithEvents chkIncomingCopyWanted As CheckBox
    Friend WithEvents chkOutgoingCopyWanted As CheckBox
    Friend WithEvents lblEngineProcess As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdStopEngine As C1.Win.C1Input.C1Button
    Friend WithEvents cmdStartEngine As C1.Win.C1Input.C1Button
    Friend WithEvents chkShowEngine As CheckBox
    Friend WithEvents grpHotkey As GroupBox
    Friend WithEvents cmdChooseHotkeyEx As C1.Win.C1Input.C1Button
    Friend WithEvents lblHotkeyExecuteRules As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents chkHotkeyEnabled As CheckBox

End Class
