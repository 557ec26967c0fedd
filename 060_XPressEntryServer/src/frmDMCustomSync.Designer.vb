<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMCustomSync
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnAddCustomActivityField = New System.Windows.Forms.Button()
        Me.flpCustomActivityField = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnDone = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnDone)
        Me.Panel1.Controls.Add(Me.btnAddCustomActivityField)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(800, 48)
        Me.Panel1.TabIndex = 15
        '
        'btnAddCustomActivityField
        '
        Me.btnAddCustomActivityField.Location = New System.Drawing.Point(29, 12)
        Me.btnAddCustomActivityField.Name = "btnAddCustomActivityField"
        Me.btnAddCustomActivityField.Size = New System.Drawing.Size(144, 23)
        Me.btnAddCustomActivityField.TabIndex = 0
        Me.btnAddCustomActivityField.Text = "Add Table"
        Me.btnAddCustomActivityField.UseVisualStyleBackColor = True
        '
        'flpCustomActivityField
        '
        Me.flpCustomActivityField.AutoScroll = True
        Me.flpCustomActivityField.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpCustomActivityField.Location = New System.Drawing.Point(0, 48)
        Me.flpCustomActivityField.Name = "flpCustomActivityField"
        Me.flpCustomActivityField.Size = New System.Drawing.Size(800, 402)
        Me.flpCustomActivityField.TabIndex = 16
        '
        'btnDone
        '
        Me.btnDone.Location = New System.Drawing.Point(644, 12)
        Me.btnDone.Name = "btnDone"
        Me.btnDone.Size = New System.Drawing.Size(144, 23)
        Me.btnDone.TabIndex = 1
        Me.btnDone.Text = "Done"
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'frmDMCustomSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.flpCustomActivityField)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmDMCustomSync"
        Me.ShowIcon = False
        Me.Text = "Custom Table Sync"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnAddCustomActivityField As Button
    Public WithEvents flpCustomActivityField As FlowLayoutPanel
    Friend WithEvents btnDone As Button
End Class
