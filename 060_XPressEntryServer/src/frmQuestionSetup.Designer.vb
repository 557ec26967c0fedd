<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQuestionSetup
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
        Me.btnAddCustomActivityField = New System.Windows.Forms.Button()
        Me.flpCustomActivityField = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnNavigateToReaderQuestions = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnAddCustomActivityField
        '
        Me.btnAddCustomActivityField.Location = New System.Drawing.Point(3, 3)
        Me.btnAddCustomActivityField.Name = "btnAddCustomActivityField"
        Me.btnAddCustomActivityField.Size = New System.Drawing.Size(144, 23)
        Me.btnAddCustomActivityField.TabIndex = 0
        Me.btnAddCustomActivityField.Text = "Add Question"
        Me.btnAddCustomActivityField.UseVisualStyleBackColor = True
        '
        'flpCustomActivityField
        '
        Me.flpCustomActivityField.AutoScroll = True
        Me.flpCustomActivityField.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpCustomActivityField.Location = New System.Drawing.Point(0, 31)
        Me.flpCustomActivityField.Name = "flpCustomActivityField"
        Me.flpCustomActivityField.Size = New System.Drawing.Size(800, 419)
        Me.flpCustomActivityField.TabIndex = 13
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnNavigateToReaderQuestions)
        Me.Panel1.Controls.Add(Me.btnAddCustomActivityField)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(800, 31)
        Me.Panel1.TabIndex = 14
        '
        'btnNavigateToReaderQuestions
        '
        Me.btnNavigateToReaderQuestions.Location = New System.Drawing.Point(153, 3)
        Me.btnNavigateToReaderQuestions.Name = "btnNavigateToReaderQuestions"
        Me.btnNavigateToReaderQuestions.Size = New System.Drawing.Size(173, 23)
        Me.btnNavigateToReaderQuestions.TabIndex = 1
        Me.btnNavigateToReaderQuestions.Text = "Navigate To Reader Questions"
        Me.btnNavigateToReaderQuestions.UseVisualStyleBackColor = True
        '
        'frmQuestionSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.flpCustomActivityField)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmQuestionSetup"
        Me.Text = "frmCustomActivityField"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnAddCustomActivityField As Button
    Public WithEvents flpCustomActivityField As FlowLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnNavigateToReaderQuestions As Button
End Class
