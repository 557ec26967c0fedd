<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogging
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogging))
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label156 = New System.Windows.Forms.Label()
        Me.cboLogLevelHandheld = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label55 = New System.Windows.Forms.Label()
        Me.cboLogLevelDataManager = New System.Windows.Forms.ComboBox()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Label155 = New System.Windows.Forms.Label()
        Me.cboLogLevelRFID = New System.Windows.Forms.ComboBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.cboLogLevelDesktop = New System.Windows.Forms.ComboBox()
        Me.Label157 = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label158 = New System.Windows.Forms.Label()
        Me.cboLogLevelService = New System.Windows.Forms.ComboBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.btnPurgeLogNow = New System.Windows.Forms.Button()
        Me.nudMaxLogAge = New System.Windows.Forms.NumericUpDown()
        Me.Label137 = New System.Windows.Forms.Label()
        Me.nudPurgeTiming = New System.Windows.Forms.NumericUpDown()
        Me.Label85 = New System.Windows.Forms.Label()
        Me.Label84 = New System.Windows.Forms.Label()
        Me.nudMaxLogSize = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkIncludeGUIDInLog = New System.Windows.Forms.CheckBox()
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel7.SuspendLayout()
        CType(Me.nudMaxLogAge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPurgeTiming, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxLogSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'FileSystemWatcher1
        '
        Me.FileSystemWatcher1.EnableRaisingEvents = True
        Me.FileSystemWatcher1.SynchronizingObject = Me
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel2)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel5)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel4)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel3)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel7)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkIncludeGUIDInLog)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label156)
        Me.Panel2.Controls.Add(Me.cboLogLevelHandheld)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Label156
        '
        resources.ApplyResources(Me.Label156, "Label156")
        Me.Label156.Name = "Label156"
        '
        'cboLogLevelHandheld
        '
        Me.cboLogLevelHandheld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboLogLevelHandheld, "cboLogLevelHandheld")
        Me.cboLogLevelHandheld.FormattingEnabled = True
        Me.cboLogLevelHandheld.Name = "cboLogLevelHandheld"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label55)
        Me.Panel1.Controls.Add(Me.cboLogLevelDataManager)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Label55
        '
        resources.ApplyResources(Me.Label55, "Label55")
        Me.Label55.Name = "Label55"
        '
        'cboLogLevelDataManager
        '
        Me.cboLogLevelDataManager.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboLogLevelDataManager, "cboLogLevelDataManager")
        Me.cboLogLevelDataManager.FormattingEnabled = True
        Me.cboLogLevelDataManager.Name = "cboLogLevelDataManager"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Label155)
        Me.Panel5.Controls.Add(Me.cboLogLevelRFID)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'Label155
        '
        resources.ApplyResources(Me.Label155, "Label155")
        Me.Label155.Name = "Label155"
        '
        'cboLogLevelRFID
        '
        Me.cboLogLevelRFID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboLogLevelRFID, "cboLogLevelRFID")
        Me.cboLogLevelRFID.FormattingEnabled = True
        Me.cboLogLevelRFID.Name = "cboLogLevelRFID"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.cboLogLevelDesktop)
        Me.Panel4.Controls.Add(Me.Label157)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'cboLogLevelDesktop
        '
        Me.cboLogLevelDesktop.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboLogLevelDesktop, "cboLogLevelDesktop")
        Me.cboLogLevelDesktop.FormattingEnabled = True
        Me.cboLogLevelDesktop.Name = "cboLogLevelDesktop"
        '
        'Label157
        '
        resources.ApplyResources(Me.Label157, "Label157")
        Me.Label157.Name = "Label157"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label158)
        Me.Panel3.Controls.Add(Me.cboLogLevelService)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'Label158
        '
        resources.ApplyResources(Me.Label158, "Label158")
        Me.Label158.Name = "Label158"
        '
        'cboLogLevelService
        '
        Me.cboLogLevelService.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboLogLevelService, "cboLogLevelService")
        Me.cboLogLevelService.FormattingEnabled = True
        Me.cboLogLevelService.Name = "cboLogLevelService"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.btnPurgeLogNow)
        Me.Panel7.Controls.Add(Me.nudMaxLogAge)
        Me.Panel7.Controls.Add(Me.Label137)
        Me.Panel7.Controls.Add(Me.nudPurgeTiming)
        Me.Panel7.Controls.Add(Me.Label85)
        Me.Panel7.Controls.Add(Me.Label84)
        Me.Panel7.Controls.Add(Me.nudMaxLogSize)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'btnPurgeLogNow
        '
        resources.ApplyResources(Me.btnPurgeLogNow, "btnPurgeLogNow")
        Me.btnPurgeLogNow.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnPurgeLogNow.Name = "btnPurgeLogNow"
        Me.btnPurgeLogNow.UseVisualStyleBackColor = False
        '
        'nudMaxLogAge
        '
        Me.nudMaxLogAge.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        resources.ApplyResources(Me.nudMaxLogAge, "nudMaxLogAge")
        Me.nudMaxLogAge.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.nudMaxLogAge.Name = "nudMaxLogAge"
        '
        'Label137
        '
        resources.ApplyResources(Me.Label137, "Label137")
        Me.Label137.Name = "Label137"
        '
        'nudPurgeTiming
        '
        Me.nudPurgeTiming.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        resources.ApplyResources(Me.nudPurgeTiming, "nudPurgeTiming")
        Me.nudPurgeTiming.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.nudPurgeTiming.Name = "nudPurgeTiming"
        '
        'Label85
        '
        resources.ApplyResources(Me.Label85, "Label85")
        Me.Label85.Name = "Label85"
        '
        'Label84
        '
        resources.ApplyResources(Me.Label84, "Label84")
        Me.Label84.Name = "Label84"
        '
        'nudMaxLogSize
        '
        Me.nudMaxLogSize.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudMaxLogSize, "nudMaxLogSize")
        Me.nudMaxLogSize.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.nudMaxLogSize.Name = "nudMaxLogSize"
        '
        'GroupBox5
        '
        resources.ApplyResources(Me.GroupBox5, "GroupBox5")
        Me.GroupBox5.Controls.Add(Me.FlowLayoutPanel1)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.TabStop = False
        '
        'chkIncludeGUIDInLog
        '
        resources.ApplyResources(Me.chkIncludeGUIDInLog, "chkIncludeGUIDInLog")
        Me.chkIncludeGUIDInLog.Name = "chkIncludeGUIDInLog"
        Me.chkIncludeGUIDInLog.UseVisualStyleBackColor = True
        '
        'frmLogging
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox5)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmLogging"
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        CType(Me.nudMaxLogAge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPurgeTiming, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxLogSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FileSystemWatcher1 As IO.FileSystemWatcher
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents Label84 As Label
    Friend WithEvents Label85 As Label
    Friend WithEvents nudMaxLogSize As NumericUpDown
    Friend WithEvents nudMaxLogAge As NumericUpDown
    Friend WithEvents btnPurgeLogNow As Button
    Friend WithEvents nudPurgeTiming As NumericUpDown
    Friend WithEvents Label137 As Label
    Friend WithEvents Label155 As Label
    Friend WithEvents cboLogLevelRFID As ComboBox
    Friend WithEvents Label156 As Label
    Public WithEvents cboLogLevelHandheld As ComboBox
    Friend WithEvents Label157 As Label
    Friend WithEvents cboLogLevelDesktop As ComboBox
    Friend WithEvents Label158 As Label
    Public WithEvents cboLogLevelService As ComboBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label55 As Label
    Public WithEvents cboLogLevelDataManager As ComboBox
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents chkIncludeGUIDInLog As CheckBox
End Class
