<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGallagherDataManager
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
        Me.txtHostname = New System.Windows.Forms.TextBox()
        Me.lblHostName = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.lblAPIKey = New System.Windows.Forms.Label()
        Me.lblPaginationSize = New System.Windows.Forms.Label()
        Me.nudPaginationSize = New System.Windows.Forms.NumericUpDown()
        Me.txtPhotoFieldName = New System.Windows.Forms.TextBox()
        Me.lblPhotoFieldName = New System.Windows.Forms.Label()
        Me.chkDebugLog = New System.Windows.Forms.CheckBox()
        Me.chkSendEvent = New System.Windows.Forms.CheckBox()
        Me.chkEnableOccupancyUpdate = New System.Windows.Forms.CheckBox()
        Me.CtlCustomFields1 = New DataManagerBase.ctlCustomFields()
        Me.chkVerboseApiData = New System.Windows.Forms.CheckBox()
        CType(Me.nudPaginationSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtHostname
        '
        Me.txtHostname.Location = New System.Drawing.Point(92, 9)
        Me.txtHostname.Name = "txtHostname"
        Me.txtHostname.Size = New System.Drawing.Size(223, 20)
        Me.txtHostname.TabIndex = 56
        '
        'lblHostName
        '
        Me.lblHostName.AutoSize = True
        Me.lblHostName.Location = New System.Drawing.Point(6, 12)
        Me.lblHostName.Name = "lblHostName"
        Me.lblHostName.Size = New System.Drawing.Size(80, 13)
        Me.lblHostName.TabIndex = 55
        Me.lblHostName.Text = "Hostname or IP"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(101, 358)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 54
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 358)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 53
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 358)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 52
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 401)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(800, 49)
        Me.lblStatus.TabIndex = 51
        Me.lblStatus.Text = "Status"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(92, 35)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(223, 20)
        Me.txtPort.TabIndex = 58
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(6, 38)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(26, 13)
        Me.lblPort.TabIndex = 57
        Me.lblPort.Text = "Port"
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(92, 61)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAPIKey.Size = New System.Drawing.Size(223, 20)
        Me.txtAPIKey.TabIndex = 60
        '
        'lblAPIKey
        '
        Me.lblAPIKey.AutoSize = True
        Me.lblAPIKey.Location = New System.Drawing.Point(6, 64)
        Me.lblAPIKey.Name = "lblAPIKey"
        Me.lblAPIKey.Size = New System.Drawing.Size(45, 13)
        Me.lblAPIKey.TabIndex = 59
        Me.lblAPIKey.Text = "API Key"
        '
        'lblPaginationSize
        '
        Me.lblPaginationSize.AutoSize = True
        Me.lblPaginationSize.Location = New System.Drawing.Point(379, 18)
        Me.lblPaginationSize.Name = "lblPaginationSize"
        Me.lblPaginationSize.Size = New System.Drawing.Size(80, 13)
        Me.lblPaginationSize.TabIndex = 61
        Me.lblPaginationSize.Text = "Pagination Size"
        '
        'nudPaginationSize
        '
        Me.nudPaginationSize.Location = New System.Drawing.Point(482, 14)
        Me.nudPaginationSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPaginationSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPaginationSize.Name = "nudPaginationSize"
        Me.nudPaginationSize.Size = New System.Drawing.Size(79, 20)
        Me.nudPaginationSize.TabIndex = 62
        Me.nudPaginationSize.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'txtPhotoFieldName
        '
        Me.txtPhotoFieldName.Location = New System.Drawing.Point(482, 40)
        Me.txtPhotoFieldName.Name = "txtPhotoFieldName"
        Me.txtPhotoFieldName.Size = New System.Drawing.Size(207, 20)
        Me.txtPhotoFieldName.TabIndex = 64
        '
        'lblPhotoFieldName
        '
        Me.lblPhotoFieldName.AutoSize = True
        Me.lblPhotoFieldName.Location = New System.Drawing.Point(379, 44)
        Me.lblPhotoFieldName.Name = "lblPhotoFieldName"
        Me.lblPhotoFieldName.Size = New System.Drawing.Size(91, 13)
        Me.lblPhotoFieldName.TabIndex = 63
        Me.lblPhotoFieldName.Text = "Photo Field Name"
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.Location = New System.Drawing.Point(214, 102)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(135, 17)
        Me.chkDebugLog.TabIndex = 65
        Me.chkDebugLog.Text = "Enable Debug Logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'chkSendEvent
        '
        Me.chkSendEvent.AutoSize = True
        Me.chkSendEvent.Checked = True
        Me.chkSendEvent.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSendEvent.Location = New System.Drawing.Point(12, 102)
        Me.chkSendEvent.Name = "chkSendEvent"
        Me.chkSendEvent.Size = New System.Drawing.Size(133, 17)
        Me.chkSendEvent.TabIndex = 66
        Me.chkSendEvent.Text = "Enable Event on Scan"
        Me.chkSendEvent.UseVisualStyleBackColor = True
        '
        'chkEnableOccupancyUpdate
        '
        Me.chkEnableOccupancyUpdate.AutoSize = True
        Me.chkEnableOccupancyUpdate.Checked = True
        Me.chkEnableOccupancyUpdate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnableOccupancyUpdate.Location = New System.Drawing.Point(12, 125)
        Me.chkEnableOccupancyUpdate.Name = "chkEnableOccupancyUpdate"
        Me.chkEnableOccupancyUpdate.Size = New System.Drawing.Size(184, 17)
        Me.chkEnableOccupancyUpdate.TabIndex = 67
        Me.chkEnableOccupancyUpdate.Text = "Enable Location Update on Scan"
        Me.chkEnableOccupancyUpdate.UseVisualStyleBackColor = True
        '
        'CtlCustomFields1
        '
        Me.CtlCustomFields1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CtlCustomFields1.Location = New System.Drawing.Point(9, 157)
        Me.CtlCustomFields1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.CtlCustomFields1.Name = "CtlCustomFields1"
        Me.CtlCustomFields1.Size = New System.Drawing.Size(780, 192)
        Me.CtlCustomFields1.TabIndex = 130
        '
        'chkVerboseApiData
        '
        Me.chkVerboseApiData.AutoSize = True
        Me.chkVerboseApiData.Location = New System.Drawing.Point(214, 125)
        Me.chkVerboseApiData.Name = "chkVerboseApiData"
        Me.chkVerboseApiData.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseApiData.TabIndex = 131
        Me.chkVerboseApiData.Text = "Verbose API Data"
        Me.chkVerboseApiData.UseVisualStyleBackColor = True
        '
        'frmGallagherDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.chkVerboseApiData)
        Me.Controls.Add(Me.CtlCustomFields1)
        Me.Controls.Add(Me.chkEnableOccupancyUpdate)
        Me.Controls.Add(Me.chkSendEvent)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.txtPhotoFieldName)
        Me.Controls.Add(Me.lblPhotoFieldName)
        Me.Controls.Add(Me.nudPaginationSize)
        Me.Controls.Add(Me.lblPaginationSize)
        Me.Controls.Add(Me.txtAPIKey)
        Me.Controls.Add(Me.lblAPIKey)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.txtHostname)
        Me.Controls.Add(Me.lblHostName)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "frmGallagherDataManager"
        Me.ShowIcon = False
        Me.Text = "Gallagher Data Manager"
        CType(Me.nudPaginationSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtHostname As System.Windows.Forms.TextBox
    Friend WithEvents lblHostName As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents lblPort As Label
    Friend WithEvents txtAPIKey As TextBox
    Friend WithEvents lblAPIKey As Label
    Friend WithEvents lblPaginationSize As Label
    Friend WithEvents nudPaginationSize As NumericUpDown
    Friend WithEvents txtPhotoFieldName As TextBox
    Friend WithEvents lblPhotoFieldName As Label
    Friend WithEvents chkDebugLog As CheckBox
    Friend WithEvents chkSendEvent As CheckBox
    Friend WithEvents chkEnableOccupancyUpdate As CheckBox
    Friend WithEvents CtlCustomFields1 As DataManagerBase.ctlCustomFields
    Friend WithEvents chkVerboseApiData As CheckBox
End Class
