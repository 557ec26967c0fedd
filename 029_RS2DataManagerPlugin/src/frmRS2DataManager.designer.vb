Imports SQLImportDataManagerPlugin

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRS2DataManager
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
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnDefaults = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboFullImport = New System.Windows.Forms.ComboBox()
        Me.cboPartialImport = New System.Windows.Forms.ComboBox()
        Me.cboActivityImport = New System.Windows.Forms.ComboBox()
        Me.txtSharedConnectionString = New System.Windows.Forms.TextBox()
        Me.btnSetAllConnectionStrings = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnFillSites = New System.Windows.Forms.Button()
        Me.clbSites = New System.Windows.Forms.CheckedListBox()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtSites = New System.Windows.Forms.TextBox()
        Me.txtCompanies = New System.Windows.Forms.TextBox()
        Me.clbCompanies = New System.Windows.Forms.CheckedListBox()
        Me.btnFillCompanies = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkSendReader = New System.Windows.Forms.CheckBox()
        Me.chkInsertEventsViaCOM = New System.Windows.Forms.CheckBox()
        Me.chkInsertEventsViaEvents_Insert = New System.Windows.Forms.CheckBox()
        Me.chkUpdateCardUsage = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 553)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(544, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(102, 517)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(173, 517)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(9, 517)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 13)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Full Import Name"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 35)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(99, 13)
        Me.Label2.TabIndex = 52
        Me.Label2.Text = "Partial Import Name"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 13)
        Me.Label3.TabIndex = 54
        Me.Label3.Text = "Activity Import Name"
        '
        'cboFullImport
        '
        Me.cboFullImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFullImport.FormattingEnabled = True
        Me.cboFullImport.Location = New System.Drawing.Point(146, 9)
        Me.cboFullImport.Name = "cboFullImport"
        Me.cboFullImport.Size = New System.Drawing.Size(374, 21)
        Me.cboFullImport.TabIndex = 55
        '
        'cboPartialImport
        '
        Me.cboPartialImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPartialImport.FormattingEnabled = True
        Me.cboPartialImport.Location = New System.Drawing.Point(146, 32)
        Me.cboPartialImport.Name = "cboPartialImport"
        Me.cboPartialImport.Size = New System.Drawing.Size(374, 21)
        Me.cboPartialImport.TabIndex = 56
        '
        'cboActivityImport
        '
        Me.cboActivityImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActivityImport.FormattingEnabled = True
        Me.cboActivityImport.Location = New System.Drawing.Point(146, 56)
        Me.cboActivityImport.Name = "cboActivityImport"
        Me.cboActivityImport.Size = New System.Drawing.Size(374, 21)
        Me.cboActivityImport.TabIndex = 57
        '
        'txtSharedConnectionString
        '
        Me.txtSharedConnectionString.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSharedConnectionString.Location = New System.Drawing.Point(9, 447)
        Me.txtSharedConnectionString.Multiline = True
        Me.txtSharedConnectionString.Name = "txtSharedConnectionString"
        Me.txtSharedConnectionString.Size = New System.Drawing.Size(375, 64)
        Me.txtSharedConnectionString.TabIndex = 58
        '
        'btnSetAllConnectionStrings
        '
        Me.btnSetAllConnectionStrings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSetAllConnectionStrings.Location = New System.Drawing.Point(420, 461)
        Me.btnSetAllConnectionStrings.Name = "btnSetAllConnectionStrings"
        Me.btnSetAllConnectionStrings.Size = New System.Drawing.Size(100, 50)
        Me.btnSetAllConnectionStrings.TabIndex = 59
        Me.btnSetAllConnectionStrings.Text = "Set All Connection Strings to this"
        Me.btnSetAllConnectionStrings.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 194)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(30, 13)
        Me.Label4.TabIndex = 60
        Me.Label4.Text = "Sites"
        '
        'btnFillSites
        '
        Me.btnFillSites.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFillSites.Location = New System.Drawing.Point(402, 190)
        Me.btnFillSites.Name = "btnFillSites"
        Me.btnFillSites.Size = New System.Drawing.Size(130, 21)
        Me.btnFillSites.TabIndex = 62
        Me.btnFillSites.Text = "Fill Sites List"
        Me.btnFillSites.UseVisualStyleBackColor = True
        '
        'clbSites
        '
        Me.clbSites.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.clbSites.CheckOnClick = True
        Me.clbSites.FormattingEnabled = True
        Me.clbSites.Location = New System.Drawing.Point(9, 217)
        Me.clbSites.Name = "clbSites"
        Me.clbSites.Size = New System.Drawing.Size(523, 94)
        Me.clbSites.TabIndex = 63
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(56, 89)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(180, 20)
        Me.txtServer.TabIndex = 64
        Me.txtServer.Text = "(local)"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 92)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 13)
        Me.Label5.TabIndex = 65
        Me.Label5.Text = "Server"
        '
        'txtSites
        '
        Me.txtSites.Location = New System.Drawing.Point(164, 190)
        Me.txtSites.Name = "txtSites"
        Me.txtSites.ReadOnly = True
        Me.txtSites.Size = New System.Drawing.Size(220, 20)
        Me.txtSites.TabIndex = 66
        '
        'txtCompanies
        '
        Me.txtCompanies.Location = New System.Drawing.Point(164, 316)
        Me.txtCompanies.Name = "txtCompanies"
        Me.txtCompanies.ReadOnly = True
        Me.txtCompanies.Size = New System.Drawing.Size(220, 20)
        Me.txtCompanies.TabIndex = 70
        '
        'clbCompanies
        '
        Me.clbCompanies.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.clbCompanies.CheckOnClick = True
        Me.clbCompanies.FormattingEnabled = True
        Me.clbCompanies.Location = New System.Drawing.Point(9, 343)
        Me.clbCompanies.Name = "clbCompanies"
        Me.clbCompanies.Size = New System.Drawing.Size(523, 94)
        Me.clbCompanies.TabIndex = 69
        '
        'btnFillCompanies
        '
        Me.btnFillCompanies.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnFillCompanies.Location = New System.Drawing.Point(402, 316)
        Me.btnFillCompanies.Name = "btnFillCompanies"
        Me.btnFillCompanies.Size = New System.Drawing.Size(130, 21)
        Me.btnFillCompanies.TabIndex = 68
        Me.btnFillCompanies.Text = "Fill Companies List"
        Me.btnFillCompanies.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 320)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(59, 13)
        Me.Label6.TabIndex = 67
        Me.Label6.Text = "Companies"
        '
        'chkSendReader
        '
        Me.chkSendReader.AutoSize = True
        Me.chkSendReader.Location = New System.Drawing.Point(285, 91)
        Me.chkSendReader.Name = "chkSendReader"
        Me.chkSendReader.Size = New System.Drawing.Size(247, 17)
        Me.chkSendReader.TabIndex = 71
        Me.chkSendReader.Text = "Send Reader If Checked, Area If Not Checked"
        Me.chkSendReader.UseVisualStyleBackColor = True
        '
        'chkInsertEventsViaCOM
        '
        Me.chkInsertEventsViaCOM.AutoSize = True
        Me.chkInsertEventsViaCOM.Location = New System.Drawing.Point(15, 115)
        Me.chkInsertEventsViaCOM.Name = "chkInsertEventsViaCOM"
        Me.chkInsertEventsViaCOM.Size = New System.Drawing.Size(155, 17)
        Me.chkInsertEventsViaCOM.TabIndex = 72
        Me.chkInsertEventsViaCOM.Text = "Insert Events via COM DLL"
        Me.chkInsertEventsViaCOM.UseVisualStyleBackColor = True
        '
        'chkInsertEventsViaEvents_Insert
        '
        Me.chkInsertEventsViaEvents_Insert.AutoSize = True
        Me.chkInsertEventsViaEvents_Insert.Location = New System.Drawing.Point(15, 138)
        Me.chkInsertEventsViaEvents_Insert.Name = "chkInsertEventsViaEvents_Insert"
        Me.chkInsertEventsViaEvents_Insert.Size = New System.Drawing.Size(283, 17)
        Me.chkInsertEventsViaEvents_Insert.TabIndex = 73
        Me.chkInsertEventsViaEvents_Insert.Text = "Insert Events via SQL Stored Procedure Events_Insert"
        Me.chkInsertEventsViaEvents_Insert.UseVisualStyleBackColor = True
        '
        'chkUpdateCardUsage
        '
        Me.chkUpdateCardUsage.AutoSize = True
        Me.chkUpdateCardUsage.Location = New System.Drawing.Point(15, 161)
        Me.chkUpdateCardUsage.Name = "chkUpdateCardUsage"
        Me.chkUpdateCardUsage.Size = New System.Drawing.Size(180, 17)
        Me.chkUpdateCardUsage.TabIndex = 74
        Me.chkUpdateCardUsage.Text = "Update with CardUsage_Update"
        Me.chkUpdateCardUsage.UseVisualStyleBackColor = True
        '
        'frmRS2DataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(544, 602)
        Me.Controls.Add(Me.chkUpdateCardUsage)
        Me.Controls.Add(Me.chkInsertEventsViaEvents_Insert)
        Me.Controls.Add(Me.chkInsertEventsViaCOM)
        Me.Controls.Add(Me.chkSendReader)
        Me.Controls.Add(Me.txtCompanies)
        Me.Controls.Add(Me.clbCompanies)
        Me.Controls.Add(Me.btnFillCompanies)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtSites)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.clbSites)
        Me.Controls.Add(Me.btnFillSites)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnSetAllConnectionStrings)
        Me.Controls.Add(Me.txtSharedConnectionString)
        Me.Controls.Add(Me.cboActivityImport)
        Me.Controls.Add(Me.cboPartialImport)
        Me.Controls.Add(Me.cboFullImport)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(500, 308)
        Me.Name = "frmRS2DataManager"
        Me.ShowIcon = False
        Me.Text = "RS2 Data Manager Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnDefaults As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnTestConnect As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents cboFullImport As ComboBox
    Friend WithEvents cboPartialImport As ComboBox
    Friend WithEvents cboActivityImport As ComboBox
    Friend WithEvents txtSharedConnectionString As TextBox
    Friend WithEvents btnSetAllConnectionStrings As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents btnFillSites As Button
    Friend WithEvents clbSites As CheckedListBox
    Friend WithEvents txtServer As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtSites As TextBox
    Friend WithEvents txtCompanies As TextBox
    Friend WithEvents clbCompanies As CheckedListBox
    Friend WithEvents btnFillCompanies As Button
    Friend WithEvents Label6 As Label
    Friend WithEvents chkSendReader As CheckBox
    Friend WithEvents chkInsertEventsViaCOM As CheckBox
    Friend WithEvents chkInsertEventsViaEvents_Insert As CheckBox
    Friend WithEvents chkUpdateCardUsage As CheckBox
End Class
