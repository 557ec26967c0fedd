<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportUsers
    Inherits Ralvaria.Forms.frmRTLBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportUsers))
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.txtUserFile = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.lstFields = New System.Windows.Forms.ListBox()
        Me.cboFields = New System.Windows.Forms.ComboBox()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.cboDefaultCompany = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblMainHeader = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboDefaultGroup = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboDefaultRole = New System.Windows.Forms.ComboBox()
        Me.dgvCSV = New System.Windows.Forms.DataGridView()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboCurrentZone = New System.Windows.Forms.ComboBox()
        Me.chkIsPrimary = New System.Windows.Forms.CheckBox()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnAutoFill = New System.Windows.Forms.Button()
        CType(Me.dgvCSV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnBrowse
        '
        resources.ApplyResources(Me.btnBrowse, "btnBrowse")
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'txtUserFile
        '
        resources.ApplyResources(Me.txtUserFile, "txtUserFile")
        Me.txtUserFile.Name = "txtUserFile"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'lstFields
        '
        Me.lstFields.FormattingEnabled = True
        resources.ApplyResources(Me.lstFields, "lstFields")
        Me.lstFields.Name = "lstFields"
        Me.lstFields.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        '
        'cboFields
        '
        Me.cboFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFields.FormattingEnabled = True
        resources.ApplyResources(Me.cboFields, "cboFields")
        Me.cboFields.Name = "cboFields"
        '
        'btnAdd
        '
        resources.ApplyResources(Me.btnAdd, "btnAdd")
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        resources.ApplyResources(Me.btnRemove, "btnRemove")
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'btnImport
        '
        resources.ApplyResources(Me.btnImport, "btnImport")
        Me.btnImport.Name = "btnImport"
        Me.btnImport.UseVisualStyleBackColor = True
        '
        'cboDefaultCompany
        '
        Me.cboDefaultCompany.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultCompany.FormattingEnabled = True
        resources.ApplyResources(Me.cboDefaultCompany, "cboDefaultCompany")
        Me.cboDefaultCompany.Name = "cboDefaultCompany"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'lblMainHeader
        '
        resources.ApplyResources(Me.lblMainHeader, "lblMainHeader")
        Me.lblMainHeader.BackColor = System.Drawing.SystemColors.Control
        Me.lblMainHeader.Name = "lblMainHeader"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cboDefaultGroup
        '
        Me.cboDefaultGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultGroup.FormattingEnabled = True
        resources.ApplyResources(Me.cboDefaultGroup, "cboDefaultGroup")
        Me.cboDefaultGroup.Name = "cboDefaultGroup"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'cboDefaultRole
        '
        Me.cboDefaultRole.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDefaultRole.FormattingEnabled = True
        resources.ApplyResources(Me.cboDefaultRole, "cboDefaultRole")
        Me.cboDefaultRole.Name = "cboDefaultRole"
        '
        'dgvCSV
        '
        Me.dgvCSV.AllowUserToAddRows = False
        Me.dgvCSV.AllowUserToDeleteRows = False
        Me.dgvCSV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        resources.ApplyResources(Me.dgvCSV, "dgvCSV")
        Me.dgvCSV.Name = "dgvCSV"
        Me.dgvCSV.RowTemplate.Height = 24
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.BackColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label5.Name = "Label5"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Name = "Label2"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Name = "Label6"
        '
        'lblResult
        '
        resources.ApplyResources(Me.lblResult, "lblResult")
        Me.lblResult.BackColor = System.Drawing.SystemColors.Control
        Me.lblResult.Name = "lblResult"
        '
        'btnExit
        '
        resources.ApplyResources(Me.btnExit, "btnExit")
        Me.btnExit.Name = "btnExit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        resources.ApplyResources(Me.ProgressBar1, "ProgressBar1")
        Me.ProgressBar1.Name = "ProgressBar1"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'cboCurrentZone
        '
        Me.cboCurrentZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCurrentZone.FormattingEnabled = True
        resources.ApplyResources(Me.cboCurrentZone, "cboCurrentZone")
        Me.cboCurrentZone.Name = "cboCurrentZone"
        '
        'chkIsPrimary
        '
        resources.ApplyResources(Me.chkIsPrimary, "chkIsPrimary")
        Me.chkIsPrimary.Name = "chkIsPrimary"
        Me.chkIsPrimary.UseVisualStyleBackColor = True
        '
        'btnOpen
        '
        resources.ApplyResources(Me.btnOpen, "btnOpen")
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnAutoFill
        '
        resources.ApplyResources(Me.btnAutoFill, "btnAutoFill")
        Me.btnAutoFill.Name = "btnAutoFill"
        Me.btnAutoFill.UseVisualStyleBackColor = True
        '
        'frmImportUsers
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnAutoFill)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.chkIsPrimary)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cboCurrentZone)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.dgvCSV)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cboDefaultRole)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboDefaultGroup)
        Me.Controls.Add(Me.lblMainHeader)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cboDefaultCompany)
        Me.Controls.Add(Me.btnImport)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.cboFields)
        Me.Controls.Add(Me.lstFields)
        Me.Controls.Add(Me.txtUserFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmImportUsers"
        CType(Me.dgvCSV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnBrowse As Button
    Friend WithEvents txtUserFile As TextBox
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents lstFields As ListBox
    Friend WithEvents cboFields As ComboBox
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents btnImport As Button
    Friend WithEvents cboDefaultCompany As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents lblMainHeader As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cboDefaultGroup As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents cboDefaultRole As ComboBox
    Friend WithEvents dgvCSV As DataGridView
    Friend WithEvents Label5 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents lblResult As Label
    Friend WithEvents btnExit As Button
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents Label7 As Label
    Friend WithEvents cboCurrentZone As ComboBox
    Friend WithEvents chkIsPrimary As CheckBox
    Friend WithEvents btnOpen As Button
    Friend WithEvents btnAutoFill As Button
End Class
