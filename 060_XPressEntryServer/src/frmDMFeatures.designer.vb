<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMFeatures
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
        Me.dgvFeatures = New System.Windows.Forms.DataGridView()
        Me.colName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFull = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPartial = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colActivity = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOccupancy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCustom = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSendActivities = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSWEvents = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDBQueue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSendXPERecords = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colMSMQ = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgvFeatures, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvFeatures
        '
        Me.dgvFeatures.AllowUserToAddRows = False
        Me.dgvFeatures.AllowUserToDeleteRows = False
        Me.dgvFeatures.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvFeatures.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colName, Me.colFull, Me.colPartial, Me.colActivity, Me.colOccupancy, Me.colCustom, Me.colSendActivities, Me.colSWEvents, Me.colDBQueue, Me.colSendXPERecords, Me.colMSMQ})
        Me.dgvFeatures.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFeatures.Location = New System.Drawing.Point(0, 0)
        Me.dgvFeatures.Name = "dgvFeatures"
        Me.dgvFeatures.ReadOnly = True
        Me.dgvFeatures.Size = New System.Drawing.Size(800, 450)
        Me.dgvFeatures.TabIndex = 1
        '
        'colName
        '
        Me.colName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colName.DataPropertyName = "name"
        Me.colName.HeaderText = "Name"
        Me.colName.Name = "colName"
        Me.colName.ReadOnly = True
        '
        'colFull
        '
        Me.colFull.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colFull.DataPropertyName = "full"
        Me.colFull.HeaderText = "Full"
        Me.colFull.Name = "colFull"
        Me.colFull.ReadOnly = True
        Me.colFull.Width = 48
        '
        'colPartial
        '
        Me.colPartial.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colPartial.DataPropertyName = "partial"
        Me.colPartial.HeaderText = "Partial"
        Me.colPartial.Name = "colPartial"
        Me.colPartial.ReadOnly = True
        Me.colPartial.Width = 61
        '
        'colActivity
        '
        Me.colActivity.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colActivity.DataPropertyName = "activity"
        Me.colActivity.HeaderText = "Activity"
        Me.colActivity.Name = "colActivity"
        Me.colActivity.ReadOnly = True
        Me.colActivity.Width = 66
        '
        'colOccupancy
        '
        Me.colOccupancy.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colOccupancy.DataPropertyName = "occupancy"
        Me.colOccupancy.HeaderText = "Occupancy"
        Me.colOccupancy.Name = "colOccupancy"
        Me.colOccupancy.ReadOnly = True
        Me.colOccupancy.Width = 87
        '
        'colCustom
        '
        Me.colCustom.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colCustom.DataPropertyName = "custom"
        Me.colCustom.HeaderText = "Custom"
        Me.colCustom.Name = "colCustom"
        Me.colCustom.ReadOnly = True
        Me.colCustom.Width = 67
        '
        'colSendActivities
        '
        Me.colSendActivities.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colSendActivities.DataPropertyName = "sending"
        Me.colSendActivities.HeaderText = "Send Activities"
        Me.colSendActivities.Name = "colSendActivities"
        Me.colSendActivities.ReadOnly = True
        Me.colSendActivities.Width = 102
        '
        'colSWEvents
        '
        Me.colSWEvents.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colSWEvents.DataPropertyName = "swEvents"
        Me.colSWEvents.HeaderText = "Software Events"
        Me.colSWEvents.Name = "colSWEvents"
        Me.colSWEvents.ReadOnly = True
        Me.colSWEvents.Width = 101
        '
        'colDBQueue
        '
        Me.colDBQueue.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colDBQueue.DataPropertyName = "dbQueue"
        Me.colDBQueue.HeaderText = "DB Queue"
        Me.colDBQueue.Name = "colDBQueue"
        Me.colDBQueue.ReadOnly = True
        Me.colDBQueue.Width = 76
        '
        'colSendXPERecords
        '
        Me.colSendXPERecords.DataPropertyName = "sendXPERecords"
        Me.colSendXPERecords.HeaderText = "Send XPE Records"
        Me.colSendXPERecords.Name = "colSendXPERecords"
        Me.colSendXPERecords.ReadOnly = True
        Me.colSendXPERecords.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.colSendXPERecords.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'colMSMQ
        '
        Me.colMSMQ.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colMSMQ.DataPropertyName = "MSMQ"
        Me.colMSMQ.HeaderText = "MSMQ"
        Me.colMSMQ.Name = "colMSMQ"
        Me.colMSMQ.ReadOnly = True
        Me.colMSMQ.Width = 65
        '
        'frmDMFeatures
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.dgvFeatures)
        Me.Name = "frmDMFeatures"
        Me.ShowIcon = False
        Me.Text = "All Data Manager Features"
        CType(Me.dgvFeatures, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgvFeatures As DataGridView
    Friend WithEvents colName As DataGridViewTextBoxColumn
    Friend WithEvents colFull As DataGridViewTextBoxColumn
    Friend WithEvents colPartial As DataGridViewTextBoxColumn
    Friend WithEvents colActivity As DataGridViewTextBoxColumn
    Friend WithEvents colOccupancy As DataGridViewTextBoxColumn
    Friend WithEvents colCustom As DataGridViewTextBoxColumn
    Friend WithEvents colSendActivities As DataGridViewTextBoxColumn
    Friend WithEvents colSWEvents As DataGridViewTextBoxColumn
    Friend WithEvents colDBQueue As DataGridViewTextBoxColumn
    Friend WithEvents colSendXPERecords As DataGridViewTextBoxColumn
    Friend WithEvents colMSMQ As DataGridViewTextBoxColumn
End Class
