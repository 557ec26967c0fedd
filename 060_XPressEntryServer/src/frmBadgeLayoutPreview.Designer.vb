<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBadgeLayoutPreview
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBadgeLayoutPreview))
        Me.pnlBadgeLayoutBoarder = New System.Windows.Forms.Panel()
        Me.cpBorder = New Ralvaria.Controls.CustomPanel()
        Me.pb_badgeLayout = New System.Windows.Forms.PictureBox()
        Me.pnlBadgeLayoutBoarder.SuspendLayout()
        Me.cpBorder.SuspendLayout()
        CType(Me.pb_badgeLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlBadgeLayoutBoarder
        '
        Me.pnlBadgeLayoutBoarder.BackColor = System.Drawing.Color.Transparent
        Me.pnlBadgeLayoutBoarder.Controls.Add(Me.cpBorder)
        Me.pnlBadgeLayoutBoarder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBadgeLayoutBoarder.Location = New System.Drawing.Point(0, 0)
        Me.pnlBadgeLayoutBoarder.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBadgeLayoutBoarder.Name = "pnlBadgeLayoutBoarder"
        Me.pnlBadgeLayoutBoarder.Size = New System.Drawing.Size(382, 453)
        Me.pnlBadgeLayoutBoarder.TabIndex = 2
        '
        'cpBorder
        '
        Me.cpBorder.BackColor = System.Drawing.Color.White
        Me.cpBorder.BackColor2 = System.Drawing.Color.White
        Me.cpBorder.BorderWidth = 2
        Me.cpBorder.Controls.Add(Me.pb_badgeLayout)
        Me.cpBorder.Curvature = 5
        Me.cpBorder.CurveMode = Ralvaria.Controls.CornerCurveMode.All
        Me.cpBorder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cpBorder.GradientMode = Ralvaria.Controls.LinearGradientMode.Vertical
        Me.cpBorder.Location = New System.Drawing.Point(0, 0)
        Me.cpBorder.Margin = New System.Windows.Forms.Padding(2)
        Me.cpBorder.Name = "cpBoarder"
        Me.cpBorder.Size = New System.Drawing.Size(382, 453)
        Me.cpBorder.TabIndex = 287
        '
        'pb_badgeLayout
        '
        Me.pb_badgeLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pb_badgeLayout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.pb_badgeLayout.Location = New System.Drawing.Point(0, 0)
        Me.pb_badgeLayout.Margin = New System.Windows.Forms.Padding(4)
        Me.pb_badgeLayout.Name = "pb_badgeLayout"
        Me.pb_badgeLayout.Size = New System.Drawing.Size(382, 453)
        Me.pb_badgeLayout.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pb_badgeLayout.TabIndex = 0
        Me.pb_badgeLayout.TabStop = False
        '
        'frmBadgeLayoutPreview
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(382, 453)
        Me.Controls.Add(Me.pnlBadgeLayoutBoarder)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 500)
        Me.Name = "frmBadgeLayoutPreview"
        Me.Text = "Badge Layout Preview"
        Me.pnlBadgeLayoutBoarder.ResumeLayout(False)
        Me.cpBorder.ResumeLayout(False)
        CType(Me.pb_badgeLayout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlBadgeLayoutBoarder As System.Windows.Forms.Panel
    Friend WithEvents cpBorder As Ralvaria.Controls.CustomPanel
    Friend WithEvents pb_badgeLayout As PictureBox
End Class
