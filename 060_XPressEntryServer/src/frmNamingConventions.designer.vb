<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNamingConventions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmNamingConventions))
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtNCLastName = New System.Windows.Forms.TextBox()
        Me.lblLastName = New System.Windows.Forms.Label()
        Me.txtNCFirstName = New System.Windows.Forms.TextBox()
        Me.lblFirstName = New System.Windows.Forms.Label()
        Me.btnSettingsResetNamingConventions = New System.Windows.Forms.Button()
        Me.txtNCPluralCompany = New System.Windows.Forms.TextBox()
        Me.txtNCCompany = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label72 = New System.Windows.Forms.Label()
        Me.txtNCDoor = New System.Windows.Forms.TextBox()
        Me.Label71 = New System.Windows.Forms.Label()
        Me.txtNCZone = New System.Windows.Forms.TextBox()
        Me.Label70 = New System.Windows.Forms.Label()
        Me.txtNCUser = New System.Windows.Forms.TextBox()
        Me.txtNCPluralUser = New System.Windows.Forms.TextBox()
        Me.txtNCPluralDoor = New System.Windows.Forms.TextBox()
        Me.txtNCPluralZone = New System.Windows.Forms.TextBox()
        Me.btnSettingsResetBadgeNaming = New System.Windows.Forms.Button()
        Me.dgvBadgeDefinedFields = New System.Windows.Forms.DataGridView()
        Me.colBDFNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBadgeGuid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBadgeName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBadgeGlobal = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colBadgeType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.dgvUserDefinedFields = New System.Windows.Forms.DataGridView()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewCheckBoxColumn2 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.DataGridViewComboBoxColumn2 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.colIndex = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colGlobal = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colShowStatus = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colUserProfiles = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.GroupBox3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.dgvBadgeDefinedFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvUserDefinedFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox3.Controls.Add(Me.Panel1)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.txtNCLastName)
        Me.Panel1.Controls.Add(Me.lblLastName)
        Me.Panel1.Controls.Add(Me.txtNCFirstName)
        Me.Panel1.Controls.Add(Me.lblFirstName)
        Me.Panel1.Controls.Add(Me.btnSettingsResetNamingConventions)
        Me.Panel1.Controls.Add(Me.txtNCPluralCompany)
        Me.Panel1.Controls.Add(Me.txtNCCompany)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.Label24)
        Me.Panel1.Controls.Add(Me.Label22)
        Me.Panel1.Controls.Add(Me.Label72)
        Me.Panel1.Controls.Add(Me.txtNCDoor)
        Me.Panel1.Controls.Add(Me.Label71)
        Me.Panel1.Controls.Add(Me.txtNCZone)
        Me.Panel1.Controls.Add(Me.Label70)
        Me.Panel1.Controls.Add(Me.txtNCUser)
        Me.Panel1.Controls.Add(Me.txtNCPluralUser)
        Me.Panel1.Controls.Add(Me.txtNCPluralDoor)
        Me.Panel1.Controls.Add(Me.txtNCPluralZone)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'txtNCLastName
        '
        resources.ApplyResources(Me.txtNCLastName, "txtNCLastName")
        Me.txtNCLastName.Name = "txtNCLastName"
        '
        'lblLastName
        '
        resources.ApplyResources(Me.lblLastName, "lblLastName")
        Me.lblLastName.Name = "lblLastName"
        '
        'txtNCFirstName
        '
        resources.ApplyResources(Me.txtNCFirstName, "txtNCFirstName")
        Me.txtNCFirstName.Name = "txtNCFirstName"
        '
        'lblFirstName
        '
        resources.ApplyResources(Me.lblFirstName, "lblFirstName")
        Me.lblFirstName.Name = "lblFirstName"
        '
        'btnSettingsResetNamingConventions
        '
        Me.btnSettingsResetNamingConventions.BackColor = System.Drawing.SystemColors.ButtonFace
        resources.ApplyResources(Me.btnSettingsResetNamingConventions, "btnSettingsResetNamingConventions")
        Me.btnSettingsResetNamingConventions.Name = "btnSettingsResetNamingConventions"
        Me.btnSettingsResetNamingConventions.UseVisualStyleBackColor = False
        '
        'txtNCPluralCompany
        '
        resources.ApplyResources(Me.txtNCPluralCompany, "txtNCPluralCompany")
        Me.txtNCPluralCompany.Name = "txtNCPluralCompany"
        '
        'txtNCCompany
        '
        resources.ApplyResources(Me.txtNCCompany, "txtNCCompany")
        Me.txtNCCompany.Name = "txtNCCompany"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'Label24
        '
        resources.ApplyResources(Me.Label24, "Label24")
        Me.Label24.Name = "Label24"
        '
        'Label22
        '
        resources.ApplyResources(Me.Label22, "Label22")
        Me.Label22.Name = "Label22"
        '
        'Label72
        '
        resources.ApplyResources(Me.Label72, "Label72")
        Me.Label72.Name = "Label72"
        '
        'txtNCDoor
        '
        resources.ApplyResources(Me.txtNCDoor, "txtNCDoor")
        Me.txtNCDoor.Name = "txtNCDoor"
        '
        'Label71
        '
        resources.ApplyResources(Me.Label71, "Label71")
        Me.Label71.Name = "Label71"
        '
        'txtNCZone
        '
        resources.ApplyResources(Me.txtNCZone, "txtNCZone")
        Me.txtNCZone.Name = "txtNCZone"
        '
        'Label70
        '
        resources.ApplyResources(Me.Label70, "Label70")
        Me.Label70.Name = "Label70"
        '
        'txtNCUser
        '
        resources.ApplyResources(Me.txtNCUser, "txtNCUser")
        Me.txtNCUser.Name = "txtNCUser"
        '
        'txtNCPluralUser
        '
        resources.ApplyResources(Me.txtNCPluralUser, "txtNCPluralUser")
        Me.txtNCPluralUser.Name = "txtNCPluralUser"
        '
        'txtNCPluralDoor
        '
        resources.ApplyResources(Me.txtNCPluralDoor, "txtNCPluralDoor")
        Me.txtNCPluralDoor.Name = "txtNCPluralDoor"
        '
        'txtNCPluralZone
        '
        resources.ApplyResources(Me.txtNCPluralZone, "txtNCPluralZone")
        Me.txtNCPluralZone.Name = "txtNCPluralZone"
        '
        'btnSettingsResetBadgeNaming
        '
        resources.ApplyResources(Me.btnSettingsResetBadgeNaming, "btnSettingsResetBadgeNaming")
        Me.btnSettingsResetBadgeNaming.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSettingsResetBadgeNaming.Name = "btnSettingsResetBadgeNaming"
        Me.btnSettingsResetBadgeNaming.UseVisualStyleBackColor = False
        '
        'dgvBadgeDefinedFields
        '
        Me.dgvBadgeDefinedFields.AllowUserToAddRows = False
        Me.dgvBadgeDefinedFields.AllowUserToDeleteRows = False
        Me.dgvBadgeDefinedFields.AllowUserToResizeColumns = False
        Me.dgvBadgeDefinedFields.AllowUserToResizeRows = False
        resources.ApplyResources(Me.dgvBadgeDefinedFields, "dgvBadgeDefinedFields")
        Me.dgvBadgeDefinedFields.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvBadgeDefinedFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvBadgeDefinedFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colBDFNumber, Me.colBadgeGuid, Me.colBadgeName, Me.colBadgeGlobal, Me.colBadgeType})
        Me.dgvBadgeDefinedFields.Name = "dgvBadgeDefinedFields"
        '
        'colBDFNumber
        '
        Me.colBDFNumber.FillWeight = 33.42971!
        resources.ApplyResources(Me.colBDFNumber, "colBDFNumber")
        Me.colBDFNumber.Name = "colBDFNumber"
        Me.colBDFNumber.ReadOnly = True
        '
        'colBadgeGuid
        '
        resources.ApplyResources(Me.colBadgeGuid, "colBadgeGuid")
        Me.colBadgeGuid.Name = "colBadgeGuid"
        '
        'colBadgeName
        '
        Me.colBadgeName.FillWeight = 111.4324!
        resources.ApplyResources(Me.colBadgeName, "colBadgeName")
        Me.colBadgeName.Name = "colBadgeName"
        '
        'colBadgeGlobal
        '
        Me.colBadgeGlobal.FillWeight = 73.70558!
        resources.ApplyResources(Me.colBadgeGlobal, "colBadgeGlobal")
        Me.colBadgeGlobal.Name = "colBadgeGlobal"
        '
        'colBadgeType
        '
        Me.colBadgeType.FillWeight = 111.4324!
        resources.ApplyResources(Me.colBadgeType, "colBadgeType")
        Me.colBadgeType.Name = "colBadgeType"
        '
        'dgvUserDefinedFields
        '
        Me.dgvUserDefinedFields.AllowDrop = True
        Me.dgvUserDefinedFields.AllowUserToAddRows = False
        Me.dgvUserDefinedFields.AllowUserToDeleteRows = False
        Me.dgvUserDefinedFields.AllowUserToResizeColumns = False
        Me.dgvUserDefinedFields.AllowUserToResizeRows = False
        resources.ApplyResources(Me.dgvUserDefinedFields, "dgvUserDefinedFields")
        Me.dgvUserDefinedFields.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvUserDefinedFields.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvUserDefinedFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colIndex, Me.colID, Me.colName, Me.colGlobal, Me.colType, Me.colShowStatus, Me.colUserProfiles})
        Me.dgvUserDefinedFields.MultiSelect = False
        Me.dgvUserDefinedFields.Name = "dgvUserDefinedFields"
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
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.FillWeight = 33.42971!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn1, "DataGridViewTextBoxColumn1")
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        resources.ApplyResources(Me.DataGridViewTextBoxColumn2, "DataGridViewTextBoxColumn2")
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.FillWeight = 111.4324!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn3, "DataGridViewTextBoxColumn3")
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        '
        'DataGridViewCheckBoxColumn1
        '
        Me.DataGridViewCheckBoxColumn1.FillWeight = 73.70558!
        resources.ApplyResources(Me.DataGridViewCheckBoxColumn1, "DataGridViewCheckBoxColumn1")
        Me.DataGridViewCheckBoxColumn1.Name = "DataGridViewCheckBoxColumn1"
        '
        'DataGridViewComboBoxColumn1
        '
        Me.DataGridViewComboBoxColumn1.FillWeight = 111.4324!
        resources.ApplyResources(Me.DataGridViewComboBoxColumn1, "DataGridViewComboBoxColumn1")
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.FillWeight = 33.42971!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn4, "DataGridViewTextBoxColumn4")
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        '
        'DataGridViewTextBoxColumn5
        '
        resources.ApplyResources(Me.DataGridViewTextBoxColumn5, "DataGridViewTextBoxColumn5")
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.FillWeight = 111.4324!
        resources.ApplyResources(Me.DataGridViewTextBoxColumn6, "DataGridViewTextBoxColumn6")
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        '
        'DataGridViewCheckBoxColumn2
        '
        Me.DataGridViewCheckBoxColumn2.FillWeight = 73.70558!
        resources.ApplyResources(Me.DataGridViewCheckBoxColumn2, "DataGridViewCheckBoxColumn2")
        Me.DataGridViewCheckBoxColumn2.Name = "DataGridViewCheckBoxColumn2"
        '
        'DataGridViewComboBoxColumn2
        '
        Me.DataGridViewComboBoxColumn2.FillWeight = 111.4324!
        resources.ApplyResources(Me.DataGridViewComboBoxColumn2, "DataGridViewComboBoxColumn2")
        Me.DataGridViewComboBoxColumn2.Name = "DataGridViewComboBoxColumn2"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnRemove)
        Me.GroupBox1.Controls.Add(Me.btnAdd)
        Me.GroupBox1.Controls.Add(Me.dgvUserDefinedFields)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.dgvBadgeDefinedFields)
        Me.GroupBox2.Controls.Add(Me.btnSettingsResetBadgeNaming)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox2, 0, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'colIndex
        '
        Me.colIndex.FillWeight = 33.42971!
        resources.ApplyResources(Me.colIndex, "colIndex")
        Me.colIndex.Name = "colIndex"
        Me.colIndex.ReadOnly = True
        '
        'colID
        '
        resources.ApplyResources(Me.colID, "colID")
        Me.colID.Name = "colID"
        '
        'colName
        '
        Me.colName.FillWeight = 111.4324!
        resources.ApplyResources(Me.colName, "colName")
        Me.colName.Name = "colName"
        '
        'colGlobal
        '
        Me.colGlobal.FillWeight = 73.70558!
        resources.ApplyResources(Me.colGlobal, "colGlobal")
        Me.colGlobal.Name = "colGlobal"
        '
        'colType
        '
        Me.colType.FillWeight = 111.4324!
        resources.ApplyResources(Me.colType, "colType")
        Me.colType.Name = "colType"
        '
        'colShowStatus
        '
        Me.colShowStatus.FillWeight = 56.0!
        resources.ApplyResources(Me.colShowStatus, "colShowStatus")
        Me.colShowStatus.Name = "colShowStatus"
        '
        'colUserProfiles
        '
        resources.ApplyResources(Me.colUserProfiles, "colUserProfiles")
        Me.colUserProfiles.Name = "colUserProfiles"
        Me.colUserProfiles.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colUserProfiles.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'frmNamingConventions
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmNamingConventions"
        Me.GroupBox3.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dgvBadgeDefinedFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvUserDefinedFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents dgvUserDefinedFields As DataGridView
    Friend WithEvents Label24 As Label
    Friend WithEvents txtNCPluralUser As Windows.Forms.TextBox
    Friend WithEvents txtNCPluralZone As Windows.Forms.TextBox
    Friend WithEvents txtNCPluralDoor As Windows.Forms.TextBox
    Friend WithEvents txtNCUser As Windows.Forms.TextBox
    Friend WithEvents Label70 As Label
    Friend WithEvents txtNCZone As Windows.Forms.TextBox
    Friend WithEvents Label71 As Label
    Friend WithEvents txtNCDoor As Windows.Forms.TextBox
    Friend WithEvents Label72 As Label
    Friend WithEvents Label22 As Label
    Friend WithEvents btnSettingsResetNamingConventions As Button
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewComboBoxColumn
    Friend WithEvents Panel1 As Panel
    Friend WithEvents txtNCPluralCompany As Windows.Forms.TextBox
    Friend WithEvents txtNCCompany As Windows.Forms.TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents btnSettingsResetBadgeNaming As Button
    Friend WithEvents dgvBadgeDefinedFields As DataGridView
    Friend WithEvents colBDFNumber As DataGridViewTextBoxColumn
    Friend WithEvents colBadgeGuid As DataGridViewTextBoxColumn
    Friend WithEvents colBadgeName As DataGridViewTextBoxColumn
    Friend WithEvents colBadgeGlobal As DataGridViewCheckBoxColumn
    Friend WithEvents colBadgeType As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn2 As DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn2 As DataGridViewComboBoxColumn
    Friend WithEvents txtNCLastName As Windows.Forms.TextBox
    Friend WithEvents lblLastName As Label
    Friend WithEvents txtNCFirstName As Windows.Forms.TextBox
    Friend WithEvents lblFirstName As Label
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents colIndex As DataGridViewTextBoxColumn
    Friend WithEvents colID As DataGridViewTextBoxColumn
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colGlobal As DataGridViewCheckBoxColumn
    Friend WithEvents colType As DataGridViewComboBoxColumn
    Friend WithEvents colShowStatus As DataGridViewCheckBoxColumn
    Friend WithEvents colUserProfiles As DataGridViewButtonColumn
End Class
