<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdValidationColors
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnResetColorInvalid = New System.Windows.Forms.Button()
        Me.pnlInvalidForeColor = New System.Windows.Forms.Panel()
        Me.lblInvalidColor = New System.Windows.Forms.Label()
        Me.pnlValidForeColor = New System.Windows.Forms.Panel()
        Me.lblUnknownColor = New System.Windows.Forms.Label()
        Me.btnResetColorValid = New System.Windows.Forms.Button()
        Me.lblValidColor = New System.Windows.Forms.Label()
        Me.btnResetColorUnknown = New System.Windows.Forms.Button()
        Me.pnlUnknownBackColor = New System.Windows.Forms.Panel()
        Me.pnlInvalidBackColor = New System.Windows.Forms.Panel()
        Me.pnlValidBackColor = New System.Windows.Forms.Panel()
        Me.pnlUnknownForeColor = New System.Windows.Forms.Panel()
        Me.Label83 = New System.Windows.Forms.Label()
        Me.Label75 = New System.Windows.Forms.Label()
        Me.cboUnknownBadgeLayout = New System.Windows.Forms.ComboBox()
        Me.cboDeniedBadgeLayout = New System.Windows.Forms.ComboBox()
        Me.cboGrantedBadgeLayout = New System.Windows.Forms.ComboBox()
        Me.LabelChooseBadgeLayout = New System.Windows.Forms.Label()
        Me.btnPreviewDeniedBadgeLayout = New System.Windows.Forms.Button()
        Me.btnPreviewGrantedBadgeLayout = New System.Windows.Forms.Button()
        Me.btnPreviewUnknownBadgeLayout = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.dgvCompanyValidationColors = New System.Windows.Forms.DataGridView()
        Me.ColumnCompany = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColumnGForeColor = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ColumnGBackColor = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ColumnGMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDForeColor = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ColumnDBackColor = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ColumnDMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnAddInvalidColor = New System.Windows.Forms.Button()
        Me.flpInvalidColors = New System.Windows.Forms.FlowLayoutPanel()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewButtonColumn1 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DataGridViewButtonColumn2 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewButtonColumn3 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DataGridViewButtonColumn4 = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewColumnAdvanced1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.GroupBox2.SuspendLayout()
        CType(Me.dgvCompanyValidationColors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnResetColorInvalid
        '
        Me.btnResetColorInvalid.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnResetColorInvalid.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnResetColorInvalid.Location = New System.Drawing.Point(224, 56)
        Me.btnResetColorInvalid.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.btnResetColorInvalid.Name = "btnResetColorInvalid"
        Me.btnResetColorInvalid.Size = New System.Drawing.Size(56, 23)
        Me.btnResetColorInvalid.TabIndex = 172
        Me.btnResetColorInvalid.Text = "Reset"
        Me.btnResetColorInvalid.UseVisualStyleBackColor = True
        '
        'pnlInvalidForeColor
        '
        Me.pnlInvalidForeColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlInvalidForeColor.Location = New System.Drawing.Point(163, 56)
        Me.pnlInvalidForeColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlInvalidForeColor.Name = "pnlInvalidForeColor"
        Me.pnlInvalidForeColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlInvalidForeColor.TabIndex = 170
        '
        'lblInvalidColor
        '
        Me.lblInvalidColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblInvalidColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblInvalidColor.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblInvalidColor.Location = New System.Drawing.Point(10, 56)
        Me.lblInvalidColor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInvalidColor.Name = "lblInvalidColor"
        Me.lblInvalidColor.Size = New System.Drawing.Size(147, 21)
        Me.lblInvalidColor.TabIndex = 177
        Me.lblInvalidColor.Text = "Access Denied Color"
        Me.lblInvalidColor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlValidForeColor
        '
        Me.pnlValidForeColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlValidForeColor.Location = New System.Drawing.Point(163, 84)
        Me.pnlValidForeColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlValidForeColor.Name = "pnlValidForeColor"
        Me.pnlValidForeColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlValidForeColor.TabIndex = 173
        '
        'lblUnknownColor
        '
        Me.lblUnknownColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblUnknownColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblUnknownColor.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblUnknownColor.Location = New System.Drawing.Point(10, 30)
        Me.lblUnknownColor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUnknownColor.Name = "lblUnknownColor"
        Me.lblUnknownColor.Size = New System.Drawing.Size(147, 21)
        Me.lblUnknownColor.TabIndex = 176
        Me.lblUnknownColor.Text = "Unknown Badge Color"
        Me.lblUnknownColor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnResetColorValid
        '
        Me.btnResetColorValid.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnResetColorValid.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnResetColorValid.Location = New System.Drawing.Point(224, 84)
        Me.btnResetColorValid.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.btnResetColorValid.Name = "btnResetColorValid"
        Me.btnResetColorValid.Size = New System.Drawing.Size(56, 23)
        Me.btnResetColorValid.TabIndex = 175
        Me.btnResetColorValid.Text = "Reset"
        Me.btnResetColorValid.UseVisualStyleBackColor = True
        '
        'lblValidColor
        '
        Me.lblValidColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblValidColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblValidColor.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblValidColor.Location = New System.Drawing.Point(10, 84)
        Me.lblValidColor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblValidColor.Name = "lblValidColor"
        Me.lblValidColor.Size = New System.Drawing.Size(147, 21)
        Me.lblValidColor.TabIndex = 178
        Me.lblValidColor.Text = "Access Granted Color"
        Me.lblValidColor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnResetColorUnknown
        '
        Me.btnResetColorUnknown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnResetColorUnknown.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnResetColorUnknown.Location = New System.Drawing.Point(224, 30)
        Me.btnResetColorUnknown.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.btnResetColorUnknown.Name = "btnResetColorUnknown"
        Me.btnResetColorUnknown.Size = New System.Drawing.Size(56, 23)
        Me.btnResetColorUnknown.TabIndex = 169
        Me.btnResetColorUnknown.Text = "Reset"
        Me.btnResetColorUnknown.UseVisualStyleBackColor = True
        '
        'pnlUnknownBackColor
        '
        Me.pnlUnknownBackColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlUnknownBackColor.Location = New System.Drawing.Point(194, 30)
        Me.pnlUnknownBackColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlUnknownBackColor.Name = "pnlUnknownBackColor"
        Me.pnlUnknownBackColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlUnknownBackColor.TabIndex = 168
        '
        'pnlInvalidBackColor
        '
        Me.pnlInvalidBackColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlInvalidBackColor.Location = New System.Drawing.Point(194, 56)
        Me.pnlInvalidBackColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlInvalidBackColor.Name = "pnlInvalidBackColor"
        Me.pnlInvalidBackColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlInvalidBackColor.TabIndex = 171
        '
        'pnlValidBackColor
        '
        Me.pnlValidBackColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlValidBackColor.Location = New System.Drawing.Point(194, 84)
        Me.pnlValidBackColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlValidBackColor.Name = "pnlValidBackColor"
        Me.pnlValidBackColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlValidBackColor.TabIndex = 174
        '
        'pnlUnknownForeColor
        '
        Me.pnlUnknownForeColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlUnknownForeColor.Location = New System.Drawing.Point(163, 30)
        Me.pnlUnknownForeColor.Margin = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.pnlUnknownForeColor.Name = "pnlUnknownForeColor"
        Me.pnlUnknownForeColor.Size = New System.Drawing.Size(27, 21)
        Me.pnlUnknownForeColor.TabIndex = 167
        '
        'Label83
        '
        Me.Label83.AutoSize = True
        Me.Label83.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label83.Location = New System.Drawing.Point(160, 14)
        Me.Label83.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label83.Name = "Label83"
        Me.Label83.Size = New System.Drawing.Size(28, 13)
        Me.Label83.TabIndex = 179
        Me.Label83.Text = "Fore"
        Me.Label83.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label75
        '
        Me.Label75.AutoSize = True
        Me.Label75.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label75.Location = New System.Drawing.Point(191, 14)
        Me.Label75.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label75.Name = "Label75"
        Me.Label75.Size = New System.Drawing.Size(32, 13)
        Me.Label75.TabIndex = 180
        Me.Label75.Text = "Back"
        Me.Label75.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboUnknownBadgeLayout
        '
        Me.cboUnknownBadgeLayout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUnknownBadgeLayout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboUnknownBadgeLayout.FormattingEnabled = True
        Me.cboUnknownBadgeLayout.IntegralHeight = False
        Me.cboUnknownBadgeLayout.Location = New System.Drawing.Point(283, 30)
        Me.cboUnknownBadgeLayout.Name = "cboUnknownBadgeLayout"
        Me.cboUnknownBadgeLayout.Size = New System.Drawing.Size(169, 21)
        Me.cboUnknownBadgeLayout.TabIndex = 181
        '
        'cboDeniedBadgeLayout
        '
        Me.cboDeniedBadgeLayout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDeniedBadgeLayout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDeniedBadgeLayout.FormattingEnabled = True
        Me.cboDeniedBadgeLayout.Location = New System.Drawing.Point(283, 56)
        Me.cboDeniedBadgeLayout.Name = "cboDeniedBadgeLayout"
        Me.cboDeniedBadgeLayout.Size = New System.Drawing.Size(169, 21)
        Me.cboDeniedBadgeLayout.TabIndex = 182
        '
        'cboGrantedBadgeLayout
        '
        Me.cboGrantedBadgeLayout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGrantedBadgeLayout.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboGrantedBadgeLayout.FormattingEnabled = True
        Me.cboGrantedBadgeLayout.Location = New System.Drawing.Point(283, 84)
        Me.cboGrantedBadgeLayout.Name = "cboGrantedBadgeLayout"
        Me.cboGrantedBadgeLayout.Size = New System.Drawing.Size(169, 21)
        Me.cboGrantedBadgeLayout.TabIndex = 183
        '
        'LabelChooseBadgeLayout
        '
        Me.LabelChooseBadgeLayout.AutoSize = True
        Me.LabelChooseBadgeLayout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.LabelChooseBadgeLayout.Location = New System.Drawing.Point(283, 12)
        Me.LabelChooseBadgeLayout.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.LabelChooseBadgeLayout.Name = "LabelChooseBadgeLayout"
        Me.LabelChooseBadgeLayout.Size = New System.Drawing.Size(112, 13)
        Me.LabelChooseBadgeLayout.TabIndex = 184
        Me.LabelChooseBadgeLayout.Text = "Choose Badge Layout"
        Me.LabelChooseBadgeLayout.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnPreviewDeniedBadgeLayout
        '
        Me.btnPreviewDeniedBadgeLayout.Image = My.Resources.Resources.preview
        Me.btnPreviewDeniedBadgeLayout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnPreviewDeniedBadgeLayout.Location = New System.Drawing.Point(457, 56)
        Me.btnPreviewDeniedBadgeLayout.Name = "btnPreviewDeniedBadgeLayout"
        Me.btnPreviewDeniedBadgeLayout.Size = New System.Drawing.Size(27, 23)
        Me.btnPreviewDeniedBadgeLayout.TabIndex = 185
        Me.btnPreviewDeniedBadgeLayout.UseVisualStyleBackColor = True
        '
        'btnPreviewGrantedBadgeLayout
        '
        Me.btnPreviewGrantedBadgeLayout.Image = My.Resources.Resources.preview
        Me.btnPreviewGrantedBadgeLayout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnPreviewGrantedBadgeLayout.Location = New System.Drawing.Point(457, 84)
        Me.btnPreviewGrantedBadgeLayout.Name = "btnPreviewGrantedBadgeLayout"
        Me.btnPreviewGrantedBadgeLayout.Size = New System.Drawing.Size(27, 23)
        Me.btnPreviewGrantedBadgeLayout.TabIndex = 186
        Me.btnPreviewGrantedBadgeLayout.UseVisualStyleBackColor = True
        '
        'btnPreviewUnknownBadgeLayout
        '
        Me.btnPreviewUnknownBadgeLayout.Image = My.Resources.Resources.preview
        Me.btnPreviewUnknownBadgeLayout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnPreviewUnknownBadgeLayout.Location = New System.Drawing.Point(457, 30)
        Me.btnPreviewUnknownBadgeLayout.Name = "btnPreviewUnknownBadgeLayout"
        Me.btnPreviewUnknownBadgeLayout.Size = New System.Drawing.Size(27, 23)
        Me.btnPreviewUnknownBadgeLayout.TabIndex = 187
        Me.btnPreviewUnknownBadgeLayout.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblUnknownColor)
        Me.GroupBox2.Controls.Add(Me.btnPreviewUnknownBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.btnResetColorInvalid)
        Me.GroupBox2.Controls.Add(Me.btnPreviewGrantedBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.pnlInvalidForeColor)
        Me.GroupBox2.Controls.Add(Me.btnPreviewDeniedBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.lblInvalidColor)
        Me.GroupBox2.Controls.Add(Me.LabelChooseBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.pnlValidForeColor)
        Me.GroupBox2.Controls.Add(Me.cboGrantedBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.btnResetColorValid)
        Me.GroupBox2.Controls.Add(Me.cboDeniedBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.lblValidColor)
        Me.GroupBox2.Controls.Add(Me.cboUnknownBadgeLayout)
        Me.GroupBox2.Controls.Add(Me.btnResetColorUnknown)
        Me.GroupBox2.Controls.Add(Me.Label75)
        Me.GroupBox2.Controls.Add(Me.pnlUnknownBackColor)
        Me.GroupBox2.Controls.Add(Me.Label83)
        Me.GroupBox2.Controls.Add(Me.pnlInvalidBackColor)
        Me.GroupBox2.Controls.Add(Me.pnlUnknownForeColor)
        Me.GroupBox2.Controls.Add(Me.pnlValidBackColor)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 3)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(2)
        Me.GroupBox2.Size = New System.Drawing.Size(752, 114)
        Me.GroupBox2.TabIndex = 188
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Default Validation Colors"
        '
        'btnAdd
        '
        Me.btnAdd.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnAdd.Location = New System.Drawing.Point(10, 19)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.TabIndex = 3
        Me.btnAdd.Text = "Add"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnRemove.Location = New System.Drawing.Point(91, 19)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(75, 23)
        Me.btnRemove.TabIndex = 2
        Me.btnRemove.Text = "Remove"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'dgvCompanyValidationColors
        '
        Me.dgvCompanyValidationColors.AllowDrop = True
        Me.dgvCompanyValidationColors.AllowUserToAddRows = False
        Me.dgvCompanyValidationColors.AllowUserToDeleteRows = False
        Me.dgvCompanyValidationColors.AllowUserToResizeColumns = False
        Me.dgvCompanyValidationColors.AllowUserToResizeRows = False
        Me.dgvCompanyValidationColors.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvCompanyValidationColors.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvCompanyValidationColors.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvCompanyValidationColors.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnCompany, Me.ColumnGForeColor, Me.ColumnGBackColor, Me.ColumnGMessage, Me.ColumnDForeColor, Me.ColumnDBackColor, Me.ColumnDMessage})
        Me.dgvCompanyValidationColors.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvCompanyValidationColors.Location = New System.Drawing.Point(10, 48)
        Me.dgvCompanyValidationColors.MultiSelect = False
        Me.dgvCompanyValidationColors.Name = "dgvCompanyValidationColors"
        Me.dgvCompanyValidationColors.Size = New System.Drawing.Size(736, 191)
        Me.dgvCompanyValidationColors.TabIndex = 190
        '
        'ColumnCompany
        '
        Me.ColumnCompany.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColumnCompany.Frozen = True
        Me.ColumnCompany.HeaderText = "Select Company"
        Me.ColumnCompany.Name = "ColumnCompany"
        Me.ColumnCompany.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnCompany.Width = 180
        '
        'ColumnGForeColor
        '
        Me.ColumnGForeColor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnGForeColor.HeaderText = "Granted Fore Color"
        Me.ColumnGForeColor.Name = "ColumnGForeColor"
        Me.ColumnGForeColor.Width = 70
        '
        'ColumnGBackColor
        '
        Me.ColumnGBackColor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnGBackColor.HeaderText = "Granted Back Color"
        Me.ColumnGBackColor.Name = "ColumnGBackColor"
        Me.ColumnGBackColor.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnGBackColor.Width = 74
        '
        'ColumnGMessage
        '
        Me.ColumnGMessage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColumnGMessage.HeaderText = "Custom Granted Message"
        Me.ColumnGMessage.Name = "ColumnGMessage"
        Me.ColumnGMessage.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ColumnGMessage.Width = 250
        '
        'ColumnDForeColor
        '
        Me.ColumnDForeColor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.ColumnDForeColor.HeaderText = "Denied Fore Color"
        Me.ColumnDForeColor.Name = "ColumnDForeColor"
        Me.ColumnDForeColor.Width = 67
        '
        'ColumnDBackColor
        '
        Me.ColumnDBackColor.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.ColumnDBackColor.DefaultCellStyle = DataGridViewCellStyle1
        Me.ColumnDBackColor.HeaderText = "Denied Back Color"
        Me.ColumnDBackColor.Name = "ColumnDBackColor"
        Me.ColumnDBackColor.Width = 70
        '
        'ColumnDMessage
        '
        Me.ColumnDMessage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.ColumnDMessage.HeaderText = "Custom Denied Message"
        Me.ColumnDMessage.Name = "ColumnDMessage"
        Me.ColumnDMessage.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ColumnDMessage.Width = 250
        '
        'btnAddInvalidColor
        '
        Me.btnAddInvalidColor.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnAddInvalidColor.Location = New System.Drawing.Point(10, 21)
        Me.btnAddInvalidColor.Name = "btnAddInvalidColor"
        Me.btnAddInvalidColor.Size = New System.Drawing.Size(75, 24)
        Me.btnAddInvalidColor.TabIndex = 191
        Me.btnAddInvalidColor.Text = "Add"
        Me.btnAddInvalidColor.UseVisualStyleBackColor = True
        '
        'flpInvalidColors
        '
        Me.flpInvalidColors.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.flpInvalidColors.AutoScroll = True
        Me.flpInvalidColors.Location = New System.Drawing.Point(10, 51)
        Me.flpInvalidColors.Name = "flpInvalidColors"
        Me.flpInvalidColors.Size = New System.Drawing.Size(736, 119)
        Me.flpInvalidColors.TabIndex = 193
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.btnRemove)
        Me.GroupBox3.Controls.Add(Me.btnAdd)
        Me.GroupBox3.Controls.Add(Me.dgvCompanyValidationColors)
        Me.GroupBox3.Location = New System.Drawing.Point(4, 122)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(752, 245)
        Me.GroupBox3.TabIndex = 195
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Validation Colors for Company"
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.btnAddInvalidColor)
        Me.GroupBox4.Controls.Add(Me.flpInvalidColors)
        Me.GroupBox4.Location = New System.Drawing.Point(4, 373)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(752, 176)
        Me.GroupBox4.TabIndex = 196
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Custom Invalid Colors"
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewComboBoxColumn1.FillWeight = 111.4324!
        Me.DataGridViewComboBoxColumn1.Frozen = True
        Me.DataGridViewComboBoxColumn1.HeaderText = "Select Company"
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn1.Width = 290
        '
        'DataGridViewButtonColumn2
        '
        Me.DataGridViewButtonColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewButtonColumn2.Frozen = True
        Me.DataGridViewButtonColumn2.HeaderText = "Denied Fore Color"
        Me.DataGridViewButtonColumn2.Name = "DataGridViewButtonColumn2"
        Me.DataGridViewButtonColumn2.ReadOnly = True
        Me.DataGridViewButtonColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewButtonColumn2.Width = 148
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewTextBoxColumn1.FillWeight = 111.4324!
        Me.DataGridViewTextBoxColumn1.Frozen = True
        Me.DataGridViewTextBoxColumn1.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn1.Width = 290
        '
        'DataGridViewButtonColumn3
        '
        Me.DataGridViewButtonColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewButtonColumn3.DefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewButtonColumn3.Frozen = True
        Me.DataGridViewButtonColumn3.HeaderText = "Denied Back Color"
        Me.DataGridViewButtonColumn3.Name = "DataGridViewButtonColumn3"
        Me.DataGridViewButtonColumn3.Width = 147
        '
        'DataGridViewButtonColumn4
        '
        Me.DataGridViewButtonColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewButtonColumn4.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewButtonColumn4.Frozen = True
        Me.DataGridViewButtonColumn4.HeaderText = "Granted Fore Color"
        Me.DataGridViewButtonColumn4.Name = "DataGridViewButtonColumn4"
        Me.DataGridViewButtonColumn4.Width = 147
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewTextBoxColumn2.Frozen = True
        Me.DataGridViewTextBoxColumn2.HeaderText = "Denied Message"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn2.Width = 148
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewTextBoxColumn3.Frozen = True
        Me.DataGridViewTextBoxColumn3.HeaderText = "Custom Denied Message"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn3.Width = 250
        '
        'DataGridViewColumnAdvanced1
        '
        Me.DataGridViewColumnAdvanced1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.DataGridViewColumnAdvanced1.Frozen = True
        Me.DataGridViewColumnAdvanced1.HeaderText = "Select Company"
        Me.DataGridViewColumnAdvanced1.MaxInputLength = 0
        Me.DataGridViewColumnAdvanced1.Name = "DataGridViewColumnAdvanced1"
        Me.DataGridViewColumnAdvanced1.Width = 147
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.FillWeight = 73.70558!
        Me.DataGridViewCheckBoxColumn1.HeaderText = "Global"
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        Me.DataGridViewCheckBoxColumn1.Width = 192
        '
        'frmRdValidationColors
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(763, 550)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.Name = "frmRdValidationColors"
        Me.Text = "frmRdValidationColors"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.dgvCompanyValidationColors, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnResetColorInvalid As Button
    Friend WithEvents pnlInvalidForeColor As Panel
    Friend WithEvents lblInvalidColor As Label
    Friend WithEvents pnlValidForeColor As Panel
    Friend WithEvents lblUnknownColor As Label
    Friend WithEvents btnResetColorValid As Button
    Friend WithEvents lblValidColor As Label
    Friend WithEvents btnResetColorUnknown As Button
    Friend WithEvents pnlUnknownBackColor As Panel
    Friend WithEvents pnlInvalidBackColor As Panel
    Friend WithEvents pnlValidBackColor As Panel
    Friend WithEvents pnlUnknownForeColor As Panel
    Friend WithEvents Label83 As Label
    Friend WithEvents Label75 As Label
    Friend WithEvents cboUnknownBadgeLayout As ComboBox
    Friend WithEvents cboDeniedBadgeLayout As ComboBox
    Friend WithEvents cboGrantedBadgeLayout As ComboBox
    Friend WithEvents LabelChooseBadgeLayout As Label
    Friend WithEvents btnPreviewDeniedBadgeLayout As Button
    Friend WithEvents btnPreviewGrantedBadgeLayout As Button
    Friend WithEvents btnPreviewUnknownBadgeLayout As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewButtonColumn1 As DataGridViewButtonColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewColumnAdvanced1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewButtonColumn2 As DataGridViewButtonColumn
    Friend WithEvents DataGridViewButtonColumn3 As DataGridViewButtonColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewButtonColumn4 As DataGridViewButtonColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents dgvCompanyValidationColors As DataGridView
    Friend WithEvents ColumnCompany As DataGridViewComboBoxColumn
    Friend WithEvents ColumnGForeColor As DataGridViewButtonColumn
    Friend WithEvents ColumnGBackColor As DataGridViewButtonColumn
    Friend WithEvents ColumnGMessage As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDForeColor As DataGridViewButtonColumn
    Friend WithEvents ColumnDBackColor As DataGridViewButtonColumn
    Friend WithEvents ColumnDMessage As DataGridViewTextBoxColumn
    Friend WithEvents btnAddInvalidColor As Button
    Public WithEvents flpInvalidColors As FlowLayoutPanel
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents GroupBox4 As GroupBox
End Class
