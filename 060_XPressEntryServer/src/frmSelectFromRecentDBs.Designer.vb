<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectFromRecentDBs
    Inherits Ralvaria.Forms.frmRTLBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectFromRecentDBs))
        Me.btnConnect = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.dgvRecentDBs = New System.Windows.Forms.DataGridView
        Me.txtSelectedDB = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.tmrAutoSelect = New System.Windows.Forms.Timer(Me.components)
        Me.lblSeconds = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.colDBTypeval = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDBType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDBName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDBServer = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDBUsername = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDBConnString = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.GroupBox1.SuspendLayout()
        CType(Me.dgvRecentDBs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnConnect
        '
        resources.ApplyResources(Me.btnConnect, "btnConnect")
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.dgvRecentDBs)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'dgvRecentDBs
        '
        Me.dgvRecentDBs.AllowUserToAddRows = False
        Me.dgvRecentDBs.AllowUserToDeleteRows = False
        Me.dgvRecentDBs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvRecentDBs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colDBTypeval, Me.colDBType, Me.colDBName, Me.colDBServer, Me.colDBUsername, Me.colDBConnString})
        resources.ApplyResources(Me.dgvRecentDBs, "dgvRecentDBs")
        Me.dgvRecentDBs.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvRecentDBs.MultiSelect = False
        Me.dgvRecentDBs.Name = "dgvRecentDBs"
        Me.dgvRecentDBs.ReadOnly = True
        Me.dgvRecentDBs.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'txtSelectedDB
        '
        resources.ApplyResources(Me.txtSelectedDB, "txtSelectedDB")
        Me.txtSelectedDB.Name = "txtSelectedDB"
        Me.txtSelectedDB.ReadOnly = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'tmrAutoSelect
        '
        Me.tmrAutoSelect.Enabled = True
        Me.tmrAutoSelect.Interval = 1000
        '
        'lblSeconds
        '
        resources.ApplyResources(Me.lblSeconds, "lblSeconds")
        Me.lblSeconds.Name = "lblSeconds"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.btnConnect)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtSelectedDB, 0, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'colDBTypeval
        '
        Me.colDBTypeval.DataPropertyName = "db_type_val"
        resources.ApplyResources(Me.colDBTypeval, "colDBTypeval")
        Me.colDBTypeval.Name = "colDBTypeval"
        Me.colDBTypeval.ReadOnly = True
        '
        'colDBType
        '
        Me.colDBType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDBType.DataPropertyName = "db_type"
        resources.ApplyResources(Me.colDBType, "colDBType")
        Me.colDBType.Name = "colDBType"
        Me.colDBType.ReadOnly = True
        '
        'colDBName
        '
        Me.colDBName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDBName.DataPropertyName = "database"
        resources.ApplyResources(Me.colDBName, "colDBName")
        Me.colDBName.Name = "colDBName"
        Me.colDBName.ReadOnly = True
        '
        'colDBServer
        '
        Me.colDBServer.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colDBServer.DataPropertyName = "server"
        resources.ApplyResources(Me.colDBServer, "colDBServer")
        Me.colDBServer.Name = "colDBServer"
        Me.colDBServer.ReadOnly = True
        '
        'colDBUsername
        '
        Me.colDBUsername.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDBUsername.DataPropertyName = "username"
        resources.ApplyResources(Me.colDBUsername, "colDBUsername")
        Me.colDBUsername.Name = "colDBUsername"
        Me.colDBUsername.ReadOnly = True
        '
        'colDBConnString
        '
        Me.colDBConnString.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.ColumnHeader
        Me.colDBConnString.DataPropertyName = "connection_string"
        resources.ApplyResources(Me.colDBConnString, "colDBConnString")
        Me.colDBConnString.Name = "colDBConnString"
        Me.colDBConnString.ReadOnly = True
        '
        'frmSelectFromRecentDBs
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.lblSeconds)
        Me.KeyPreview = True
        Me.Name = "frmSelectFromRecentDBs"
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.dgvRecentDBs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSelectedDB As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tmrAutoSelect As System.Windows.Forms.Timer
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents dgvRecentDBs As System.Windows.Forms.DataGridView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents colDBTypeval As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDBType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDBName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDBServer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDBUsername As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDBConnString As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
