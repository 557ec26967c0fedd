<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmZenbebexDataManager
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
        Me.ConnectionEditFields = New System.Windows.Forms.Panel
        Me.chkOnlyCardholdersWithBadges = New System.Windows.Forms.CheckBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.nudPicturesPerBatch = New System.Windows.Forms.NumericUpDown
        Me.chkDownloadDoors = New System.Windows.Forms.CheckBox
        Me.chkSubscribeToEvents = New System.Windows.Forms.CheckBox
        Me.chkDBPull = New System.Windows.Forms.CheckBox
        Me.chkDownloadPictures = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cboDefaultZone = New System.Windows.Forms.ComboBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOkay = New System.Windows.Forms.Button
        Me.txtDataDirectory = New System.Windows.Forms.TextBox
        Me.label17 = New System.Windows.Forms.Label
        Me.label5 = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.label4 = New System.Windows.Forms.Label
        Me.txtDBLogin = New System.Windows.Forms.TextBox
        Me.label3 = New System.Windows.Forms.Label
        Me.txtDBName = New System.Windows.Forms.TextBox
        Me.label2 = New System.Windows.Forms.Label
        Me.txtDBHostname = New System.Windows.Forms.TextBox
        Me.label1 = New System.Windows.Forms.Label
        Me.txtSPHostname = New System.Windows.Forms.TextBox
        Me.ConnectionEditFields.SuspendLayout()
        CType(Me.nudPicturesPerBatch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ConnectionEditFields
        '
        Me.ConnectionEditFields.Controls.Add(Me.chkOnlyCardholdersWithBadges)
        Me.ConnectionEditFields.Controls.Add(Me.Label7)
        Me.ConnectionEditFields.Controls.Add(Me.nudPicturesPerBatch)
        Me.ConnectionEditFields.Controls.Add(Me.chkDownloadDoors)
        Me.ConnectionEditFields.Controls.Add(Me.chkSubscribeToEvents)
        Me.ConnectionEditFields.Controls.Add(Me.chkDBPull)
        Me.ConnectionEditFields.Controls.Add(Me.chkDownloadPictures)
        Me.ConnectionEditFields.Controls.Add(Me.Label6)
        Me.ConnectionEditFields.Controls.Add(Me.cboDefaultZone)
        Me.ConnectionEditFields.Controls.Add(Me.btnCancel)
        Me.ConnectionEditFields.Controls.Add(Me.btnOkay)
        Me.ConnectionEditFields.Controls.Add(Me.txtDataDirectory)
        Me.ConnectionEditFields.Controls.Add(Me.label17)
        Me.ConnectionEditFields.Controls.Add(Me.label5)
        Me.ConnectionEditFields.Controls.Add(Me.txtPassword)
        Me.ConnectionEditFields.Controls.Add(Me.label4)
        Me.ConnectionEditFields.Controls.Add(Me.txtDBLogin)
        Me.ConnectionEditFields.Controls.Add(Me.label3)
        Me.ConnectionEditFields.Controls.Add(Me.txtDBName)
        Me.ConnectionEditFields.Controls.Add(Me.label2)
        Me.ConnectionEditFields.Controls.Add(Me.txtDBHostname)
        Me.ConnectionEditFields.Controls.Add(Me.label1)
        Me.ConnectionEditFields.Controls.Add(Me.txtSPHostname)
        Me.ConnectionEditFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ConnectionEditFields.Location = New System.Drawing.Point(0, 0)
        Me.ConnectionEditFields.Name = "ConnectionEditFields"
        Me.ConnectionEditFields.Size = New System.Drawing.Size(305, 321)
        Me.ConnectionEditFields.TabIndex = 1
        '
        'chkOnlyCardholdersWithBadges
        '
        Me.chkOnlyCardholdersWithBadges.AutoSize = True
        Me.chkOnlyCardholdersWithBadges.Location = New System.Drawing.Point(12, 257)
        Me.chkOnlyCardholdersWithBadges.Name = "chkOnlyCardholdersWithBadges"
        Me.chkOnlyCardholdersWithBadges.Size = New System.Drawing.Size(170, 17)
        Me.chkOnlyCardholdersWithBadges.TabIndex = 35
        Me.chkOnlyCardholdersWithBadges.Text = "Only Cardholders With Badges"
        Me.chkOnlyCardholdersWithBadges.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(139, 236)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(95, 13)
        Me.Label7.TabIndex = 34
        Me.Label7.Text = "Pictures Per Batch"
        '
        'nudPicturesPerBatch
        '
        Me.nudPicturesPerBatch.Location = New System.Drawing.Point(237, 234)
        Me.nudPicturesPerBatch.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudPicturesPerBatch.Name = "nudPicturesPerBatch"
        Me.nudPicturesPerBatch.Size = New System.Drawing.Size(56, 20)
        Me.nudPicturesPerBatch.TabIndex = 33
        Me.nudPicturesPerBatch.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'chkDownloadDoors
        '
        Me.chkDownloadDoors.AutoSize = True
        Me.chkDownloadDoors.Location = New System.Drawing.Point(12, 165)
        Me.chkDownloadDoors.Name = "chkDownloadDoors"
        Me.chkDownloadDoors.Size = New System.Drawing.Size(105, 17)
        Me.chkDownloadDoors.TabIndex = 32
        Me.chkDownloadDoors.Text = "Download Doors"
        Me.chkDownloadDoors.UseVisualStyleBackColor = True
        '
        'chkSubscribeToEvents
        '
        Me.chkSubscribeToEvents.AutoSize = True
        Me.chkSubscribeToEvents.Location = New System.Drawing.Point(12, 234)
        Me.chkSubscribeToEvents.Name = "chkSubscribeToEvents"
        Me.chkSubscribeToEvents.Size = New System.Drawing.Size(125, 17)
        Me.chkSubscribeToEvents.TabIndex = 31
        Me.chkSubscribeToEvents.Text = "Subscribe To Events"
        Me.chkSubscribeToEvents.UseVisualStyleBackColor = True
        '
        'chkDBPull
        '
        Me.chkDBPull.AutoSize = True
        Me.chkDBPull.Location = New System.Drawing.Point(12, 211)
        Me.chkDBPull.Name = "chkDBPull"
        Me.chkDBPull.Size = New System.Drawing.Size(120, 17)
        Me.chkDBPull.TabIndex = 30
        Me.chkDBPull.Text = "Allow Database Pull"
        Me.chkDBPull.UseVisualStyleBackColor = True
        '
        'chkDownloadPictures
        '
        Me.chkDownloadPictures.AutoSize = True
        Me.chkDownloadPictures.Location = New System.Drawing.Point(178, 211)
        Me.chkDownloadPictures.Name = "chkDownloadPictures"
        Me.chkDownloadPictures.Size = New System.Drawing.Size(115, 17)
        Me.chkDownloadPictures.TabIndex = 29
        Me.chkDownloadPictures.Text = "Download Pictures"
        Me.chkDownloadPictures.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 187)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(69, 13)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "Default Zone"
        '
        'cboDefaultZone
        '
        Me.cboDefaultZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultZone.FormattingEnabled = True
        Me.cboDefaultZone.Location = New System.Drawing.Point(93, 184)
        Me.cboDefaultZone.Name = "cboDefaultZone"
        Me.cboDefaultZone.Size = New System.Drawing.Size(200, 21)
        Me.cboDefaultZone.TabIndex = 27
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(225, 280)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 35)
        Me.btnCancel.TabIndex = 26
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOkay
        '
        Me.btnOkay.Location = New System.Drawing.Point(142, 280)
        Me.btnOkay.Name = "btnOkay"
        Me.btnOkay.Size = New System.Drawing.Size(77, 35)
        Me.btnOkay.TabIndex = 25
        Me.btnOkay.Text = "Okay"
        Me.btnOkay.UseVisualStyleBackColor = True
        '
        'txtDataDirectory
        '
        Me.txtDataDirectory.Location = New System.Drawing.Point(93, 139)
        Me.txtDataDirectory.Name = "txtDataDirectory"
        Me.txtDataDirectory.Size = New System.Drawing.Size(200, 20)
        Me.txtDataDirectory.TabIndex = 5
        Me.txtDataDirectory.Text = "C:\Program Files (x86)\SMS\Data"
        '
        'label17
        '
        Me.label17.AutoSize = True
        Me.label17.Location = New System.Drawing.Point(9, 141)
        Me.label17.Name = "label17"
        Me.label17.Size = New System.Drawing.Size(75, 13)
        Me.label17.TabIndex = 24
        Me.label17.Text = "Data Directory"
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(31, 115)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(53, 13)
        Me.label5.TabIndex = 23
        Me.label5.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(93, 113)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(200, 20)
        Me.txtPassword.TabIndex = 4
        Me.txtPassword.Text = "YOUR_DB_PASSWORD"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(33, 89)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(51, 13)
        Me.label4.TabIndex = 22
        Me.label4.Text = "DB Login"
        '
        'txtDBLogin
        '
        Me.txtDBLogin.Location = New System.Drawing.Point(93, 87)
        Me.txtDBLogin.Name = "txtDBLogin"
        Me.txtDBLogin.Size = New System.Drawing.Size(200, 20)
        Me.txtDBLogin.TabIndex = 3
        Me.txtDBLogin.Text = "SMSAdmin"
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(31, 63)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(53, 13)
        Me.label3.TabIndex = 21
        Me.label3.Text = "DB Name"
        '
        'txtDBName
        '
        Me.txtDBName.Location = New System.Drawing.Point(93, 61)
        Me.txtDBName.Name = "txtDBName"
        Me.txtDBName.Size = New System.Drawing.Size(200, 20)
        Me.txtDBName.TabIndex = 2
        Me.txtDBName.Text = "SMS"
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(10, 37)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(73, 13)
        Me.label2.TabIndex = 17
        Me.label2.Text = "DB Hostname"
        '
        'txtDBHostname
        '
        Me.txtDBHostname.Location = New System.Drawing.Point(93, 35)
        Me.txtDBHostname.Name = "txtDBHostname"
        Me.txtDBHostname.Size = New System.Drawing.Size(200, 20)
        Me.txtDBHostname.TabIndex = 1
        Me.txtDBHostname.Text = "DBHostname"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(15, 11)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(72, 13)
        Me.label1.TabIndex = 15
        Me.label1.Text = "SP Hostname"
        '
        'txtSPHostname
        '
        Me.txtSPHostname.Location = New System.Drawing.Point(93, 9)
        Me.txtSPHostname.Name = "txtSPHostname"
        Me.txtSPHostname.Size = New System.Drawing.Size(200, 20)
        Me.txtSPHostname.TabIndex = 0
        Me.txtSPHostname.Text = "SPHostname"
        '
        'frmZenbebexDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(305, 321)
        Me.Controls.Add(Me.ConnectionEditFields)
        Me.Name = "frmZenbebexDataManager"
        Me.ShowIcon = False
        Me.Text = "Zenbebex Data Manager"
        Me.ConnectionEditFields.ResumeLayout(False)
        Me.ConnectionEditFields.PerformLayout()
        CType(Me.nudPicturesPerBatch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ConnectionEditFields As System.Windows.Forms.Panel
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOkay As System.Windows.Forms.Button
    Private WithEvents txtDataDirectory As System.Windows.Forms.TextBox
    Private WithEvents label17 As System.Windows.Forms.Label
    Private WithEvents label5 As System.Windows.Forms.Label
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents txtDBLogin As System.Windows.Forms.TextBox
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents txtDBName As System.Windows.Forms.TextBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents txtDBHostname As System.Windows.Forms.TextBox
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents txtSPHostname As System.Windows.Forms.TextBox
    Private WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboDefaultZone As System.Windows.Forms.ComboBox
    Friend WithEvents chkDownloadPictures As System.Windows.Forms.CheckBox
    Friend WithEvents chkDBPull As System.Windows.Forms.CheckBox
    Friend WithEvents chkSubscribeToEvents As System.Windows.Forms.CheckBox
    Friend WithEvents chkDownloadDoors As System.Windows.Forms.CheckBox
    Private WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudPicturesPerBatch As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkOnlyCardholdersWithBadges As System.Windows.Forms.CheckBox
End Class
