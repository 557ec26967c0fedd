<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActivityHistorySettings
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
        Me.pnlSelectColumns = New System.Windows.Forms.Panel()
        Me.CheckedListBox1 = New System.Windows.Forms.CheckedListBox()
        Me.pnlSelectColumns.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlSelectColumns
        '
        Me.pnlSelectColumns.Controls.Add(Me.CheckedListBox1)
        Me.pnlSelectColumns.Location = New System.Drawing.Point(12, 12)
        Me.pnlSelectColumns.Name = "pnlSelectColumns"
        Me.pnlSelectColumns.Size = New System.Drawing.Size(407, 399)
        Me.pnlSelectColumns.TabIndex = 0
        '
        'CheckedListBox1
        '
        Me.CheckedListBox1.FormattingEnabled = True
        Me.CheckedListBox1.Items.AddRange(New Object() {"ID", "Access Granted", "User", "Badge #", "Employee #", "Door", "Reader", "Direction", "Start Zone", "End Zone", "Company", "Timestamp", "Attachments", "Reason"})
        Me.CheckedListBox1.Location = New System.Drawing.Point(15, 25)
        Me.CheckedListBox1.Name = "CheckedListBox1"
        Me.CheckedListBox1.Size = New System.Drawing.Size(281, 349)
        Me.CheckedListBox1.TabIndex = 0
        '
        'frmActivityHistorySettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pnlSelectColumns)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmActivityHistorySettings"
        Me.Text = "frmActivityHistorySettings"
        Me.pnlSelectColumns.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlSelectColumns As Panel
    Friend WithEvents CheckedListBox1 As CheckedListBox
End Class
