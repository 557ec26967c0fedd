<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessageSearchFilter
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMessageSearchFilter))
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.lstUserIDs = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkServerGenerated = New System.Windows.Forms.CheckBox()
        Me.chkAcknowledged = New System.Windows.Forms.CheckBox()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.lstDoorIDs = New System.Windows.Forms.ListBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lstReaderIDs = New System.Windows.Forms.ListBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtSearchText = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dtpToDateTime = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtpFromDateTime = New System.Windows.Forms.DateTimePicker()
        Me.tmrAutoSelect = New System.Windows.Forms.Timer(Me.components)
        Me.btnClear = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Controls.Add(Me.SplitContainer1)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtSearchText)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.dtpToDateTime)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.dtpFromDateTime)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer3)
        '
        'SplitContainer2
        '
        resources.ApplyResources(Me.SplitContainer2, "SplitContainer2")
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.lstUserIDs)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Label2)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.chkServerGenerated)
        Me.SplitContainer2.Panel2.Controls.Add(Me.chkAcknowledged)
        '
        'lstUserIDs
        '
        resources.ApplyResources(Me.lstUserIDs, "lstUserIDs")
        Me.lstUserIDs.FormattingEnabled = True
        Me.lstUserIDs.Name = "lstUserIDs"
        Me.lstUserIDs.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'chkServerGenerated
        '
        resources.ApplyResources(Me.chkServerGenerated, "chkServerGenerated")
        Me.chkServerGenerated.Checked = True
        Me.chkServerGenerated.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.chkServerGenerated.Name = "chkServerGenerated"
        Me.chkServerGenerated.ThreeState = True
        Me.chkServerGenerated.UseVisualStyleBackColor = True
        '
        'chkAcknowledged
        '
        resources.ApplyResources(Me.chkAcknowledged, "chkAcknowledged")
        Me.chkAcknowledged.Checked = True
        Me.chkAcknowledged.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.chkAcknowledged.Name = "chkAcknowledged"
        Me.chkAcknowledged.ThreeState = True
        Me.chkAcknowledged.UseVisualStyleBackColor = True
        '
        'SplitContainer3
        '
        resources.ApplyResources(Me.SplitContainer3, "SplitContainer3")
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.lstDoorIDs)
        Me.SplitContainer3.Panel1.Controls.Add(Me.Label4)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.lstReaderIDs)
        Me.SplitContainer3.Panel2.Controls.Add(Me.Label5)
        '
        'lstDoorIDs
        '
        resources.ApplyResources(Me.lstDoorIDs, "lstDoorIDs")
        Me.lstDoorIDs.FormattingEnabled = True
        Me.lstDoorIDs.Name = "lstDoorIDs"
        Me.lstDoorIDs.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'lstReaderIDs
        '
        resources.ApplyResources(Me.lstReaderIDs, "lstReaderIDs")
        Me.lstReaderIDs.FormattingEnabled = True
        Me.lstReaderIDs.Name = "lstReaderIDs"
        Me.lstReaderIDs.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtSearchText
        '
        resources.ApplyResources(Me.txtSearchText, "txtSearchText")
        Me.txtSearchText.Name = "txtSearchText"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'dtpToDateTime
        '
        resources.ApplyResources(Me.dtpToDateTime, "dtpToDateTime")
        Me.dtpToDateTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpToDateTime.Name = "dtpToDateTime"
        Me.dtpToDateTime.ShowCheckBox = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'dtpFromDateTime
        '
        resources.ApplyResources(Me.dtpFromDateTime, "dtpFromDateTime")
        Me.dtpFromDateTime.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFromDateTime.Name = "dtpFromDateTime"
        Me.dtpFromDateTime.ShowCheckBox = True
        '
        'tmrAutoSelect
        '
        Me.tmrAutoSelect.Enabled = True
        Me.tmrAutoSelect.Interval = 1000
        '
        'btnClear
        '
        resources.ApplyResources(Me.btnClear, "btnClear")
        Me.btnClear.Name = "btnClear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'frmMessageSearchFilter
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmMessageSearchFilter"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.Panel2.PerformLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents tmrAutoSelect As Timer
    Friend WithEvents Label6 As Label
    Friend WithEvents txtSearchText As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents dtpToDateTime As DateTimePicker
    Friend WithEvents Label1 As Label
    Friend WithEvents dtpFromDateTime As DateTimePicker
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents lstUserIDs As ListBox
    Friend WithEvents Label2 As Label
    Friend WithEvents chkServerGenerated As CheckBox
    Friend WithEvents chkAcknowledged As CheckBox
    Friend WithEvents lstDoorIDs As ListBox
    Friend WithEvents Label4 As Label
    Friend WithEvents lstReaderIDs As ListBox
    Friend WithEvents Label5 As Label
    Friend WithEvents btnClear As Button
End Class
