<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmODBCInfo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmODBCInfo))
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.btnTestConnect = New System.Windows.Forms.Button()
        Me.txtDriver = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtOdbcConnectionString = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtOdbcPort = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtODBCPass = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtDSN = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lsvODBCDataSources = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnSourcesRefresh = New System.Windows.Forms.Button()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.btnTestConnect)
        Me.GroupBox4.Controls.Add(Me.txtDriver)
        Me.GroupBox4.Controls.Add(Me.Label3)
        Me.GroupBox4.Controls.Add(Me.txtOdbcConnectionString)
        Me.GroupBox4.Controls.Add(Me.Label2)
        Me.GroupBox4.Controls.Add(Me.txtOdbcPort)
        Me.GroupBox4.Controls.Add(Me.lblPort)
        Me.GroupBox4.Controls.Add(Me.txtODBCPass)
        Me.GroupBox4.Controls.Add(Me.txtUsername)
        Me.GroupBox4.Controls.Add(Me.txtDSN)
        Me.GroupBox4.Controls.Add(Me.Label21)
        Me.GroupBox4.Controls.Add(Me.Label34)
        Me.GroupBox4.Controls.Add(Me.Label35)
        resources.ApplyResources(Me.GroupBox4, "GroupBox4")
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.TabStop = False
        '
        'btnTestConnect
        '
        resources.ApplyResources(Me.btnTestConnect, "btnTestConnect")
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.UseVisualStyleBackColor = True
        '
        'txtDriver
        '
        resources.ApplyResources(Me.txtDriver, "txtDriver")
        Me.txtDriver.Name = "txtDriver"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'txtOdbcConnectionString
        '
        resources.ApplyResources(Me.txtOdbcConnectionString, "txtOdbcConnectionString")
        Me.txtOdbcConnectionString.Name = "txtOdbcConnectionString"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtOdbcPort
        '
        resources.ApplyResources(Me.txtOdbcPort, "txtOdbcPort")
        Me.txtOdbcPort.Name = "txtOdbcPort"
        '
        'lblPort
        '
        resources.ApplyResources(Me.lblPort, "lblPort")
        Me.lblPort.Name = "lblPort"
        '
        'txtODBCPass
        '
        resources.ApplyResources(Me.txtODBCPass, "txtODBCPass")
        Me.txtODBCPass.Name = "txtODBCPass"
        '
        'txtUsername
        '
        resources.ApplyResources(Me.txtUsername, "txtUsername")
        Me.txtUsername.Name = "txtUsername"
        '
        'txtDSN
        '
        resources.ApplyResources(Me.txtDSN, "txtDSN")
        Me.txtDSN.Name = "txtDSN"
        '
        'Label21
        '
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.Name = "Label21"
        '
        'Label34
        '
        resources.ApplyResources(Me.Label34, "Label34")
        Me.Label34.Name = "Label34"
        '
        'Label35
        '
        resources.ApplyResources(Me.Label35, "Label35")
        Me.Label35.Name = "Label35"
        '
        'btnConnect
        '
        resources.ApplyResources(Me.btnConnect, "btnConnect")
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lsvODBCDataSources)
        Me.GroupBox1.Controls.Add(Me.btnSourcesRefresh)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'lsvODBCDataSources
        '
        Me.lsvODBCDataSources.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lsvODBCDataSources.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        resources.ApplyResources(Me.lsvODBCDataSources, "lsvODBCDataSources")
        Me.lsvODBCDataSources.Name = "lsvODBCDataSources"
        Me.lsvODBCDataSources.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvODBCDataSources.UseCompatibleStateImageBehavior = False
        Me.lsvODBCDataSources.View = System.Windows.Forms.View.Details
        '
        'btnSourcesRefresh
        '
        resources.ApplyResources(Me.btnSourcesRefresh, "btnSourcesRefresh")
        Me.btnSourcesRefresh.Name = "btnSourcesRefresh"
        Me.btnSourcesRefresh.UseVisualStyleBackColor = True
        '
        'frmODBCInfo
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.GroupBox4)
        Me.Name = "frmODBCInfo"
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents txtODBCPass As TextBox
    Friend WithEvents txtUsername As TextBox
    Friend WithEvents txtDSN As TextBox
    Friend WithEvents Label21 As Label
    Friend WithEvents Label34 As Label
    Friend WithEvents Label35 As Label
    Friend WithEvents btnConnect As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents txtOdbcPort As TextBox
    Friend WithEvents lblPort As Label
    Friend WithEvents txtOdbcConnectionString As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtDriver As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnSourcesRefresh As Button
    Friend WithEvents lsvODBCDataSources As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents btnTestConnect As Button
End Class
