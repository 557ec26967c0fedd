<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServiceSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmServiceSettings))
        Me.Label53 = New System.Windows.Forms.Label()
        Me.nudUsersLimit = New System.Windows.Forms.NumericUpDown()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.txtUserFieldsNotToSync = New System.Windows.Forms.TextBox()
        Me.chkSendUsersWithoutBadgesToHandhelds = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkValidateBadgeData = New System.Windows.Forms.CheckBox()
        Me.chkSHA256Only = New System.Windows.Forms.CheckBox()
        Me.chkAES256ZipPassword = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkDisableLessSecureRegistration = New System.Windows.Forms.CheckBox()
        Me.nudActivityLimit = New System.Windows.Forms.NumericUpDown()
        Me.btnClearCredentialsFromAllReaders = New System.Windows.Forms.Button()
        Me.btnNow = New System.Windows.Forms.Button()
        Me.dtpSynchronizedResetTime = New System.Windows.Forms.DateTimePicker()
        Me.dtpSynchronizedResetDate = New System.Windows.Forms.DateTimePicker()
        Me.btnResetSynchronizedData = New System.Windows.Forms.Button()
        Me.chkEnableServerVersionCache = New System.Windows.Forms.CheckBox()
        Me.chkFillInBadBadgeScans = New System.Windows.Forms.CheckBox()
        Me.chkReaderUseCredential = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.picLoadBuildingDefaultData = New System.Windows.Forms.PictureBox()
        Me.btnClearHandheldDefaultData = New System.Windows.Forms.Button()
        Me.lblReaderDefaultDataStatus = New System.Windows.Forms.Label()
        Me.btnBuildReaderDefaultData = New System.Windows.Forms.Button()
        Me.grbSimpleVisitor = New System.Windows.Forms.GroupBox()
        Me.btnSimpleVisitorSSLCert = New System.Windows.Forms.Button()
        Me.chkSimpleVisitorEnableHelp = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtSimpleVisitorSSL = New System.Windows.Forms.TextBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkQueueHandheldLastUpdates = New System.Windows.Forms.CheckBox()
        Me.chkPairBadgeActivities = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudCacheAgeLimit = New System.Windows.Forms.NumericUpDown()
        Me.btnAddDebugForCache = New System.Windows.Forms.Button()
        Me.chkDebugEnabledTableCache = New System.Windows.Forms.CheckBox()
        Me.cboDebugHTTPCacheTable = New System.Windows.Forms.ComboBox()
        Me.btnClearHTTPCache = New System.Windows.Forms.Button()
        Me.btnDumpHTTPCache = New System.Windows.Forms.Button()
        Me.grbDebugData = New System.Windows.Forms.GroupBox()
        Me.txtDEBUGTableName = New System.Windows.Forms.TextBox()
        Me.btnDEBUGDeleteXUsers = New System.Windows.Forms.Button()
        Me.nudDebugNumRecords = New System.Windows.Forms.NumericUpDown()
        Me.btnDEBUGRestoreXUsers = New System.Windows.Forms.Button()
        CType(Me.nudUsersLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudActivityLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.picLoadBuildingDefaultData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbSimpleVisitor.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudCacheAgeLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbDebugData.SuspendLayout()
        CType(Me.nudDebugNumRecords, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label53
        '
        resources.ApplyResources(Me.Label53, "Label53")
        Me.Label53.Name = "Label53"
        '
        'nudUsersLimit
        '
        Me.nudUsersLimit.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        resources.ApplyResources(Me.nudUsersLimit, "nudUsersLimit")
        Me.nudUsersLimit.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudUsersLimit.Name = "nudUsersLimit"
        '
        'Label43
        '
        resources.ApplyResources(Me.Label43, "Label43")
        Me.Label43.Name = "Label43"
        '
        'txtUserFieldsNotToSync
        '
        resources.ApplyResources(Me.txtUserFieldsNotToSync, "txtUserFieldsNotToSync")
        Me.txtUserFieldsNotToSync.Name = "txtUserFieldsNotToSync"
        '
        'chkSendUsersWithoutBadgesToHandhelds
        '
        resources.ApplyResources(Me.chkSendUsersWithoutBadgesToHandhelds, "chkSendUsersWithoutBadgesToHandhelds")
        Me.chkSendUsersWithoutBadgesToHandhelds.Checked = True
        Me.chkSendUsersWithoutBadgesToHandhelds.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSendUsersWithoutBadgesToHandhelds.Name = "chkSendUsersWithoutBadgesToHandhelds"
        Me.chkSendUsersWithoutBadgesToHandhelds.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.chkValidateBadgeData)
        Me.GroupBox1.Controls.Add(Me.chkSHA256Only)
        Me.GroupBox1.Controls.Add(Me.chkAES256ZipPassword)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.chkDisableLessSecureRegistration)
        Me.GroupBox1.Controls.Add(Me.nudActivityLimit)
        Me.GroupBox1.Controls.Add(Me.btnClearCredentialsFromAllReaders)
        Me.GroupBox1.Controls.Add(Me.btnNow)
        Me.GroupBox1.Controls.Add(Me.dtpSynchronizedResetTime)
        Me.GroupBox1.Controls.Add(Me.dtpSynchronizedResetDate)
        Me.GroupBox1.Controls.Add(Me.btnResetSynchronizedData)
        Me.GroupBox1.Controls.Add(Me.chkEnableServerVersionCache)
        Me.GroupBox1.Controls.Add(Me.chkFillInBadBadgeScans)
        Me.GroupBox1.Controls.Add(Me.chkReaderUseCredential)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'chkValidateBadgeData
        '
        resources.ApplyResources(Me.chkValidateBadgeData, "chkValidateBadgeData")
        Me.chkValidateBadgeData.Name = "chkValidateBadgeData"
        Me.chkValidateBadgeData.UseVisualStyleBackColor = True
        '
        'chkSHA256Only
        '
        resources.ApplyResources(Me.chkSHA256Only, "chkSHA256Only")
        Me.chkSHA256Only.Name = "chkSHA256Only"
        Me.chkSHA256Only.UseVisualStyleBackColor = True
        '
        'chkAES256ZipPassword
        '
        resources.ApplyResources(Me.chkAES256ZipPassword, "chkAES256ZipPassword")
        Me.chkAES256ZipPassword.Name = "chkAES256ZipPassword"
        Me.chkAES256ZipPassword.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'chkDisableLessSecureRegistration
        '
        resources.ApplyResources(Me.chkDisableLessSecureRegistration, "chkDisableLessSecureRegistration")
        Me.chkDisableLessSecureRegistration.Name = "chkDisableLessSecureRegistration"
        Me.chkDisableLessSecureRegistration.UseVisualStyleBackColor = True
        '
        'nudActivityLimit
        '
        Me.nudActivityLimit.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudActivityLimit, "nudActivityLimit")
        Me.nudActivityLimit.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.nudActivityLimit.Name = "nudActivityLimit"
        '
        'btnClearCredentialsFromAllReaders
        '
        resources.ApplyResources(Me.btnClearCredentialsFromAllReaders, "btnClearCredentialsFromAllReaders")
        Me.btnClearCredentialsFromAllReaders.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnClearCredentialsFromAllReaders.Name = "btnClearCredentialsFromAllReaders"
        Me.btnClearCredentialsFromAllReaders.UseVisualStyleBackColor = False
        '
        'btnNow
        '
        resources.ApplyResources(Me.btnNow, "btnNow")
        Me.btnNow.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnNow.Name = "btnNow"
        Me.btnNow.UseVisualStyleBackColor = False
        '
        'dtpSynchronizedResetTime
        '
        resources.ApplyResources(Me.dtpSynchronizedResetTime, "dtpSynchronizedResetTime")
        Me.dtpSynchronizedResetTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpSynchronizedResetTime.Name = "dtpSynchronizedResetTime"
        Me.dtpSynchronizedResetTime.ShowUpDown = True
        '
        'dtpSynchronizedResetDate
        '
        resources.ApplyResources(Me.dtpSynchronizedResetDate, "dtpSynchronizedResetDate")
        Me.dtpSynchronizedResetDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpSynchronizedResetDate.Name = "dtpSynchronizedResetDate"
        Me.dtpSynchronizedResetDate.ShowUpDown = True
        '
        'btnResetSynchronizedData
        '
        resources.ApplyResources(Me.btnResetSynchronizedData, "btnResetSynchronizedData")
        Me.btnResetSynchronizedData.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnResetSynchronizedData.Name = "btnResetSynchronizedData"
        Me.btnResetSynchronizedData.UseVisualStyleBackColor = False
        '
        'chkEnableServerVersionCache
        '
        resources.ApplyResources(Me.chkEnableServerVersionCache, "chkEnableServerVersionCache")
        Me.chkEnableServerVersionCache.Name = "chkEnableServerVersionCache"
        Me.chkEnableServerVersionCache.UseVisualStyleBackColor = True
        '
        'chkFillInBadBadgeScans
        '
        resources.ApplyResources(Me.chkFillInBadBadgeScans, "chkFillInBadBadgeScans")
        Me.chkFillInBadBadgeScans.Checked = True
        Me.chkFillInBadBadgeScans.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFillInBadBadgeScans.Name = "chkFillInBadBadgeScans"
        Me.chkFillInBadBadgeScans.UseVisualStyleBackColor = True
        '
        'chkReaderUseCredential
        '
        resources.ApplyResources(Me.chkReaderUseCredential, "chkReaderUseCredential")
        Me.chkReaderUseCredential.Name = "chkReaderUseCredential"
        Me.chkReaderUseCredential.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.picLoadBuildingDefaultData)
        Me.GroupBox2.Controls.Add(Me.btnClearHandheldDefaultData)
        Me.GroupBox2.Controls.Add(Me.lblReaderDefaultDataStatus)
        Me.GroupBox2.Controls.Add(Me.btnBuildReaderDefaultData)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'picLoadBuildingDefaultData
        '
        resources.ApplyResources(Me.picLoadBuildingDefaultData, "picLoadBuildingDefaultData")
        Me.picLoadBuildingDefaultData.Name = "picLoadBuildingDefaultData"
        Me.picLoadBuildingDefaultData.TabStop = False
        '
        'btnClearHandheldDefaultData
        '
        Me.btnClearHandheldDefaultData.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnClearHandheldDefaultData, "btnClearHandheldDefaultData")
        Me.btnClearHandheldDefaultData.Name = "btnClearHandheldDefaultData"
        Me.btnClearHandheldDefaultData.UseVisualStyleBackColor = False
        '
        'lblReaderDefaultDataStatus
        '
        resources.ApplyResources(Me.lblReaderDefaultDataStatus, "lblReaderDefaultDataStatus")
        Me.lblReaderDefaultDataStatus.Name = "lblReaderDefaultDataStatus"
        '
        'btnBuildReaderDefaultData
        '
        Me.btnBuildReaderDefaultData.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnBuildReaderDefaultData, "btnBuildReaderDefaultData")
        Me.btnBuildReaderDefaultData.Name = "btnBuildReaderDefaultData"
        Me.btnBuildReaderDefaultData.UseVisualStyleBackColor = False
        '
        'grbSimpleVisitor
        '
        Me.grbSimpleVisitor.Controls.Add(Me.btnSimpleVisitorSSLCert)
        Me.grbSimpleVisitor.Controls.Add(Me.chkSimpleVisitorEnableHelp)
        Me.grbSimpleVisitor.Controls.Add(Me.Label10)
        Me.grbSimpleVisitor.Controls.Add(Me.txtSimpleVisitorSSL)
        resources.ApplyResources(Me.grbSimpleVisitor, "grbSimpleVisitor")
        Me.grbSimpleVisitor.Name = "grbSimpleVisitor"
        Me.grbSimpleVisitor.TabStop = False
        '
        'btnSimpleVisitorSSLCert
        '
        Me.btnSimpleVisitorSSLCert.Image = Global.XPressEntryServer.My.Resources.Resources.unlock_dark
        resources.ApplyResources(Me.btnSimpleVisitorSSLCert, "btnSimpleVisitorSSLCert")
        Me.btnSimpleVisitorSSLCert.Name = "btnSimpleVisitorSSLCert"
        Me.btnSimpleVisitorSSLCert.UseVisualStyleBackColor = True
        '
        'chkSimpleVisitorEnableHelp
        '
        resources.ApplyResources(Me.chkSimpleVisitorEnableHelp, "chkSimpleVisitorEnableHelp")
        Me.chkSimpleVisitorEnableHelp.Name = "chkSimpleVisitorEnableHelp"
        Me.chkSimpleVisitorEnableHelp.UseVisualStyleBackColor = True
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'txtSimpleVisitorSSL
        '
        resources.ApplyResources(Me.txtSimpleVisitorSSL, "txtSimpleVisitorSSL")
        Me.txtSimpleVisitorSSL.Name = "txtSimpleVisitorSSL"
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox3)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox1)
        Me.FlowLayoutPanel1.Controls.Add(Me.GroupBox2)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbSimpleVisitor)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbDebugData)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkQueueHandheldLastUpdates)
        Me.GroupBox3.Controls.Add(Me.chkPairBadgeActivities)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.nudCacheAgeLimit)
        Me.GroupBox3.Controls.Add(Me.btnAddDebugForCache)
        Me.GroupBox3.Controls.Add(Me.chkDebugEnabledTableCache)
        Me.GroupBox3.Controls.Add(Me.cboDebugHTTPCacheTable)
        Me.GroupBox3.Controls.Add(Me.btnClearHTTPCache)
        Me.GroupBox3.Controls.Add(Me.btnDumpHTTPCache)
        Me.GroupBox3.Controls.Add(Me.txtUserFieldsNotToSync)
        Me.GroupBox3.Controls.Add(Me.Label43)
        Me.GroupBox3.Controls.Add(Me.chkSendUsersWithoutBadgesToHandhelds)
        Me.GroupBox3.Controls.Add(Me.Label53)
        Me.GroupBox3.Controls.Add(Me.nudUsersLimit)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'chkQueueHandheldLastUpdates
        '
        resources.ApplyResources(Me.chkQueueHandheldLastUpdates, "chkQueueHandheldLastUpdates")
        Me.chkQueueHandheldLastUpdates.Checked = True
        Me.chkQueueHandheldLastUpdates.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkQueueHandheldLastUpdates.Name = "chkQueueHandheldLastUpdates"
        Me.chkQueueHandheldLastUpdates.UseVisualStyleBackColor = True
        '
        'chkPairBadgeActivities
        '
        resources.ApplyResources(Me.chkPairBadgeActivities, "chkPairBadgeActivities")
        Me.chkPairBadgeActivities.Name = "chkPairBadgeActivities"
        Me.chkPairBadgeActivities.UseVisualStyleBackColor = True
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'nudCacheAgeLimit
        '
        Me.nudCacheAgeLimit.Increment = New Decimal(New Integer() {100, 0, 0, 0})
        resources.ApplyResources(Me.nudCacheAgeLimit, "nudCacheAgeLimit")
        Me.nudCacheAgeLimit.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.nudCacheAgeLimit.Name = "nudCacheAgeLimit"
        '
        'btnAddDebugForCache
        '
        resources.ApplyResources(Me.btnAddDebugForCache, "btnAddDebugForCache")
        Me.btnAddDebugForCache.Name = "btnAddDebugForCache"
        Me.btnAddDebugForCache.UseVisualStyleBackColor = True
        '
        'chkDebugEnabledTableCache
        '
        resources.ApplyResources(Me.chkDebugEnabledTableCache, "chkDebugEnabledTableCache")
        Me.chkDebugEnabledTableCache.Name = "chkDebugEnabledTableCache"
        Me.chkDebugEnabledTableCache.UseVisualStyleBackColor = True
        '
        'cboDebugHTTPCacheTable
        '
        Me.cboDebugHTTPCacheTable.FormattingEnabled = True
        resources.ApplyResources(Me.cboDebugHTTPCacheTable, "cboDebugHTTPCacheTable")
        Me.cboDebugHTTPCacheTable.Name = "cboDebugHTTPCacheTable"
        '
        'btnClearHTTPCache
        '
        resources.ApplyResources(Me.btnClearHTTPCache, "btnClearHTTPCache")
        Me.btnClearHTTPCache.Name = "btnClearHTTPCache"
        Me.btnClearHTTPCache.UseVisualStyleBackColor = True
        '
        'btnDumpHTTPCache
        '
        resources.ApplyResources(Me.btnDumpHTTPCache, "btnDumpHTTPCache")
        Me.btnDumpHTTPCache.Name = "btnDumpHTTPCache"
        Me.btnDumpHTTPCache.UseVisualStyleBackColor = True
        '
        'grbDebugData
        '
        Me.grbDebugData.Controls.Add(Me.txtDEBUGTableName)
        Me.grbDebugData.Controls.Add(Me.btnDEBUGDeleteXUsers)
        Me.grbDebugData.Controls.Add(Me.nudDebugNumRecords)
        Me.grbDebugData.Controls.Add(Me.btnDEBUGRestoreXUsers)
        resources.ApplyResources(Me.grbDebugData, "grbDebugData")
        Me.grbDebugData.Name = "grbDebugData"
        Me.grbDebugData.TabStop = False
        '
        'txtDEBUGTableName
        '
        resources.ApplyResources(Me.txtDEBUGTableName, "txtDEBUGTableName")
        Me.txtDEBUGTableName.Name = "txtDEBUGTableName"
        '
        'btnDEBUGDeleteXUsers
        '
        resources.ApplyResources(Me.btnDEBUGDeleteXUsers, "btnDEBUGDeleteXUsers")
        Me.btnDEBUGDeleteXUsers.Name = "btnDEBUGDeleteXUsers"
        Me.btnDEBUGDeleteXUsers.Tag = "Delete NUM_RECORDS TABLE_NAME"
        Me.btnDEBUGDeleteXUsers.UseVisualStyleBackColor = True
        '
        'nudDebugNumRecords
        '
        resources.ApplyResources(Me.nudDebugNumRecords, "nudDebugNumRecords")
        Me.nudDebugNumRecords.Maximum = New Decimal(New Integer() {10000000, 0, 0, 0})
        Me.nudDebugNumRecords.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDebugNumRecords.Name = "nudDebugNumRecords"
        Me.nudDebugNumRecords.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnDEBUGRestoreXUsers
        '
        resources.ApplyResources(Me.btnDEBUGRestoreXUsers, "btnDEBUGRestoreXUsers")
        Me.btnDEBUGRestoreXUsers.Name = "btnDEBUGRestoreXUsers"
        Me.btnDEBUGRestoreXUsers.Tag = "Restore NUM_RECORDS TABLE_NAME"
        Me.btnDEBUGRestoreXUsers.UseVisualStyleBackColor = True
        '
        'frmServiceSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmServiceSettings"
        CType(Me.nudUsersLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudActivityLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.picLoadBuildingDefaultData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbSimpleVisitor.ResumeLayout(False)
        Me.grbSimpleVisitor.PerformLayout()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudCacheAgeLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbDebugData.ResumeLayout(False)
        Me.grbDebugData.PerformLayout()
        CType(Me.nudDebugNumRecords, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents nudUsersLimit As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents txtUserFieldsNotToSync As System.Windows.Forms.TextBox
    Friend WithEvents chkSendUsersWithoutBadgesToHandhelds As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnNow As System.Windows.Forms.Button
    Friend WithEvents dtpSynchronizedResetTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpSynchronizedResetDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents btnResetSynchronizedData As System.Windows.Forms.Button
    Friend WithEvents chkReaderUseCredential As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents picLoadBuildingDefaultData As System.Windows.Forms.PictureBox
    Friend WithEvents btnClearHandheldDefaultData As System.Windows.Forms.Button
    Friend WithEvents lblReaderDefaultDataStatus As System.Windows.Forms.Label
    Friend WithEvents btnBuildReaderDefaultData As System.Windows.Forms.Button
    Friend WithEvents grbSimpleVisitor As System.Windows.Forms.GroupBox
    Friend WithEvents btnSimpleVisitorSSLCert As System.Windows.Forms.Button
    Friend WithEvents chkSimpleVisitorEnableHelp As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtSimpleVisitorSSL As System.Windows.Forms.TextBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnClearCredentialsFromAllReaders As System.Windows.Forms.Button
    Friend WithEvents chkDisableLessSecureRegistration As System.Windows.Forms.CheckBox
    Friend WithEvents chkFillInBadBadgeScans As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnableServerVersionCache As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nudActivityLimit As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAES256ZipPassword As System.Windows.Forms.CheckBox
    Friend WithEvents btnDumpHTTPCache As System.Windows.Forms.Button
    Friend WithEvents btnClearHTTPCache As System.Windows.Forms.Button
    Friend WithEvents cboDebugHTTPCacheTable As System.Windows.Forms.ComboBox
    Friend WithEvents chkDebugEnabledTableCache As System.Windows.Forms.CheckBox
    Friend WithEvents btnAddDebugForCache As System.Windows.Forms.Button
    Friend WithEvents btnDEBUGRestoreXUsers As System.Windows.Forms.Button
    Friend WithEvents grbDebugData As System.Windows.Forms.GroupBox
    Friend WithEvents nudDebugNumRecords As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnDEBUGDeleteXUsers As System.Windows.Forms.Button
    Friend WithEvents txtDEBUGTableName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nudCacheAgeLimit As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkPairBadgeActivities As System.Windows.Forms.CheckBox
    Friend WithEvents chkSHA256Only As System.Windows.Forms.CheckBox
    Friend WithEvents chkValidateBadgeData As System.Windows.Forms.CheckBox
    Friend WithEvents chkQueueHandheldLastUpdates As System.Windows.Forms.CheckBox
End Class
