<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRdReaderQuestions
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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvFormFields = New System.Windows.Forms.DataGridView()
        Me.ID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Order = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Display = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Form = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Prompt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnMoveUp = New System.Windows.Forms.Button()
        Me.btnMoveDown = New System.Windows.Forms.Button()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblFormFieldTitle = New System.Windows.Forms.Label()
        Me.txtFormFieldTitle = New System.Windows.Forms.TextBox()
        Me.chkSubmitActivityWithoutForm = New System.Windows.Forms.CheckBox()
        Me.lblDisableDisplayHours = New System.Windows.Forms.Label()
        Me.nudDisableFormFieldPromptHours = New System.Windows.Forms.NumericUpDown()
        Me.chkFormFieldOnceDaily = New System.Windows.Forms.CheckBox()
        Me.btnNavigateToReaderQuestions = New System.Windows.Forms.Button()
        CType(Me.dgvFormFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudDisableFormFieldPromptHours, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvFormFields
        '
        Me.dgvFormFields.AllowUserToAddRows = False
        Me.dgvFormFields.AllowUserToDeleteRows = False
        Me.dgvFormFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.dgvFormFields.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvFormFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFormFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ID, Me.Order, Me.Display, Me.Form, Me.Prompt})
        Me.dgvFormFields.Location = New System.Drawing.Point(6, 31)
        Me.dgvFormFields.Name = "dgvFormFields"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvFormFields.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvFormFields.Size = New System.Drawing.Size(710, 290)
        Me.dgvFormFields.TabIndex = 0
        '
        'ID
        '
        Me.ID.HeaderText = "ID"
        Me.ID.Name = "ID"
        Me.ID.Visible = False
        '
        'Order
        '
        Me.Order.HeaderText = "Order"
        Me.Order.Name = "Order"
        Me.Order.Visible = False
        '
        'Display
        '
        Me.Display.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Display.FillWeight = 83.75635!
        Me.Display.HeaderText = "Display"
        Me.Display.MinimumWidth = 30
        Me.Display.Name = "Display"
        Me.Display.Width = 50
        '
        'Form
        '
        Me.Form.HeaderText = "Form"
        Me.Form.Name = "Form"
        Me.Form.ReadOnly = True
        '
        'Prompt
        '
        Me.Prompt.FillWeight = 200.0!
        Me.Prompt.HeaderText = "Prompt"
        Me.Prompt.Name = "Prompt"
        Me.Prompt.ReadOnly = True
        '
        'btnMoveUp
        '
        Me.btnMoveUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveUp.Location = New System.Drawing.Point(722, 31)
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.Size = New System.Drawing.Size(75, 23)
        Me.btnMoveUp.TabIndex = 1
        Me.btnMoveUp.Text = "Up"
        Me.btnMoveUp.UseVisualStyleBackColor = True
        '
        'btnMoveDown
        '
        Me.btnMoveDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveDown.Location = New System.Drawing.Point(722, 60)
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.Size = New System.Drawing.Size(75, 23)
        Me.btnMoveDown.TabIndex = 2
        Me.btnMoveDown.Text = "Down"
        Me.btnMoveDown.UseVisualStyleBackColor = True
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "ID"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Visible = False
        Me.DataGridViewTextBoxColumn1.Width = 25
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.HeaderText = "Form"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.Visible = False
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Display"
        Me.DataGridViewCheckBoxColumn1.MinimumWidth = 55
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.Width = 55
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.HeaderText = "Prompt"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Prompt"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        Me.DataGridViewTextBoxColumn4.Width = 300
        '
        'lblFormFieldTitle
        '
        Me.lblFormFieldTitle.AutoSize = True
        Me.lblFormFieldTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblFormFieldTitle.Location = New System.Drawing.Point(3, 8)
        Me.lblFormFieldTitle.Name = "lblFormFieldTitle"
        Me.lblFormFieldTitle.Size = New System.Drawing.Size(65, 13)
        Me.lblFormFieldTitle.TabIndex = 3
        Me.lblFormFieldTitle.Text = "Display Text"
        '
        'txtFormFieldTitle
        '
        Me.txtFormFieldTitle.Location = New System.Drawing.Point(74, 5)
        Me.txtFormFieldTitle.Name = "txtFormFieldTitle"
        Me.txtFormFieldTitle.Size = New System.Drawing.Size(232, 20)
        Me.txtFormFieldTitle.TabIndex = 4
        Me.txtFormFieldTitle.Text = "Questionnaire"
        '
        'chkSubmitActivityWithoutForm
        '
        Me.chkSubmitActivityWithoutForm.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSubmitActivityWithoutForm.AutoSize = True
        Me.chkSubmitActivityWithoutForm.Location = New System.Drawing.Point(6, 378)
        Me.chkSubmitActivityWithoutForm.Name = "chkSubmitActivityWithoutForm"
        Me.chkSubmitActivityWithoutForm.Size = New System.Drawing.Size(256, 17)
        Me.chkSubmitActivityWithoutForm.TabIndex = 5
        Me.chkSubmitActivityWithoutForm.Text = "Allow Badge Activity Without Questionnaire Data"
        Me.chkSubmitActivityWithoutForm.UseVisualStyleBackColor = True
        '
        'lblDisableDisplayHours
        '
        Me.lblDisableDisplayHours.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDisableDisplayHours.AutoSize = True
        Me.lblDisableDisplayHours.Location = New System.Drawing.Point(3, 354)
        Me.lblDisableDisplayHours.Name = "lblDisableDisplayHours"
        Me.lblDisableDisplayHours.Size = New System.Drawing.Size(195, 13)
        Me.lblDisableDisplayHours.TabIndex = 6
        Me.lblDisableDisplayHours.Text = "Don't Display Prompt Since Last (Hours)"
        '
        'nudDisableFormFieldPromptHours
        '
        Me.nudDisableFormFieldPromptHours.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.nudDisableFormFieldPromptHours.Location = New System.Drawing.Point(204, 352)
        Me.nudDisableFormFieldPromptHours.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudDisableFormFieldPromptHours.Name = "nudDisableFormFieldPromptHours"
        Me.nudDisableFormFieldPromptHours.Size = New System.Drawing.Size(77, 20)
        Me.nudDisableFormFieldPromptHours.TabIndex = 7
        '
        'chkFormFieldOnceDaily
        '
        Me.chkFormFieldOnceDaily.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkFormFieldOnceDaily.AutoSize = True
        Me.chkFormFieldOnceDaily.Location = New System.Drawing.Point(6, 332)
        Me.chkFormFieldOnceDaily.Name = "chkFormFieldOnceDaily"
        Me.chkFormFieldOnceDaily.Size = New System.Drawing.Size(206, 17)
        Me.chkFormFieldOnceDaily.TabIndex = 8
        Me.chkFormFieldOnceDaily.Text = "Prompt Questionnaire Once Daily Only"
        Me.chkFormFieldOnceDaily.UseVisualStyleBackColor = True
        '
        'btnNavigateToReaderQuestions
        '
        Me.btnNavigateToReaderQuestions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNavigateToReaderQuestions.Location = New System.Drawing.Point(543, 5)
        Me.btnNavigateToReaderQuestions.Name = "btnNavigateToReaderQuestions"
        Me.btnNavigateToReaderQuestions.Size = New System.Drawing.Size(173, 23)
        Me.btnNavigateToReaderQuestions.TabIndex = 9
        Me.btnNavigateToReaderQuestions.Text = "Navigate To Question Setup"
        Me.btnNavigateToReaderQuestions.UseVisualStyleBackColor = True
        '
        'frmRdReaderQuestions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.btnNavigateToReaderQuestions)
        Me.Controls.Add(Me.chkFormFieldOnceDaily)
        Me.Controls.Add(Me.nudDisableFormFieldPromptHours)
        Me.Controls.Add(Me.lblDisableDisplayHours)
        Me.Controls.Add(Me.chkSubmitActivityWithoutForm)
        Me.Controls.Add(Me.txtFormFieldTitle)
        Me.Controls.Add(Me.lblFormFieldTitle)
        Me.Controls.Add(Me.btnMoveDown)
        Me.Controls.Add(Me.btnMoveUp)
        Me.Controls.Add(Me.dgvFormFields)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdReaderQuestions"
        Me.Text = "frmRdFormFields"
        CType(Me.dgvFormFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudDisableFormFieldPromptHours, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents dgvFormFields As DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents btnMoveUp As Button
    Friend WithEvents btnMoveDown As Button
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents lblFormFieldTitle As Label
    Friend WithEvents txtFormFieldTitle As TextBox
    Friend WithEvents chkSubmitActivityWithoutForm As CheckBox
    Friend WithEvents lblDisableDisplayHours As Label
    Friend WithEvents nudDisableFormFieldPromptHours As NumericUpDown
    Friend WithEvents chkFormFieldOnceDaily As CheckBox
    Friend WithEvents ID As DataGridViewTextBoxColumn
    Friend WithEvents Order As DataGridViewTextBoxColumn
    Friend WithEvents Display As DataGridViewCheckBoxColumn
    Friend WithEvents Form As DataGridViewTextBoxColumn
    Friend WithEvents Prompt As DataGridViewTextBoxColumn
    Friend WithEvents btnNavigateToReaderQuestions As Button
End Class
