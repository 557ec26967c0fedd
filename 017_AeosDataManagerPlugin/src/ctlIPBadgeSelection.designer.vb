<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlIPBadgeSelection
    Inherits System.Windows.Forms.UserControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlIPBadgeSelection))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboIPBadgeType = New System.Windows.Forms.ComboBox()
        Me.cboCardType = New System.Windows.Forms.ComboBox()
        Me.lblCardType = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudPort = New System.Windows.Forms.NumericUpDown()
        Me.txtIPAddress = New System.Windows.Forms.TextBox()
        Me.lblReaderOrDoor = New System.Windows.Forms.Label()
        Me.cboDoorOrReader = New System.Windows.Forms.ComboBox()
        Me.btnRemovePanel = New System.Windows.Forms.Button()
        Me.chkASCII = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtIdentifierTypePrefix = New System.Windows.Forms.TextBox()
        Me.nudPadZeroesToLength = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPadZeroesToLength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(31, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Type"
        '
        'cboIPBadgeType
        '
        Me.cboIPBadgeType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboIPBadgeType.FormattingEnabled = True
        Me.cboIPBadgeType.Items.AddRange(New Object() {"ENTRY", "EXIT", "MUSTER"})
        Me.cboIPBadgeType.Location = New System.Drawing.Point(8, 24)
        Me.cboIPBadgeType.Name = "cboIPBadgeType"
        Me.cboIPBadgeType.Size = New System.Drawing.Size(160, 21)
        Me.cboIPBadgeType.TabIndex = 1
        '
        'cboCardType
        '
        Me.cboCardType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboCardType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCardType.FormattingEnabled = True
        Me.cboCardType.Location = New System.Drawing.Point(174, 25)
        Me.cboCardType.Name = "cboCardType"
        Me.cboCardType.Size = New System.Drawing.Size(163, 21)
        Me.cboCardType.TabIndex = 2
        '
        'lblCardType
        '
        Me.lblCardType.AutoSize = True
        Me.lblCardType.Location = New System.Drawing.Point(175, 7)
        Me.lblCardType.Name = "lblCardType"
        Me.lblCardType.Size = New System.Drawing.Size(56, 13)
        Me.lblCardType.TabIndex = 3
        Me.lblCardType.Text = "Card Type"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 91)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(111, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "IP Address/Hostname"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(239, 91)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(26, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Port"
        '
        'nudPort
        '
        Me.nudPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudPort.Location = New System.Drawing.Point(242, 109)
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(96, 20)
        Me.nudPort.TabIndex = 6
        Me.nudPort.Value = New Decimal(New Integer() {11020, 0, 0, 0})
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtIPAddress.Location = New System.Drawing.Point(8, 108)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(223, 20)
        Me.txtIPAddress.TabIndex = 7
        '
        'lblReaderOrDoor
        '
        Me.lblReaderOrDoor.AutoSize = True
        Me.lblReaderOrDoor.Location = New System.Drawing.Point(8, 50)
        Me.lblReaderOrDoor.Name = "lblReaderOrDoor"
        Me.lblReaderOrDoor.Size = New System.Drawing.Size(30, 13)
        Me.lblReaderOrDoor.TabIndex = 9
        Me.lblReaderOrDoor.Text = "Door"
        '
        'cboDoorOrReader
        '
        Me.cboDoorOrReader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDoorOrReader.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDoorOrReader.FormattingEnabled = True
        Me.cboDoorOrReader.Location = New System.Drawing.Point(8, 66)
        Me.cboDoorOrReader.Name = "cboDoorOrReader"
        Me.cboDoorOrReader.Size = New System.Drawing.Size(265, 21)
        Me.cboDoorOrReader.TabIndex = 8
        '
        'btnRemovePanel
        '
        Me.btnRemovePanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemovePanel.Image = CType(resources.GetObject("btnRemovePanel.Image"), System.Drawing.Image)
        Me.btnRemovePanel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnRemovePanel.Location = New System.Drawing.Point(343, 24)
        Me.btnRemovePanel.Name = "btnRemovePanel"
        Me.btnRemovePanel.Size = New System.Drawing.Size(23, 22)
        Me.btnRemovePanel.TabIndex = 279
        Me.btnRemovePanel.Tag = "btnRemovePanel"
        Me.btnRemovePanel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnRemovePanel.UseVisualStyleBackColor = True
        '
        'chkASCII
        '
        Me.chkASCII.AutoSize = True
        Me.chkASCII.Location = New System.Drawing.Point(284, 70)
        Me.chkASCII.Name = "chkASCII"
        Me.chkASCII.Size = New System.Drawing.Size(53, 17)
        Me.chkASCII.TabIndex = 280
        Me.chkASCII.Text = "ASCII"
        Me.chkASCII.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(5, 133)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(33, 13)
        Me.Label13.TabIndex = 281
        Me.Label13.Text = "Prefix"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtIdentifierTypePrefix
        '
        Me.txtIdentifierTypePrefix.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtIdentifierTypePrefix.Location = New System.Drawing.Point(8, 149)
        Me.txtIdentifierTypePrefix.Name = "txtIdentifierTypePrefix"
        Me.txtIdentifierTypePrefix.Size = New System.Drawing.Size(160, 20)
        Me.txtIdentifierTypePrefix.TabIndex = 282
        '
        'nudPadZeroesToLength
        '
        Me.nudPadZeroesToLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudPadZeroesToLength.Location = New System.Drawing.Point(241, 149)
        Me.nudPadZeroesToLength.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPadZeroesToLength.Name = "nudPadZeroesToLength"
        Me.nudPadZeroesToLength.Size = New System.Drawing.Size(96, 20)
        Me.nudPadZeroesToLength.TabIndex = 284
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(238, 131)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 13)
        Me.Label4.TabIndex = 283
        Me.Label4.Text = "Pad to Length with 0's"
        '
        'ctlIPBadgeSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.nudPadZeroesToLength)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtIdentifierTypePrefix)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.chkASCII)
        Me.Controls.Add(Me.btnRemovePanel)
        Me.Controls.Add(Me.lblReaderOrDoor)
        Me.Controls.Add(Me.cboDoorOrReader)
        Me.Controls.Add(Me.txtIPAddress)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblCardType)
        Me.Controls.Add(Me.cboCardType)
        Me.Controls.Add(Me.cboIPBadgeType)
        Me.Controls.Add(Me.Label1)
        Me.Name = "ctlIPBadgeSelection"
        Me.Size = New System.Drawing.Size(378, 176)
        CType(Me.nudPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPadZeroesToLength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents cboIPBadgeType As ComboBox
    Friend WithEvents cboCardType As ComboBox
    Friend WithEvents lblCardType As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents nudPort As NumericUpDown
    Friend WithEvents txtIPAddress As TextBox
    Friend WithEvents lblReaderOrDoor As Label
    Friend WithEvents cboDoorOrReader As ComboBox
    Friend WithEvents btnRemovePanel As Button
    Friend WithEvents chkASCII As CheckBox
    Private WithEvents Label13 As Label
    Private WithEvents txtIdentifierTypePrefix As TextBox
    Friend WithEvents nudPadZeroesToLength As NumericUpDown
    Friend WithEvents Label4 As Label
End Class
