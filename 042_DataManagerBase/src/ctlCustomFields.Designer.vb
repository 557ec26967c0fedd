<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ctlCustomFields
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlCustomFields))
        Me.dgvCustomFields = New System.Windows.Forms.DataGridView()
        Me.colSourceField = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colXPEField = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cboSourceFields = New System.Windows.Forms.ComboBox()
        Me.cboDestinationFields = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnAddTable = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        CType(Me.dgvCustomFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvCustomFields
        '
        Me.dgvCustomFields.AllowUserToOrderColumns = True
        Me.dgvCustomFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colSourceField, Me.colXPEField})
        Me.dgvCustomFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvCustomFields.Location = New System.Drawing.Point(0, 49)
        Me.dgvCustomFields.Name = "dgvCustomFields"
        Me.dgvCustomFields.Size = New System.Drawing.Size(418, 144)
        Me.dgvCustomFields.TabIndex = 121
        '
        'colSourceField
        '
        Me.colSourceField.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colSourceField.DataPropertyName = "sourceField"
        Me.colSourceField.HeaderText = "Source Field"
        Me.colSourceField.Name = "colSourceField"
        Me.colSourceField.ReadOnly = True
        Me.colSourceField.Width = 91
        '
        'colXPEField
        '
        Me.colXPEField.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colXPEField.DataPropertyName = "xpeField"
        Me.colXPEField.HeaderText = "XPressEntry Field"
        Me.colXPEField.Name = "colXPEField"
        Me.colXPEField.ReadOnly = True
        Me.colXPEField.Width = 114
        '
        'cboSourceFields
        '
        Me.cboSourceFields.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.cboSourceFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboSourceFields.FormattingEnabled = True
        Me.cboSourceFields.Location = New System.Drawing.Point(3, 21)
        Me.cboSourceFields.Name = "cboSourceFields"
        Me.cboSourceFields.Size = New System.Drawing.Size(183, 21)
        Me.cboSourceFields.TabIndex = 0
        '
        'cboDestinationFields
        '
        Me.cboDestinationFields.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.cboDestinationFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboDestinationFields.FormattingEnabled = True
        Me.cboDestinationFields.Location = New System.Drawing.Point(192, 21)
        Me.cboDestinationFields.Name = "cboDestinationFields"
        Me.cboDestinationFields.Size = New System.Drawing.Size(183, 21)
        Me.cboDestinationFields.TabIndex = 1
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnAddTable, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cboSourceFields, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cboDestinationFields, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 18.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(418, 49)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'btnAddTable
        '
        Me.btnAddTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnAddTable.BackColor = System.Drawing.SystemColors.Control
        Me.btnAddTable.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnAddTable.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnAddTable.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnAddTable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnAddTable.Image = CType(resources.GetObject("btnAddTable.Image"), System.Drawing.Image)
        Me.btnAddTable.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnAddTable.Location = New System.Drawing.Point(391, 21)
        Me.btnAddTable.Name = "btnAddTable"
        Me.btnAddTable.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnAddTable.Size = New System.Drawing.Size(24, 25)
        Me.btnAddTable.TabIndex = 96
        Me.btnAddTable.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(84, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Source Columns"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(192, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Destination Columns"
        '
        'ctlCustomFields
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dgvCustomFields)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "ctlCustomFields"
        Me.Size = New System.Drawing.Size(418, 193)
        CType(Me.dgvCustomFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Public WithEvents btnAddTable As Button
    Protected WithEvents dgvCustomFields As DataGridView
    Protected WithEvents cboSourceFields As ComboBox
    Protected WithEvents cboDestinationFields As ComboBox
    Friend WithEvents colSourceField As DataGridViewTextBoxColumn
    Friend WithEvents colXPEField As DataGridViewTextBoxColumn
End Class
