<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlSocketInterface
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlSocketInterface))
        Me.txtIdentifierTypePrefix = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtAEPUPort = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtAEPUPassword = New System.Windows.Forms.TextBox()
        Me.txtAEPUUsername = New System.Windows.Forms.TextBox()
        Me.txtAEPUName = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnRemovePanel = New System.Windows.Forms.Button()
        Me.lblCardType = New System.Windows.Forms.Label()
        Me.cboCardType = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtAEPUIp = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtIdentifierTypePrefix
        '
        Me.txtIdentifierTypePrefix.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtIdentifierTypePrefix.Location = New System.Drawing.Point(120, 140)
        Me.txtIdentifierTypePrefix.Margin = New System.Windows.Forms.Padding(4)
        Me.txtIdentifierTypePrefix.Name = "txtIdentifierTypePrefix"
        Me.txtIdentifierTypePrefix.Size = New System.Drawing.Size(373, 22)
        Me.txtIdentifierTypePrefix.TabIndex = 204
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(13, 144)
        Me.Label13.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(40, 16)
        Me.Label13.TabIndex = 205
        Me.Label13.Text = "Prefix"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAEPUPort
        '
        Me.txtAEPUPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAEPUPort.Location = New System.Drawing.Point(373, 9)
        Me.txtAEPUPort.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAEPUPort.Name = "txtAEPUPort"
        Me.txtAEPUPort.Size = New System.Drawing.Size(119, 22)
        Me.txtAEPUPort.TabIndex = 197
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(329, 11)
        Me.Label9.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(37, 16)
        Me.Label9.TabIndex = 203
        Me.Label9.Text = "Port: "
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtAEPUPassword
        '
        Me.txtAEPUPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAEPUPassword.Location = New System.Drawing.Point(119, 106)
        Me.txtAEPUPassword.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAEPUPassword.Name = "txtAEPUPassword"
        Me.txtAEPUPassword.Size = New System.Drawing.Size(374, 22)
        Me.txtAEPUPassword.TabIndex = 199
        Me.txtAEPUPassword.UseSystemPasswordChar = True
        '
        'txtAEPUUsername
        '
        Me.txtAEPUUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAEPUUsername.Location = New System.Drawing.Point(119, 74)
        Me.txtAEPUUsername.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAEPUUsername.Name = "txtAEPUUsername"
        Me.txtAEPUUsername.Size = New System.Drawing.Size(374, 22)
        Me.txtAEPUUsername.TabIndex = 198
        '
        'txtAEPUName
        '
        Me.txtAEPUName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAEPUName.Location = New System.Drawing.Point(120, 42)
        Me.txtAEPUName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAEPUName.Name = "txtAEPUName"
        Me.txtAEPUName.Size = New System.Drawing.Size(373, 22)
        Me.txtAEPUName.TabIndex = 196
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(13, 78)
        Me.Label10.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(73, 16)
        Me.Label10.TabIndex = 200
        Me.Label10.Text = "Username:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(13, 110)
        Me.Label11.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(70, 16)
        Me.Label11.TabIndex = 201
        Me.Label11.Text = "Password:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(13, 45)
        Me.Label12.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(90, 16)
        Me.Label12.TabIndex = 202
        Me.Label12.Text = "AEPU Name: "
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnRemovePanel
        '
        Me.btnRemovePanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePanel.Image = CType(resources.GetObject("btnRemovePanel.Image"), System.Drawing.Image)
        Me.btnRemovePanel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnRemovePanel.Location = New System.Drawing.Point(502, 7)
        Me.btnRemovePanel.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRemovePanel.Name = "btnRemovePanel"
        Me.btnRemovePanel.Size = New System.Drawing.Size(31, 27)
        Me.btnRemovePanel.TabIndex = 280
        Me.btnRemovePanel.Tag = "btnRemovePanel"
        Me.btnRemovePanel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnRemovePanel.UseVisualStyleBackColor = True
        '
        'lblCardType
        '
        Me.lblCardType.AutoSize = True
        Me.lblCardType.Location = New System.Drawing.Point(13, 176)
        Me.lblCardType.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCardType.Name = "lblCardType"
        Me.lblCardType.Size = New System.Drawing.Size(71, 16)
        Me.lblCardType.TabIndex = 282
        Me.lblCardType.Text = "Card Type"
        '
        'cboCardType
        '
        Me.cboCardType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboCardType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCardType.FormattingEnabled = True
        Me.cboCardType.Location = New System.Drawing.Point(119, 172)
        Me.cboCardType.Margin = New System.Windows.Forms.Padding(4)
        Me.cboCardType.Name = "cboCardType"
        Me.cboCardType.Size = New System.Drawing.Size(373, 24)
        Me.cboCardType.TabIndex = 281
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 11)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 16)
        Me.Label1.TabIndex = 283
        Me.Label1.Text = "AEPU IP: "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtAEPUIp
        '
        Me.txtAEPUIp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAEPUIp.Location = New System.Drawing.Point(122, 9)
        Me.txtAEPUIp.Margin = New System.Windows.Forms.Padding(4)
        Me.txtAEPUIp.Name = "txtAEPUIp"
        Me.txtAEPUIp.Size = New System.Drawing.Size(198, 22)
        Me.txtAEPUIp.TabIndex = 284
        '
        'ctlSocketInterface
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.txtAEPUIp)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblCardType)
        Me.Controls.Add(Me.cboCardType)
        Me.Controls.Add(Me.btnRemovePanel)
        Me.Controls.Add(Me.txtIdentifierTypePrefix)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.txtAEPUPort)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtAEPUPassword)
        Me.Controls.Add(Me.txtAEPUUsername)
        Me.Controls.Add(Me.txtAEPUName)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label12)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "ctlSocketInterface"
        Me.Size = New System.Drawing.Size(542, 210)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents txtIdentifierTypePrefix As TextBox
    Private WithEvents Label13 As Label
    Private WithEvents txtAEPUPort As TextBox
    Private WithEvents Label9 As Label
    Private WithEvents txtAEPUPassword As TextBox
    Private WithEvents txtAEPUUsername As TextBox
    Private WithEvents txtAEPUName As TextBox
    Private WithEvents Label10 As Label
    Private WithEvents Label11 As Label
    Private WithEvents Label12 As Label
    Friend WithEvents btnRemovePanel As Button
    Friend WithEvents lblCardType As Label
    Friend WithEvents cboCardType As ComboBox
    Private WithEvents Label1 As Label
    Private WithEvents txtAEPUIp As TextBox
End Class
