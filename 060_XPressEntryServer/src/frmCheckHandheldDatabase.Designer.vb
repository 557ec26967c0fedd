<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCheckHandheldDatabase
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCheckHandheldDatabase))
        Me.btnOpenHandheldDatabase = New System.Windows.Forms.Button()
        Me.ofdHandheldDatabase = New System.Windows.Forms.OpenFileDialog()
        Me.txtDBLocation = New System.Windows.Forms.TextBox()
        Me.btnCheckDatabase = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListView()
        Me.chStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chServer = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chHH = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.chData = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.sfdResults = New System.Windows.Forms.SaveFileDialog()
        Me.SuspendLayout()
        '
        'btnOpenHandheldDatabase
        '
        resources.ApplyResources(Me.btnOpenHandheldDatabase, "btnOpenHandheldDatabase")
        Me.btnOpenHandheldDatabase.Name = "btnOpenHandheldDatabase"
        Me.btnOpenHandheldDatabase.UseVisualStyleBackColor = True
        '
        'ofdHandheldDatabase
        '
        Me.ofdHandheldDatabase.FileName = "xpdb_hh.db3"
        resources.ApplyResources(Me.ofdHandheldDatabase, "ofdHandheldDatabase")
        '
        'txtDBLocation
        '
        resources.ApplyResources(Me.txtDBLocation, "txtDBLocation")
        Me.txtDBLocation.Name = "txtDBLocation"
        '
        'btnCheckDatabase
        '
        resources.ApplyResources(Me.btnCheckDatabase, "btnCheckDatabase")
        Me.btnCheckDatabase.Name = "btnCheckDatabase"
        Me.btnCheckDatabase.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        resources.ApplyResources(Me.btnSave, "btnSave")
        Me.btnSave.Name = "btnSave"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'lstResults
        '
        resources.ApplyResources(Me.lstResults, "lstResults")
        Me.lstResults.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chStatus, Me.chTime, Me.chType, Me.chServer, Me.chHH, Me.chData})
        Me.lstResults.FullRowSelect = True
        Me.lstResults.Name = "lstResults"
        Me.lstResults.UseCompatibleStateImageBehavior = False
        Me.lstResults.View = System.Windows.Forms.View.Details
        '
        'chStatus
        '
        resources.ApplyResources(Me.chStatus, "chStatus")
        '
        'chTime
        '
        resources.ApplyResources(Me.chTime, "chTime")
        '
        'chType
        '
        resources.ApplyResources(Me.chType, "chType")
        '
        'chServer
        '
        resources.ApplyResources(Me.chServer, "chServer")
        '
        'chHH
        '
        resources.ApplyResources(Me.chHH, "chHH")
        '
        'chData
        '
        resources.ApplyResources(Me.chData, "chData")
        '
        'sfdResults
        '
        Me.sfdResults.DefaultExt = "txt"
        Me.sfdResults.FileName = "results"
        resources.ApplyResources(Me.sfdResults, "sfdResults")
        '
        'frmCheckHandheldDatabase
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lstResults)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCheckDatabase)
        Me.Controls.Add(Me.txtDBLocation)
        Me.Controls.Add(Me.btnOpenHandheldDatabase)
        Me.KeyPreview = True
        Me.Name = "frmCheckHandheldDatabase"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnOpenHandheldDatabase As Button
    Friend WithEvents ofdHandheldDatabase As OpenFileDialog
    Friend WithEvents txtDBLocation As TextBox
    Friend WithEvents btnCheckDatabase As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents lstResults As ListView
    Friend WithEvents chTime As ColumnHeader
    Friend WithEvents chType As ColumnHeader
    Friend WithEvents sfdResults As SaveFileDialog
    Friend WithEvents chStatus As ColumnHeader
    Friend WithEvents chServer As ColumnHeader
    Friend WithEvents chHH As ColumnHeader
    Friend WithEvents chData As ColumnHeader
End Class
