<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSQLImportDataManager
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboFullImport = New System.Windows.Forms.ComboBox()
        Me.cboPartialImport = New System.Windows.Forms.ComboBox()
        Me.cboActivityImport = New System.Windows.Forms.ComboBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Size = New System.Drawing.Size(110, 20)
        Me.Label1.Text = "Full Import"
        Me.Label2.Location = New System.Drawing.Point(12, 45)
        Me.Label2.Size = New System.Drawing.Size(110, 20)
        Me.Label2.Text = "Partial Import"
        Me.Label3.Location = New System.Drawing.Point(12, 75)
        Me.Label3.Size = New System.Drawing.Size(110, 20)
        Me.Label3.Text = "Activity Import"
        Me.cboFullImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFullImport.Location = New System.Drawing.Point(128, 12)
        Me.cboFullImport.Size = New System.Drawing.Size(280, 21)
        Me.cboPartialImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPartialImport.Location = New System.Drawing.Point(128, 42)
        Me.cboPartialImport.Size = New System.Drawing.Size(280, 21)
        Me.cboActivityImport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActivityImport.Location = New System.Drawing.Point(128, 72)
        Me.cboActivityImport.Size = New System.Drawing.Size(280, 21)
        Me.btnTestConnect.Location = New System.Drawing.Point(12, 108)
        Me.btnTestConnect.Size = New System.Drawing.Size(110, 30)
        Me.btnTestConnect.Text = "Test Connect"
        Me.btnOK.Location = New System.Drawing.Point(298, 108)
        Me.btnOK.Size = New System.Drawing.Size(110, 30)
        Me.btnOK.Text = "OK"
        Me.lblStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Size = New System.Drawing.Size(420, 40)
        Me.lblStatus.Text = "Status"
        Me.ClientSize = New System.Drawing.Size(420, 190)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Label2, Me.Label3, Me.cboFullImport, Me.cboPartialImport, Me.cboActivityImport, Me.btnTestConnect, Me.btnOK, Me.lblStatus})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Text = "SQL Import Data Manager"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboFullImport As System.Windows.Forms.ComboBox
    Friend WithEvents cboPartialImport As System.Windows.Forms.ComboBox
    Friend WithEvents cboActivityImport As System.Windows.Forms.ComboBox
    Friend WithEvents btnTestConnect As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
