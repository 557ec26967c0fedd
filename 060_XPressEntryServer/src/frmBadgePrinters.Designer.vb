<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBadgePrinters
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBadgePrinters))
        Me.lsBadgePrinters = New System.Windows.Forms.ListBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnSelectRecord = New System.Windows.Forms.Button()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.btnNew = New System.Windows.Forms.Button()
        Me.btnSaveAndClose = New System.Windows.Forms.Button()
        Me.btnClone = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.tmrResult = New System.Windows.Forms.Timer(Me.components)
        Me.lblFlashAlert = New System.Windows.Forms.Label()
        Me.CustomPanel3 = New Ralvaria.Controls.CustomPanel()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.txtSerializedPrinterData = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.btnPrintTest = New System.Windows.Forms.Button()
        Me.Panel3.SuspendLayout()
        Me.CustomPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'lsBadgePrinters
        '
        resources.ApplyResources(Me.lsBadgePrinters, "lsBadgePrinters")
        Me.lsBadgePrinters.FormattingEnabled = True
        Me.lsBadgePrinters.Name = "lsBadgePrinters"
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.SystemColors.Control
        Me.Panel3.Controls.Add(Me.btnSelectRecord)
        Me.Panel3.Controls.Add(Me.lblAction)
        Me.Panel3.Controls.Add(Me.btnNew)
        Me.Panel3.Controls.Add(Me.btnSaveAndClose)
        Me.Panel3.Controls.Add(Me.btnClone)
        Me.Panel3.Controls.Add(Me.btnDelete)
        Me.Panel3.Controls.Add(Me.btnCancel)
        Me.Panel3.Controls.Add(Me.btnSave)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'btnSelectRecord
        '
        resources.ApplyResources(Me.btnSelectRecord, "btnSelectRecord")
        Me.btnSelectRecord.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnSelectRecord.Name = "btnSelectRecord"
        Me.btnSelectRecord.UseVisualStyleBackColor = False
        '
        'lblAction
        '
        resources.ApplyResources(Me.lblAction, "lblAction")
        Me.lblAction.BackColor = System.Drawing.SystemColors.Control
        Me.lblAction.ForeColor = System.Drawing.Color.Red
        Me.lblAction.Name = "lblAction"
        '
        'btnNew
        '
        Me.btnNew.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        resources.ApplyResources(Me.btnNew, "btnNew")
        Me.btnNew.Name = "btnNew"
        Me.btnNew.UseVisualStyleBackColor = False
        '
        'btnSaveAndClose
        '
        resources.ApplyResources(Me.btnSaveAndClose, "btnSaveAndClose")
        Me.btnSaveAndClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnSaveAndClose.Name = "btnSaveAndClose"
        Me.btnSaveAndClose.UseVisualStyleBackColor = False
        '
        'btnClone
        '
        Me.btnClone.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        resources.ApplyResources(Me.btnClone, "btnClone")
        Me.btnClone.Name = "btnClone"
        Me.btnClone.UseVisualStyleBackColor = False
        '
        'btnDelete
        '
        Me.btnDelete.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        resources.ApplyResources(Me.btnDelete, "btnDelete")
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnSave
        '
        resources.ApplyResources(Me.btnSave, "btnSave")
        Me.btnSave.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnSave.Name = "btnSave"
        Me.btnSave.UseVisualStyleBackColor = False
        '
        'tmrResult
        '
        Me.tmrResult.Interval = 3000
        '
        'lblFlashAlert
        '
        Me.lblFlashAlert.BackColor = System.Drawing.Color.Lime
        Me.lblFlashAlert.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.lblFlashAlert, "lblFlashAlert")
        Me.lblFlashAlert.Name = "lblFlashAlert"
        '
        'CustomPanel3
        '
        Me.CustomPanel3.BackColor = System.Drawing.SystemColors.Control
        Me.CustomPanel3.BackColor2 = System.Drawing.SystemColors.Control
        Me.CustomPanel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.CustomPanel3.BorderWidth = 3
        Me.CustomPanel3.Controls.Add(Me.btnPrintTest)
        Me.CustomPanel3.Controls.Add(Me.btnOpenFile)
        Me.CustomPanel3.Controls.Add(Me.txtSerializedPrinterData)
        Me.CustomPanel3.Controls.Add(Me.Label2)
        Me.CustomPanel3.Controls.Add(Me.txtName)
        Me.CustomPanel3.Controls.Add(Me.Label15)
        Me.CustomPanel3.Curvature = 1
        Me.CustomPanel3.CurveMode = Ralvaria.Controls.CornerCurveMode.All
        resources.ApplyResources(Me.CustomPanel3, "CustomPanel3")
        Me.CustomPanel3.GradientMode = Ralvaria.Controls.LinearGradientMode.Vertical
        Me.CustomPanel3.Name = "CustomPanel3"
        '
        'btnOpenFile
        '
        resources.ApplyResources(Me.btnOpenFile, "btnOpenFile")
        Me.btnOpenFile.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnOpenFile.Image = Global.XPressEntryServer.My.Resources.Resources.PRINTER
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.UseVisualStyleBackColor = False
        '
        'txtSerializedPrinterData
        '
        resources.ApplyResources(Me.txtSerializedPrinterData, "txtSerializedPrinterData")
        Me.txtSerializedPrinterData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSerializedPrinterData.Name = "txtSerializedPrinterData"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtName
        '
        resources.ApplyResources(Me.txtName, "txtName")
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtName.Name = "txtName"
        '
        'Label15
        '
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Name = "Label15"
        '
        'btnPrintTest
        '
        resources.ApplyResources(Me.btnPrintTest, "btnPrintTest")
        Me.btnPrintTest.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(237, Byte), Integer))
        Me.btnPrintTest.Image = Global.XPressEntryServer.My.Resources.Resources.PRINTER
        Me.btnPrintTest.Name = "btnPrintTest"
        Me.btnPrintTest.UseVisualStyleBackColor = False
        '
        'frmBadgePrinters
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CustomPanel3)
        Me.Controls.Add(Me.lblFlashAlert)
        Me.Controls.Add(Me.lsBadgePrinters)
        Me.Controls.Add(Me.Panel3)
        Me.Name = "frmBadgePrinters"
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.CustomPanel3.ResumeLayout(False)
        Me.CustomPanel3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lsBadgePrinters As ListBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents lblAction As Label
    Friend WithEvents btnNew As Button
    Friend WithEvents btnSaveAndClose As Button
    Friend WithEvents btnClone As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents tmrResult As Timer
    Friend WithEvents lblFlashAlert As Label
    Friend WithEvents CustomPanel3 As Ralvaria.Controls.CustomPanel
    Friend WithEvents txtSerializedPrinterData As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents btnOpenFile As Button
    Friend WithEvents btnSelectRecord As Button
    Friend WithEvents btnPrintTest As Button
End Class
