<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHandheldSetupWizard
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHandheldSetupWizard))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudNumberDevices = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblSetupInstructions = New System.Windows.Forms.Label()
        Me.llServerSetup = New System.Windows.Forms.LinkLabel()
        Me.lblCurrentHandhelds = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtHandheldPrefixName = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cboDefaultReaderProfile = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkAutoCreateDoors = New System.Windows.Forms.CheckBox()
        Me.lstServerIPs = New System.Windows.Forms.ListBox()
        Me.picQR = New System.Windows.Forms.PictureBox()
        Me.cboSetupMethod = New System.Windows.Forms.ComboBox()
        Me.pnlDeviceInfo = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.pnlServerIPSelection = New System.Windows.Forms.Panel()
        CType(Me.nudNumberDevices, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picQR, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlDeviceInfo.SuspendLayout()
        Me.pnlServerIPSelection.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 7)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(178, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Number of New Devices"
        '
        'nudNumberDevices
        '
        Me.nudNumberDevices.Location = New System.Drawing.Point(196, 4)
        Me.nudNumberDevices.Margin = New System.Windows.Forms.Padding(4)
        Me.nudNumberDevices.Name = "nudNumberDevices"
        Me.nudNumberDevices.Size = New System.Drawing.Size(146, 26)
        Me.nudNumberDevices.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.Location = New System.Drawing.Point(11, 9)
        Me.Label3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(604, 50)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Welcome to the XPressEntry handheld setup wizard. This form will help guide you t" & _
    "hrough setting up your handhelds and save you a bunch of clicks on the devices."
        '
        'lblSetupInstructions
        '
        Me.lblSetupInstructions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSetupInstructions.Location = New System.Drawing.Point(13, 148)
        Me.lblSetupInstructions.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSetupInstructions.Name = "lblSetupInstructions"
        Me.lblSetupInstructions.Size = New System.Drawing.Size(609, 65)
        Me.lblSetupInstructions.TabIndex = 5
        Me.lblSetupInstructions.Text = "Please fill in the number of devices you will be setting up."
        '
        'llServerSetup
        '
        Me.llServerSetup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llServerSetup.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.llServerSetup.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.llServerSetup.LinkArea = New System.Windows.Forms.LinkArea(60, 12)
        Me.llServerSetup.LinkBehavior = System.Windows.Forms.LinkBehavior.AlwaysUnderline
        Me.llServerSetup.Location = New System.Drawing.Point(12, 59)
        Me.llServerSetup.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.llServerSetup.Name = "llServerSetup"
        Me.llServerSetup.Size = New System.Drawing.Size(596, 30)
        Me.llServerSetup.TabIndex = 8
        Me.llServerSetup.TabStop = True
        Me.llServerSetup.Text = "HTTPS is NOT Enabled right now!  Please enable HTTPS on the Server Setup Page"
        Me.llServerSetup.UseCompatibleTextRendering = True
        '
        'lblCurrentHandhelds
        '
        Me.lblCurrentHandhelds.AutoSize = True
        Me.lblCurrentHandhelds.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!)
        Me.lblCurrentHandhelds.Location = New System.Drawing.Point(8, 350)
        Me.lblCurrentHandhelds.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCurrentHandhelds.Name = "lblCurrentHandhelds"
        Me.lblCurrentHandhelds.Size = New System.Drawing.Size(369, 24)
        Me.lblCurrentHandhelds.TabIndex = 10
        Me.lblCurrentHandhelds.Text = "Current Number of Handhelds Registered: "
        '
        'Label6
        '
        Me.Label6.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.Location = New System.Drawing.Point(5, 9)
        Me.Label6.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(401, 31)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Select the IP or Hostname below for this server"
        '
        'txtHandheldPrefixName
        '
        Me.txtHandheldPrefixName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHandheldPrefixName.Location = New System.Drawing.Point(196, 34)
        Me.txtHandheldPrefixName.Name = "txtHandheldPrefixName"
        Me.txtHandheldPrefixName.Size = New System.Drawing.Size(396, 26)
        Me.txtHandheldPrefixName.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 37)
        Me.Label5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(167, 20)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Handheld Prefix Name"
        '
        'cboDefaultReaderProfile
        '
        Me.cboDefaultReaderProfile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDefaultReaderProfile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultReaderProfile.FormattingEnabled = True
        Me.cboDefaultReaderProfile.Location = New System.Drawing.Point(196, 67)
        Me.cboDefaultReaderProfile.Name = "cboDefaultReaderProfile"
        Me.cboDefaultReaderProfile.Size = New System.Drawing.Size(396, 28)
        Me.cboDefaultReaderProfile.TabIndex = 15
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 71)
        Me.Label7.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(110, 20)
        Me.Label7.TabIndex = 16
        Me.Label7.Text = "Reader Profile"
        '
        'chkAutoCreateDoors
        '
        Me.chkAutoCreateDoors.AutoSize = True
        Me.chkAutoCreateDoors.Location = New System.Drawing.Point(14, 101)
        Me.chkAutoCreateDoors.Name = "chkAutoCreateDoors"
        Me.chkAutoCreateDoors.Size = New System.Drawing.Size(280, 24)
        Me.chkAutoCreateDoors.TabIndex = 17
        Me.chkAutoCreateDoors.Text = "Auto Create Doors for each Reader"
        Me.chkAutoCreateDoors.UseVisualStyleBackColor = True
        '
        'lstServerIPs
        '
        Me.lstServerIPs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstServerIPs.FormattingEnabled = True
        Me.lstServerIPs.IntegralHeight = False
        Me.lstServerIPs.ItemHeight = 20
        Me.lstServerIPs.Location = New System.Drawing.Point(12, 34)
        Me.lstServerIPs.Name = "lstServerIPs"
        Me.lstServerIPs.Size = New System.Drawing.Size(476, 104)
        Me.lstServerIPs.TabIndex = 19
        '
        'picQR
        '
        Me.picQR.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picQR.Location = New System.Drawing.Point(500, 403)
        Me.picQR.Name = "picQR"
        Me.picQR.Size = New System.Drawing.Size(124, 124)
        Me.picQR.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picQR.TabIndex = 20
        Me.picQR.TabStop = False
        '
        'cboSetupMethod
        '
        Me.cboSetupMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSetupMethod.FormattingEnabled = True
        Me.cboSetupMethod.Location = New System.Drawing.Point(17, 117)
        Me.cboSetupMethod.Name = "cboSetupMethod"
        Me.cboSetupMethod.Size = New System.Drawing.Size(605, 28)
        Me.cboSetupMethod.TabIndex = 23
        '
        'pnlDeviceInfo
        '
        Me.pnlDeviceInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlDeviceInfo.Controls.Add(Me.nudNumberDevices)
        Me.pnlDeviceInfo.Controls.Add(Me.Label1)
        Me.pnlDeviceInfo.Controls.Add(Me.txtHandheldPrefixName)
        Me.pnlDeviceInfo.Controls.Add(Me.Label5)
        Me.pnlDeviceInfo.Controls.Add(Me.cboDefaultReaderProfile)
        Me.pnlDeviceInfo.Controls.Add(Me.chkAutoCreateDoors)
        Me.pnlDeviceInfo.Controls.Add(Me.Label7)
        Me.pnlDeviceInfo.Location = New System.Drawing.Point(3, 216)
        Me.pnlDeviceInfo.Name = "pnlDeviceInfo"
        Me.pnlDeviceInfo.Size = New System.Drawing.Size(619, 131)
        Me.pnlDeviceInfo.TabIndex = 24
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 94)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(228, 20)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Select a Device Setup Method:"
        '
        'pnlServerIPSelection
        '
        Me.pnlServerIPSelection.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlServerIPSelection.Controls.Add(Me.lstServerIPs)
        Me.pnlServerIPSelection.Controls.Add(Me.Label6)
        Me.pnlServerIPSelection.Location = New System.Drawing.Point(3, 386)
        Me.pnlServerIPSelection.Name = "pnlServerIPSelection"
        Me.pnlServerIPSelection.Size = New System.Drawing.Size(491, 141)
        Me.pnlServerIPSelection.TabIndex = 27
        '
        'frmHandheldSetupWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(626, 533)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboSetupMethod)
        Me.Controls.Add(Me.picQR)
        Me.Controls.Add(Me.lblCurrentHandhelds)
        Me.Controls.Add(Me.llServerSetup)
        Me.Controls.Add(Me.lblSetupInstructions)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.pnlDeviceInfo)
        Me.Controls.Add(Me.pnlServerIPSelection)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "frmHandheldSetupWizard"
        Me.Text = "Handheld Setup Wizard"
        CType(Me.nudNumberDevices, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picQR, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlDeviceInfo.ResumeLayout(False)
        Me.pnlDeviceInfo.PerformLayout()
        Me.pnlServerIPSelection.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nudNumberDevices As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblSetupInstructions As System.Windows.Forms.Label
    Friend WithEvents llServerSetup As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCurrentHandhelds As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtHandheldPrefixName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cboDefaultReaderProfile As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkAutoCreateDoors As System.Windows.Forms.CheckBox
    Friend WithEvents lstServerIPs As System.Windows.Forms.ListBox
    Friend WithEvents picQR As System.Windows.Forms.PictureBox
    Friend WithEvents cboSetupMethod As System.Windows.Forms.ComboBox
    Friend WithEvents pnlDeviceInfo As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pnlServerIPSelection As System.Windows.Forms.Panel
End Class
