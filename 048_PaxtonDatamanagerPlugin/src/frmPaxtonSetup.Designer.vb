<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPaxtonSetup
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.btnOkay = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbDoorsToMonitor = New System.Windows.Forms.GroupBox()
        Me.clbDoorsToMonitor = New System.Windows.Forms.CheckedListBox()
        Me.btnReloadDoorsToMonitor = New System.Windows.Forms.Button()
        Me.txtDoorsToMonitor = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnAddUsers = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.chkMusterOnly = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.chkMapZonesToDoor = New System.Windows.Forms.CheckBox()
        Me.chkLookupActivitiesAsQuery = New System.Windows.Forms.CheckBox()
        Me.gbDoorsToMonitor.SuspendLayout()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Paxton Address"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "User Name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(50, 94)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Password"
        '
        'txtAddress
        '
        Me.txtAddress.Location = New System.Drawing.Point(109, 11)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(377, 20)
        Me.txtAddress.TabIndex = 3
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(109, 65)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(377, 20)
        Me.txtUserName.TabIndex = 4
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(109, 91)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(377, 20)
        Me.txtPassword.TabIndex = 5
        '
        'btnConnect
        '
        Me.btnConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnConnect.Location = New System.Drawing.Point(20, 313)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(75, 23)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'txtResult
        '
        Me.txtResult.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtResult.Location = New System.Drawing.Point(20, 342)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(461, 99)
        Me.txtResult.TabIndex = 7
        '
        'btnOkay
        '
        Me.btnOkay.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOkay.Location = New System.Drawing.Point(325, 313)
        Me.btnOkay.Name = "btnOkay"
        Me.btnOkay.Size = New System.Drawing.Size(75, 23)
        Me.btnOkay.TabIndex = 8
        Me.btnOkay.Text = "Okay"
        Me.btnOkay.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(406, 313)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'gbDoorsToMonitor
        '
        Me.gbDoorsToMonitor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbDoorsToMonitor.Controls.Add(Me.clbDoorsToMonitor)
        Me.gbDoorsToMonitor.Controls.Add(Me.btnReloadDoorsToMonitor)
        Me.gbDoorsToMonitor.Controls.Add(Me.txtDoorsToMonitor)
        Me.gbDoorsToMonitor.Controls.Add(Me.Label7)
        Me.gbDoorsToMonitor.Location = New System.Drawing.Point(20, 117)
        Me.gbDoorsToMonitor.Name = "gbDoorsToMonitor"
        Me.gbDoorsToMonitor.Size = New System.Drawing.Size(466, 143)
        Me.gbDoorsToMonitor.TabIndex = 21
        Me.gbDoorsToMonitor.TabStop = False
        Me.gbDoorsToMonitor.Text = "Doors to Monitor"
        '
        'clbDoorsToMonitor
        '
        Me.clbDoorsToMonitor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.clbDoorsToMonitor.CheckOnClick = True
        Me.clbDoorsToMonitor.FormattingEnabled = True
        Me.clbDoorsToMonitor.Location = New System.Drawing.Point(9, 71)
        Me.clbDoorsToMonitor.Name = "clbDoorsToMonitor"
        Me.clbDoorsToMonitor.Size = New System.Drawing.Size(451, 64)
        Me.clbDoorsToMonitor.TabIndex = 20
        '
        'btnReloadDoorsToMonitor
        '
        Me.btnReloadDoorsToMonitor.Location = New System.Drawing.Point(403, 20)
        Me.btnReloadDoorsToMonitor.Name = "btnReloadDoorsToMonitor"
        Me.btnReloadDoorsToMonitor.Size = New System.Drawing.Size(57, 23)
        Me.btnReloadDoorsToMonitor.TabIndex = 19
        Me.btnReloadDoorsToMonitor.Text = "Reload"
        Me.btnReloadDoorsToMonitor.UseVisualStyleBackColor = True
        '
        'txtDoorsToMonitor
        '
        Me.txtDoorsToMonitor.Location = New System.Drawing.Point(9, 45)
        Me.txtDoorsToMonitor.Name = "txtDoorsToMonitor"
        Me.txtDoorsToMonitor.Size = New System.Drawing.Size(451, 20)
        Me.txtDoorsToMonitor.TabIndex = 18
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(89, 13)
        Me.Label7.TabIndex = 17
        Me.Label7.Text = "Doors To Monitor"
        '
        'btnAddUsers
        '
        Me.btnAddUsers.Location = New System.Drawing.Point(517, 9)
        Me.btnAddUsers.Name = "btnAddUsers"
        Me.btnAddUsers.Size = New System.Drawing.Size(460, 74)
        Me.btnAddUsers.TabIndex = 22
        Me.btnAddUsers.Text = "Add Users"
        Me.btnAddUsers.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(517, 95)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(460, 74)
        Me.Button1.TabIndex = 23
        Me.Button1.Text = "Add Pictures"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'chkMusterOnly
        '
        Me.chkMusterOnly.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkMusterOnly.AutoSize = True
        Me.chkMusterOnly.Location = New System.Drawing.Point(20, 266)
        Me.chkMusterOnly.Name = "chkMusterOnly"
        Me.chkMusterOnly.Size = New System.Drawing.Size(82, 17)
        Me.chkMusterOnly.TabIndex = 24
        Me.chkMusterOnly.Text = "Muster Only"
        Me.chkMusterOnly.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(40, 41)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(62, 13)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "Paxton Port"
        '
        'nudPort
        '
        Me.nudPort.Location = New System.Drawing.Point(109, 37)
        Me.nudPort.Maximum = New Decimal(New Integer() {9999999, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(107, 20)
        Me.nudPort.TabIndex = 26
        Me.nudPort.Value = New Decimal(New Integer() {8025, 0, 0, 0})
        '
        'chkMapZonesToDoor
        '
        Me.chkMapZonesToDoor.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkMapZonesToDoor.AutoSize = True
        Me.chkMapZonesToDoor.Checked = True
        Me.chkMapZonesToDoor.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMapZonesToDoor.Location = New System.Drawing.Point(20, 290)
        Me.chkMapZonesToDoor.Name = "chkMapZonesToDoor"
        Me.chkMapZonesToDoor.Size = New System.Drawing.Size(118, 17)
        Me.chkMapZonesToDoor.TabIndex = 27
        Me.chkMapZonesToDoor.Text = "Map Zones to Door"
        Me.chkMapZonesToDoor.UseVisualStyleBackColor = True
        '
        'chkLookupActivitiesAsQuery
        '
        Me.chkLookupActivitiesAsQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkLookupActivitiesAsQuery.AutoSize = True
        Me.chkLookupActivitiesAsQuery.Location = New System.Drawing.Point(328, 290)
        Me.chkLookupActivitiesAsQuery.Name = "chkLookupActivitiesAsQuery"
        Me.chkLookupActivitiesAsQuery.Size = New System.Drawing.Size(153, 17)
        Me.chkLookupActivitiesAsQuery.TabIndex = 28
        Me.chkLookupActivitiesAsQuery.Text = "Lookup Activities As Query"
        Me.chkLookupActivitiesAsQuery.UseVisualStyleBackColor = True
        '
        'frmPaxtonSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(502, 449)
        Me.Controls.Add(Me.chkLookupActivitiesAsQuery)
        Me.Controls.Add(Me.chkMapZonesToDoor)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.chkMusterOnly)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnAddUsers)
        Me.Controls.Add(Me.gbDoorsToMonitor)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOkay)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtAddress)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmPaxtonSetup"
        Me.ShowIcon = False
        Me.Text = "Paxton Data Setup"
        Me.gbDoorsToMonitor.ResumeLayout(False)
        Me.gbDoorsToMonitor.PerformLayout()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents btnOkay As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents gbDoorsToMonitor As System.Windows.Forms.GroupBox
    Friend WithEvents clbDoorsToMonitor As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnReloadDoorsToMonitor As System.Windows.Forms.Button
    Friend WithEvents txtDoorsToMonitor As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnAddUsers As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents chkMusterOnly As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents nudPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkMapZonesToDoor As System.Windows.Forms.CheckBox
    Friend WithEvents chkLookupActivitiesAsQuery As CheckBox
End Class
