<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMsgBox
    Inherits Ralvaria.Forms.frmRTLBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsgBox))
        btn1 = New System.Windows.Forms.Button()
        btn2 = New System.Windows.Forms.Button()
        btn3 = New System.Windows.Forms.Button()
        lblMsg = New System.Windows.Forms.Label()
        tmrAutoClose = New System.Windows.Forms.Timer(components)
        pnlButtons = New System.Windows.Forms.Panel()
        pnlButtons.SuspendLayout()
        SuspendLayout()
        ' 
        ' btn1
        ' 
        resources.ApplyResources(btn1, "btn1")
        btn1.BackColor = System.Drawing.SystemColors.ControlLight
        btn1.Name = "btn1"
        btn1.UseVisualStyleBackColor = False
        ' 
        ' btn2
        ' 
        resources.ApplyResources(btn2, "btn2")
        btn2.BackColor = System.Drawing.SystemColors.ControlLight
        btn2.Name = "btn2"
        btn2.UseVisualStyleBackColor = False
        ' 
        ' btn3
        ' 
        resources.ApplyResources(btn3, "btn3")
        btn3.BackColor = System.Drawing.SystemColors.ControlLight
        btn3.Name = "btn3"
        btn3.UseVisualStyleBackColor = False
        ' 
        ' lblMsg
        ' 
        resources.ApplyResources(lblMsg, "lblMsg")
        lblMsg.BackColor = System.Drawing.Color.Black
        lblMsg.ForeColor = System.Drawing.Color.White
        lblMsg.Name = "lblMsg"
        ' 
        ' pnlButtons
        ' 
        resources.ApplyResources(pnlButtons, "pnlButtons")
        pnlButtons.BackColor = System.Drawing.Color.Transparent
        pnlButtons.Controls.Add(btn1)
        pnlButtons.Controls.Add(btn2)
        pnlButtons.Controls.Add(btn3)
        pnlButtons.Name = "pnlButtons"
        ' 
        ' frmMsgBox
        ' 
        resources.ApplyResources(Me, "$this")
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        BackColor = System.Drawing.Color.Aqua
        Controls.Add(pnlButtons)
        Controls.Add(lblMsg)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        KeyPreview = True
        MaximizeBox = False
        MinimizeBox = False
        Name = "frmMsgBox"
        pnlButtons.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents btn1 As Button
    Friend WithEvents btn2 As Button
    Friend WithEvents btn3 As Button
    Friend WithEvents lblMsg As Label
    Friend WithEvents tmrAutoClose As Timer
    Friend WithEvents pnlButtons As Panel
End Class
