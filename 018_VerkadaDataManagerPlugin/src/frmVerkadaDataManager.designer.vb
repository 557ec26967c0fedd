<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVerkadaDataManager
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
        Me.txtAPIHost = New System.Windows.Forms.TextBox()
        Me.txtOrganizationID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtAPIKey = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtEventTypes = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPageSize = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Location = New System.Drawing.Point(0, 321)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(698, 49)
        Me.lblStatus.TabIndex = 44
        Me.lblStatus.Text = "Status"
        '
        'btnDefaults
        '
        Me.btnDefaults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDefaults.Location = New System.Drawing.Point(120, 273)
        Me.btnDefaults.Name = "btnDefaults"
        Me.btnDefaults.Size = New System.Drawing.Size(63, 33)
        Me.btnDefaults.TabIndex = 48
        Me.btnDefaults.Text = "Defaults"
        Me.btnDefaults.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(189, 273)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(103, 33)
        Me.btnOK.TabIndex = 47
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTestConnect.Location = New System.Drawing.Point(27, 273)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(87, 33)
        Me.btnTestConnect.TabIndex = 46
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(24, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = "API Host"
        '
        'txtAPIHost
        '
        Me.txtAPIHost.Location = New System.Drawing.Point(145, 24)
        Me.txtAPIHost.Name = "txtAPIHost"
        Me.txtAPIHost.Size = New System.Drawing.Size(351, 20)
        Me.txtAPIHost.TabIndex = 50
        '
        'txtOrganizationID
        '
        Me.txtOrganizationID.Location = New System.Drawing.Point(145, 66)
        Me.txtOrganizationID.Name = "txtOrganizationID"
        Me.txtOrganizationID.Size = New System.Drawing.Size(351, 20)
        Me.txtOrganizationID.TabIndex = 52
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 69)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "OrganizationID "
        '
        'txtAPIKey
        '
        Me.txtAPIKey.Location = New System.Drawing.Point(145, 109)
        Me.txtAPIKey.Name = "txtAPIKey"
        Me.txtAPIKey.Size = New System.Drawing.Size(351, 20)
        Me.txtAPIKey.TabIndex = 54
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 111)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 53
        Me.Label3.Text = "API Key"
        '
        'txtEventTypes
        '
        Me.txtEventTypes.Location = New System.Drawing.Point(145, 145)
        Me.txtEventTypes.Name = "txtEventTypes"
        Me.txtEventTypes.Size = New System.Drawing.Size(351, 20)
        Me.txtEventTypes.TabIndex = 56
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(24, 149)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(67, 13)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Event Types"
        '
        'txtPageSize
        '
        Me.txtPageSize.Location = New System.Drawing.Point(145, 186)
        Me.txtPageSize.Name = "txtPageSize"
        Me.txtPageSize.Size = New System.Drawing.Size(94, 20)
        Me.txtPageSize.TabIndex = 58
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(24, 189)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(55, 13)
        Me.Label5.TabIndex = 57
        Me.Label5.Text = "Page Size"
        '
        'frmVerkadaDataManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(698, 370)
        Me.Controls.Add(Me.txtPageSize)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtEventTypes)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtAPIKey)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtOrganizationID)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtAPIHost)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDefaults)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnTestConnect)
        Me.Controls.Add(Me.lblStatus)
        Me.MinimumSize = New System.Drawing.Size(415, 266)
        Me.Name = "frmVerkadaDataManager"
        Me.ShowIcon = False
        Me.Text = "Verkada Data Manager Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnDefaults As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtAPIHost As TextBox
    Friend WithEvents txtOrganizationID As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtAPIKey As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtEventTypes As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtPageSize As TextBox
    Friend WithEvents Label5 As Label
End Class
