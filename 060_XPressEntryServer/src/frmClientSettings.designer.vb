<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmClientSettings))
        Me.tabClientCustomization = New System.Windows.Forms.TabControl()
        Me.tabEnablePages = New System.Windows.Forms.TabPage()
        Me.clbEnabledPages = New System.Windows.Forms.CheckedListBox()
        Me.tabClientActHistoryCols = New System.Windows.Forms.TabPage()
        Me.clbColumns = New System.Windows.Forms.CheckedListBox()
        Me.tabEnabledReports = New System.Windows.Forms.TabPage()
        Me.clbEnabledReports = New System.Windows.Forms.CheckedListBox()
        Me.chkAllReports = New System.Windows.Forms.CheckBox()
        Me.tabBadgeSettings = New System.Windows.Forms.TabPage()
        Me.chkAllowUpdateBadge = New System.Windows.Forms.CheckBox()
        Me.chkEnableBDF3 = New System.Windows.Forms.CheckBox()
        Me.chkEnableBDF2 = New System.Windows.Forms.CheckBox()
        Me.chkEnableBDF1 = New System.Windows.Forms.CheckBox()
        Me.tabEnabledMusterSites = New System.Windows.Forms.TabPage()
        Me.clbEnabledMusterSites = New System.Windows.Forms.CheckedListBox()
        Me.chkAllMusterSites = New System.Windows.Forms.CheckBox()
        Me.tabMusterDashboard = New System.Windows.Forms.TabPage()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.clbEnabledMusterDashboards = New System.Windows.Forms.CheckedListBox()
        Me.chkAllMusterDashboards = New System.Windows.Forms.CheckBox()
        Me.clbEnabledMusterDashboardColumns = New System.Windows.Forms.CheckedListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel14 = New System.Windows.Forms.Panel()
        Me.chkLockLayout = New System.Windows.Forms.CheckBox()
        Me.Label166 = New System.Windows.Forms.Label()
        Me.cboStartupPage = New System.Windows.Forms.ComboBox()
        Me.grpReaderProfiles = New System.Windows.Forms.GroupBox()
        Me.lstClientSettings = New System.Windows.Forms.ListBox()
        Me.lblClientSettingsError = New System.Windows.Forms.Label()
        Me.btnCloneProfile = New System.Windows.Forms.Button()
        Me.lblReaderProfile = New System.Windows.Forms.Label()
        Me.btnNewProfile = New System.Windows.Forms.Button()
        Me.btnDeleteProfile = New System.Windows.Forms.Button()
        Me.txtProfileName = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.tabClientCustomization.SuspendLayout()
        Me.tabEnablePages.SuspendLayout()
        Me.tabClientActHistoryCols.SuspendLayout()
        Me.tabEnabledReports.SuspendLayout()
        Me.tabBadgeSettings.SuspendLayout()
        Me.tabEnabledMusterSites.SuspendLayout()
        Me.tabMusterDashboard.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel14.SuspendLayout()
        Me.grpReaderProfiles.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabClientCustomization
        '
        Me.tabClientCustomization.Controls.Add(Me.tabEnablePages)
        Me.tabClientCustomization.Controls.Add(Me.tabClientActHistoryCols)
        Me.tabClientCustomization.Controls.Add(Me.tabEnabledReports)
        Me.tabClientCustomization.Controls.Add(Me.tabBadgeSettings)
        Me.tabClientCustomization.Controls.Add(Me.tabEnabledMusterSites)
        Me.tabClientCustomization.Controls.Add(Me.tabMusterDashboard)
        resources.ApplyResources(Me.tabClientCustomization, "tabClientCustomization")
        Me.tabClientCustomization.Name = "tabClientCustomization"
        Me.tabClientCustomization.SelectedIndex = 0
        '
        'tabEnablePages
        '
        Me.tabEnablePages.Controls.Add(Me.clbEnabledPages)
        resources.ApplyResources(Me.tabEnablePages, "tabEnablePages")
        Me.tabEnablePages.Name = "tabEnablePages"
        Me.tabEnablePages.UseVisualStyleBackColor = True
        '
        'clbEnabledPages
        '
        Me.clbEnabledPages.CheckOnClick = True
        resources.ApplyResources(Me.clbEnabledPages, "clbEnabledPages")
        Me.clbEnabledPages.FormattingEnabled = True
        Me.clbEnabledPages.Name = "clbEnabledPages"
        '
        'tabClientActHistoryCols
        '
        Me.tabClientActHistoryCols.Controls.Add(Me.clbColumns)
        resources.ApplyResources(Me.tabClientActHistoryCols, "tabClientActHistoryCols")
        Me.tabClientActHistoryCols.Name = "tabClientActHistoryCols"
        Me.tabClientActHistoryCols.UseVisualStyleBackColor = True
        '
        'clbColumns
        '
        Me.clbColumns.AllowDrop = True
        Me.clbColumns.CheckOnClick = True
        resources.ApplyResources(Me.clbColumns, "clbColumns")
        Me.clbColumns.FormattingEnabled = True
        Me.clbColumns.Name = "clbColumns"
        Me.clbColumns.SelectionMode = System.Windows.Forms.SelectionMode.None
        '
        'tabEnabledReports
        '
        Me.tabEnabledReports.Controls.Add(Me.clbEnabledReports)
        Me.tabEnabledReports.Controls.Add(Me.chkAllReports)
        resources.ApplyResources(Me.tabEnabledReports, "tabEnabledReports")
        Me.tabEnabledReports.Name = "tabEnabledReports"
        Me.tabEnabledReports.UseVisualStyleBackColor = True
        '
        'clbEnabledReports
        '
        resources.ApplyResources(Me.clbEnabledReports, "clbEnabledReports")
        Me.clbEnabledReports.CheckOnClick = True
        Me.clbEnabledReports.FormattingEnabled = True
        Me.clbEnabledReports.Name = "clbEnabledReports"
        Me.clbEnabledReports.Sorted = True
        '
        'chkAllReports
        '
        resources.ApplyResources(Me.chkAllReports, "chkAllReports")
        Me.chkAllReports.Name = "chkAllReports"
        Me.chkAllReports.UseVisualStyleBackColor = True
        '
        'tabBadgeSettings
        '
        Me.tabBadgeSettings.Controls.Add(Me.chkAllowUpdateBadge)
        Me.tabBadgeSettings.Controls.Add(Me.chkEnableBDF3)
        Me.tabBadgeSettings.Controls.Add(Me.chkEnableBDF2)
        Me.tabBadgeSettings.Controls.Add(Me.chkEnableBDF1)
        resources.ApplyResources(Me.tabBadgeSettings, "tabBadgeSettings")
        Me.tabBadgeSettings.Name = "tabBadgeSettings"
        Me.tabBadgeSettings.UseVisualStyleBackColor = True
        '
        'chkAllowUpdateBadge
        '
        resources.ApplyResources(Me.chkAllowUpdateBadge, "chkAllowUpdateBadge")
        Me.chkAllowUpdateBadge.Name = "chkAllowUpdateBadge"
        Me.chkAllowUpdateBadge.UseVisualStyleBackColor = True
        '
        'chkEnableBDF3
        '
        resources.ApplyResources(Me.chkEnableBDF3, "chkEnableBDF3")
        Me.chkEnableBDF3.Name = "chkEnableBDF3"
        Me.chkEnableBDF3.UseVisualStyleBackColor = True
        '
        'chkEnableBDF2
        '
        resources.ApplyResources(Me.chkEnableBDF2, "chkEnableBDF2")
        Me.chkEnableBDF2.Name = "chkEnableBDF2"
        Me.chkEnableBDF2.UseVisualStyleBackColor = True
        '
        'chkEnableBDF1
        '
        resources.ApplyResources(Me.chkEnableBDF1, "chkEnableBDF1")
        Me.chkEnableBDF1.Name = "chkEnableBDF1"
        Me.chkEnableBDF1.UseVisualStyleBackColor = True
        '
        'tabEnabledMusterSites
        '
        Me.tabEnabledMusterSites.Controls.Add(Me.clbEnabledMusterSites)
        Me.tabEnabledMusterSites.Controls.Add(Me.chkAllMusterSites)
        resources.ApplyResources(Me.tabEnabledMusterSites, "tabEnabledMusterSites")
        Me.tabEnabledMusterSites.Name = "tabEnabledMusterSites"
        Me.tabEnabledMusterSites.UseVisualStyleBackColor = True
        '
        'clbEnabledMusterSites
        '
        Me.clbEnabledMusterSites.CheckOnClick = True
        resources.ApplyResources(Me.clbEnabledMusterSites, "clbEnabledMusterSites")
        Me.clbEnabledMusterSites.FormattingEnabled = True
        Me.clbEnabledMusterSites.Name = "clbEnabledMusterSites"
        '
        'chkAllMusterSites
        '
        resources.ApplyResources(Me.chkAllMusterSites, "chkAllMusterSites")
        Me.chkAllMusterSites.Name = "chkAllMusterSites"
        Me.chkAllMusterSites.UseVisualStyleBackColor = True
        '
        'tabMusterDashboard
        '
        Me.tabMusterDashboard.Controls.Add(Me.SplitContainer1)
        resources.ApplyResources(Me.tabMusterDashboard, "tabMusterDashboard")
        Me.tabMusterDashboard.Name = "tabMusterDashboard"
        Me.tabMusterDashboard.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.clbEnabledMusterDashboards)
        Me.SplitContainer1.Panel1.Controls.Add(Me.chkAllMusterDashboards)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.clbEnabledMusterDashboardColumns)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Label1)
        '
        'clbEnabledMusterDashboards
        '
        Me.clbEnabledMusterDashboards.CheckOnClick = True
        resources.ApplyResources(Me.clbEnabledMusterDashboards, "clbEnabledMusterDashboards")
        Me.clbEnabledMusterDashboards.FormattingEnabled = True
        Me.clbEnabledMusterDashboards.Name = "clbEnabledMusterDashboards"
        '
        'chkAllMusterDashboards
        '
        resources.ApplyResources(Me.chkAllMusterDashboards, "chkAllMusterDashboards")
        Me.chkAllMusterDashboards.Name = "chkAllMusterDashboards"
        Me.chkAllMusterDashboards.UseVisualStyleBackColor = True
        '
        'clbEnabledMusterDashboardColumns
        '
        Me.clbEnabledMusterDashboardColumns.CheckOnClick = True
        resources.ApplyResources(Me.clbEnabledMusterDashboardColumns, "clbEnabledMusterDashboardColumns")
        Me.clbEnabledMusterDashboardColumns.Name = "clbEnabledMusterDashboardColumns"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'Panel14
        '
        Me.Panel14.Controls.Add(Me.chkLockLayout)
        Me.Panel14.Controls.Add(Me.Label166)
        Me.Panel14.Controls.Add(Me.cboStartupPage)
        resources.ApplyResources(Me.Panel14, "Panel14")
        Me.Panel14.Name = "Panel14"
        '
        'chkLockLayout
        '
        resources.ApplyResources(Me.chkLockLayout, "chkLockLayout")
        Me.chkLockLayout.Name = "chkLockLayout"
        Me.chkLockLayout.UseVisualStyleBackColor = True
        '
        'Label166
        '
        resources.ApplyResources(Me.Label166, "Label166")
        Me.Label166.Name = "Label166"
        '
        'cboStartupPage
        '
        Me.cboStartupPage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStartupPage.FormattingEnabled = True
        resources.ApplyResources(Me.cboStartupPage, "cboStartupPage")
        Me.cboStartupPage.Name = "cboStartupPage"
        '
        'grpReaderProfiles
        '
        resources.ApplyResources(Me.grpReaderProfiles, "grpReaderProfiles")
        Me.grpReaderProfiles.Controls.Add(Me.lstClientSettings)
        Me.grpReaderProfiles.Controls.Add(Me.lblClientSettingsError)
        Me.grpReaderProfiles.Controls.Add(Me.btnCloneProfile)
        Me.grpReaderProfiles.Controls.Add(Me.lblReaderProfile)
        Me.grpReaderProfiles.Controls.Add(Me.btnNewProfile)
        Me.grpReaderProfiles.Controls.Add(Me.btnDeleteProfile)
        Me.grpReaderProfiles.Controls.Add(Me.txtProfileName)
        Me.grpReaderProfiles.Name = "grpReaderProfiles"
        Me.grpReaderProfiles.TabStop = False
        '
        'lstClientSettings
        '
        resources.ApplyResources(Me.lstClientSettings, "lstClientSettings")
        Me.lstClientSettings.FormattingEnabled = True
        Me.lstClientSettings.Name = "lstClientSettings"
        '
        'lblClientSettingsError
        '
        resources.ApplyResources(Me.lblClientSettingsError, "lblClientSettingsError")
        Me.lblClientSettingsError.ForeColor = System.Drawing.Color.Red
        Me.lblClientSettingsError.Name = "lblClientSettingsError"
        '
        'btnCloneProfile
        '
        resources.ApplyResources(Me.btnCloneProfile, "btnCloneProfile")
        Me.btnCloneProfile.BackColor = System.Drawing.Color.Transparent
        Me.btnCloneProfile.Name = "btnCloneProfile"
        Me.btnCloneProfile.UseVisualStyleBackColor = False
        '
        'lblReaderProfile
        '
        resources.ApplyResources(Me.lblReaderProfile, "lblReaderProfile")
        Me.lblReaderProfile.BackColor = System.Drawing.Color.Transparent
        Me.lblReaderProfile.Name = "lblReaderProfile"
        '
        'btnNewProfile
        '
        resources.ApplyResources(Me.btnNewProfile, "btnNewProfile")
        Me.btnNewProfile.BackColor = System.Drawing.Color.Transparent
        Me.btnNewProfile.Name = "btnNewProfile"
        Me.btnNewProfile.UseVisualStyleBackColor = False
        '
        'btnDeleteProfile
        '
        resources.ApplyResources(Me.btnDeleteProfile, "btnDeleteProfile")
        Me.btnDeleteProfile.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDeleteProfile.Name = "btnDeleteProfile"
        Me.btnDeleteProfile.UseVisualStyleBackColor = False
        '
        'txtProfileName
        '
        resources.ApplyResources(Me.txtProfileName, "txtProfileName")
        Me.txtProfileName.BackColor = System.Drawing.Color.White
        Me.txtProfileName.Name = "txtProfileName"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.grpReaderProfiles)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'frmClientSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tabClientCustomization)
        Me.Controls.Add(Me.Panel14)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmClientSettings"
        Me.ShowIcon = False
        Me.tabClientCustomization.ResumeLayout(False)
        Me.tabEnablePages.ResumeLayout(False)
        Me.tabClientActHistoryCols.ResumeLayout(False)
        Me.tabEnabledReports.ResumeLayout(False)
        Me.tabEnabledReports.PerformLayout()
        Me.tabBadgeSettings.ResumeLayout(False)
        Me.tabBadgeSettings.PerformLayout()
        Me.tabEnabledMusterSites.ResumeLayout(False)
        Me.tabEnabledMusterSites.PerformLayout()
        Me.tabMusterDashboard.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel14.ResumeLayout(False)
        Me.Panel14.PerformLayout()
        Me.grpReaderProfiles.ResumeLayout(False)
        Me.grpReaderProfiles.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabClientCustomization As TabControl
    Friend WithEvents tabEnablePages As TabPage
    Friend WithEvents clbEnabledPages As CheckedListBox
    Friend WithEvents tabClientActHistoryCols As TabPage
    Friend WithEvents clbColumns As CheckedListBox
    Friend WithEvents Panel14 As Panel
    Friend WithEvents Label166 As Label
    Friend WithEvents cboStartupPage As ComboBox
    Friend WithEvents grpReaderProfiles As GroupBox
    Friend WithEvents lstClientSettings As ListBox
    Public WithEvents lblClientSettingsError As Label
    Friend WithEvents btnCloneProfile As Button
    Friend WithEvents btnNewProfile As Button
    Friend WithEvents btnDeleteProfile As Button
    Friend WithEvents txtProfileName As TextBox
    Friend WithEvents chkLockLayout As CheckBox
    Friend WithEvents tabEnabledReports As TabPage
    Friend WithEvents clbEnabledReports As CheckedListBox
    Friend WithEvents chkAllReports As CheckBox
    Friend WithEvents tabBadgeSettings As TabPage
    Friend WithEvents chkEnableBDF3 As CheckBox
    Friend WithEvents chkEnableBDF2 As CheckBox
    Friend WithEvents chkEnableBDF1 As CheckBox
    Friend WithEvents chkAllowUpdateBadge As CheckBox
    Friend WithEvents lblReaderProfile As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents tabEnabledMusterSites As TabPage
    Friend WithEvents clbEnabledMusterSites As CheckedListBox
    Friend WithEvents chkAllMusterSites As CheckBox
    Friend WithEvents tabMusterDashboard As TabPage
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents clbEnabledMusterDashboards As CheckedListBox
    Friend WithEvents chkAllMusterDashboards As CheckBox
    Friend WithEvents clbEnabledMusterDashboardColumns As CheckedListBox
    Friend WithEvents Label1 As Label
End Class
