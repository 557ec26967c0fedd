<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMusterGeneral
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMusterGeneral))
        Me.Label107 = New System.Windows.Forms.Label()
        Me.txtFinishedMusterReportName = New System.Windows.Forms.TextBox()
        Me.chkEmailReportOnMusterFinish = New System.Windows.Forms.CheckBox()
        Me.Label106 = New System.Windows.Forms.Label()
        Me.txtMusterEmails = New System.Windows.Forms.TextBox()
        Me.chkShowAndSortByLastReaderScan = New System.Windows.Forms.CheckBox()
        Me.chkAllowStartMuster = New System.Windows.Forms.CheckBox()
        Me.chkMusterUsersInMusterZonesOnMusterStart = New System.Windows.Forms.CheckBox()
        Me.gbMusterReport = New System.Windows.Forms.GroupBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnClearAllUserLocations = New System.Windows.Forms.Button()
        Me.gbMusterAlerts = New System.Windows.Forms.GroupBox()
        Me.chkEnableMusterOnSMS = New System.Windows.Forms.CheckBox()
        Me.lblTwilioMsgBody = New System.Windows.Forms.Label()
        Me.txtAlertMessageBody = New System.Windows.Forms.TextBox()
        Me.txtAlertSOSResponse = New System.Windows.Forms.TextBox()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.Label100 = New System.Windows.Forms.Label()
        Me.txtMusterEventcancelled = New System.Windows.Forms.TextBox()
        Me.txtAlertMusterResponse = New System.Windows.Forms.TextBox()
        Me.Label101 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.chkDisableUserOccupancy = New System.Windows.Forms.CheckBox()
        Me.gbMusterReport.SuspendLayout
        Me.GroupBox1.SuspendLayout
        Me.gbMusterAlerts.SuspendLayout
        Me.Panel1.SuspendLayout
        Me.Panel2.SuspendLayout
        Me.Panel3.SuspendLayout
        Me.SuspendLayout
        '
        'Label107
        '
        resources.ApplyResources(Me.Label107, "Label107")
        Me.Label107.Name = "Label107"
        '
        'txtFinishedMusterReportName
        '
        resources.ApplyResources(Me.txtFinishedMusterReportName, "txtFinishedMusterReportName")
        Me.txtFinishedMusterReportName.Name = "txtFinishedMusterReportName"
        '
        'chkEmailReportOnMusterFinish
        '
        resources.ApplyResources(Me.chkEmailReportOnMusterFinish, "chkEmailReportOnMusterFinish")
        Me.chkEmailReportOnMusterFinish.Name = "chkEmailReportOnMusterFinish"
        Me.chkEmailReportOnMusterFinish.UseVisualStyleBackColor = true
        '
        'Label106
        '
        resources.ApplyResources(Me.Label106, "Label106")
        Me.Label106.Name = "Label106"
        '
        'txtMusterEmails
        '
        resources.ApplyResources(Me.txtMusterEmails, "txtMusterEmails")
        Me.txtMusterEmails.Name = "txtMusterEmails"
        '
        'chkShowAndSortByLastReaderScan
        '
        resources.ApplyResources(Me.chkShowAndSortByLastReaderScan, "chkShowAndSortByLastReaderScan")
        Me.chkShowAndSortByLastReaderScan.Name = "chkShowAndSortByLastReaderScan"
        Me.chkShowAndSortByLastReaderScan.UseVisualStyleBackColor = true
        '
        'chkAllowStartMuster
        '
        resources.ApplyResources(Me.chkAllowStartMuster, "chkAllowStartMuster")
        Me.chkAllowStartMuster.Name = "chkAllowStartMuster"
        Me.chkAllowStartMuster.UseVisualStyleBackColor = true
        '
        'chkMusterUsersInMusterZonesOnMusterStart
        '
        resources.ApplyResources(Me.chkMusterUsersInMusterZonesOnMusterStart, "chkMusterUsersInMusterZonesOnMusterStart")
        Me.chkMusterUsersInMusterZonesOnMusterStart.Name = "chkMusterUsersInMusterZonesOnMusterStart"
        Me.chkMusterUsersInMusterZonesOnMusterStart.UseVisualStyleBackColor = true
        '
        'gbMusterReport
        '
        resources.ApplyResources(Me.gbMusterReport, "gbMusterReport")
        Me.gbMusterReport.Controls.Add(Me.chkEmailReportOnMusterFinish)
        Me.gbMusterReport.Controls.Add(Me.Label106)
        Me.gbMusterReport.Controls.Add(Me.txtMusterEmails)
        Me.gbMusterReport.Controls.Add(Me.Label107)
        Me.gbMusterReport.Controls.Add(Me.txtFinishedMusterReportName)
        Me.gbMusterReport.Name = "gbMusterReport"
        Me.gbMusterReport.TabStop = false
        '
        'GroupBox1
        '
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Controls.Add(Me.chkDisableUserOccupancy)
        Me.GroupBox1.Controls.Add(Me.btnClearAllUserLocations)
        Me.GroupBox1.Controls.Add(Me.chkShowAndSortByLastReaderScan)
        Me.GroupBox1.Controls.Add(Me.chkAllowStartMuster)
        Me.GroupBox1.Controls.Add(Me.chkMusterUsersInMusterZonesOnMusterStart)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = false
        '
        'btnClearAllUserLocations
        '
        resources.ApplyResources(Me.btnClearAllUserLocations, "btnClearAllUserLocations")
        Me.btnClearAllUserLocations.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnClearAllUserLocations.Name = "btnClearAllUserLocations"
        Me.btnClearAllUserLocations.UseVisualStyleBackColor = false
        '
        'gbMusterAlerts
        '
        resources.ApplyResources(Me.gbMusterAlerts, "gbMusterAlerts")
        Me.gbMusterAlerts.Controls.Add(Me.chkEnableMusterOnSMS)
        Me.gbMusterAlerts.Controls.Add(Me.lblTwilioMsgBody)
        Me.gbMusterAlerts.Controls.Add(Me.txtAlertMessageBody)
        Me.gbMusterAlerts.Controls.Add(Me.txtAlertSOSResponse)
        Me.gbMusterAlerts.Controls.Add(Me.Label46)
        Me.gbMusterAlerts.Controls.Add(Me.Label100)
        Me.gbMusterAlerts.Controls.Add(Me.txtMusterEventcancelled)
        Me.gbMusterAlerts.Controls.Add(Me.txtAlertMusterResponse)
        Me.gbMusterAlerts.Controls.Add(Me.Label101)
        Me.gbMusterAlerts.Name = "gbMusterAlerts"
        Me.gbMusterAlerts.TabStop = false
        '
        'chkEnableMusterOnSMS
        '
        resources.ApplyResources(Me.chkEnableMusterOnSMS, "chkEnableMusterOnSMS")
        Me.chkEnableMusterOnSMS.Name = "chkEnableMusterOnSMS"
        Me.chkEnableMusterOnSMS.UseVisualStyleBackColor = true
        '
        'lblTwilioMsgBody
        '
        resources.ApplyResources(Me.lblTwilioMsgBody, "lblTwilioMsgBody")
        Me.lblTwilioMsgBody.Name = "lblTwilioMsgBody"
        '
        'txtAlertMessageBody
        '
        resources.ApplyResources(Me.txtAlertMessageBody, "txtAlertMessageBody")
        Me.txtAlertMessageBody.Name = "txtAlertMessageBody"
        '
        'txtAlertSOSResponse
        '
        resources.ApplyResources(Me.txtAlertSOSResponse, "txtAlertSOSResponse")
        Me.txtAlertSOSResponse.Name = "txtAlertSOSResponse"
        '
        'Label46
        '
        resources.ApplyResources(Me.Label46, "Label46")
        Me.Label46.Name = "Label46"
        '
        'Label100
        '
        resources.ApplyResources(Me.Label100, "Label100")
        Me.Label100.Name = "Label100"
        '
        'txtMusterEventcancelled
        '
        resources.ApplyResources(Me.txtMusterEventcancelled, "txtMusterEventcancelled")
        Me.txtMusterEventcancelled.Name = "txtMusterEventcancelled"
        '
        'txtAlertMusterResponse
        '
        resources.ApplyResources(Me.txtAlertMusterResponse, "txtAlertMusterResponse")
        Me.txtAlertMusterResponse.Name = "txtAlertMusterResponse"
        '
        'Label101
        '
        resources.ApplyResources(Me.Label101, "Label101")
        Me.Label101.Name = "Label101"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.GroupBox1)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.gbMusterAlerts)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.gbMusterReport)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'chkDisableUserOccupancy
        '
        resources.ApplyResources(Me.chkDisableUserOccupancy, "chkDisableUserOccupancy")
        Me.chkDisableUserOccupancy.Name = "chkDisableUserOccupancy"
        Me.chkDisableUserOccupancy.UseVisualStyleBackColor = true
        '
        'frmMusterGeneral
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMusterGeneral"
        Me.gbMusterReport.ResumeLayout(false)
        Me.gbMusterReport.PerformLayout
        Me.GroupBox1.ResumeLayout(false)
        Me.GroupBox1.PerformLayout
        Me.gbMusterAlerts.ResumeLayout(false)
        Me.gbMusterAlerts.PerformLayout
        Me.Panel1.ResumeLayout(false)
        Me.Panel2.ResumeLayout(false)
        Me.Panel3.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents Label107 As Label
    Friend WithEvents txtFinishedMusterReportName As TextBox
    Friend WithEvents chkEmailReportOnMusterFinish As CheckBox
    Friend WithEvents Label106 As Label
    Friend WithEvents txtMusterEmails As TextBox
    Friend WithEvents chkShowAndSortByLastReaderScan As CheckBox
    Friend WithEvents chkAllowStartMuster As CheckBox
    Friend WithEvents chkMusterUsersInMusterZonesOnMusterStart As CheckBox
    Friend WithEvents gbMusterReport As GroupBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents gbMusterAlerts As GroupBox
    Friend WithEvents chkEnableMusterOnSMS As CheckBox
    Friend WithEvents lblTwilioMsgBody As Label
    Friend WithEvents txtAlertMessageBody As TextBox
    Friend WithEvents txtAlertSOSResponse As TextBox
    Friend WithEvents Label46 As Label
    Friend WithEvents Label100 As Label
    Friend WithEvents txtMusterEventcancelled As TextBox
    Friend WithEvents txtAlertMusterResponse As TextBox
    Friend WithEvents Label101 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents btnClearAllUserLocations As Button
    Friend WithEvents chkDisableUserOccupancy As CheckBox
End Class
