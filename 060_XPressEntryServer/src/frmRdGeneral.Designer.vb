<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdGeneral
     Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdGeneral))
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.chkSendOnlySha256Credential = New System.Windows.Forms.CheckBox()
        Me.chkKeepHandheldScreenAwake = New System.Windows.Forms.CheckBox()
        Me.chkSendFullImages = New System.Windows.Forms.CheckBox()
        Me.radReaderSelectManWayFromList = New System.Windows.Forms.RadioButton()
        Me.radReaderScanManways = New System.Windows.Forms.RadioButton()
        Me.nudMaxTimeDiffMS = New System.Windows.Forms.NumericUpDown()
        Me.chkSetXPIDToServerTime = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cboProfileCulture = New System.Windows.Forms.ComboBox()
        Me.Label60 = New System.Windows.Forms.Label()
        Me.Label127 = New System.Windows.Forms.Label()
        Me.chkReaderAllowManwaySetting = New System.Windows.Forms.CheckBox()
        Me.txtImageStorageLocation = New System.Windows.Forms.TextBox()
        Me.cmbReaderStartupMode = New System.Windows.Forms.ComboBox()
        Me.btnImageStorageLocationSDCard = New System.Windows.Forms.Button()
        Me.chkReaderEnableQuitting = New System.Windows.Forms.CheckBox()
        Me.Label86 = New System.Windows.Forms.Label()
        Me.nudSoftAntiPassbackInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblSoftAntiPassbackTime = New System.Windows.Forms.Label()
        Me.nudReAuthHours = New System.Windows.Forms.NumericUpDown()
        Me.lblReAuth = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkEnableTTS = New System.Windows.Forms.CheckBox()
        Me.btnExitGrantedSound = New System.Windows.Forms.Button()
        Me.cboExitGrantedSound = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnResetReaderSounds = New System.Windows.Forms.Button()
        Me.btnUserNotFoundSound = New System.Windows.Forms.Button()
        Me.btnAccessDeniedSound = New System.Windows.Forms.Button()
        Me.btnAccessGrantedSound = New System.Windows.Forms.Button()
        Me.cboUserNotFoundSound = New System.Windows.Forms.ComboBox()
        Me.cboAccessDeniedSound = New System.Windows.Forms.ComboBox()
        Me.cboAccessGrantedSound = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudDisableScanMins = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudWipeHandheldMins = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudNotifyLastSyncMins = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudLockDeviceAfterMinutes = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtReaderDataUpdateFreq = New System.Windows.Forms.TextBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.txtReaderInactiveMinutes = New System.Windows.Forms.TextBox()
        Me.lblReaderInactiveMinutes = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ofdLoadFile = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblHardAntiPassbackInterval = New System.Windows.Forms.Label()
        Me.nudHardAntiPassbackInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.nudWipeActivityTime = New System.Windows.Forms.NumericUpDown()
        Me.nudServerOfflineDisplayBufferTime = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.nudServerConnectionCheckTimeInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkUseCustomConnectionStatusColor = New System.Windows.Forms.CheckBox()
        Me.btnResetServerConnectionRetry = New System.Windows.Forms.Button()
        Me.lblConnectionRetryingColor = New System.Windows.Forms.Label()
        Me.pnlServerConnectionRetry = New System.Windows.Forms.Panel()
        Me.btnResetConnected = New System.Windows.Forms.Button()
        Me.lblConnectedColor = New System.Windows.Forms.Label()
        Me.pnlConnectedColor = New System.Windows.Forms.Panel()
        Me.btnResetDisconnected = New System.Windows.Forms.Button()
        Me.lblDisconnectedColor = New System.Windows.Forms.Label()
        Me.pnlDisconnectedColor = New System.Windows.Forms.Panel()
        Me.chkIgnoreMessages = New System.Windows.Forms.CheckBox()
        Me.GroupBox6.SuspendLayout()
        CType(Me.nudMaxTimeDiffMS, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSoftAntiPassbackInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudReAuthHours, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudDisableScanMins, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWipeHandheldMins, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudNotifyLastSyncMins, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudLockDeviceAfterMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.nudHardAntiPassbackInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWipeActivityTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudServerOfflineDisplayBufferTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudServerConnectionCheckTimeInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox6
        '
        Me.GroupBox6.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox6.Controls.Add(Me.chkIgnoreMessages)
        Me.GroupBox6.Controls.Add(Me.chkSendOnlySha256Credential)
        Me.GroupBox6.Controls.Add(Me.chkKeepHandheldScreenAwake)
        Me.GroupBox6.Controls.Add(Me.chkSendFullImages)
        Me.GroupBox6.Controls.Add(Me.radReaderSelectManWayFromList)
        Me.GroupBox6.Controls.Add(Me.radReaderScanManways)
        Me.GroupBox6.Controls.Add(Me.nudMaxTimeDiffMS)
        Me.GroupBox6.Controls.Add(Me.chkSetXPIDToServerTime)
        Me.GroupBox6.Controls.Add(Me.Label9)
        Me.GroupBox6.Controls.Add(Me.cboProfileCulture)
        Me.GroupBox6.Controls.Add(Me.Label60)
        Me.GroupBox6.Controls.Add(Me.Label127)
        Me.GroupBox6.Controls.Add(Me.chkReaderAllowManwaySetting)
        Me.GroupBox6.Controls.Add(Me.txtImageStorageLocation)
        Me.GroupBox6.Controls.Add(Me.cmbReaderStartupMode)
        Me.GroupBox6.Controls.Add(Me.btnImageStorageLocationSDCard)
        Me.GroupBox6.Controls.Add(Me.chkReaderEnableQuitting)
        Me.GroupBox6.Controls.Add(Me.Label86)
        resources.ApplyResources(Me.GroupBox6, "GroupBox6")
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.TabStop = False
        '
        'chkSendOnlySha256Credential
        '
        resources.ApplyResources(Me.chkSendOnlySha256Credential, "chkSendOnlySha256Credential")
        Me.chkSendOnlySha256Credential.Name = "chkSendOnlySha256Credential"
        Me.chkSendOnlySha256Credential.UseVisualStyleBackColor = True
        '
        'chkKeepHandheldScreenAwake
        '
        resources.ApplyResources(Me.chkKeepHandheldScreenAwake, "chkKeepHandheldScreenAwake")
        Me.chkKeepHandheldScreenAwake.Name = "chkKeepHandheldScreenAwake"
        Me.chkKeepHandheldScreenAwake.UseVisualStyleBackColor = True
        '
        'chkSendFullImages
        '
        resources.ApplyResources(Me.chkSendFullImages, "chkSendFullImages")
        Me.chkSendFullImages.Checked = True
        Me.chkSendFullImages.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSendFullImages.Name = "chkSendFullImages"
        Me.chkSendFullImages.UseVisualStyleBackColor = True
        '
        'radReaderSelectManWayFromList
        '
        resources.ApplyResources(Me.radReaderSelectManWayFromList, "radReaderSelectManWayFromList")
        Me.radReaderSelectManWayFromList.Checked = True
        Me.radReaderSelectManWayFromList.Name = "radReaderSelectManWayFromList"
        Me.radReaderSelectManWayFromList.TabStop = True
        Me.radReaderSelectManWayFromList.UseVisualStyleBackColor = True
        '
        'radReaderScanManways
        '
        resources.ApplyResources(Me.radReaderScanManways, "radReaderScanManways")
        Me.radReaderScanManways.Name = "radReaderScanManways"
        Me.radReaderScanManways.UseVisualStyleBackColor = True
        '
        'nudMaxTimeDiffMS
        '
        resources.ApplyResources(Me.nudMaxTimeDiffMS, "nudMaxTimeDiffMS")
        Me.nudMaxTimeDiffMS.Maximum = New Decimal(New Integer() {2147483647, 0, 0, 0})
        Me.nudMaxTimeDiffMS.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxTimeDiffMS.Name = "nudMaxTimeDiffMS"
        Me.nudMaxTimeDiffMS.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chkSetXPIDToServerTime
        '
        resources.ApplyResources(Me.chkSetXPIDToServerTime, "chkSetXPIDToServerTime")
        Me.chkSetXPIDToServerTime.Checked = True
        Me.chkSetXPIDToServerTime.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSetXPIDToServerTime.Name = "chkSetXPIDToServerTime"
        Me.chkSetXPIDToServerTime.UseVisualStyleBackColor = True
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'cboProfileCulture
        '
        Me.cboProfileCulture.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProfileCulture.FormattingEnabled = True
        Me.cboProfileCulture.Items.AddRange(New Object() {resources.GetString("cboProfileCulture.Items"), resources.GetString("cboProfileCulture.Items1"), resources.GetString("cboProfileCulture.Items2"), resources.GetString("cboProfileCulture.Items3")})
        resources.ApplyResources(Me.cboProfileCulture, "cboProfileCulture")
        Me.cboProfileCulture.Name = "cboProfileCulture"
        '
        'Label60
        '
        resources.ApplyResources(Me.Label60, "Label60")
        Me.Label60.Name = "Label60"
        '
        'Label127
        '
        resources.ApplyResources(Me.Label127, "Label127")
        Me.Label127.Name = "Label127"
        '
        'chkReaderAllowManwaySetting
        '
        resources.ApplyResources(Me.chkReaderAllowManwaySetting, "chkReaderAllowManwaySetting")
        Me.chkReaderAllowManwaySetting.Checked = True
        Me.chkReaderAllowManwaySetting.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReaderAllowManwaySetting.Name = "chkReaderAllowManwaySetting"
        Me.chkReaderAllowManwaySetting.UseVisualStyleBackColor = True
        '
        'txtImageStorageLocation
        '
        resources.ApplyResources(Me.txtImageStorageLocation, "txtImageStorageLocation")
        Me.txtImageStorageLocation.Name = "txtImageStorageLocation"
        '
        'cmbReaderStartupMode
        '
        Me.cmbReaderStartupMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbReaderStartupMode.FormattingEnabled = True
        Me.cmbReaderStartupMode.Items.AddRange(New Object() {resources.GetString("cmbReaderStartupMode.Items"), resources.GetString("cmbReaderStartupMode.Items1"), resources.GetString("cmbReaderStartupMode.Items2"), resources.GetString("cmbReaderStartupMode.Items3"), resources.GetString("cmbReaderStartupMode.Items4"), resources.GetString("cmbReaderStartupMode.Items5"), resources.GetString("cmbReaderStartupMode.Items6"), resources.GetString("cmbReaderStartupMode.Items7"), resources.GetString("cmbReaderStartupMode.Items8"), resources.GetString("cmbReaderStartupMode.Items9"), resources.GetString("cmbReaderStartupMode.Items10"), resources.GetString("cmbReaderStartupMode.Items11"), resources.GetString("cmbReaderStartupMode.Items12")})
        resources.ApplyResources(Me.cmbReaderStartupMode, "cmbReaderStartupMode")
        Me.cmbReaderStartupMode.Name = "cmbReaderStartupMode"
        '
        'btnImageStorageLocationSDCard
        '
        resources.ApplyResources(Me.btnImageStorageLocationSDCard, "btnImageStorageLocationSDCard")
        Me.btnImageStorageLocationSDCard.Name = "btnImageStorageLocationSDCard"
        Me.btnImageStorageLocationSDCard.UseVisualStyleBackColor = False
        '
        'chkReaderEnableQuitting
        '
        resources.ApplyResources(Me.chkReaderEnableQuitting, "chkReaderEnableQuitting")
        Me.chkReaderEnableQuitting.Checked = True
        Me.chkReaderEnableQuitting.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkReaderEnableQuitting.Name = "chkReaderEnableQuitting"
        Me.chkReaderEnableQuitting.UseVisualStyleBackColor = True
        '
        'Label86
        '
        resources.ApplyResources(Me.Label86, "Label86")
        Me.Label86.Name = "Label86"
        '
        'nudSoftAntiPassbackInterval
        '
        resources.ApplyResources(Me.nudSoftAntiPassbackInterval, "nudSoftAntiPassbackInterval")
        Me.nudSoftAntiPassbackInterval.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudSoftAntiPassbackInterval.Name = "nudSoftAntiPassbackInterval"
        '
        'lblSoftAntiPassbackTime
        '
        resources.ApplyResources(Me.lblSoftAntiPassbackTime, "lblSoftAntiPassbackTime")
        Me.lblSoftAntiPassbackTime.Name = "lblSoftAntiPassbackTime"
        '
        'nudReAuthHours
        '
        resources.ApplyResources(Me.nudReAuthHours, "nudReAuthHours")
        Me.nudReAuthHours.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudReAuthHours.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.nudReAuthHours.Name = "nudReAuthHours"
        '
        'lblReAuth
        '
        resources.ApplyResources(Me.lblReAuth, "lblReAuth")
        Me.lblReAuth.Name = "lblReAuth"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkEnableTTS)
        Me.GroupBox1.Controls.Add(Me.btnExitGrantedSound)
        Me.GroupBox1.Controls.Add(Me.cboExitGrantedSound)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.btnResetReaderSounds)
        Me.GroupBox1.Controls.Add(Me.btnUserNotFoundSound)
        Me.GroupBox1.Controls.Add(Me.btnAccessDeniedSound)
        Me.GroupBox1.Controls.Add(Me.btnAccessGrantedSound)
        Me.GroupBox1.Controls.Add(Me.cboUserNotFoundSound)
        Me.GroupBox1.Controls.Add(Me.cboAccessDeniedSound)
        Me.GroupBox1.Controls.Add(Me.cboAccessGrantedSound)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label5)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'chkEnableTTS
        '
        resources.ApplyResources(Me.chkEnableTTS, "chkEnableTTS")
        Me.chkEnableTTS.Checked = True
        Me.chkEnableTTS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableTTS.Name = "chkEnableTTS"
        Me.chkEnableTTS.UseVisualStyleBackColor = True
        '
        'btnExitGrantedSound
        '
        Me.btnExitGrantedSound.Image = My.Resources.Resources.icon_play_16
        resources.ApplyResources(Me.btnExitGrantedSound, "btnExitGrantedSound")
        Me.btnExitGrantedSound.Name = "btnExitGrantedSound"
        Me.btnExitGrantedSound.UseVisualStyleBackColor = True
        '
        'cboExitGrantedSound
        '
        Me.cboExitGrantedSound.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboExitGrantedSound, "cboExitGrantedSound")
        Me.cboExitGrantedSound.FormattingEnabled = True
        Me.cboExitGrantedSound.Name = "cboExitGrantedSound"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'btnResetReaderSounds
        '
        resources.ApplyResources(Me.btnResetReaderSounds, "btnResetReaderSounds")
        Me.btnResetReaderSounds.Name = "btnResetReaderSounds"
        Me.btnResetReaderSounds.UseVisualStyleBackColor = True
        '
        'btnUserNotFoundSound
        '
        Me.btnUserNotFoundSound.Image = My.Resources.Resources.icon_play_16
        resources.ApplyResources(Me.btnUserNotFoundSound, "btnUserNotFoundSound")
        Me.btnUserNotFoundSound.Name = "btnUserNotFoundSound"
        Me.btnUserNotFoundSound.UseVisualStyleBackColor = True
        '
        'btnAccessDeniedSound
        '
        Me.btnAccessDeniedSound.Image = My.Resources.Resources.icon_play_16
        resources.ApplyResources(Me.btnAccessDeniedSound, "btnAccessDeniedSound")
        Me.btnAccessDeniedSound.Name = "btnAccessDeniedSound"
        Me.btnAccessDeniedSound.UseVisualStyleBackColor = True
        '
        'btnAccessGrantedSound
        '
        Me.btnAccessGrantedSound.Image = My.Resources.Resources.icon_play_16
        resources.ApplyResources(Me.btnAccessGrantedSound, "btnAccessGrantedSound")
        Me.btnAccessGrantedSound.Name = "btnAccessGrantedSound"
        Me.btnAccessGrantedSound.UseVisualStyleBackColor = True
        '
        'cboUserNotFoundSound
        '
        Me.cboUserNotFoundSound.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUserNotFoundSound.FormattingEnabled = True
        resources.ApplyResources(Me.cboUserNotFoundSound, "cboUserNotFoundSound")
        Me.cboUserNotFoundSound.Name = "cboUserNotFoundSound"
        '
        'cboAccessDeniedSound
        '
        Me.cboAccessDeniedSound.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAccessDeniedSound.FormattingEnabled = True
        resources.ApplyResources(Me.cboAccessDeniedSound, "cboAccessDeniedSound")
        Me.cboAccessDeniedSound.Name = "cboAccessDeniedSound"
        '
        'cboAccessGrantedSound
        '
        Me.cboAccessGrantedSound.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboAccessGrantedSound, "cboAccessGrantedSound")
        Me.cboAccessGrantedSound.FormattingEnabled = True
        Me.cboAccessGrantedSound.Name = "cboAccessGrantedSound"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'nudDisableScanMins
        '
        resources.ApplyResources(Me.nudDisableScanMins, "nudDisableScanMins")
        Me.nudDisableScanMins.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudDisableScanMins.Name = "nudDisableScanMins"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'nudWipeHandheldMins
        '
        resources.ApplyResources(Me.nudWipeHandheldMins, "nudWipeHandheldMins")
        Me.nudWipeHandheldMins.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudWipeHandheldMins.Name = "nudWipeHandheldMins"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'nudNotifyLastSyncMins
        '
        resources.ApplyResources(Me.nudNotifyLastSyncMins, "nudNotifyLastSyncMins")
        Me.nudNotifyLastSyncMins.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudNotifyLastSyncMins.Name = "nudNotifyLastSyncMins"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'nudLockDeviceAfterMinutes
        '
        resources.ApplyResources(Me.nudLockDeviceAfterMinutes, "nudLockDeviceAfterMinutes")
        Me.nudLockDeviceAfterMinutes.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudLockDeviceAfterMinutes.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.nudLockDeviceAfterMinutes.Name = "nudLockDeviceAfterMinutes"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtReaderDataUpdateFreq
        '
        resources.ApplyResources(Me.txtReaderDataUpdateFreq, "txtReaderDataUpdateFreq")
        Me.txtReaderDataUpdateFreq.Name = "txtReaderDataUpdateFreq"
        '
        'Label40
        '
        resources.ApplyResources(Me.Label40, "Label40")
        Me.Label40.Name = "Label40"
        '
        'txtReaderInactiveMinutes
        '
        resources.ApplyResources(Me.txtReaderInactiveMinutes, "txtReaderInactiveMinutes")
        Me.txtReaderInactiveMinutes.Name = "txtReaderInactiveMinutes"
        '
        'lblReaderInactiveMinutes
        '
        resources.ApplyResources(Me.lblReaderInactiveMinutes, "lblReaderInactiveMinutes")
        Me.lblReaderInactiveMinutes.Name = "lblReaderInactiveMinutes"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'ofdLoadFile
        '
        resources.ApplyResources(Me.ofdLoadFile, "ofdLoadFile")
        Me.ofdLoadFile.RestoreDirectory = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblHardAntiPassbackInterval)
        Me.GroupBox2.Controls.Add(Me.nudHardAntiPassbackInterval)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.nudWipeActivityTime)
        Me.GroupBox2.Controls.Add(Me.nudServerOfflineDisplayBufferTime)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.nudServerConnectionCheckTimeInterval)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.lblReaderInactiveMinutes)
        Me.GroupBox2.Controls.Add(Me.txtReaderInactiveMinutes)
        Me.GroupBox2.Controls.Add(Me.nudSoftAntiPassbackInterval)
        Me.GroupBox2.Controls.Add(Me.nudReAuthHours)
        Me.GroupBox2.Controls.Add(Me.Label40)
        Me.GroupBox2.Controls.Add(Me.lblReAuth)
        Me.GroupBox2.Controls.Add(Me.lblSoftAntiPassbackTime)
        Me.GroupBox2.Controls.Add(Me.txtReaderDataUpdateFreq)
        Me.GroupBox2.Controls.Add(Me.nudLockDeviceAfterMinutes)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.nudNotifyLastSyncMins)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.nudWipeHandheldMins)
        Me.GroupBox2.Controls.Add(Me.nudDisableScanMins)
        Me.GroupBox2.Controls.Add(Me.Label4)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'lblHardAntiPassbackInterval
        '
        resources.ApplyResources(Me.lblHardAntiPassbackInterval, "lblHardAntiPassbackInterval")
        Me.lblHardAntiPassbackInterval.Name = "lblHardAntiPassbackInterval"
        '
        'nudHardAntiPassbackInterval
        '
        resources.ApplyResources(Me.nudHardAntiPassbackInterval, "nudHardAntiPassbackInterval")
        Me.nudHardAntiPassbackInterval.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudHardAntiPassbackInterval.Name = "nudHardAntiPassbackInterval"
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Name = "Label12"
        '
        'nudWipeActivityTime
        '
        resources.ApplyResources(Me.nudWipeActivityTime, "nudWipeActivityTime")
        Me.nudWipeActivityTime.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudWipeActivityTime.Name = "nudWipeActivityTime"
        '
        'nudServerOfflineDisplayBufferTime
        '
        resources.ApplyResources(Me.nudServerOfflineDisplayBufferTime, "nudServerOfflineDisplayBufferTime")
        Me.nudServerOfflineDisplayBufferTime.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudServerOfflineDisplayBufferTime.Name = "nudServerOfflineDisplayBufferTime"
        '
        'Label11
        '
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Name = "Label11"
        '
        'nudServerConnectionCheckTimeInterval
        '
        resources.ApplyResources(Me.nudServerConnectionCheckTimeInterval, "nudServerConnectionCheckTimeInterval")
        Me.nudServerConnectionCheckTimeInterval.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudServerConnectionCheckTimeInterval.Minimum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudServerConnectionCheckTimeInterval.Name = "nudServerConnectionCheckTimeInterval"
        Me.nudServerConnectionCheckTimeInterval.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkUseCustomConnectionStatusColor)
        Me.GroupBox3.Controls.Add(Me.btnResetServerConnectionRetry)
        Me.GroupBox3.Controls.Add(Me.lblConnectionRetryingColor)
        Me.GroupBox3.Controls.Add(Me.pnlServerConnectionRetry)
        Me.GroupBox3.Controls.Add(Me.btnResetConnected)
        Me.GroupBox3.Controls.Add(Me.lblConnectedColor)
        Me.GroupBox3.Controls.Add(Me.pnlConnectedColor)
        Me.GroupBox3.Controls.Add(Me.btnResetDisconnected)
        Me.GroupBox3.Controls.Add(Me.lblDisconnectedColor)
        Me.GroupBox3.Controls.Add(Me.pnlDisconnectedColor)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'chkUseCustomConnectionStatusColor
        '
        resources.ApplyResources(Me.chkUseCustomConnectionStatusColor, "chkUseCustomConnectionStatusColor")
        Me.chkUseCustomConnectionStatusColor.Name = "chkUseCustomConnectionStatusColor"
        Me.chkUseCustomConnectionStatusColor.UseVisualStyleBackColor = True
        '
        'btnResetServerConnectionRetry
        '
        resources.ApplyResources(Me.btnResetServerConnectionRetry, "btnResetServerConnectionRetry")
        Me.btnResetServerConnectionRetry.Name = "btnResetServerConnectionRetry"
        Me.btnResetServerConnectionRetry.UseVisualStyleBackColor = True
        '
        'lblConnectionRetryingColor
        '
        resources.ApplyResources(Me.lblConnectionRetryingColor, "lblConnectionRetryingColor")
        Me.lblConnectionRetryingColor.Name = "lblConnectionRetryingColor"
        '
        'pnlServerConnectionRetry
        '
        Me.pnlServerConnectionRetry.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.pnlServerConnectionRetry, "pnlServerConnectionRetry")
        Me.pnlServerConnectionRetry.Name = "pnlServerConnectionRetry"
        '
        'btnResetConnected
        '
        resources.ApplyResources(Me.btnResetConnected, "btnResetConnected")
        Me.btnResetConnected.Name = "btnResetConnected"
        Me.btnResetConnected.UseVisualStyleBackColor = True
        '
        'lblConnectedColor
        '
        resources.ApplyResources(Me.lblConnectedColor, "lblConnectedColor")
        Me.lblConnectedColor.Name = "lblConnectedColor"
        '
        'pnlConnectedColor
        '
        Me.pnlConnectedColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.pnlConnectedColor, "pnlConnectedColor")
        Me.pnlConnectedColor.Name = "pnlConnectedColor"
        '
        'btnResetDisconnected
        '
        resources.ApplyResources(Me.btnResetDisconnected, "btnResetDisconnected")
        Me.btnResetDisconnected.Name = "btnResetDisconnected"
        Me.btnResetDisconnected.UseVisualStyleBackColor = True
        '
        'lblDisconnectedColor
        '
        resources.ApplyResources(Me.lblDisconnectedColor, "lblDisconnectedColor")
        Me.lblDisconnectedColor.Name = "lblDisconnectedColor"
        '
        'pnlDisconnectedColor
        '
        Me.pnlDisconnectedColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.pnlDisconnectedColor, "pnlDisconnectedColor")
        Me.pnlDisconnectedColor.Name = "pnlDisconnectedColor"
        '
        'chkIgnoreMessages
        '
        resources.ApplyResources(Me.chkIgnoreMessages, "chkIgnoreMessages")
        Me.chkIgnoreMessages.Name = "chkIgnoreMessages"
        Me.chkIgnoreMessages.UseVisualStyleBackColor = True
        '
        'frmRdGeneral
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdGeneral"
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        CType(Me.nudMaxTimeDiffMS, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSoftAntiPassbackInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudReAuthHours, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudDisableScanMins, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWipeHandheldMins, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudNotifyLastSyncMins, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudLockDeviceAfterMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.nudHardAntiPassbackInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWipeActivityTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudServerOfflineDisplayBufferTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudServerConnectionCheckTimeInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents txtReaderDataUpdateFreq As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents txtReaderInactiveMinutes As System.Windows.Forms.TextBox
    Friend WithEvents radReaderSelectManWayFromList As System.Windows.Forms.RadioButton
    Friend WithEvents lblReaderInactiveMinutes As System.Windows.Forms.Label
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents chkReaderAllowManwaySetting As System.Windows.Forms.CheckBox
    Friend WithEvents cmbReaderStartupMode As System.Windows.Forms.ComboBox
    Friend WithEvents radReaderScanManways As System.Windows.Forms.RadioButton
    Friend WithEvents chkReaderEnableQuitting As System.Windows.Forms.CheckBox
    Friend WithEvents cboProfileCulture As System.Windows.Forms.ComboBox
    Friend WithEvents Label127 As System.Windows.Forms.Label
    Friend WithEvents btnImageStorageLocationSDCard As System.Windows.Forms.Button
    Friend WithEvents Label86 As System.Windows.Forms.Label
    Friend WithEvents txtImageStorageLocation As System.Windows.Forms.TextBox
    Friend WithEvents nudLockDeviceAfterMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nudDisableScanMins As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents nudWipeHandheldMins As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudNotifyLastSyncMins As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboUserNotFoundSound As System.Windows.Forms.ComboBox
    Friend WithEvents cboAccessDeniedSound As System.Windows.Forms.ComboBox
    Friend WithEvents cboAccessGrantedSound As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnUserNotFoundSound As System.Windows.Forms.Button
    Friend WithEvents btnAccessDeniedSound As System.Windows.Forms.Button
    Friend WithEvents btnAccessGrantedSound As System.Windows.Forms.Button
    Friend WithEvents btnResetReaderSounds As System.Windows.Forms.Button
    Friend WithEvents nudReAuthHours As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblReAuth As System.Windows.Forms.Label
    Friend WithEvents chkSetXPIDToServerTime As System.Windows.Forms.CheckBox
    Friend WithEvents ofdLoadFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnExitGrantedSound As System.Windows.Forms.Button
    Friend WithEvents cboExitGrantedSound As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkEnableTTS As System.Windows.Forms.CheckBox
    Friend WithEvents nudSoftAntiPassbackInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSoftAntiPassbackTime As System.Windows.Forms.Label
    Friend WithEvents nudMaxTimeDiffMS As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents nudServerConnectionCheckTimeInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents nudServerOfflineDisplayBufferTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents pnlDisconnectedColor As System.Windows.Forms.Panel
    Friend WithEvents lblDisconnectedColor As System.Windows.Forms.Label
    Friend WithEvents btnResetDisconnected As System.Windows.Forms.Button
    Friend WithEvents btnResetConnected As System.Windows.Forms.Button
    Friend WithEvents lblConnectedColor As System.Windows.Forms.Label
    Friend WithEvents pnlConnectedColor As System.Windows.Forms.Panel
    Friend WithEvents btnResetServerConnectionRetry As System.Windows.Forms.Button
    Friend WithEvents lblConnectionRetryingColor As System.Windows.Forms.Label
    Friend WithEvents pnlServerConnectionRetry As System.Windows.Forms.Panel
    Friend WithEvents chkUseCustomConnectionStatusColor As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendFullImages As System.Windows.Forms.CheckBox
    Friend WithEvents chkKeepHandheldScreenAwake As System.Windows.Forms.CheckBox
    Friend WithEvents chkSendOnlySha256Credential As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents nudWipeActivityTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudHardAntiPassbackInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblHardAntiPassbackInterval As System.Windows.Forms.Label
    Friend WithEvents chkIgnoreMessages As System.Windows.Forms.CheckBox
End Class
