<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDMPVirtualKeypadDataManager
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
        Me.txtHostname = New System.Windows.Forms.TextBox()
        Me.txtDealerEmail = New System.Windows.Forms.TextBox()
        Me.txtPanelAccNo = New System.Windows.Forms.TextBox()
        Me.txtDealerPassword = New System.Windows.Forms.TextBox()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblDealerEmail = New System.Windows.Forms.Label()
        Me.lblPanelAccNo = New System.Windows.Forms.Label()
        Me.lblDealerPassword = New System.Windows.Forms.Label()
        Me.grpDealer = New System.Windows.Forms.GroupBox()
        Me.grpVirtualKeypad = New System.Windows.Forms.GroupBox()
        Me.lblVirtualKeypadEmail = New System.Windows.Forms.Label()
        Me.lblVirtualKeypadPassword = New System.Windows.Forms.Label()
        Me.txtVirtualKeypadEmail = New System.Windows.Forms.TextBox()
        Me.txtVirtualKeypadPassword = New System.Windows.Forms.TextBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefault = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lstBoxPanels = New System.Windows.Forms.ListView()
        Me.btnAddPanelToList = New System.Windows.Forms.Button()
        Me.btnRemovePanelFromList = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.grpDealer.SuspendLayout()
        Me.grpVirtualKeypad.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtHostname
        '
        Me.txtHostname.Location = New System.Drawing.Point(87, 20)
        Me.txtHostname.Name = "txtHostname"
        Me.txtHostname.Size = New System.Drawing.Size(203, 20)
        Me.txtHostname.TabIndex = 0
        '
        'txtDealerEmail
        '
        Me.txtDealerEmail.Location = New System.Drawing.Point(75, 28)
        Me.txtDealerEmail.Name = "txtDealerEmail"
        Me.txtDealerEmail.Size = New System.Drawing.Size(203, 20)
        Me.txtDealerEmail.TabIndex = 1
        '
        'txtPanelAccNo
        '
        Me.txtPanelAccNo.Location = New System.Drawing.Point(15, 27)
        Me.txtPanelAccNo.Name = "txtPanelAccNo"
        Me.txtPanelAccNo.Size = New System.Drawing.Size(178, 20)
        Me.txtPanelAccNo.TabIndex = 5
        '
        'txtDealerPassword
        '
        Me.txtDealerPassword.Location = New System.Drawing.Point(75, 55)
        Me.txtDealerPassword.Name = "txtDealerPassword"
        Me.txtDealerPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDealerPassword.Size = New System.Drawing.Size(203, 20)
        Me.txtDealerPassword.TabIndex = 6
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(12, 23)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(55, 13)
        Me.lblServer.TabIndex = 7
        Me.lblServer.Text = "Hostname"
        '
        'lblDealerEmail
        '
        Me.lblDealerEmail.AutoSize = True
        Me.lblDealerEmail.Location = New System.Drawing.Point(6, 31)
        Me.lblDealerEmail.Name = "lblDealerEmail"
        Me.lblDealerEmail.Size = New System.Drawing.Size(32, 13)
        Me.lblDealerEmail.TabIndex = 8
        Me.lblDealerEmail.Text = "Email"
        '
        'lblPanelAccNo
        '
        Me.lblPanelAccNo.AutoSize = True
        Me.lblPanelAccNo.Location = New System.Drawing.Point(12, 15)
        Me.lblPanelAccNo.Name = "lblPanelAccNo"
        Me.lblPanelAccNo.Size = New System.Drawing.Size(117, 13)
        Me.lblPanelAccNo.TabIndex = 12
        Me.lblPanelAccNo.Text = "Panel Account Number"
        '
        'lblDealerPassword
        '
        Me.lblDealerPassword.AutoSize = True
        Me.lblDealerPassword.Location = New System.Drawing.Point(6, 55)
        Me.lblDealerPassword.Name = "lblDealerPassword"
        Me.lblDealerPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblDealerPassword.TabIndex = 14
        Me.lblDealerPassword.Text = "Password"
        '
        'grpDealer
        '
        Me.grpDealer.Controls.Add(Me.lblDealerEmail)
        Me.grpDealer.Controls.Add(Me.lblDealerPassword)
        Me.grpDealer.Controls.Add(Me.txtDealerEmail)
        Me.grpDealer.Controls.Add(Me.txtDealerPassword)
        Me.grpDealer.Location = New System.Drawing.Point(12, 46)
        Me.grpDealer.Name = "grpDealer"
        Me.grpDealer.Size = New System.Drawing.Size(284, 92)
        Me.grpDealer.TabIndex = 15
        Me.grpDealer.TabStop = False
        Me.grpDealer.Text = "Dealer Admin Login"
        '
        'grpVirtualKeypad
        '
        Me.grpVirtualKeypad.Controls.Add(Me.lblVirtualKeypadEmail)
        Me.grpVirtualKeypad.Controls.Add(Me.lblVirtualKeypadPassword)
        Me.grpVirtualKeypad.Controls.Add(Me.txtVirtualKeypadEmail)
        Me.grpVirtualKeypad.Controls.Add(Me.txtVirtualKeypadPassword)
        Me.grpVirtualKeypad.Location = New System.Drawing.Point(15, 144)
        Me.grpVirtualKeypad.Name = "grpVirtualKeypad"
        Me.grpVirtualKeypad.Size = New System.Drawing.Size(281, 92)
        Me.grpVirtualKeypad.TabIndex = 16
        Me.grpVirtualKeypad.TabStop = False
        Me.grpVirtualKeypad.Text = "Virtual Keypad Login"
        '
        'lblVirtualKeypadEmail
        '
        Me.lblVirtualKeypadEmail.AutoSize = True
        Me.lblVirtualKeypadEmail.Location = New System.Drawing.Point(6, 31)
        Me.lblVirtualKeypadEmail.Name = "lblVirtualKeypadEmail"
        Me.lblVirtualKeypadEmail.Size = New System.Drawing.Size(32, 13)
        Me.lblVirtualKeypadEmail.TabIndex = 8
        Me.lblVirtualKeypadEmail.Text = "Email"
        '
        'lblVirtualKeypadPassword
        '
        Me.lblVirtualKeypadPassword.AutoSize = True
        Me.lblVirtualKeypadPassword.Location = New System.Drawing.Point(6, 55)
        Me.lblVirtualKeypadPassword.Name = "lblVirtualKeypadPassword"
        Me.lblVirtualKeypadPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblVirtualKeypadPassword.TabIndex = 14
        Me.lblVirtualKeypadPassword.Text = "Password"
        '
        'txtVirtualKeypadEmail
        '
        Me.txtVirtualKeypadEmail.Location = New System.Drawing.Point(75, 28)
        Me.txtVirtualKeypadEmail.Name = "txtVirtualKeypadEmail"
        Me.txtVirtualKeypadEmail.Size = New System.Drawing.Size(200, 20)
        Me.txtVirtualKeypadEmail.TabIndex = 1
        '
        'txtVirtualKeypadPassword
        '
        Me.txtVirtualKeypadPassword.Location = New System.Drawing.Point(75, 55)
        Me.txtVirtualKeypadPassword.Name = "txtVirtualKeypadPassword"
        Me.txtVirtualKeypadPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtVirtualKeypadPassword.Size = New System.Drawing.Size(200, 20)
        Me.txtVirtualKeypadPassword.TabIndex = 6
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Location = New System.Drawing.Point(12, 335)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(85, 23)
        Me.btnTestConnect.TabIndex = 17
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 370)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(657, 124)
        Me.lblStatus.TabIndex = 45
        Me.lblStatus.Text = "Status"
        '
        'btnDefault
        '
        Me.btnDefault.Location = New System.Drawing.Point(103, 335)
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.Size = New System.Drawing.Size(85, 23)
        Me.btnDefault.TabIndex = 46
        Me.btnDefault.Text = "Defaults"
        Me.btnDefault.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(560, 335)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(85, 23)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lstBoxPanels
        '
        Me.lstBoxPanels.FullRowSelect = True
        Me.lstBoxPanels.GridLines = True
        Me.lstBoxPanels.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstBoxPanels.HideSelection = False
        Me.lstBoxPanels.Location = New System.Drawing.Point(15, 83)
        Me.lstBoxPanels.Name = "lstBoxPanels"
        Me.lstBoxPanels.Size = New System.Drawing.Size(265, 111)
        Me.lstBoxPanels.TabIndex = 48
        Me.lstBoxPanels.UseCompatibleStateImageBehavior = False
        Me.lstBoxPanels.View = System.Windows.Forms.View.List
        '
        'btnAddPanelToList
        '
        Me.btnAddPanelToList.Location = New System.Drawing.Point(209, 25)
        Me.btnAddPanelToList.Name = "btnAddPanelToList"
        Me.btnAddPanelToList.Size = New System.Drawing.Size(71, 23)
        Me.btnAddPanelToList.TabIndex = 49
        Me.btnAddPanelToList.Text = "Add"
        Me.btnAddPanelToList.UseVisualStyleBackColor = True
        '
        'btnRemovePanelFromList
        '
        Me.btnRemovePanelFromList.Location = New System.Drawing.Point(15, 54)
        Me.btnRemovePanelFromList.Name = "btnRemovePanelFromList"
        Me.btnRemovePanelFromList.Size = New System.Drawing.Size(265, 23)
        Me.btnRemovePanelFromList.TabIndex = 50
        Me.btnRemovePanelFromList.Text = "Remove Selected Panel"
        Me.btnRemovePanelFromList.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtPanelAccNo)
        Me.GroupBox1.Controls.Add(Me.btnRemovePanelFromList)
        Me.GroupBox1.Controls.Add(Me.lblPanelAccNo)
        Me.GroupBox1.Controls.Add(Me.btnAddPanelToList)
        Me.GroupBox1.Controls.Add(Me.lstBoxPanels)
        Me.GroupBox1.Location = New System.Drawing.Point(322, 19)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(298, 200)
        Me.GroupBox1.TabIndex = 51
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Panel IDs"
        '
        'frmDMPVirtualKeypadDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(657, 494)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnDefault)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.grpVirtualKeypad)
        Me.Controls.Add(Me.grpDealer)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtHostname)
        Me.MaximumSize = New System.Drawing.Size(673, 533)
        Me.Name = "frmDMPVirtualKeypadDataManager"
        Me.ShowIcon = False
        Me.Text = "DMP Virtual Keypad Settings"
        Me.grpDealer.ResumeLayout(False)
        Me.grpDealer.PerformLayout()
        Me.grpVirtualKeypad.ResumeLayout(False)
        Me.grpVirtualKeypad.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtHostname As TextBox
    Friend WithEvents txtDealerEmail As TextBox
    Friend WithEvents txtPanelAccNo As TextBox
    Friend WithEvents txtDealerPassword As TextBox
    Friend WithEvents lblServer As Label
    Friend WithEvents lblDealerEmail As Label
    Friend WithEvents lblPanelAccNo As Label
    Friend WithEvents lblDealerPassword As Label
    Friend WithEvents grpDealer As GroupBox
    Friend WithEvents grpVirtualKeypad As GroupBox
    Friend WithEvents lblVirtualKeypadEmail As Label
    Friend WithEvents lblVirtualKeypadPassword As Label
    Friend WithEvents txtVirtualKeypadEmail As TextBox
    Friend WithEvents txtVirtualKeypadPassword As TextBox
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnDefault As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents lstBoxPanels As ListView
    Friend WithEvents btnAddPanelToList As Button
    Friend WithEvents btnRemovePanelFromList As Button
    Friend WithEvents GroupBox1 As GroupBox
End Class
