Partial Class fenlaLio
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fenlaLio))
        Me.iBellControllerIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.grpboxStatus = New System.Windows.Forms.GroupBox()
        Me.lblAlarmWarning = New System.Windows.Forms.Label()
        Me.txtboxMobileAlarmNote = New System.Windows.Forms.TextBox()
        Me.lblMobileAlarmControl = New System.Windows.Forms.Label()
        Me.txtboxBellDevice = New System.Windows.Forms.TextBox()
        Me.lblBellDevice = New System.Windows.Forms.Label()
        Me.txtboxAlarmDevice = New System.Windows.Forms.TextBox()
        Me.lblAlarmDevice = New System.Windows.Forms.Label()
        Me.txtboxDate = New System.Windows.Forms.TextBox()
        Me.pctrboxIndictorRGY = New System.Windows.Forms.PictureBox()
        Me.AxWindowsMediaPlayer = New AxWMPLib.AxWindowsMediaPlayer()
        Me.txtboxTime = New System.Windows.Forms.TextBox()
        Me.lstboxStatus = New System.Windows.Forms.ListBox()
        Me.lblCurrentTime = New System.Windows.Forms.Label()
        Me.grpboxDailyOptions = New System.Windows.Forms.GroupBox()
        Me.btnPauseOrResumeDrillSchedule = New System.Windows.Forms.Button()
        Me.btnPauseOrResumeTimetable = New System.Windows.Forms.Button()
        Me.btnRingOrStopBell = New System.Windows.Forms.Button()
        Me.btnHide = New System.Windows.Forms.Button()
        Me.btnExitController = New System.Windows.Forms.Button()
        Me.RelayCheckingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MidnightOperationTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BellSchedulingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BellRingDurationTimer = New System.Windows.Forms.Timer(Me.components)
        Me.spRelaySerialPort = New System.IO.Ports.SerialPort(Me.components)
        Me.PlayRingToneTimer = New System.Windows.Forms.Timer(Me.components)
        Me.DatabaseCheckingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ResumeTimetableTimer = New System.Windows.Forms.Timer(Me.components)
        Me.CheckUpdateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.DigitalTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pctboxWindowName = New System.Windows.Forms.PictureBox()
        Me.pctboxLogo = New System.Windows.Forms.PictureBox()
        Me.lblLicenseStatement = New System.Windows.Forms.Label()
        Me.grpboxAlarmOptions = New System.Windows.Forms.GroupBox()
        Me.btnLockdown = New System.Windows.Forms.Button()
        Me.btnFire = New System.Windows.Forms.Button()
        Me.btnClearAlarm = New System.Windows.Forms.Button()
        Me.lblSelectOtherAlarm = New System.Windows.Forms.Label()
        Me.lstboxAlarmNames = New System.Windows.Forms.ListBox()
        Me.btnStartAlarm = New System.Windows.Forms.Button()
        Me.DrillSchedulingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.txtboxWarningOnAlarmAndDrill = New System.Windows.Forms.TextBox()
        Me.ResumeDrillScheduleTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TcpClientConnectingTimer = New System.Windows.Forms.Timer(Me.components)
        Me.bgwWorkerOnServer = New System.ComponentModel.BackgroundWorker()
        Me.lblSchoolName = New System.Windows.Forms.Label()
        Me.grpboxStatus.SuspendLayout()
        CType(Me.pctrboxIndictorRGY, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AxWindowsMediaPlayer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxDailyOptions.SuspendLayout()
        CType(Me.pctboxWindowName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pctboxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpboxAlarmOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'iBellControllerIcon
        '
        Me.iBellControllerIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Warning
        Me.iBellControllerIcon.BalloonTipText = "USB Relay is not connected."
        Me.iBellControllerIcon.BalloonTipTitle = "Bell Device Error"
        Me.iBellControllerIcon.Icon = CType(resources.GetObject("iBellControllerIcon.Icon"), System.Drawing.Icon)
        Me.iBellControllerIcon.Text = "iBell Controller"
        Me.iBellControllerIcon.Visible = True
        '
        'grpboxStatus
        '
        Me.grpboxStatus.Controls.Add(Me.lblAlarmWarning)
        Me.grpboxStatus.Controls.Add(Me.txtboxMobileAlarmNote)
        Me.grpboxStatus.Controls.Add(Me.lblMobileAlarmControl)
        Me.grpboxStatus.Controls.Add(Me.txtboxBellDevice)
        Me.grpboxStatus.Controls.Add(Me.lblBellDevice)
        Me.grpboxStatus.Controls.Add(Me.txtboxAlarmDevice)
        Me.grpboxStatus.Controls.Add(Me.lblAlarmDevice)
        Me.grpboxStatus.Controls.Add(Me.txtboxDate)
        Me.grpboxStatus.Controls.Add(Me.pctrboxIndictorRGY)
        Me.grpboxStatus.Controls.Add(Me.AxWindowsMediaPlayer)
        Me.grpboxStatus.Controls.Add(Me.txtboxTime)
        Me.grpboxStatus.Controls.Add(Me.lstboxStatus)
        Me.grpboxStatus.Controls.Add(Me.lblCurrentTime)
        Me.grpboxStatus.Location = New System.Drawing.Point(13, 72)
        Me.grpboxStatus.Name = "grpboxStatus"
        Me.grpboxStatus.Size = New System.Drawing.Size(374, 353)
        Me.grpboxStatus.TabIndex = 5
        Me.grpboxStatus.TabStop = False
        Me.grpboxStatus.Text = "Status"
        '
        'lblAlarmWarning
        '
        Me.lblAlarmWarning.AutoSize = True
        Me.lblAlarmWarning.Location = New System.Drawing.Point(204, 320)
        Me.lblAlarmWarning.Name = "lblAlarmWarning"
        Me.lblAlarmWarning.Size = New System.Drawing.Size(0, 13)
        Me.lblAlarmWarning.TabIndex = 18
        '
        'txtboxMobileAlarmNote
        '
        Me.txtboxMobileAlarmNote.BackColor = System.Drawing.SystemColors.Info
        Me.txtboxMobileAlarmNote.Location = New System.Drawing.Point(316, 280)
        Me.txtboxMobileAlarmNote.Name = "txtboxMobileAlarmNote"
        Me.txtboxMobileAlarmNote.ReadOnly = True
        Me.txtboxMobileAlarmNote.Size = New System.Drawing.Size(32, 20)
        Me.txtboxMobileAlarmNote.TabIndex = 17
        '
        'lblMobileAlarmControl
        '
        Me.lblMobileAlarmControl.AutoSize = True
        Me.lblMobileAlarmControl.Location = New System.Drawing.Point(204, 283)
        Me.lblMobileAlarmControl.Name = "lblMobileAlarmControl"
        Me.lblMobileAlarmControl.Size = New System.Drawing.Size(106, 13)
        Me.lblMobileAlarmControl.TabIndex = 16
        Me.lblMobileAlarmControl.Text = "Mobile Alarm Control:"
        '
        'txtboxBellDevice
        '
        Me.txtboxBellDevice.BackColor = System.Drawing.SystemColors.Info
        Me.txtboxBellDevice.Location = New System.Drawing.Point(92, 280)
        Me.txtboxBellDevice.Name = "txtboxBellDevice"
        Me.txtboxBellDevice.ReadOnly = True
        Me.txtboxBellDevice.Size = New System.Drawing.Size(97, 20)
        Me.txtboxBellDevice.TabIndex = 15
        '
        'lblBellDevice
        '
        Me.lblBellDevice.AutoSize = True
        Me.lblBellDevice.Location = New System.Drawing.Point(14, 283)
        Me.lblBellDevice.Name = "lblBellDevice"
        Me.lblBellDevice.Size = New System.Drawing.Size(64, 13)
        Me.lblBellDevice.TabIndex = 14
        Me.lblBellDevice.Text = "Bell Device:"
        '
        'txtboxAlarmDevice
        '
        Me.txtboxAlarmDevice.BackColor = System.Drawing.SystemColors.Info
        Me.txtboxAlarmDevice.Location = New System.Drawing.Point(92, 317)
        Me.txtboxAlarmDevice.Name = "txtboxAlarmDevice"
        Me.txtboxAlarmDevice.ReadOnly = True
        Me.txtboxAlarmDevice.Size = New System.Drawing.Size(97, 20)
        Me.txtboxAlarmDevice.TabIndex = 13
        '
        'lblAlarmDevice
        '
        Me.lblAlarmDevice.AutoSize = True
        Me.lblAlarmDevice.Location = New System.Drawing.Point(13, 320)
        Me.lblAlarmDevice.Name = "lblAlarmDevice"
        Me.lblAlarmDevice.Size = New System.Drawing.Size(73, 13)
        Me.lblAlarmDevice.TabIndex = 12
        Me.lblAlarmDevice.Text = "Alarm Device:"
        '
        'txtboxDate
        '
        Me.txtboxDate.BackColor = System.Drawing.SystemColors.Window
        Me.txtboxDate.Location = New System.Drawing.Point(186, 29)
        Me.txtboxDate.Name = "txtboxDate"
        Me.txtboxDate.ReadOnly = True
        Me.txtboxDate.Size = New System.Drawing.Size(172, 20)
        Me.txtboxDate.TabIndex = 8
        '
        'pctrboxIndictorRGY
        '
        Me.pctrboxIndictorRGY.Image = CType(resources.GetObject("pctrboxIndictorRGY.Image"), System.Drawing.Image)
        Me.pctrboxIndictorRGY.Location = New System.Drawing.Point(16, 124)
        Me.pctrboxIndictorRGY.Name = "pctrboxIndictorRGY"
        Me.pctrboxIndictorRGY.Size = New System.Drawing.Size(27, 81)
        Me.pctrboxIndictorRGY.TabIndex = 4
        Me.pctrboxIndictorRGY.TabStop = False
        '
        'AxWindowsMediaPlayer
        '
        Me.AxWindowsMediaPlayer.Enabled = True
        Me.AxWindowsMediaPlayer.Location = New System.Drawing.Point(100, 119)
        Me.AxWindowsMediaPlayer.Name = "AxWindowsMediaPlayer"
        Me.AxWindowsMediaPlayer.OcxState = CType(resources.GetObject("AxWindowsMediaPlayer.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWindowsMediaPlayer.Size = New System.Drawing.Size(75, 54)
        Me.AxWindowsMediaPlayer.TabIndex = 5
        Me.AxWindowsMediaPlayer.Visible = False
        '
        'txtboxTime
        '
        Me.txtboxTime.BackColor = System.Drawing.SystemColors.Window
        Me.txtboxTime.Location = New System.Drawing.Point(100, 29)
        Me.txtboxTime.Name = "txtboxTime"
        Me.txtboxTime.ReadOnly = True
        Me.txtboxTime.Size = New System.Drawing.Size(82, 20)
        Me.txtboxTime.TabIndex = 7
        '
        'lstboxStatus
        '
        Me.lstboxStatus.FormattingEnabled = True
        Me.lstboxStatus.HorizontalScrollbar = True
        Me.lstboxStatus.Location = New System.Drawing.Point(56, 73)
        Me.lstboxStatus.Name = "lstboxStatus"
        Me.lstboxStatus.Size = New System.Drawing.Size(302, 186)
        Me.lstboxStatus.TabIndex = 1
        '
        'lblCurrentTime
        '
        Me.lblCurrentTime.AutoSize = True
        Me.lblCurrentTime.Location = New System.Drawing.Point(14, 32)
        Me.lblCurrentTime.Name = "lblCurrentTime"
        Me.lblCurrentTime.Size = New System.Drawing.Size(73, 13)
        Me.lblCurrentTime.TabIndex = 6
        Me.lblCurrentTime.Text = "Current Time: "
        '
        'grpboxDailyOptions
        '
        Me.grpboxDailyOptions.Controls.Add(Me.btnPauseOrResumeDrillSchedule)
        Me.grpboxDailyOptions.Controls.Add(Me.btnPauseOrResumeTimetable)
        Me.grpboxDailyOptions.Controls.Add(Me.btnRingOrStopBell)
        Me.grpboxDailyOptions.Location = New System.Drawing.Point(407, 294)
        Me.grpboxDailyOptions.Name = "grpboxDailyOptions"
        Me.grpboxDailyOptions.Size = New System.Drawing.Size(166, 131)
        Me.grpboxDailyOptions.TabIndex = 0
        Me.grpboxDailyOptions.TabStop = False
        Me.grpboxDailyOptions.Text = "Daily Options"
        '
        'btnPauseOrResumeDrillSchedule
        '
        Me.btnPauseOrResumeDrillSchedule.Location = New System.Drawing.Point(17, 93)
        Me.btnPauseOrResumeDrillSchedule.Name = "btnPauseOrResumeDrillSchedule"
        Me.btnPauseOrResumeDrillSchedule.Size = New System.Drawing.Size(134, 22)
        Me.btnPauseOrResumeDrillSchedule.TabIndex = 2
        Me.btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
        Me.btnPauseOrResumeDrillSchedule.UseVisualStyleBackColor = True
        '
        'btnPauseOrResumeTimetable
        '
        Me.btnPauseOrResumeTimetable.Location = New System.Drawing.Point(17, 56)
        Me.btnPauseOrResumeTimetable.Name = "btnPauseOrResumeTimetable"
        Me.btnPauseOrResumeTimetable.Size = New System.Drawing.Size(134, 22)
        Me.btnPauseOrResumeTimetable.TabIndex = 1
        Me.btnPauseOrResumeTimetable.Text = "Pause Bell Timetable"
        Me.btnPauseOrResumeTimetable.UseVisualStyleBackColor = True
        '
        'btnRingOrStopBell
        '
        Me.btnRingOrStopBell.Location = New System.Drawing.Point(15, 20)
        Me.btnRingOrStopBell.Name = "btnRingOrStopBell"
        Me.btnRingOrStopBell.Size = New System.Drawing.Size(134, 22)
        Me.btnRingOrStopBell.TabIndex = 0
        Me.btnRingOrStopBell.Text = "Ring Bell"
        Me.btnRingOrStopBell.UseVisualStyleBackColor = True
        '
        'btnHide
        '
        Me.btnHide.Location = New System.Drawing.Point(590, 380)
        Me.btnHide.Name = "btnHide"
        Me.btnHide.Size = New System.Drawing.Size(112, 25)
        Me.btnHide.TabIndex = 2
        Me.btnHide.Text = "Hide"
        Me.btnHide.UseVisualStyleBackColor = True
        '
        'btnExitController
        '
        Me.btnExitController.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnExitController.Location = New System.Drawing.Point(590, 314)
        Me.btnExitController.Name = "btnExitController"
        Me.btnExitController.Size = New System.Drawing.Size(112, 22)
        Me.btnExitController.TabIndex = 1
        Me.btnExitController.Text = "Exit Controller"
        Me.btnExitController.UseVisualStyleBackColor = False
        '
        'RelayCheckingTimer
        '
        '
        'MidnightOperationTimer
        '
        '
        'BellSchedulingTimer
        '
        '
        'BellRingDurationTimer
        '
        '
        'spRelaySerialPort
        '
        Me.spRelaySerialPort.PortName = "COM9"
        Me.spRelaySerialPort.ReadTimeout = 500
        Me.spRelaySerialPort.WriteTimeout = 500
        '
        'PlayRingToneTimer
        '
        '
        'DatabaseCheckingTimer
        '
        '
        'ResumeTimetableTimer
        '
        '
        'CheckUpdateTimer
        '
        '
        'DigitalTimer
        '
        '
        'pctboxWindowName
        '
        Me.pctboxWindowName.Image = CType(resources.GetObject("pctboxWindowName.Image"), System.Drawing.Image)
        Me.pctboxWindowName.Location = New System.Drawing.Point(107, 15)
        Me.pctboxWindowName.Name = "pctboxWindowName"
        Me.pctboxWindowName.Size = New System.Drawing.Size(280, 40)
        Me.pctboxWindowName.TabIndex = 7
        Me.pctboxWindowName.TabStop = False
        '
        'pctboxLogo
        '
        Me.pctboxLogo.Image = CType(resources.GetObject("pctboxLogo.Image"), System.Drawing.Image)
        Me.pctboxLogo.Location = New System.Drawing.Point(12, 15)
        Me.pctboxLogo.Name = "pctboxLogo"
        Me.pctboxLogo.Size = New System.Drawing.Size(81, 36)
        Me.pctboxLogo.TabIndex = 6
        Me.pctboxLogo.TabStop = False
        '
        'lblLicenseStatement
        '
        Me.lblLicenseStatement.AutoSize = True
        Me.lblLicenseStatement.Location = New System.Drawing.Point(404, 15)
        Me.lblLicenseStatement.Name = "lblLicenseStatement"
        Me.lblLicenseStatement.Size = New System.Drawing.Size(68, 13)
        Me.lblLicenseStatement.TabIndex = 6
        Me.lblLicenseStatement.Text = "Licensed to: "
        '
        'grpboxAlarmOptions
        '
        Me.grpboxAlarmOptions.Controls.Add(Me.btnLockdown)
        Me.grpboxAlarmOptions.Controls.Add(Me.btnFire)
        Me.grpboxAlarmOptions.Controls.Add(Me.btnClearAlarm)
        Me.grpboxAlarmOptions.Controls.Add(Me.lblSelectOtherAlarm)
        Me.grpboxAlarmOptions.Controls.Add(Me.lstboxAlarmNames)
        Me.grpboxAlarmOptions.Controls.Add(Me.btnStartAlarm)
        Me.grpboxAlarmOptions.ForeColor = System.Drawing.Color.Crimson
        Me.grpboxAlarmOptions.Location = New System.Drawing.Point(407, 72)
        Me.grpboxAlarmOptions.Name = "grpboxAlarmOptions"
        Me.grpboxAlarmOptions.Size = New System.Drawing.Size(295, 205)
        Me.grpboxAlarmOptions.TabIndex = 4
        Me.grpboxAlarmOptions.TabStop = False
        Me.grpboxAlarmOptions.Text = "Emergency Alarm Options"
        '
        'btnLockdown
        '
        Me.btnLockdown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLockdown.ForeColor = System.Drawing.Color.Red
        Me.btnLockdown.Location = New System.Drawing.Point(183, 25)
        Me.btnLockdown.Name = "btnLockdown"
        Me.btnLockdown.Size = New System.Drawing.Size(95, 24)
        Me.btnLockdown.TabIndex = 5
        Me.btnLockdown.Text = "Lockdown"
        Me.btnLockdown.UseVisualStyleBackColor = True
        '
        'btnFire
        '
        Me.btnFire.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFire.ForeColor = System.Drawing.Color.Red
        Me.btnFire.Location = New System.Drawing.Point(17, 25)
        Me.btnFire.Name = "btnFire"
        Me.btnFire.Size = New System.Drawing.Size(64, 24)
        Me.btnFire.TabIndex = 4
        Me.btnFire.Text = "Fire"
        Me.btnFire.UseVisualStyleBackColor = True
        '
        'btnClearAlarm
        '
        Me.btnClearAlarm.BackColor = System.Drawing.Color.LightGreen
        Me.btnClearAlarm.ForeColor = System.Drawing.Color.Black
        Me.btnClearAlarm.Location = New System.Drawing.Point(183, 165)
        Me.btnClearAlarm.Name = "btnClearAlarm"
        Me.btnClearAlarm.Size = New System.Drawing.Size(95, 24)
        Me.btnClearAlarm.TabIndex = 3
        Me.btnClearAlarm.Text = "Clear Alarm"
        Me.btnClearAlarm.UseVisualStyleBackColor = False
        '
        'lblSelectOtherAlarm
        '
        Me.lblSelectOtherAlarm.AutoSize = True
        Me.lblSelectOtherAlarm.ForeColor = System.Drawing.SystemColors.InfoText
        Me.lblSelectOtherAlarm.Location = New System.Drawing.Point(13, 60)
        Me.lblSelectOtherAlarm.Name = "lblSelectOtherAlarm"
        Me.lblSelectOtherAlarm.Size = New System.Drawing.Size(165, 13)
        Me.lblSelectOtherAlarm.TabIndex = 2
        Me.lblSelectOtherAlarm.Text = "Click to select other alarm below: "
        '
        'lstboxAlarmNames
        '
        Me.lstboxAlarmNames.FormattingEnabled = True
        Me.lstboxAlarmNames.HorizontalScrollbar = True
        Me.lstboxAlarmNames.Location = New System.Drawing.Point(16, 84)
        Me.lstboxAlarmNames.Name = "lstboxAlarmNames"
        Me.lstboxAlarmNames.Size = New System.Drawing.Size(262, 69)
        Me.lstboxAlarmNames.TabIndex = 1
        '
        'btnStartAlarm
        '
        Me.btnStartAlarm.BackColor = System.Drawing.Color.Yellow
        Me.btnStartAlarm.ForeColor = System.Drawing.Color.Red
        Me.btnStartAlarm.Location = New System.Drawing.Point(17, 165)
        Me.btnStartAlarm.Name = "btnStartAlarm"
        Me.btnStartAlarm.Size = New System.Drawing.Size(72, 24)
        Me.btnStartAlarm.TabIndex = 0
        Me.btnStartAlarm.Text = "Start Alarm"
        Me.btnStartAlarm.UseVisualStyleBackColor = False
        '
        'DrillSchedulingTimer
        '
        '
        'txtboxWarningOnAlarmAndDrill
        '
        Me.txtboxWarningOnAlarmAndDrill.ForeColor = System.Drawing.Color.Red
        Me.txtboxWarningOnAlarmAndDrill.Location = New System.Drawing.Point(407, 72)
        Me.txtboxWarningOnAlarmAndDrill.Multiline = True
        Me.txtboxWarningOnAlarmAndDrill.Name = "txtboxWarningOnAlarmAndDrill"
        Me.txtboxWarningOnAlarmAndDrill.Size = New System.Drawing.Size(208, 123)
        Me.txtboxWarningOnAlarmAndDrill.TabIndex = 3
        Me.txtboxWarningOnAlarmAndDrill.Text = "Notice: alarm data was not found in database." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Warning: The emergency alar" & _
            "ms and drills are not operational." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pleas" & _
            "e ask your administrator to check iBell database."
        Me.txtboxWarningOnAlarmAndDrill.Visible = False
        '
        'ResumeDrillScheduleTimer
        '
        '
        'TcpClientConnectingTimer
        '
        '
        'bgwWorkerOnServer
        '
        '
        'lblSchoolName
        '
        Me.lblSchoolName.AutoSize = True
        Me.lblSchoolName.Location = New System.Drawing.Point(404, 42)
        Me.lblSchoolName.Name = "lblSchoolName"
        Me.lblSchoolName.Size = New System.Drawing.Size(71, 13)
        Me.lblSchoolName.TabIndex = 8
        Me.lblSchoolName.Text = "School Name"
        '
        'fenlaLio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(716, 437)
        Me.Controls.Add(Me.lblSchoolName)
        Me.Controls.Add(Me.grpboxAlarmOptions)
        Me.Controls.Add(Me.btnHide)
        Me.Controls.Add(Me.lblLicenseStatement)
        Me.Controls.Add(Me.btnExitController)
        Me.Controls.Add(Me.pctboxWindowName)
        Me.Controls.Add(Me.pctboxLogo)
        Me.Controls.Add(Me.grpboxDailyOptions)
        Me.Controls.Add(Me.grpboxStatus)
        Me.Controls.Add(Me.txtboxWarningOnAlarmAndDrill)
        Me.MaximizeBox = False
        Me.Name = "fenlaLio"
        Me.Text = "iBell - Controller Plus"
        Me.grpboxStatus.ResumeLayout(False)
        Me.grpboxStatus.PerformLayout()
        CType(Me.pctrboxIndictorRGY, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AxWindowsMediaPlayer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxDailyOptions.ResumeLayout(False)
        CType(Me.pctboxWindowName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pctboxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpboxAlarmOptions.ResumeLayout(False)
        Me.grpboxAlarmOptions.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents iBellControllerIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents grpboxStatus As System.Windows.Forms.GroupBox
    Friend WithEvents grpboxDailyOptions As System.Windows.Forms.GroupBox
    Friend WithEvents btnRingOrStopBell As System.Windows.Forms.Button
    Friend WithEvents btnHide As System.Windows.Forms.Button
    Friend WithEvents btnExitController As System.Windows.Forms.Button
    Friend WithEvents btnPauseOrResumeTimetable As System.Windows.Forms.Button
    Friend WithEvents lstboxStatus As System.Windows.Forms.ListBox
    Friend WithEvents pctrboxIndictorRGY As System.Windows.Forms.PictureBox
    Friend WithEvents RelayCheckingTimer As System.Windows.Forms.Timer
    Friend WithEvents MidnightOperationTimer As System.Windows.Forms.Timer
    Friend WithEvents BellSchedulingTimer As System.Windows.Forms.Timer
    Friend WithEvents BellRingDurationTimer As System.Windows.Forms.Timer
End Class
