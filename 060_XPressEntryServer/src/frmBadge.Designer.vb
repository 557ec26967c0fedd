<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBadge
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBadge))
        Me.pb = New System.Windows.Forms.PictureBox()
        Me.btnPrintBadge = New System.Windows.Forms.Button()
        Me.PD = New System.Drawing.Printing.PrintDocument()
        Me.PPD = New System.Windows.Forms.PrintPreviewDialog()
        Me.PDG = New System.Windows.Forms.PrintDialog()
        Me.btnFlip = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnPrintToPrinter = New System.Windows.Forms.Button()
        Me.cboBadgeprinters = New System.Windows.Forms.ComboBox()
        Me.lblBadgePrinter = New System.Windows.Forms.Label()
        Me.btnPrintBitmap = New System.Windows.Forms.Button()
        CType(Me.pb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pb
        '
        Me.pb.BackColor = System.Drawing.Color.White
        Me.pb.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pb.Location = New System.Drawing.Point(12, 64)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(495, 355)
        Me.pb.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pb.TabIndex = 1
        Me.pb.TabStop = False
        '
        'btnPrintBadge
        '
        Me.btnPrintBadge.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrintBadge.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintBadge.Image = My.Resources.Resources.PRINTER
        Me.btnPrintBadge.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintBadge.Location = New System.Drawing.Point(377, 2)
        Me.btnPrintBadge.Name = "btnPrintBadge"
        Me.btnPrintBadge.Size = New System.Drawing.Size(129, 56)
        Me.btnPrintBadge.TabIndex = 2
        Me.btnPrintBadge.Text = "Print With Dialog"
        Me.btnPrintBadge.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnPrintBadge.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnPrintBadge, "Print Badge")
        Me.btnPrintBadge.UseVisualStyleBackColor = True
        '
        'PD
        '
        Me.PD.DocumentName = "Badge"
        '
        'PPD
        '
        Me.PPD.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.PPD.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.PPD.ClientSize = New System.Drawing.Size(400, 300)
        Me.PPD.Document = Me.PD
        Me.PPD.Enabled = True
        Me.PPD.Icon = CType(resources.GetObject("PPD.Icon"), System.Drawing.Icon)
        Me.PPD.Name = "PPD"
        Me.PPD.Visible = False
        '
        'PDG
        '
        Me.PDG.UseEXDialog = True
        '
        'btnFlip
        '
        Me.btnFlip.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFlip.Image = My.Resources.Resources.FrontBackIconSmaller
        Me.btnFlip.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFlip.Location = New System.Drawing.Point(12, 2)
        Me.btnFlip.Name = "btnFlip"
        Me.btnFlip.Size = New System.Drawing.Size(74, 56)
        Me.btnFlip.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.btnFlip, "Flip Badge")
        Me.btnFlip.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 250
        '
        'btnPrintToPrinter
        '
        Me.btnPrintToPrinter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrintToPrinter.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintToPrinter.Image = My.Resources.Resources.PRINTER
        Me.btnPrintToPrinter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintToPrinter.Location = New System.Drawing.Point(264, 2)
        Me.btnPrintToPrinter.Name = "btnPrintToPrinter"
        Me.btnPrintToPrinter.Size = New System.Drawing.Size(108, 56)
        Me.btnPrintToPrinter.TabIndex = 6
        Me.btnPrintToPrinter.Text = "Print to Printer"
        Me.btnPrintToPrinter.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnPrintToPrinter.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnPrintToPrinter, "Print Badge")
        Me.btnPrintToPrinter.UseVisualStyleBackColor = True
        Me.btnPrintToPrinter.Visible = False
        '
        'cboBadgeprinters
        '
        Me.cboBadgeprinters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBadgeprinters.FormattingEnabled = True
        Me.cboBadgeprinters.Location = New System.Drawing.Point(92, 22)
        Me.cboBadgeprinters.Name = "cboBadgeprinters"
        Me.cboBadgeprinters.Size = New System.Drawing.Size(121, 21)
        Me.cboBadgeprinters.TabIndex = 4
        Me.cboBadgeprinters.Visible = False
        '
        'lblBadgePrinter
        '
        Me.lblBadgePrinter.AutoSize = True
        Me.lblBadgePrinter.Location = New System.Drawing.Point(89, 6)
        Me.lblBadgePrinter.Name = "lblBadgePrinter"
        Me.lblBadgePrinter.Size = New System.Drawing.Size(37, 13)
        Me.lblBadgePrinter.TabIndex = 5
        Me.lblBadgePrinter.Text = "Printer"
        Me.lblBadgePrinter.Visible = False
        '
        'btnPrintBitmap
        '
        Me.btnPrintBitmap.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrintBitmap.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintBitmap.Image = My.Resources.Resources.PRINTER
        Me.btnPrintBitmap.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintBitmap.Location = New System.Drawing.Point(397, 363)
        Me.btnPrintBitmap.Name = "btnPrintBitmap"
        Me.btnPrintBitmap.Size = New System.Drawing.Size(110, 56)
        Me.btnPrintBitmap.TabIndex = 7
        Me.btnPrintBitmap.Text = "Print   Bitmap"
        Me.btnPrintBitmap.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnPrintBitmap.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnPrintBitmap, "Print Bitmap")
        Me.btnPrintBitmap.UseVisualStyleBackColor = True
        Me.btnPrintBitmap.Visible = False
        '
        'frmBadge
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(518, 430)
        Me.Controls.Add(Me.btnPrintBitmap)
        Me.Controls.Add(Me.btnPrintToPrinter)
        Me.Controls.Add(Me.lblBadgePrinter)
        Me.Controls.Add(Me.cboBadgeprinters)
        Me.Controls.Add(Me.btnFlip)
        Me.Controls.Add(Me.btnPrintBadge)
        Me.Controls.Add(Me.pb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(534, 469)
        Me.Name = "frmBadge"
        Me.Text = "Print Badge"
        CType(Me.pb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pb As PictureBox
    Friend WithEvents btnPrintBadge As Button
    Friend WithEvents PD As Printing.PrintDocument
    Friend WithEvents PPD As PrintPreviewDialog
    Friend WithEvents PDG As PrintDialog
    Friend WithEvents btnFlip As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents cboBadgeprinters As ComboBox
    Friend WithEvents lblBadgePrinter As Label
    Friend WithEvents btnPrintToPrinter As Button
    Friend WithEvents btnPrintBitmap As System.Windows.Forms.Button
End Class
