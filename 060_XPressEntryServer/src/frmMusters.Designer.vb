<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMusters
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMusters))
        Me.chkMusterRemainInZone = New System.Windows.Forms.CheckBox()
        Me.btnClearMusteringGroup = New System.Windows.Forms.Button()
        Me.Label87 = New System.Windows.Forms.Label()
        Me.cboMusterSite = New System.Windows.Forms.ComboBox()
        Me.chkAllowFinishingMuster = New System.Windows.Forms.CheckBox()
        Me.chkEnableMissingSearch = New System.Windows.Forms.CheckBox()
        Me.chkShowAndSortByLastReaderScan = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMusterCustomListSQL = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMusterCustomDetailSQL = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlListDisplay = New System.Windows.Forms.Panel()
        Me.pnlListtop = New System.Windows.Forms.Panel()
        Me.btnSampleDetailSQL = New System.Windows.Forms.Button()
        Me.btnClearDetailSQL = New System.Windows.Forms.Button()
        Me.pnlDetailDisplay = New System.Windows.Forms.Panel()
        Me.pnlDetailTop = New System.Windows.Forms.Panel()
        Me.txtMusterCustomListSize = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtMusterCustomListAlignment = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnSampleListSQL = New System.Windows.Forms.Button()
        Me.btnClearListSQL = New System.Windows.Forms.Button()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.chkDisableMusterZoneSettings = New System.Windows.Forms.CheckBox()
        Me.chkMusterAutoLogoutEnabled = New System.Windows.Forms.CheckBox()
        Me.chkAllowChangeMusterSite = New System.Windows.Forms.CheckBox()
        Me.chkSwipetoMuster = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlListDisplay.SuspendLayout()
        Me.pnlListtop.SuspendLayout()
        Me.pnlDetailDisplay.SuspendLayout()
        Me.pnlDetailTop.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkMusterRemainInZone
        '
        resources.ApplyResources(Me.chkMusterRemainInZone, "chkMusterRemainInZone")
        Me.chkMusterRemainInZone.Name = "chkMusterRemainInZone"
        Me.chkMusterRemainInZone.UseVisualStyleBackColor = True
        '
        'btnClearMusteringGroup
        '
        resources.ApplyResources(Me.btnClearMusteringGroup, "btnClearMusteringGroup")
        Me.btnClearMusteringGroup.Name = "btnClearMusteringGroup"
        Me.btnClearMusteringGroup.UseVisualStyleBackColor = True
        '
        'Label87
        '
        resources.ApplyResources(Me.Label87, "Label87")
        Me.Label87.Name = "Label87"
        '
        'cboMusterSite
        '
        Me.cboMusterSite.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMusterSite.FormattingEnabled = True
        resources.ApplyResources(Me.cboMusterSite, "cboMusterSite")
        Me.cboMusterSite.Name = "cboMusterSite"
        '
        'chkAllowFinishingMuster
        '
        resources.ApplyResources(Me.chkAllowFinishingMuster, "chkAllowFinishingMuster")
        Me.chkAllowFinishingMuster.Name = "chkAllowFinishingMuster"
        Me.chkAllowFinishingMuster.UseVisualStyleBackColor = True
        '
        'chkEnableMissingSearch
        '
        resources.ApplyResources(Me.chkEnableMissingSearch, "chkEnableMissingSearch")
        Me.chkEnableMissingSearch.Name = "chkEnableMissingSearch"
        Me.chkEnableMissingSearch.UseVisualStyleBackColor = True
        '
        'chkShowAndSortByLastReaderScan
        '
        resources.ApplyResources(Me.chkShowAndSortByLastReaderScan, "chkShowAndSortByLastReaderScan")
        Me.chkShowAndSortByLastReaderScan.Name = "chkShowAndSortByLastReaderScan"
        Me.chkShowAndSortByLastReaderScan.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtMusterCustomListSQL
        '
        resources.ApplyResources(Me.txtMusterCustomListSQL, "txtMusterCustomListSQL")
        Me.txtMusterCustomListSQL.Name = "txtMusterCustomListSQL"
        Me.ToolTip1.SetToolTip(Me.txtMusterCustomListSQL, resources.GetString("txtMusterCustomListSQL.ToolTip"))
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtMusterCustomDetailSQL
        '
        resources.ApplyResources(Me.txtMusterCustomDetailSQL, "txtMusterCustomDetailSQL")
        Me.txtMusterCustomDetailSQL.Name = "txtMusterCustomDetailSQL"
        Me.ToolTip1.SetToolTip(Me.txtMusterCustomDetailSQL, resources.GetString("txtMusterCustomDetailSQL.ToolTip"))
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.pnlListDisplay, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.pnlDetailDisplay, 0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'pnlListDisplay
        '
        Me.pnlListDisplay.Controls.Add(Me.txtMusterCustomDetailSQL)
        Me.pnlListDisplay.Controls.Add(Me.pnlListtop)
        resources.ApplyResources(Me.pnlListDisplay, "pnlListDisplay")
        Me.pnlListDisplay.Name = "pnlListDisplay"
        '
        'pnlListtop
        '
        Me.pnlListtop.Controls.Add(Me.btnSampleDetailSQL)
        Me.pnlListtop.Controls.Add(Me.btnClearDetailSQL)
        Me.pnlListtop.Controls.Add(Me.Label2)
        resources.ApplyResources(Me.pnlListtop, "pnlListtop")
        Me.pnlListtop.Name = "pnlListtop"
        '
        'btnSampleDetailSQL
        '
        resources.ApplyResources(Me.btnSampleDetailSQL, "btnSampleDetailSQL")
        Me.btnSampleDetailSQL.Name = "btnSampleDetailSQL"
        Me.btnSampleDetailSQL.UseVisualStyleBackColor = True
        '
        'btnClearDetailSQL
        '
        resources.ApplyResources(Me.btnClearDetailSQL, "btnClearDetailSQL")
        Me.btnClearDetailSQL.Name = "btnClearDetailSQL"
        Me.btnClearDetailSQL.UseVisualStyleBackColor = True
        '
        'pnlDetailDisplay
        '
        Me.pnlDetailDisplay.Controls.Add(Me.txtMusterCustomListSQL)
        Me.pnlDetailDisplay.Controls.Add(Me.pnlDetailTop)
        resources.ApplyResources(Me.pnlDetailDisplay, "pnlDetailDisplay")
        Me.pnlDetailDisplay.Name = "pnlDetailDisplay"
        '
        'pnlDetailTop
        '
        Me.pnlDetailTop.Controls.Add(Me.txtMusterCustomListSize)
        Me.pnlDetailTop.Controls.Add(Me.Label4)
        Me.pnlDetailTop.Controls.Add(Me.txtMusterCustomListAlignment)
        Me.pnlDetailTop.Controls.Add(Me.Label3)
        Me.pnlDetailTop.Controls.Add(Me.btnSampleListSQL)
        Me.pnlDetailTop.Controls.Add(Me.btnClearListSQL)
        Me.pnlDetailTop.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.pnlDetailTop, "pnlDetailTop")
        Me.pnlDetailTop.Name = "pnlDetailTop"
        '
        'txtMusterCustomListSize
        '
        resources.ApplyResources(Me.txtMusterCustomListSize, "txtMusterCustomListSize")
        Me.txtMusterCustomListSize.Name = "txtMusterCustomListSize"
        Me.ToolTip1.SetToolTip(Me.txtMusterCustomListSize, resources.GetString("txtMusterCustomListSize.ToolTip"))
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'txtMusterCustomListAlignment
        '
        resources.ApplyResources(Me.txtMusterCustomListAlignment, "txtMusterCustomListAlignment")
        Me.txtMusterCustomListAlignment.Name = "txtMusterCustomListAlignment"
        Me.ToolTip1.SetToolTip(Me.txtMusterCustomListAlignment, resources.GetString("txtMusterCustomListAlignment.ToolTip"))
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'btnSampleListSQL
        '
        resources.ApplyResources(Me.btnSampleListSQL, "btnSampleListSQL")
        Me.btnSampleListSQL.Name = "btnSampleListSQL"
        Me.btnSampleListSQL.UseVisualStyleBackColor = True
        '
        'btnClearListSQL
        '
        resources.ApplyResources(Me.btnClearListSQL, "btnClearListSQL")
        Me.btnClearListSQL.Name = "btnClearListSQL"
        Me.btnClearListSQL.UseVisualStyleBackColor = True
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.chkDisableMusterZoneSettings)
        Me.pnlTop.Controls.Add(Me.chkMusterAutoLogoutEnabled)
        Me.pnlTop.Controls.Add(Me.chkAllowChangeMusterSite)
        Me.pnlTop.Controls.Add(Me.chkSwipetoMuster)
        Me.pnlTop.Controls.Add(Me.chkShowAndSortByLastReaderScan)
        Me.pnlTop.Controls.Add(Me.chkEnableMissingSearch)
        Me.pnlTop.Controls.Add(Me.chkMusterRemainInZone)
        Me.pnlTop.Controls.Add(Me.btnClearMusteringGroup)
        Me.pnlTop.Controls.Add(Me.Label87)
        Me.pnlTop.Controls.Add(Me.cboMusterSite)
        Me.pnlTop.Controls.Add(Me.chkAllowFinishingMuster)
        resources.ApplyResources(Me.pnlTop, "pnlTop")
        Me.pnlTop.Name = "pnlTop"
        '
        'chkDisableMusterZoneSettings
        '
        resources.ApplyResources(Me.chkDisableMusterZoneSettings, "chkDisableMusterZoneSettings")
        Me.chkDisableMusterZoneSettings.Name = "chkDisableMusterZoneSettings"
        Me.chkDisableMusterZoneSettings.UseVisualStyleBackColor = True
        '
        'chkMusterAutoLogoutEnabled
        '
        resources.ApplyResources(Me.chkMusterAutoLogoutEnabled, "chkMusterAutoLogoutEnabled")
        Me.chkMusterAutoLogoutEnabled.Name = "chkMusterAutoLogoutEnabled"
        Me.chkMusterAutoLogoutEnabled.UseVisualStyleBackColor = True
        '
        'chkAllowChangeMusterSite
        '
        resources.ApplyResources(Me.chkAllowChangeMusterSite, "chkAllowChangeMusterSite")
        Me.chkAllowChangeMusterSite.Name = "chkAllowChangeMusterSite"
        Me.chkAllowChangeMusterSite.UseVisualStyleBackColor = True
        '
        'chkSwipetoMuster
        '
        resources.ApplyResources(Me.chkSwipetoMuster, "chkSwipetoMuster")
        Me.chkSwipetoMuster.Name = "chkSwipetoMuster"
        Me.chkSwipetoMuster.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 300
        Me.ToolTip1.AutoPopDelay = 10000
        Me.ToolTip1.InitialDelay = 300
        Me.ToolTip1.ReshowDelay = 60
        '
        'frmMusters
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.pnlTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMusters"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.pnlListDisplay.ResumeLayout(False)
        Me.pnlListDisplay.PerformLayout()
        Me.pnlListtop.ResumeLayout(False)
        Me.pnlListtop.PerformLayout()
        Me.pnlDetailDisplay.ResumeLayout(False)
        Me.pnlDetailDisplay.PerformLayout()
        Me.pnlDetailTop.ResumeLayout(False)
        Me.pnlDetailTop.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkMusterRemainInZone As CheckBox
    Friend WithEvents btnClearMusteringGroup As Button
    Friend WithEvents Label87 As Label
    Friend WithEvents cboMusterSite As ComboBox
    Friend WithEvents chkAllowFinishingMuster As CheckBox
    Friend WithEvents chkEnableMissingSearch As CheckBox
    Friend WithEvents chkShowAndSortByLastReaderScan As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtMusterCustomListSQL As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtMusterCustomDetailSQL As TextBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents pnlListDisplay As Panel
    Friend WithEvents pnlListtop As Panel
    Friend WithEvents pnlDetailDisplay As Panel
    Friend WithEvents pnlDetailTop As Panel
    Friend WithEvents pnlTop As Panel
    Friend WithEvents btnSampleDetailSQL As Button
    Friend WithEvents btnClearDetailSQL As Button
    Friend WithEvents btnSampleListSQL As Button
    Friend WithEvents btnClearListSQL As Button
    Friend WithEvents txtMusterCustomListSize As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtMusterCustomListAlignment As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents chkSwipetoMuster As CheckBox
    Friend WithEvents chkAllowChangeMusterSite As CheckBox
    Friend WithEvents chkMusterAutoLogoutEnabled As CheckBox
    Friend WithEvents chkDisableMusterZoneSettings As CheckBox
End Class
