<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPacomGMSDataManager
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.lblWorkstationId = New Label With {.Name = "lblWorkstationId", .Text = "Workstation ID", .Location = New Point(12, 15), .AutoSize = True}
        Me.txtWorkstationId = New TextBox With {.Name = "txtWorkstationId", .Location = New Point(120, 12), .Size = New Size(260, 20)}
        Me.lblUserName = New Label With {.Name = "lblUserName", .Text = "Operator", .Location = New Point(12, 43), .AutoSize = True}
        Me.txtUserName = New TextBox With {.Name = "txtUserName", .Location = New Point(120, 40), .Size = New Size(260, 20)}
        Me.lblPassword = New Label With {.Name = "lblPassword", .Text = "Password", .Location = New Point(12, 71), .AutoSize = True}
        Me.txtPassword = New TextBox With {.Name = "txtPassword", .Location = New Point(120, 68), .Size = New Size(260, 20), .UseSystemPasswordChar = True}
        Me.lblEventLocationFile = New Label With {.Name = "lblEventLocationFile", .Text = "Event file", .Location = New Point(12, 99), .AutoSize = True}
        Me.txtEventLocationFile = New TextBox With {.Name = "txtEventLocationFile", .Location = New Point(120, 96), .Size = New Size(260, 20)}
        Me.lblEntryReaderGMS = New Label With {.Name = "lblEntryReaderGMS", .Text = "Entry reader", .Location = New Point(12, 127), .AutoSize = True}
        Me.txtEntryReaderGMS = New TextBox With {.Name = "txtEntryReaderGMS", .Location = New Point(120, 124), .Size = New Size(260, 20)}
        Me.lblExitReaderGMS = New Label With {.Name = "lblExitReaderGMS", .Text = "Exit reader", .Location = New Point(12, 155), .AutoSize = True}
        Me.txtExitReaderGMS = New TextBox With {.Name = "txtExitReaderGMS", .Location = New Point(120, 152), .Size = New Size(260, 20)}
        Me.lblWriteLogPath = New Label With {.Name = "lblWriteLogPath", .Text = "Log path", .Location = New Point(12, 183), .AutoSize = True}
        Me.txtWriteLogPath = New TextBox With {.Name = "txtWriteLogPath", .Location = New Point(120, 180), .Size = New Size(260, 20)}
        Me.chkEnableLogging = New CheckBox With {.Name = "chkEnableLogging", .Text = "Write events to the log path", .Location = New Point(120, 208), .AutoSize = True}
        Me.btnTest = New Button With {.Name = "btnTest", .Text = "Test", .Location = New Point(120, 238), .Size = New Size(75, 23)}
        Me.btnOK = New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(224, 238), .Size = New Size(75, 23)}
        Me.btnCancel = New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(305, 238), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
        Me.lblStatus = New Label With {.Name = "lblStatus", .Location = New Point(12, 268), .Size = New Size(368, 40)}
        Me.Controls.AddRange(New Control() {Me.lblWorkstationId, Me.txtWorkstationId, Me.lblUserName, Me.txtUserName, Me.lblPassword, Me.txtPassword, Me.lblEventLocationFile, Me.txtEventLocationFile, Me.lblEntryReaderGMS, Me.txtEntryReaderGMS, Me.lblExitReaderGMS, Me.txtExitReaderGMS, Me.lblWriteLogPath, Me.txtWriteLogPath, Me.chkEnableLogging, Me.btnTest, Me.btnOK, Me.btnCancel, Me.lblStatus})
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New Size(392, 318)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Pacom GMS Data Manager"
    End Sub

    Friend WithEvents lblWorkstationId As Label
    Friend WithEvents txtWorkstationId As TextBox
    Friend WithEvents lblUserName As Label
    Friend WithEvents txtUserName As TextBox
    Friend WithEvents lblPassword As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents lblEventLocationFile As Label
    Friend WithEvents txtEventLocationFile As TextBox
    Friend WithEvents lblEntryReaderGMS As Label
    Friend WithEvents txtEntryReaderGMS As TextBox
    Friend WithEvents lblExitReaderGMS As Label
    Friend WithEvents txtExitReaderGMS As TextBox
    Friend WithEvents lblWriteLogPath As Label
    Friend WithEvents txtWriteLogPath As TextBox
    Friend WithEvents chkEnableLogging As CheckBox
    Friend WithEvents btnTest As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblStatus As Label
End Class
