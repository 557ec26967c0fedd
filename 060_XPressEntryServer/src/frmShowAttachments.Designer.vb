<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShowAttachments
    Inherits Ralvaria.Forms.frmRTLBase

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmShowAttachments))
        Me.dgvImages = New System.Windows.Forms.DataGridView()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnSaveAttachments = New System.Windows.Forms.Button()
        CType(Me.dgvImages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvImages
        '
        Me.dgvImages.AllowUserToAddRows = False
        Me.dgvImages.AllowUserToDeleteRows = False
        resources.ApplyResources(Me.dgvImages, "dgvImages")
        Me.dgvImages.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvImages.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.dgvImages.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.dgvImages.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvImages.ColumnHeadersVisible = False
        Me.dgvImages.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvImages.Name = "dgvImages"
        Me.dgvImages.ReadOnly = True
        Me.dgvImages.RowHeadersVisible = False
        Me.dgvImages.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        '
        'Panel1
        '
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Controls.Add(Me.btnSaveAttachments)
        Me.Panel1.Controls.Add(Me.dgvImages)
        Me.Panel1.Name = "Panel1"
        '
        'btnSaveAttachments
        '
        resources.ApplyResources(Me.btnSaveAttachments, "btnSaveAttachments")
        Me.btnSaveAttachments.Name = "btnSaveAttachments"
        Me.btnSaveAttachments.UseVisualStyleBackColor = True
        '
        'frmShowAttachments
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.KeyPreview = True
        Me.Name = "frmShowAttachments"
        CType(Me.dgvImages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvImages As System.Windows.Forms.DataGridView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnSaveAttachments As System.Windows.Forms.Button
End Class
