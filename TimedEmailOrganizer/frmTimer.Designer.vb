<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTimer
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()>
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
	<System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTimer))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblStatusValue = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cmdOk = New C1.Win.C1Input.C1Button()
        Me.cmdResume = New C1.Win.C1Input.C1Button()
        Me.cmdPause = New C1.Win.C1Input.C1Button()
        Me.lblProgressValue = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.cmdOk, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdResume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdPause, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ProgressBar1)
        Me.GroupBox1.Controls.Add(Me.lblStatusValue)
        Me.GroupBox1.Controls.Add(Me.lblStatus)
        Me.GroupBox1.Controls.Add(Me.cmdOk)
        Me.GroupBox1.Controls.Add(Me.cmdResume)
        Me.GroupBox1.Controls.Add(Me.cmdPause)
        Me.GroupBox1.Controls.Add(Me.lblProgressValue)
        Me.GroupBox1.Controls.Add(Me.lblProgress)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(711, 131)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Rules Engine"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(16, 72)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(665, 20)
        Me.ProgressBar1.TabIndex = 25
        '
        'lblStatusValue
        '
        Me.lblStatusValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblStatusValue.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStatusValue.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusValue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStatusValue.Location = New System.Drawing.Point(75, 23)
        Me.lblStatusValue.Name = "lblStatusValue"
        Me.lblStatusValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStatusValue.Size = New System.Drawing.Size(273, 17)
        Me.lblStatusValue.TabIndex = 24
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStatus.Location = New System.Drawing.Point(13, 23)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStatus.Size = New System.Drawing.Size(63, 17)
        Me.lblStatus.TabIndex = 23
        Me.lblStatus.Text = "Status:"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(577, 100)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(104, 22)
        Me.cmdOk.TabIndex = 22
        Me.cmdOk.Text = "&Hide Window"
        Me.cmdOk.UseVisualStyleBackColor = True
        Me.cmdOk.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'cmdResume
        '
        Me.cmdResume.Location = New System.Drawing.Point(153, 98)
        Me.cmdResume.Name = "cmdResume"
        Me.cmdResume.Size = New System.Drawing.Size(104, 22)
        Me.cmdResume.TabIndex = 21
        Me.cmdResume.Text = "&Resume Timer"
        Me.cmdResume.UseVisualStyleBackColor = True
        Me.cmdResume.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'cmdPause
        '
        Me.cmdPause.Location = New System.Drawing.Point(43, 98)
        Me.cmdPause.Name = "cmdPause"
        Me.cmdPause.Size = New System.Drawing.Size(104, 22)
        Me.cmdPause.TabIndex = 20
        Me.cmdPause.Text = "&Pause Timer"
        Me.cmdPause.UseVisualStyleBackColor = True
        Me.cmdPause.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'lblProgressValue
        '
        Me.lblProgressValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblProgressValue.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgressValue.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressValue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgressValue.Location = New System.Drawing.Point(75, 46)
        Me.lblProgressValue.Name = "lblProgressValue"
        Me.lblProgressValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgressValue.Size = New System.Drawing.Size(273, 17)
        Me.lblProgressValue.TabIndex = 18
        '
        'lblProgress
        '
        Me.lblProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgress.Location = New System.Drawing.Point(13, 46)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgress.Size = New System.Drawing.Size(63, 17)
        Me.lblProgress.TabIndex = 17
        Me.lblProgress.Text = "Progress:"
        '
        'frmTimer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(724, 144)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmTimer"
        Me.Text = "Timed Email Organizer"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.cmdOk, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdResume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdPause, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As GroupBox
    Public WithEvents lblStatusValue As Label
    Public WithEvents lblStatus As Label
    Friend WithEvents cmdOk As C1.Win.C1Input.C1Button
    Friend WithEvents cmdResume As C1.Win.C1Input.C1Button
    Friend WithEvents cmdPause As C1.Win.C1Input.C1Button
    Public WithEvents lblProgressValue As Label
    Public WithEvents lblProgress As Label
    Friend WithEvents ProgressBar1 As ProgressBar
End Class
