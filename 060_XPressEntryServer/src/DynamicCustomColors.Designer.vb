<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicCustomColors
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
        Me.pnlFore = New System.Windows.Forms.Panel()
        Me.pnlBack = New System.Windows.Forms.Panel()
        Me.txtInvalid = New System.Windows.Forms.TextBox()
        Me.Label63 = New System.Windows.Forms.Label()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'pnlFore
        '
        Me.pnlFore.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlFore.Location = New System.Drawing.Point(39, 27)
        Me.pnlFore.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlFore.Name = "pnlFore"
        Me.pnlFore.Size = New System.Drawing.Size(27, 16)
        Me.pnlFore.TabIndex = 91
        Me.pnlFore.Tag = "FORECOLOR"
        '
        'pnlBack
        '
        Me.pnlBack.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBack.Location = New System.Drawing.Point(101, 28)
        Me.pnlBack.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlBack.Name = "pnlBack"
        Me.pnlBack.Size = New System.Drawing.Size(27, 15)
        Me.pnlBack.TabIndex = 92
        Me.pnlBack.Tag = "BACKCOLOR"
        '
        'txtInvalid
        '
        Me.txtInvalid.Location = New System.Drawing.Point(39, 2)
        Me.txtInvalid.Name = "txtInvalid"
        Me.txtInvalid.Size = New System.Drawing.Size(89, 20)
        Me.txtInvalid.TabIndex = 90
        '
        'Label63
        '
        Me.Label63.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label63.Location = New System.Drawing.Point(5, 5)
        Me.Label63.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label63.Name = "Label63"
        Me.Label63.Size = New System.Drawing.Size(31, 13)
        Me.Label63.TabIndex = 95
        Me.Label63.Text = "Text"
        Me.Label63.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label49
        '
        Me.Label49.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label49.Location = New System.Drawing.Point(68, 29)
        Me.Label49.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label49.Name = "Label49"
        Me.Label49.Size = New System.Drawing.Size(34, 13)
        Me.Label49.TabIndex = 94
        Me.Label49.Text = "Back"
        Me.Label49.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label52
        '
        Me.Label52.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label52.Location = New System.Drawing.Point(7, 29)
        Me.Label52.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label52.Name = "Label52"
        Me.Label52.Size = New System.Drawing.Size(31, 13)
        Me.Label52.TabIndex = 93
        Me.Label52.Text = "Fore"
        Me.Label52.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(134, 2)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(24, 20)
        Me.btnRemove.TabIndex = 96
        Me.btnRemove.Text = "X"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'DynamicCustomColors
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.pnlFore)
        Me.Controls.Add(Me.pnlBack)
        Me.Controls.Add(Me.txtInvalid)
        Me.Controls.Add(Me.Label63)
        Me.Controls.Add(Me.Label49)
        Me.Controls.Add(Me.Label52)
        Me.Name = "DynamicCustomColors"
        Me.Size = New System.Drawing.Size(164, 49)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlFore As Panel
    Friend WithEvents pnlBack As Panel
    Friend WithEvents txtInvalid As TextBox
    Friend WithEvents Label63 As Label
    Friend WithEvents Label49 As Label
    Friend WithEvents Label52 As Label
    Friend WithEvents btnRemove As Button
End Class
