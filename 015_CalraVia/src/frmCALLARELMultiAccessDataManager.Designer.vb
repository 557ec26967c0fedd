<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCALLARELMultiAccessDataManager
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCALLARELMultiAccessDataManager))
        Me.lblServerIP = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblClientID = New System.Windows.Forms.Label()
        Me.lblClientSecret = New System.Windows.Forms.Label()
        Me.txtClientID = New System.Windows.Forms.TextBox()
        Me.txtClientSecret = New System.Windows.Forms.TextBox()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.lblPageSize = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.lblServerSettings = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkUseHTTPS = New System.Windows.Forms.CheckBox()
        Me.chkVerboseAPIData = New System.Windows.Forms.CheckBox()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblServerIP
        '
        Me.lblServerIP.AutoSize = True
        Me.lblServerIP.Location = New System.Drawing.Point(12, 45)
        Me.lblServerIP.Name = "lblServerIP"
        Me.lblServerIP.Size = New System.Drawing.Size(51, 13)
        Me.lblServerIP.TabIndex = 0
        Me.lblServerIP.Text = "Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Location = New System.Drawing.Point(69, 41)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(180, 20)
        Me.txtServerIP.TabIndex = 2
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Location = New System.Drawing.Point(12, 105)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(107, 35)
        Me.btnTestConnect.TabIndex = 3
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(144, 106)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(105, 35)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(12, 162)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(44, 16)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "Status"
        '
        'lblClientID
        '
        Me.lblClientID.AutoSize = True
        Me.lblClientID.Location = New System.Drawing.Point(301, 45)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.Size = New System.Drawing.Size(47, 13)
        Me.lblClientID.TabIndex = 6
        Me.lblClientID.Text = "Client ID"
        '
        'lblClientSecret
        '
        Me.lblClientSecret.AutoSize = True
        Me.lblClientSecret.Location = New System.Drawing.Point(281, 81)
        Me.lblClientSecret.Name = "lblClientSecret"
        Me.lblClientSecret.Size = New System.Drawing.Size(67, 13)
        Me.lblClientSecret.TabIndex = 7
        Me.lblClientSecret.Text = "Client Secret"
        '
        'txtClientID
        '
        Me.txtClientID.Location = New System.Drawing.Point(354, 41)
        Me.txtClientID.Name = "txtClientID"
        Me.txtClientID.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClientID.Size = New System.Drawing.Size(181, 20)
        Me.txtClientID.TabIndex = 8
        '
        'txtClientSecret
        '
        Me.txtClientSecret.Location = New System.Drawing.Point(354, 77)
        Me.txtClientSecret.Name = "txtClientSecret"
        Me.txtClientSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClientSecret.Size = New System.Drawing.Size(181, 20)
        Me.txtClientSecret.TabIndex = 9
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(354, 113)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(60, 20)
        Me.nudPageSize.TabIndex = 10
        '
        'lblPageSize
        '
        Me.lblPageSize.AutoSize = True
        Me.lblPageSize.Location = New System.Drawing.Point(293, 117)
        Me.lblPageSize.Name = "lblPageSize"
        Me.lblPageSize.Size = New System.Drawing.Size(55, 13)
        Me.lblPageSize.TabIndex = 11
        Me.lblPageSize.Text = "Page Size"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(37, 77)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(26, 13)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Port"
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(69, 73)
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(74, 20)
        Me.nudPort.TabIndex = 13
        '
        'lblServerSettings
        '
        Me.lblServerSettings.AutoSize = True
        Me.lblServerSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServerSettings.Location = New System.Drawing.Point(12, 13)
        Me.lblServerSettings.Name = "lblServerSettings"
        Me.lblServerSettings.Size = New System.Drawing.Size(113, 16)
        Me.lblServerSettings.TabIndex = 14
        Me.lblServerSettings.Text = "Server Settings"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(284, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 16)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "API Settings"
        '
        'chkUseHTTPS
        '
        Me.chkUseHTTPS.AutoSize = True
        Me.chkUseHTTPS.Location = New System.Drawing.Point(165, 75)
        Me.chkUseHTTPS.Name = "chkUseHTTPS"
        Me.chkUseHTTPS.Size = New System.Drawing.Size(84, 17)
        Me.chkUseHTTPS.TabIndex = 16
        Me.chkUseHTTPS.Text = "Use HTTPS"
        Me.chkUseHTTPS.UseVisualStyleBackColor = True
        '
        'chkVerboseAPIData
        '
        Me.chkVerboseAPIData.AutoSize = True
        Me.chkVerboseAPIData.Location = New System.Drawing.Point(424, 115)
        Me.chkVerboseAPIData.Name = "chkVerboseAPIData"
        Me.chkVerboseAPIData.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseAPIData.TabIndex = 17
        Me.chkVerboseAPIData.Text = "Verbose API Data"
        Me.chkVerboseAPIData.UseVisualStyleBackColor = True
        '
        'frmCALLARELMultiAccessDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(547, 296)
        Me.Controls.Add(Me.chkVerboseAPIData)
        Me.Controls.Add(Me.chkUseHTTPS)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblServerSettings)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblPageSize)
        Me.Controls.Add(Me.nudPageSize)
        Me.Controls.Add(Me.txtClientSecret)
        Me.Controls.Add(Me.txtClientID)
        Me.Controls.Add(Me.lblClientSecret)
        Me.Controls.Add(Me.lblClientID)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.txtServerIP)
        Me.Controls.Add(Me.lblServerIP)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmCALLARELMultiAccessDataManager"
        Me.Text = "CALLARELMultiAccess Data Manager"
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServerIP As Label
    Friend WithEvents txtServerIP As TextBox
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblClientID As Label
    Friend WithEvents lblClientSecret As Label
    Friend WithEvents txtClientID As TextBox
    Friend WithEvents txtClientSecret As TextBox
    Friend WithEvents nudPageSize As NumericUpDown
    Friend WithEvents lblPageSize As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents nudPort As NumericUpDown
    Friend WithEvents lblServerSettings As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents chkUseHTTPS As CheckBox
    Friend WithEvents chkVerboseAPIData As CheckBox
End Class
