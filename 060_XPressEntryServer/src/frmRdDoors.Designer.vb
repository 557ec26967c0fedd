<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdDoors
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdDoors))
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel27 = New System.Windows.Forms.Panel()
        Me.chkSetDoorsBasedOnHandheldGpsLocation = New System.Windows.Forms.CheckBox()
        Me.chkShowAllDoors = New System.Windows.Forms.CheckBox()
        Me.splRdDoors = New System.Windows.Forms.SplitContainer()
        Me.lstRdDoorsNotSelected = New System.Windows.Forms.ListBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnNotSelectedSearch = New System.Windows.Forms.Button()
        Me.txtNotSelectedSearch = New System.Windows.Forms.TextBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.lstRdDoorsSelected = New System.Windows.Forms.ListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSelectedSearch = New System.Windows.Forms.Button()
        Me.txtSelectedSearch = New System.Windows.Forms.TextBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label69 = New System.Windows.Forms.Label()
        Me.Panel21 = New System.Windows.Forms.Panel()
        Me.btnRdDoorsDeselectAll = New System.Windows.Forms.Button()
        Me.btnRdDoorsDeselectOne = New System.Windows.Forms.Button()
        Me.Label175 = New System.Windows.Forms.Label()
        Me.btnRdDoorsSelectAll = New System.Windows.Forms.Button()
        Me.btnRdDoorsSelectOne = New System.Windows.Forms.Button()
        Me.Label174 = New System.Windows.Forms.Label()
        Me.NotSelectedTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SelectedTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTipGPSDoor = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel3.SuspendLayout()
        Me.Panel27.SuspendLayout()
        CType(Me.splRdDoors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splRdDoors.Panel1.SuspendLayout()
        Me.splRdDoors.Panel2.SuspendLayout()
        Me.splRdDoors.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel21.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel3
        '
        resources.ApplyResources(Me.TableLayoutPanel3, "TableLayoutPanel3")
        Me.TableLayoutPanel3.Controls.Add(Me.Panel27, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.splRdDoors, 0, 1)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        '
        'Panel27
        '
        Me.Panel27.Controls.Add(Me.chkSetDoorsBasedOnHandheldGpsLocation)
        Me.Panel27.Controls.Add(Me.chkShowAllDoors)
        resources.ApplyResources(Me.Panel27, "Panel27")
        Me.Panel27.Name = "Panel27"
        '
        'chkSetDoorsBasedOnHandheldGpsLocation
        '
        resources.ApplyResources(Me.chkSetDoorsBasedOnHandheldGpsLocation, "chkSetDoorsBasedOnHandheldGpsLocation")
        Me.chkSetDoorsBasedOnHandheldGpsLocation.Name = "chkSetDoorsBasedOnHandheldGpsLocation"
        Me.ToolTipGPSDoor.SetToolTip(Me.chkSetDoorsBasedOnHandheldGpsLocation, resources.GetString("chkSetDoorsBasedOnHandheldGpsLocation.ToolTip"))
        Me.chkSetDoorsBasedOnHandheldGpsLocation.UseVisualStyleBackColor = True
        '
        'chkShowAllDoors
        '
        resources.ApplyResources(Me.chkShowAllDoors, "chkShowAllDoors")
        Me.chkShowAllDoors.Name = "chkShowAllDoors"
        Me.chkShowAllDoors.UseVisualStyleBackColor = True
        '
        'splRdDoors
        '
        resources.ApplyResources(Me.splRdDoors, "splRdDoors")
        Me.splRdDoors.Name = "splRdDoors"
        '
        'splRdDoors.Panel1
        '
        Me.splRdDoors.Panel1.Controls.Add(Me.lstRdDoorsNotSelected)
        Me.splRdDoors.Panel1.Controls.Add(Me.Panel2)
        Me.splRdDoors.Panel1.Controls.Add(Me.Panel3)
        '
        'splRdDoors.Panel2
        '
        Me.splRdDoors.Panel2.Controls.Add(Me.lstRdDoorsSelected)
        Me.splRdDoors.Panel2.Controls.Add(Me.Panel1)
        Me.splRdDoors.Panel2.Controls.Add(Me.Panel4)
        Me.splRdDoors.Panel2.Controls.Add(Me.Panel21)
        '
        'lstRdDoorsNotSelected
        '
        resources.ApplyResources(Me.lstRdDoorsNotSelected, "lstRdDoorsNotSelected")
        Me.lstRdDoorsNotSelected.FormattingEnabled = True
        Me.lstRdDoorsNotSelected.Name = "lstRdDoorsNotSelected"
        Me.lstRdDoorsNotSelected.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstRdDoorsNotSelected.Sorted = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnNotSelectedSearch)
        Me.Panel2.Controls.Add(Me.txtNotSelectedSearch)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'btnNotSelectedSearch
        '
        resources.ApplyResources(Me.btnNotSelectedSearch, "btnNotSelectedSearch")
        Me.btnNotSelectedSearch.BackColor = System.Drawing.Color.White
        Me.btnNotSelectedSearch.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.btnNotSelectedSearch.Image = My.Resources.Resources.icons8_search_16
        Me.btnNotSelectedSearch.Name = "btnNotSelectedSearch"
        Me.btnNotSelectedSearch.UseVisualStyleBackColor = False
        '
        'txtNotSelectedSearch
        '
        resources.ApplyResources(Me.txtNotSelectedSearch, "txtNotSelectedSearch")
        Me.txtNotSelectedSearch.Name = "txtNotSelectedSearch"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label42)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'Label42
        '
        resources.ApplyResources(Me.Label42, "Label42")
        Me.Label42.Name = "Label42"
        '
        'lstRdDoorsSelected
        '
        resources.ApplyResources(Me.lstRdDoorsSelected, "lstRdDoorsSelected")
        Me.lstRdDoorsSelected.FormattingEnabled = True
        Me.lstRdDoorsSelected.Name = "lstRdDoorsSelected"
        Me.lstRdDoorsSelected.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstRdDoorsSelected.Sorted = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnSelectedSearch)
        Me.Panel1.Controls.Add(Me.txtSelectedSearch)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'btnSelectedSearch
        '
        resources.ApplyResources(Me.btnSelectedSearch, "btnSelectedSearch")
        Me.btnSelectedSearch.BackColor = System.Drawing.Color.White
        Me.btnSelectedSearch.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.btnSelectedSearch.Image = My.Resources.Resources.icons8_search_16
        Me.btnSelectedSearch.Name = "btnSelectedSearch"
        Me.btnSelectedSearch.UseVisualStyleBackColor = False
        '
        'txtSelectedSearch
        '
        resources.ApplyResources(Me.txtSelectedSearch, "txtSelectedSearch")
        Me.txtSelectedSearch.Name = "txtSelectedSearch"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Label69)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'Label69
        '
        resources.ApplyResources(Me.Label69, "Label69")
        Me.Label69.Name = "Label69"
        '
        'Panel21
        '
        Me.Panel21.Controls.Add(Me.btnRdDoorsDeselectAll)
        Me.Panel21.Controls.Add(Me.btnRdDoorsDeselectOne)
        Me.Panel21.Controls.Add(Me.Label175)
        Me.Panel21.Controls.Add(Me.btnRdDoorsSelectAll)
        Me.Panel21.Controls.Add(Me.btnRdDoorsSelectOne)
        Me.Panel21.Controls.Add(Me.Label174)
        resources.ApplyResources(Me.Panel21, "Panel21")
        Me.Panel21.Name = "Panel21"
        '
        'btnRdDoorsDeselectAll
        '
        resources.ApplyResources(Me.btnRdDoorsDeselectAll, "btnRdDoorsDeselectAll")
        Me.btnRdDoorsDeselectAll.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRdDoorsDeselectAll.Name = "btnRdDoorsDeselectAll"
        Me.btnRdDoorsDeselectAll.UseVisualStyleBackColor = False
        '
        'btnRdDoorsDeselectOne
        '
        resources.ApplyResources(Me.btnRdDoorsDeselectOne, "btnRdDoorsDeselectOne")
        Me.btnRdDoorsDeselectOne.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRdDoorsDeselectOne.Name = "btnRdDoorsDeselectOne"
        Me.btnRdDoorsDeselectOne.UseVisualStyleBackColor = False
        '
        'Label175
        '
        resources.ApplyResources(Me.Label175, "Label175")
        Me.Label175.Name = "Label175"
        '
        'btnRdDoorsSelectAll
        '
        resources.ApplyResources(Me.btnRdDoorsSelectAll, "btnRdDoorsSelectAll")
        Me.btnRdDoorsSelectAll.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRdDoorsSelectAll.Name = "btnRdDoorsSelectAll"
        Me.btnRdDoorsSelectAll.UseVisualStyleBackColor = False
        '
        'btnRdDoorsSelectOne
        '
        resources.ApplyResources(Me.btnRdDoorsSelectOne, "btnRdDoorsSelectOne")
        Me.btnRdDoorsSelectOne.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnRdDoorsSelectOne.Name = "btnRdDoorsSelectOne"
        Me.btnRdDoorsSelectOne.UseVisualStyleBackColor = False
        '
        'Label174
        '
        resources.ApplyResources(Me.Label174, "Label174")
        Me.Label174.Name = "Label174"
        '
        'NotSelectedTimer
        '
        Me.NotSelectedTimer.Interval = 200
        '
        'SelectedTimer
        '
        Me.SelectedTimer.Interval = 200
        '
        'frmRdDoors
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdDoors"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.Panel27.ResumeLayout(False)
        Me.Panel27.PerformLayout()
        Me.splRdDoors.Panel1.ResumeLayout(False)
        Me.splRdDoors.Panel2.ResumeLayout(False)
        CType(Me.splRdDoors, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splRdDoors.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel21.ResumeLayout(False)
        Me.Panel21.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Panel27 As System.Windows.Forms.Panel
    Friend WithEvents chkShowAllDoors As System.Windows.Forms.CheckBox
    Friend WithEvents splRdDoors As System.Windows.Forms.SplitContainer
    Friend WithEvents lstRdDoorsNotSelected As System.Windows.Forms.ListBox
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents lstRdDoorsSelected As System.Windows.Forms.ListBox
    Friend WithEvents Label69 As System.Windows.Forms.Label
    Friend WithEvents Panel21 As System.Windows.Forms.Panel
    Friend WithEvents btnRdDoorsDeselectAll As System.Windows.Forms.Button
    Friend WithEvents btnRdDoorsDeselectOne As System.Windows.Forms.Button
    Friend WithEvents Label175 As System.Windows.Forms.Label
    Friend WithEvents btnRdDoorsSelectAll As System.Windows.Forms.Button
    Friend WithEvents btnRdDoorsSelectOne As System.Windows.Forms.Button
    Friend WithEvents Label174 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents btnNotSelectedSearch As System.Windows.Forms.Button
    Friend WithEvents txtNotSelectedSearch As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnSelectedSearch As System.Windows.Forms.Button
    Friend WithEvents txtSelectedSearch As System.Windows.Forms.TextBox
    Friend WithEvents NotSelectedTimer As System.Windows.Forms.Timer
    Friend WithEvents SelectedTimer As System.Windows.Forms.Timer
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents chkSetDoorsBasedOnHandheldGpsLocation As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTipGPSDoor As System.Windows.Forms.ToolTip
End Class
