<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectImportDataSource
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSelectImportDataSource))
    Me.lstDataSources = New System.Windows.Forms.ListBox()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.btnAddNew = New System.Windows.Forms.Button()
    Me.btnSelect = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'lstDataSources
    '
    resources.ApplyResources(Me.lstDataSources, "lstDataSources")
    Me.lstDataSources.FormattingEnabled = True
    Me.lstDataSources.Name = "lstDataSources"
    '
    'btnCancel
    '
    resources.ApplyResources(Me.btnCancel, "btnCancel")
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'btnAddNew
    '
    resources.ApplyResources(Me.btnAddNew, "btnAddNew")
    Me.btnAddNew.Name = "btnAddNew"
    Me.btnAddNew.UseVisualStyleBackColor = True
    '
    'btnSelect
    '
    resources.ApplyResources(Me.btnSelect, "btnSelect")
    Me.btnSelect.Name = "btnSelect"
    Me.btnSelect.UseVisualStyleBackColor = True
    '
    'frmSelectImportDataSource
    '
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.btnSelect)
    Me.Controls.Add(Me.btnAddNew)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.lstDataSources)
    Me.Name = "frmSelectImportDataSource"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents lstDataSources As ListBox
  Friend WithEvents btnCancel As Button
  Friend WithEvents btnAddNew As Button
  Friend WithEvents btnSelect As Button
End Class
