<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DynamicQuestionaireFormField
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
        Me.txtLower = New System.Windows.Forms.TextBox()
        Me.lblLower = New System.Windows.Forms.Label()
        Me.txtValue = New System.Windows.Forms.TextBox()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.lblValidation = New System.Windows.Forms.Label()
        Me.cboFormFieldValidationTypes = New System.Windows.Forms.ComboBox()
        Me.chkBTDevice = New System.Windows.Forms.CheckBox()
        Me.btnRemoveCustomActivity = New System.Windows.Forms.Button()
        Me.lblDataType = New System.Windows.Forms.Label()
        Me.chkIsRequired = New System.Windows.Forms.CheckBox()
        Me.cboDataType = New System.Windows.Forms.ComboBox()
        Me.txtPrompt = New System.Windows.Forms.TextBox()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblCustomActName = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtLower
        '
        Me.txtLower.Location = New System.Drawing.Point(545, 29)
        Me.txtLower.Name = "txtLower"
        Me.txtLower.Size = New System.Drawing.Size(50, 20)
        Me.txtLower.TabIndex = 5
        Me.txtLower.Tag = "CUSTOMACTIVITYFIELDPROMPT"
        '
        'lblLower
        '
        Me.lblLower.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLower.Location = New System.Drawing.Point(506, 31)
        Me.lblLower.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLower.Name = "lblLower"
        Me.lblLower.Size = New System.Drawing.Size(37, 16)
        Me.lblLower.TabIndex = 124
        Me.lblLower.Text = "Lower"
        Me.lblLower.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtValue
        '
        Me.txtValue.Location = New System.Drawing.Point(445, 29)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(50, 20)
        Me.txtValue.TabIndex = 4
        Me.txtValue.Tag = "CUSTOMACTIVITYFIELDPROMPT"
        '
        'lblValue
        '
        Me.lblValue.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblValue.Location = New System.Drawing.Point(383, 31)
        Me.lblValue.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(39, 16)
        Me.lblValue.TabIndex = 122
        Me.lblValue.Text = "Upper"
        Me.lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblValidation
        '
        Me.lblValidation.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblValidation.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblValidation.Location = New System.Drawing.Point(377, 6)
        Me.lblValidation.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblValidation.Name = "lblValidation"
        Me.lblValidation.Size = New System.Drawing.Size(57, 18)
        Me.lblValidation.TabIndex = 120
        Me.lblValidation.Text = "Validation"
        Me.lblValidation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboFormFieldValidationTypes
        '
        Me.cboFormFieldValidationTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFormFieldValidationTypes.FormattingEnabled = True
        Me.cboFormFieldValidationTypes.Items.AddRange(New Object() {"None", "Range", "Equals", "Greater", "Lesser", "Text"})
        Me.cboFormFieldValidationTypes.Location = New System.Drawing.Point(445, 3)
        Me.cboFormFieldValidationTypes.Name = "cboFormFieldValidationTypes"
        Me.cboFormFieldValidationTypes.Size = New System.Drawing.Size(150, 21)
        Me.cboFormFieldValidationTypes.TabIndex = 3
        '
        'chkBTDevice
        '
        Me.chkBTDevice.AutoSize = True
        Me.chkBTDevice.Location = New System.Drawing.Point(391, 58)
        Me.chkBTDevice.Name = "chkBTDevice"
        Me.chkBTDevice.Size = New System.Drawing.Size(135, 17)
        Me.chkBTDevice.TabIndex = 7
        Me.chkBTDevice.Tag = "BLUETOOTH"
        Me.chkBTDevice.Text = "Accept Bluetooth Input"
        Me.chkBTDevice.UseVisualStyleBackColor = True
        '
        'btnRemoveCustomActivity
        '
        Me.btnRemoveCustomActivity.Location = New System.Drawing.Point(530, 55)
        Me.btnRemoveCustomActivity.Name = "btnRemoveCustomActivity"
        Me.btnRemoveCustomActivity.Size = New System.Drawing.Size(65, 23)
        Me.btnRemoveCustomActivity.TabIndex = 8
        Me.btnRemoveCustomActivity.Text = "Remove"
        Me.btnRemoveCustomActivity.UseVisualStyleBackColor = True
        '
        'lblDataType
        '
        Me.lblDataType.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblDataType.Location = New System.Drawing.Point(9, 55)
        Me.lblDataType.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDataType.Name = "lblDataType"
        Me.lblDataType.Size = New System.Drawing.Size(40, 17)
        Me.lblDataType.TabIndex = 117
        Me.lblDataType.Text = "Type"
        Me.lblDataType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkIsRequired
        '
        Me.chkIsRequired.AutoSize = True
        Me.chkIsRequired.Location = New System.Drawing.Point(225, 58)
        Me.chkIsRequired.Name = "chkIsRequired"
        Me.chkIsRequired.Size = New System.Drawing.Size(159, 17)
        Me.chkIsRequired.TabIndex = 6
        Me.chkIsRequired.Tag = "REQUIRED"
        Me.chkIsRequired.Text = "Is Required (Can't be empty)"
        Me.chkIsRequired.UseVisualStyleBackColor = True
        '
        'cboDataType
        '
        Me.cboDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDataType.FormattingEnabled = True
        Me.cboDataType.Items.AddRange(New Object() {"Checkbox", "Text", "Number", "Number with Decimals", "Yes/No Radio Button", "Deny Button"})
        Me.cboDataType.Location = New System.Drawing.Point(57, 55)
        Me.cboDataType.Name = "cboDataType"
        Me.cboDataType.Size = New System.Drawing.Size(159, 21)
        Me.cboDataType.TabIndex = 2
        '
        'txtPrompt
        '
        Me.txtPrompt.Location = New System.Drawing.Point(57, 29)
        Me.txtPrompt.Name = "txtPrompt"
        Me.txtPrompt.Size = New System.Drawing.Size(315, 20)
        Me.txtPrompt.TabIndex = 1
        Me.txtPrompt.Tag = "CUSTOMACTIVITYFIELDPROMPT"
        '
        'lblPrompt
        '
        Me.lblPrompt.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPrompt.Location = New System.Drawing.Point(9, 32)
        Me.lblPrompt.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(44, 13)
        Me.lblPrompt.TabIndex = 114
        Me.lblPrompt.Text = "Prompt"
        Me.lblPrompt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(57, 3)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(315, 20)
        Me.txtName.TabIndex = 0
        Me.txtName.Tag = "CUSTOMACTIVITYFIELDNAME"
        '
        'lblCustomActName
        '
        Me.lblCustomActName.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblCustomActName.Location = New System.Drawing.Point(8, 6)
        Me.lblCustomActName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblCustomActName.Name = "lblCustomActName"
        Me.lblCustomActName.Size = New System.Drawing.Size(44, 13)
        Me.lblCustomActName.TabIndex = 112
        Me.lblCustomActName.Text = "Name"
        Me.lblCustomActName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ctlFormQuestion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.txtLower)
        Me.Controls.Add(Me.lblLower)
        Me.Controls.Add(Me.txtValue)
        Me.Controls.Add(Me.lblValue)
        Me.Controls.Add(Me.lblValidation)
        Me.Controls.Add(Me.cboFormFieldValidationTypes)
        Me.Controls.Add(Me.chkBTDevice)
        Me.Controls.Add(Me.btnRemoveCustomActivity)
        Me.Controls.Add(Me.lblDataType)
        Me.Controls.Add(Me.chkIsRequired)
        Me.Controls.Add(Me.cboDataType)
        Me.Controls.Add(Me.txtPrompt)
        Me.Controls.Add(Me.lblPrompt)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblCustomActName)
        Me.Name = "ctlFormQuestion"
        Me.Size = New System.Drawing.Size(607, 87)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLower As TextBox
    Friend WithEvents lblLower As Label
    Friend WithEvents txtValue As TextBox
    Friend WithEvents lblValue As Label
    Friend WithEvents lblValidation As Label
    Friend WithEvents cboFormFieldValidationTypes As ComboBox
    Friend WithEvents chkBTDevice As CheckBox
    Friend WithEvents btnRemoveCustomActivity As Button
    Friend WithEvents lblDataType As Label
    Friend WithEvents chkIsRequired As CheckBox
    Friend WithEvents cboDataType As ComboBox
    Friend WithEvents txtPrompt As TextBox
    Friend WithEvents lblPrompt As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblCustomActName As Label
End Class
