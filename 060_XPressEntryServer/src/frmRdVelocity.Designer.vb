<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRdVelocity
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdVelocity))
        Me.chkParseIdentivCardNumber = New System.Windows.Forms.CheckBox()
        Me.Panel19 = New System.Windows.Forms.Panel()
        Me.nudBits4 = New System.Windows.Forms.NumericUpDown()
        Me.cboVelocityFormat4 = New System.Windows.Forms.ComboBox()
        Me.Label153 = New System.Windows.Forms.Label()
        Me.Label154 = New System.Windows.Forms.Label()
        Me.Panel18 = New System.Windows.Forms.Panel()
        Me.nudBits3 = New System.Windows.Forms.NumericUpDown()
        Me.cboVelocityFormat3 = New System.Windows.Forms.ComboBox()
        Me.Label151 = New System.Windows.Forms.Label()
        Me.Label152 = New System.Windows.Forms.Label()
        Me.Panel17 = New System.Windows.Forms.Panel()
        Me.nudBits2 = New System.Windows.Forms.NumericUpDown()
        Me.cboVelocityFormat2 = New System.Windows.Forms.ComboBox()
        Me.Label148 = New System.Windows.Forms.Label()
        Me.Label150 = New System.Windows.Forms.Label()
        Me.Panel16 = New System.Windows.Forms.Panel()
        Me.nudBits1 = New System.Windows.Forms.NumericUpDown()
        Me.cboVelocityFormat1 = New System.Windows.Forms.ComboBox()
        Me.Label147 = New System.Windows.Forms.Label()
        Me.Label146 = New System.Windows.Forms.Label()
        Me.Panel19.SuspendLayout()
        CType(Me.nudBits4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel18.SuspendLayout()
        CType(Me.nudBits3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel17.SuspendLayout()
        CType(Me.nudBits2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel16.SuspendLayout()
        CType(Me.nudBits1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkParseIdentivCardNumber
        '
        resources.ApplyResources(Me.chkParseIdentivCardNumber, "chkParseIdentivCardNumber")
        Me.chkParseIdentivCardNumber.Name = "chkParseIdentivCardNumber"
        Me.chkParseIdentivCardNumber.UseVisualStyleBackColor = True
        '
        'Panel19
        '
        resources.ApplyResources(Me.Panel19, "Panel19")
        Me.Panel19.Controls.Add(Me.nudBits4)
        Me.Panel19.Controls.Add(Me.cboVelocityFormat4)
        Me.Panel19.Controls.Add(Me.Label153)
        Me.Panel19.Controls.Add(Me.Label154)
        Me.Panel19.Name = "Panel19"
        '
        'nudBits4
        '
        resources.ApplyResources(Me.nudBits4, "nudBits4")
        Me.nudBits4.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudBits4.Name = "nudBits4"
        '
        'cboVelocityFormat4
        '
        Me.cboVelocityFormat4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVelocityFormat4.FormattingEnabled = True
        resources.ApplyResources(Me.cboVelocityFormat4, "cboVelocityFormat4")
        Me.cboVelocityFormat4.Name = "cboVelocityFormat4"
        '
        'Label153
        '
        resources.ApplyResources(Me.Label153, "Label153")
        Me.Label153.Name = "Label153"
        '
        'Label154
        '
        resources.ApplyResources(Me.Label154, "Label154")
        Me.Label154.Name = "Label154"
        '
        'Panel18
        '
        resources.ApplyResources(Me.Panel18, "Panel18")
        Me.Panel18.Controls.Add(Me.nudBits3)
        Me.Panel18.Controls.Add(Me.cboVelocityFormat3)
        Me.Panel18.Controls.Add(Me.Label151)
        Me.Panel18.Controls.Add(Me.Label152)
        Me.Panel18.Name = "Panel18"
        '
        'nudBits3
        '
        resources.ApplyResources(Me.nudBits3, "nudBits3")
        Me.nudBits3.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudBits3.Name = "nudBits3"
        '
        'cboVelocityFormat3
        '
        Me.cboVelocityFormat3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVelocityFormat3.FormattingEnabled = True
        resources.ApplyResources(Me.cboVelocityFormat3, "cboVelocityFormat3")
        Me.cboVelocityFormat3.Name = "cboVelocityFormat3"
        '
        'Label151
        '
        resources.ApplyResources(Me.Label151, "Label151")
        Me.Label151.Name = "Label151"
        '
        'Label152
        '
        resources.ApplyResources(Me.Label152, "Label152")
        Me.Label152.Name = "Label152"
        '
        'Panel17
        '
        resources.ApplyResources(Me.Panel17, "Panel17")
        Me.Panel17.Controls.Add(Me.nudBits2)
        Me.Panel17.Controls.Add(Me.cboVelocityFormat2)
        Me.Panel17.Controls.Add(Me.Label148)
        Me.Panel17.Controls.Add(Me.Label150)
        Me.Panel17.Name = "Panel17"
        '
        'nudBits2
        '
        resources.ApplyResources(Me.nudBits2, "nudBits2")
        Me.nudBits2.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudBits2.Name = "nudBits2"
        '
        'cboVelocityFormat2
        '
        Me.cboVelocityFormat2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVelocityFormat2.FormattingEnabled = True
        resources.ApplyResources(Me.cboVelocityFormat2, "cboVelocityFormat2")
        Me.cboVelocityFormat2.Name = "cboVelocityFormat2"
        '
        'Label148
        '
        resources.ApplyResources(Me.Label148, "Label148")
        Me.Label148.Name = "Label148"
        '
        'Label150
        '
        resources.ApplyResources(Me.Label150, "Label150")
        Me.Label150.Name = "Label150"
        '
        'Panel16
        '
        resources.ApplyResources(Me.Panel16, "Panel16")
        Me.Panel16.Controls.Add(Me.nudBits1)
        Me.Panel16.Controls.Add(Me.cboVelocityFormat1)
        Me.Panel16.Controls.Add(Me.Label147)
        Me.Panel16.Controls.Add(Me.Label146)
        Me.Panel16.Name = "Panel16"
        '
        'nudBits1
        '
        resources.ApplyResources(Me.nudBits1, "nudBits1")
        Me.nudBits1.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudBits1.Name = "nudBits1"
        Me.nudBits1.Value = New Decimal(New Integer() {26, 0, 0, 0})
        '
        'cboVelocityFormat1
        '
        Me.cboVelocityFormat1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVelocityFormat1.FormattingEnabled = True
        resources.ApplyResources(Me.cboVelocityFormat1, "cboVelocityFormat1")
        Me.cboVelocityFormat1.Name = "cboVelocityFormat1"
        '
        'Label147
        '
        resources.ApplyResources(Me.Label147, "Label147")
        Me.Label147.Name = "Label147"
        '
        'Label146
        '
        resources.ApplyResources(Me.Label146, "Label146")
        Me.Label146.Name = "Label146"
        '
        'frmRdVelocity
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkParseIdentivCardNumber)
        Me.Controls.Add(Me.Panel19)
        Me.Controls.Add(Me.Panel18)
        Me.Controls.Add(Me.Panel17)
        Me.Controls.Add(Me.Panel16)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdVelocity"
        Me.Panel19.ResumeLayout(False)
        Me.Panel19.PerformLayout()
        CType(Me.nudBits4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel18.ResumeLayout(False)
        Me.Panel18.PerformLayout()
        CType(Me.nudBits3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel17.ResumeLayout(False)
        Me.Panel17.PerformLayout()
        CType(Me.nudBits2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel16.ResumeLayout(False)
        Me.Panel16.PerformLayout()
        CType(Me.nudBits1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkParseIdentivCardNumber As CheckBox
    Friend WithEvents Panel19 As Panel
    Friend WithEvents nudBits4 As NumericUpDown
    Friend WithEvents cboVelocityFormat4 As ComboBox
    Friend WithEvents Label153 As Label
    Friend WithEvents Label154 As Label
    Friend WithEvents Panel18 As Panel
    Friend WithEvents nudBits3 As NumericUpDown
    Friend WithEvents cboVelocityFormat3 As ComboBox
    Friend WithEvents Label151 As Label
    Friend WithEvents Label152 As Label
    Friend WithEvents Panel17 As Panel
    Friend WithEvents nudBits2 As NumericUpDown
    Friend WithEvents cboVelocityFormat2 As ComboBox
    Friend WithEvents Label148 As Label
    Friend WithEvents Label150 As Label
    Friend WithEvents Panel16 As Panel
    Friend WithEvents nudBits1 As NumericUpDown
    Friend WithEvents cboVelocityFormat1 As ComboBox
    Friend WithEvents Label147 As Label
    Friend WithEvents Label146 As Label
End Class
