<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmHoneywellMaxProDataManager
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
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtHostURL = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtClientSecret = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox()
        Me.chkVerboseLog = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudPageSize = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cboSiteSelected = New System.Windows.Forms.ComboBox()
        Me.nudPicturesPerUpdate = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudStartIndex = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkCustomSync = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.nudRecordsCount = New System.Windows.Forms.NumericUpDown()
        Me.chkDataProtect = New System.Windows.Forms.CheckBox()
        Me.txtClientID = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPicturesPerUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudStartIndex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudRecordsCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 404)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(726, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(32, 357)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(194, 357)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(101, 357)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(29, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(45, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "Host Url"
        '
        'txtHostURL
        '
        Me.txtHostURL.Location = New System.Drawing.Point(123, 25)
        Me.txtHostURL.Name = "txtHostURL"
        Me.txtHostURL.Size = New System.Drawing.Size(307, 20)
        Me.txtHostURL.TabIndex = 50
        Me.txtHostURL.Text = "hbt.api-beta.honeywell.com"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(29, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "User Name"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(123, 58)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(175, 20)
        Me.txtUserName.TabIndex = 52
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(123, 91)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(175, 20)
        Me.txtPassword.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(29, 95)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "Password"
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(123, 124)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAPIKey.Size = New System.Drawing.Size(307, 20)
        Me.txtAPIKey.TabIndex = 56
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(29, 128)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 13)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Consumer Key"
        '
        'txtClientSecret
        '
        Me.txtClientSecret.Location = New System.Drawing.Point(123, 198)
        Me.txtClientSecret.Name = "txtClientSecret"
        Me.txtClientSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtClientSecret.Size = New System.Drawing.Size(307, 20)
        Me.txtClientSecret.TabIndex = 58
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(29, 201)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(67, 13)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Client Secret"
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Checked = True
        Me.chkDownloadPictures.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDownloadPictures.Location = New System.Drawing.Point(446, 60)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDownloadPictures.Size = New System.Drawing.Size(115, 17)
        Me.chkDownloadPictures.TabIndex = 193
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'chkVerboseLog
        '
        Me.chkVerboseLog.AutoSize = True
        Me.chkVerboseLog.Location = New System.Drawing.Point(446, 24)
        Me.chkVerboseLog.Name = "chkVerboseLog"
        Me.chkVerboseLog.Size = New System.Drawing.Size(111, 17)
        Me.chkVerboseLog.TabIndex = 192
        Me.chkVerboseLog.Text = "Verbose API Data"
        Me.chkVerboseLog.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(29, 309)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(55, 13)
        Me.Label7.TabIndex = 195
        Me.Label7.Text = "Page Size"
        '
        'nudPageSize
        '
        Me.nudPageSize.Location = New System.Drawing.Point(123, 305)
        Me.nudPageSize.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudPageSize.Name = "nudPageSize"
        Me.nudPageSize.Size = New System.Drawing.Size(73, 20)
        Me.nudPageSize.TabIndex = 194
        Me.nudPageSize.Value = New Decimal(New Integer() {500, 0, 0, 0})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(29, 241)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(25, 13)
        Me.Label8.TabIndex = 198
        Me.Label8.Text = "Site"
        '
        'cboSiteSelected
        '
        Me.cboSiteSelected.FormattingEnabled = True
        Me.cboSiteSelected.Location = New System.Drawing.Point(123, 237)
        Me.cboSiteSelected.Name = "cboSiteSelected"
        Me.cboSiteSelected.Size = New System.Drawing.Size(307, 21)
        Me.cboSiteSelected.TabIndex = 202
        '
        'nudPicturesPerUpdate
        '
        Me.nudPicturesPerUpdate.Location = New System.Drawing.Point(547, 93)
        Me.nudPicturesPerUpdate.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudPicturesPerUpdate.Name = "nudPicturesPerUpdate"
        Me.nudPicturesPerUpdate.Size = New System.Drawing.Size(92, 20)
        Me.nudPicturesPerUpdate.TabIndex = 204
        Me.nudPicturesPerUpdate.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(444, 97)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 13)
        Me.Label6.TabIndex = 203
        Me.Label6.Text = "Pictures Per Update"
        '
        'nudStartIndex
        '
        Me.nudStartIndex.Location = New System.Drawing.Point(123, 274)
        Me.nudStartIndex.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudStartIndex.Name = "nudStartIndex"
        Me.nudStartIndex.Size = New System.Drawing.Size(92, 20)
        Me.nudStartIndex.TabIndex = 206
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(29, 276)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(58, 13)
        Me.Label9.TabIndex = 205
        Me.Label9.Text = "Start Index"
        '
        'chkCustomSync
        '
        Me.chkCustomSync.AutoSize = True
        Me.chkCustomSync.Checked = True
        Me.chkCustomSync.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCustomSync.Location = New System.Drawing.Point(6, 39)
        Me.chkCustomSync.Name = "chkCustomSync"
        Me.chkCustomSync.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkCustomSync.Size = New System.Drawing.Size(202, 17)
        Me.chkCustomSync.TabIndex = 207
        Me.chkCustomSync.Text = "Apply start index only for custom sync"
        Me.chkCustomSync.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.nudRecordsCount)
        Me.GroupBox1.Controls.Add(Me.chkCustomSync)
        Me.GroupBox1.Location = New System.Drawing.Point(447, 124)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(223, 100)
        Me.GroupBox1.TabIndex = 208
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Custom Sync"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(11, 74)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(78, 13)
        Me.Label10.TabIndex = 209
        Me.Label10.Text = "Records Count"
        '
        'nudRecordsCount
        '
        Me.nudRecordsCount.Location = New System.Drawing.Point(130, 72)
        Me.nudRecordsCount.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.nudRecordsCount.Name = "nudRecordsCount"
        Me.nudRecordsCount.Size = New System.Drawing.Size(73, 20)
        Me.nudRecordsCount.TabIndex = 208
        Me.nudRecordsCount.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'chkDataProtect
        '
        Me.chkDataProtect.AutoSize = True
        Me.chkDataProtect.Location = New System.Drawing.Point(308, 93)
        Me.chkDataProtect.Name = "chkDataProtect"
        Me.chkDataProtect.Size = New System.Drawing.Size(122, 17)
        Me.chkDataProtect.TabIndex = 209
        Me.chkDataProtect.Text = "Enable Data Protect"
        Me.chkDataProtect.UseVisualStyleBackColor = True
        '
        'txtClientID
        '
        Me.txtClientID.Location = New System.Drawing.Point(123, 161)
        Me.txtClientID.Name = "txtClientID"
        Me.txtClientID.Size = New System.Drawing.Size(307, 20)
        Me.txtClientID.TabIndex = 211
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(29, 164)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(47, 13)
        Me.Label11.TabIndex = 210
        Me.Label11.Text = "Client ID"
        '
        'frmHoneywellMaxProDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(726, 453)
        Me.Controls.Add(Me.txtClientID)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.chkDataProtect)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.nudStartIndex)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.nudPicturesPerUpdate)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cboSiteSelected)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.nudPageSize)
        Me.Controls.Add(Me.chkDownloadPictures)
        Me.Controls.Add(Me.chkVerboseLog)
        Me.Controls.Add(Me.txtClientSecret)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtAPIKey)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtHostURL)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(415, 265)
        Me.Name = "frmHoneywellMaxProDataManager"
        Me.ShowIcon = False
        Me.Text = "MaxPro Data Manager Setup"
        CType(Me.nudPageSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPicturesPerUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudStartIndex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudRecordsCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtHostURL As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAPIKey As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtClientSecret As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chkDownloadPictures As System.Windows.Forms.CheckBox
    Friend WithEvents chkVerboseLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudPageSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cboSiteSelected As System.Windows.Forms.ComboBox
    Friend WithEvents nudPicturesPerUpdate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents nudStartIndex As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkCustomSync As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nudRecordsCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkDataProtect As System.Windows.Forms.CheckBox
    Friend WithEvents txtClientID As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
End Class
