<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDMSoftwareEventViewer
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
        Me.chkIncludeProcessed = New System.Windows.Forms.CheckBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.nudSoftwareEventQueueLimit = New System.Windows.Forms.NumericUpDown()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.txtSoftwareEventInfo = New System.Windows.Forms.TextBox()
        Me.btnGetSoftwareEvents = New System.Windows.Forms.Button()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
        Me.dtpEndDate = New System.Windows.Forms.DateTimePicker()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.dgvSoftwareEvents = New System.Windows.Forms.DataGridView()
        CType(Me.nudSoftwareEventQueueLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvSoftwareEvents, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkIncludeProcessed
        '
        Me.chkIncludeProcessed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkIncludeProcessed.AutoSize = True
        Me.chkIncludeProcessed.Location = New System.Drawing.Point(359, 427)
        Me.chkIncludeProcessed.Name = "chkIncludeProcessed"
        Me.chkIncludeProcessed.Size = New System.Drawing.Size(114, 17)
        Me.chkIncludeProcessed.TabIndex = 4
        Me.chkIncludeProcessed.Text = "Include Processed"
        Me.chkIncludeProcessed.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(479, 429)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(28, 13)
        Me.Label27.TabIndex = 22
        Me.Label27.Text = "Limit"
        '
        'nudSoftwareEventQueueLimit
        '
        Me.nudSoftwareEventQueueLimit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudSoftwareEventQueueLimit.Location = New System.Drawing.Point(513, 426)
        Me.nudSoftwareEventQueueLimit.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudSoftwareEventQueueLimit.Name = "nudSoftwareEventQueueLimit"
        Me.nudSoftwareEventQueueLimit.Size = New System.Drawing.Size(120, 20)
        Me.nudSoftwareEventQueueLimit.TabIndex = 5
        Me.nudSoftwareEventQueueLimit.Value = New Decimal(New Integer() {1000, 0, 0, 0})
        '
        'Label26
        '
        Me.Label26.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(16, 433)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(90, 13)
        Me.Label26.TabIndex = 20
        Me.Label26.Text = "Event Information"
        '
        'txtSoftwareEventInfo
        '
        Me.txtSoftwareEventInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSoftwareEventInfo.Location = New System.Drawing.Point(12, 452)
        Me.txtSoftwareEventInfo.Multiline = True
        Me.txtSoftwareEventInfo.Name = "txtSoftwareEventInfo"
        Me.txtSoftwareEventInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSoftwareEventInfo.Size = New System.Drawing.Size(621, 201)
        Me.txtSoftwareEventInfo.TabIndex = 6
        '
        'btnGetSoftwareEvents
        '
        Me.btnGetSoftwareEvents.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnGetSoftwareEvents.Location = New System.Drawing.Point(12, 374)
        Me.btnGetSoftwareEvents.Name = "btnGetSoftwareEvents"
        Me.btnGetSoftwareEvents.Size = New System.Drawing.Size(157, 43)
        Me.btnGetSoftwareEvents.TabIndex = 1
        Me.btnGetSoftwareEvents.Text = "Get Software Events"
        Me.btnGetSoftwareEvents.UseVisualStyleBackColor = True
        '
        'Label25
        '
        Me.Label25.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(372, 403)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(52, 13)
        Me.Label25.TabIndex = 17
        Me.Label25.Text = "End Date"
        '
        'Label24
        '
        Me.Label24.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(369, 377)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(55, 13)
        Me.Label24.TabIndex = 16
        Me.Label24.Text = "Start Date"
        '
        'dtpStartDate
        '
        Me.dtpStartDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpStartDate.CustomFormat = "yyyy/MM/dd HH:mm tt"
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartDate.Location = New System.Drawing.Point(433, 374)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(200, 20)
        Me.dtpStartDate.TabIndex = 2
        '
        'dtpEndDate
        '
        Me.dtpEndDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpEndDate.CustomFormat = "yyyy/MM/dd HH:mm tt"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(433, 400)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(200, 20)
        Me.dtpEndDate.TabIndex = 3
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(16, 11)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(85, 13)
        Me.Label23.TabIndex = 13
        Me.Label23.Text = "Software Events"
        '
        'dgvSoftwareEvents
        '
        Me.dgvSoftwareEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvSoftwareEvents.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSoftwareEvents.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvSoftwareEvents.Location = New System.Drawing.Point(12, 27)
        Me.dgvSoftwareEvents.Name = "dgvSoftwareEvents"
        Me.dgvSoftwareEvents.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvSoftwareEvents.Size = New System.Drawing.Size(621, 341)
        Me.dgvSoftwareEvents.TabIndex = 0
        '
        'frmDMSoftwareEventViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 665)
        Me.Controls.Add(Me.chkIncludeProcessed)
        Me.Controls.Add(Me.Label27)
        Me.Controls.Add(Me.nudSoftwareEventQueueLimit)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.txtSoftwareEventInfo)
        Me.Controls.Add(Me.btnGetSoftwareEvents)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.dtpStartDate)
        Me.Controls.Add(Me.dtpEndDate)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.dgvSoftwareEvents)
        Me.Name = "frmDMSoftwareEventViewer"
        Me.Text = "frmDMSoftwareEventViewer"
        CType(Me.nudSoftwareEventQueueLimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvSoftwareEvents, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkIncludeProcessed As CheckBox
    Friend WithEvents Label27 As Label
    Friend WithEvents nudSoftwareEventQueueLimit As NumericUpDown
    Friend WithEvents Label26 As Label
    Friend WithEvents txtSoftwareEventInfo As TextBox
    Friend WithEvents btnGetSoftwareEvents As Button
    Friend WithEvents Label25 As Label
    Friend WithEvents Label24 As Label
    Friend WithEvents dtpStartDate As DateTimePicker
    Friend WithEvents dtpEndDate As DateTimePicker
    Friend WithEvents Label23 As Label
    Friend WithEvents dgvSoftwareEvents As DataGridView
End Class
