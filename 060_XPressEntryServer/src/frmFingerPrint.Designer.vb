<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFingerPrint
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFingerPrint))
        Me.picCompareFP1 = New System.Windows.Forms.PictureBox()
        Me.picCompareFP2 = New System.Windows.Forms.PictureBox()
        Me.picCompareFP3 = New System.Windows.Forms.PictureBox()
        Me.btnClearAll = New System.Windows.Forms.Button()
        Me.btnCaptureCompare1 = New System.Windows.Forms.Button()
        Me.btnCaptureCompare2 = New System.Windows.Forms.Button()
        Me.btnCaptureCompare3 = New System.Windows.Forms.Button()
        Me.btnDone = New System.Windows.Forms.Button()
        Me.txtMsg = New System.Windows.Forms.TextBox()
        Me.tmrDisplayResult = New System.Windows.Forms.Timer(Me.components)
        Me.pnlCompareFp1 = New System.Windows.Forms.Panel()
        Me.pnlCompareFp2 = New System.Windows.Forms.Panel()
        Me.pnlCompareFp3 = New System.Windows.Forms.Panel()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.tmrRunCapture = New System.Windows.Forms.Timer(Me.components)
        Me.btnStartEnroll = New System.Windows.Forms.Button()
        CType(Me.picCompareFP1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCompareFP2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCompareFP3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCompareFp1.SuspendLayout()
        Me.pnlCompareFp2.SuspendLayout()
        Me.pnlCompareFp3.SuspendLayout()
        Me.SuspendLayout()
        '
        'picCompareFP1
        '
        Me.picCompareFP1.BackColor = System.Drawing.Color.White
        Me.picCompareFP1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.picCompareFP1, "picCompareFP1")
        Me.picCompareFP1.Name = "picCompareFP1"
        Me.picCompareFP1.TabStop = False
        '
        'picCompareFP2
        '
        Me.picCompareFP2.BackColor = System.Drawing.Color.White
        Me.picCompareFP2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.picCompareFP2, "picCompareFP2")
        Me.picCompareFP2.Name = "picCompareFP2"
        Me.picCompareFP2.TabStop = False
        '
        'picCompareFP3
        '
        Me.picCompareFP3.BackColor = System.Drawing.Color.White
        Me.picCompareFP3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.picCompareFP3, "picCompareFP3")
        Me.picCompareFP3.Name = "picCompareFP3"
        Me.picCompareFP3.TabStop = False
        '
        'btnClearAll
        '
        resources.ApplyResources(Me.btnClearAll, "btnClearAll")
        Me.btnClearAll.Name = "btnClearAll"
        Me.btnClearAll.UseVisualStyleBackColor = True
        '
        'btnCaptureCompare1
        '
        resources.ApplyResources(Me.btnCaptureCompare1, "btnCaptureCompare1")
        Me.btnCaptureCompare1.Name = "btnCaptureCompare1"
        Me.btnCaptureCompare1.UseVisualStyleBackColor = True
        '
        'btnCaptureCompare2
        '
        resources.ApplyResources(Me.btnCaptureCompare2, "btnCaptureCompare2")
        Me.btnCaptureCompare2.Name = "btnCaptureCompare2"
        Me.btnCaptureCompare2.UseVisualStyleBackColor = True
        '
        'btnCaptureCompare3
        '
        resources.ApplyResources(Me.btnCaptureCompare3, "btnCaptureCompare3")
        Me.btnCaptureCompare3.Name = "btnCaptureCompare3"
        Me.btnCaptureCompare3.UseVisualStyleBackColor = True
        '
        'btnDone
        '
        resources.ApplyResources(Me.btnDone, "btnDone")
        Me.btnDone.Name = "btnDone"
        Me.btnDone.UseVisualStyleBackColor = True
        '
        'txtMsg
        '
        Me.txtMsg.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.txtMsg, "txtMsg")
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.ReadOnly = True
        '
        'tmrDisplayResult
        '
        Me.tmrDisplayResult.Interval = 3000
        '
        'pnlCompareFp1
        '
        Me.pnlCompareFp1.BackColor = System.Drawing.Color.Transparent
        Me.pnlCompareFp1.Controls.Add(Me.btnCaptureCompare1)
        Me.pnlCompareFp1.Controls.Add(Me.picCompareFP1)
        resources.ApplyResources(Me.pnlCompareFp1, "pnlCompareFp1")
        Me.pnlCompareFp1.Name = "pnlCompareFp1"
        '
        'pnlCompareFp2
        '
        Me.pnlCompareFp2.BackColor = System.Drawing.Color.Transparent
        Me.pnlCompareFp2.Controls.Add(Me.picCompareFP2)
        Me.pnlCompareFp2.Controls.Add(Me.btnCaptureCompare2)
        resources.ApplyResources(Me.pnlCompareFp2, "pnlCompareFp2")
        Me.pnlCompareFp2.Name = "pnlCompareFp2"
        '
        'pnlCompareFp3
        '
        Me.pnlCompareFp3.BackColor = System.Drawing.Color.Transparent
        Me.pnlCompareFp3.Controls.Add(Me.picCompareFP3)
        Me.pnlCompareFp3.Controls.Add(Me.btnCaptureCompare3)
        resources.ApplyResources(Me.pnlCompareFp3, "pnlCompareFp3")
        Me.pnlCompareFp3.Name = "pnlCompareFp3"
        '
        'btnExit
        '
        resources.ApplyResources(Me.btnExit, "btnExit")
        Me.btnExit.Name = "btnExit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'tmrRunCapture
        '
        Me.tmrRunCapture.Interval = 800
        '
        'btnStartEnroll
        '
        resources.ApplyResources(Me.btnStartEnroll, "btnStartEnroll")
        Me.btnStartEnroll.Name = "btnStartEnroll"
        Me.btnStartEnroll.UseVisualStyleBackColor = True
        '
        'frmFingerPrint
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightBlue
        Me.Controls.Add(Me.btnStartEnroll)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.pnlCompareFp1)
        Me.Controls.Add(Me.txtMsg)
        Me.Controls.Add(Me.btnDone)
        Me.Controls.Add(Me.btnClearAll)
        Me.Controls.Add(Me.pnlCompareFp2)
        Me.Controls.Add(Me.pnlCompareFp3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmFingerPrint"
        CType(Me.picCompareFP1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCompareFP2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCompareFP3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCompareFp1.ResumeLayout(False)
        Me.pnlCompareFp2.ResumeLayout(False)
        Me.pnlCompareFp3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picCompareFP1 As System.Windows.Forms.PictureBox
    Friend WithEvents picCompareFP2 As System.Windows.Forms.PictureBox
    Friend WithEvents picCompareFP3 As System.Windows.Forms.PictureBox
    Friend WithEvents btnClearAll As System.Windows.Forms.Button
    Friend WithEvents btnCaptureCompare1 As System.Windows.Forms.Button
    Friend WithEvents btnCaptureCompare2 As System.Windows.Forms.Button
    Friend WithEvents btnCaptureCompare3 As System.Windows.Forms.Button
    Friend WithEvents btnDone As System.Windows.Forms.Button
    Friend WithEvents txtMsg As System.Windows.Forms.TextBox
    Friend WithEvents tmrDisplayResult As Timer
    Friend WithEvents pnlCompareFp1 As Panel
    Friend WithEvents pnlCompareFp2 As Panel
    Friend WithEvents pnlCompareFp3 As Panel
    Friend WithEvents btnExit As Button
    Friend WithEvents tmrRunCapture As Timer
    Friend WithEvents btnStartEnroll As Button
End Class
