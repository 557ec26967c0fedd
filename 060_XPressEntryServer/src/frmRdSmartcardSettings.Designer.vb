<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdSmartcardSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdSmartcardSettings))
        Me.pnlMifareCard = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboSelectedKey = New System.Windows.Forms.ComboBox()
        Me.chkUseWiegandMifareClassicNFC = New System.Windows.Forms.CheckBox()
        Me.lblMifareNumberBits = New System.Windows.Forms.Label()
        Me.txtMifareNumberBits = New System.Windows.Forms.TextBox()
        Me.txtMifareSettingsDebug = New System.Windows.Forms.TextBox()
        Me.lblSector = New System.Windows.Forms.Label()
        Me.txtMifareKeyB = New System.Windows.Forms.TextBox()
        Me.lblBlock = New System.Windows.Forms.Label()
        Me.lblMifareKeyB = New System.Windows.Forms.Label()
        Me.lblStartByte = New System.Windows.Forms.Label()
        Me.txtMifareKeyA = New System.Windows.Forms.TextBox()
        Me.lblMifareKeyA = New System.Windows.Forms.Label()
        Me.lblByteLength = New System.Windows.Forms.Label()
        Me.txtMifareByteLength = New System.Windows.Forms.TextBox()
        Me.cboMifareBlock = New System.Windows.Forms.ComboBox()
        Me.txtMifareStartByte = New System.Windows.Forms.TextBox()
        Me.cboMifareSector = New System.Windows.Forms.ComboBox()
        Me.lblStartBit = New System.Windows.Forms.Label()
        Me.txtMifareStartBit = New System.Windows.Forms.TextBox()
        Me.lblBitLength = New System.Windows.Forms.Label()
        Me.txtMifareBitLength = New System.Windows.Forms.TextBox()
        Me.Label69 = New System.Windows.Forms.Label()
        Me.cboReaderSmartcardType = New System.Windows.Forms.ComboBox()
        Me.pnlMifareCard.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlMifareCard
        '
        Me.pnlMifareCard.Controls.Add(Me.Label1)
        Me.pnlMifareCard.Controls.Add(Me.cboSelectedKey)
        Me.pnlMifareCard.Controls.Add(Me.chkUseWiegandMifareClassicNFC)
        Me.pnlMifareCard.Controls.Add(Me.lblMifareNumberBits)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareNumberBits)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareSettingsDebug)
        Me.pnlMifareCard.Controls.Add(Me.lblSector)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareKeyB)
        Me.pnlMifareCard.Controls.Add(Me.lblBlock)
        Me.pnlMifareCard.Controls.Add(Me.lblMifareKeyB)
        Me.pnlMifareCard.Controls.Add(Me.lblStartByte)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareKeyA)
        Me.pnlMifareCard.Controls.Add(Me.lblMifareKeyA)
        Me.pnlMifareCard.Controls.Add(Me.lblByteLength)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareByteLength)
        Me.pnlMifareCard.Controls.Add(Me.cboMifareBlock)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareStartByte)
        Me.pnlMifareCard.Controls.Add(Me.cboMifareSector)
        Me.pnlMifareCard.Controls.Add(Me.lblStartBit)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareStartBit)
        Me.pnlMifareCard.Controls.Add(Me.lblBitLength)
        Me.pnlMifareCard.Controls.Add(Me.txtMifareBitLength)
        resources.ApplyResources(Me.pnlMifareCard, "pnlMifareCard")
        Me.pnlMifareCard.Name = "pnlMifareCard"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cboSelectedKey
        '
        Me.cboSelectedKey.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSelectedKey.FormattingEnabled = True
        Me.cboSelectedKey.Items.AddRange(New Object() {resources.GetString("cboSelectedKey.Items"), resources.GetString("cboSelectedKey.Items1")})
        resources.ApplyResources(Me.cboSelectedKey, "cboSelectedKey")
        Me.cboSelectedKey.Name = "cboSelectedKey"
        '
        'chkUseWiegandMifareClassicNFC
        '
        resources.ApplyResources(Me.chkUseWiegandMifareClassicNFC, "chkUseWiegandMifareClassicNFC")
        Me.chkUseWiegandMifareClassicNFC.Name = "chkUseWiegandMifareClassicNFC"
        Me.chkUseWiegandMifareClassicNFC.UseVisualStyleBackColor = True
        '
        'lblMifareNumberBits
        '
        resources.ApplyResources(Me.lblMifareNumberBits, "lblMifareNumberBits")
        Me.lblMifareNumberBits.Name = "lblMifareNumberBits"
        '
        'txtMifareNumberBits
        '
        resources.ApplyResources(Me.txtMifareNumberBits, "txtMifareNumberBits")
        Me.txtMifareNumberBits.Name = "txtMifareNumberBits"
        '
        'txtMifareSettingsDebug
        '
        resources.ApplyResources(Me.txtMifareSettingsDebug, "txtMifareSettingsDebug")
        Me.txtMifareSettingsDebug.Name = "txtMifareSettingsDebug"
        '
        'lblSector
        '
        resources.ApplyResources(Me.lblSector, "lblSector")
        Me.lblSector.Name = "lblSector"
        '
        'txtMifareKeyB
        '
        resources.ApplyResources(Me.txtMifareKeyB, "txtMifareKeyB")
        Me.txtMifareKeyB.Name = "txtMifareKeyB"
        '
        'lblBlock
        '
        resources.ApplyResources(Me.lblBlock, "lblBlock")
        Me.lblBlock.Name = "lblBlock"
        '
        'lblMifareKeyB
        '
        resources.ApplyResources(Me.lblMifareKeyB, "lblMifareKeyB")
        Me.lblMifareKeyB.Name = "lblMifareKeyB"
        '
        'lblStartByte
        '
        resources.ApplyResources(Me.lblStartByte, "lblStartByte")
        Me.lblStartByte.Name = "lblStartByte"
        '
        'txtMifareKeyA
        '
        resources.ApplyResources(Me.txtMifareKeyA, "txtMifareKeyA")
        Me.txtMifareKeyA.Name = "txtMifareKeyA"
        '
        'lblMifareKeyA
        '
        resources.ApplyResources(Me.lblMifareKeyA, "lblMifareKeyA")
        Me.lblMifareKeyA.Name = "lblMifareKeyA"
        '
        'lblByteLength
        '
        resources.ApplyResources(Me.lblByteLength, "lblByteLength")
        Me.lblByteLength.Name = "lblByteLength"
        '
        'txtMifareByteLength
        '
        resources.ApplyResources(Me.txtMifareByteLength, "txtMifareByteLength")
        Me.txtMifareByteLength.Name = "txtMifareByteLength"
        '
        'cboMifareBlock
        '
        Me.cboMifareBlock.FormattingEnabled = True
        Me.cboMifareBlock.Items.AddRange(New Object() {resources.GetString("cboMifareBlock.Items"), resources.GetString("cboMifareBlock.Items1"), resources.GetString("cboMifareBlock.Items2"), resources.GetString("cboMifareBlock.Items3"), resources.GetString("cboMifareBlock.Items4"), resources.GetString("cboMifareBlock.Items5"), resources.GetString("cboMifareBlock.Items6"), resources.GetString("cboMifareBlock.Items7"), resources.GetString("cboMifareBlock.Items8"), resources.GetString("cboMifareBlock.Items9"), resources.GetString("cboMifareBlock.Items10"), resources.GetString("cboMifareBlock.Items11"), resources.GetString("cboMifareBlock.Items12"), resources.GetString("cboMifareBlock.Items13"), resources.GetString("cboMifareBlock.Items14"), resources.GetString("cboMifareBlock.Items15"), resources.GetString("cboMifareBlock.Items16"), resources.GetString("cboMifareBlock.Items17"), resources.GetString("cboMifareBlock.Items18"), resources.GetString("cboMifareBlock.Items19"), resources.GetString("cboMifareBlock.Items20"), resources.GetString("cboMifareBlock.Items21"), resources.GetString("cboMifareBlock.Items22"), resources.GetString("cboMifareBlock.Items23"), resources.GetString("cboMifareBlock.Items24"), resources.GetString("cboMifareBlock.Items25"), resources.GetString("cboMifareBlock.Items26"), resources.GetString("cboMifareBlock.Items27"), resources.GetString("cboMifareBlock.Items28"), resources.GetString("cboMifareBlock.Items29"), resources.GetString("cboMifareBlock.Items30"), resources.GetString("cboMifareBlock.Items31"), resources.GetString("cboMifareBlock.Items32"), resources.GetString("cboMifareBlock.Items33"), resources.GetString("cboMifareBlock.Items34"), resources.GetString("cboMifareBlock.Items35"), resources.GetString("cboMifareBlock.Items36"), resources.GetString("cboMifareBlock.Items37"), resources.GetString("cboMifareBlock.Items38"), resources.GetString("cboMifareBlock.Items39"), resources.GetString("cboMifareBlock.Items40"), resources.GetString("cboMifareBlock.Items41"), resources.GetString("cboMifareBlock.Items42"), resources.GetString("cboMifareBlock.Items43"), resources.GetString("cboMifareBlock.Items44"), resources.GetString("cboMifareBlock.Items45"), resources.GetString("cboMifareBlock.Items46"), resources.GetString("cboMifareBlock.Items47"), resources.GetString("cboMifareBlock.Items48"), resources.GetString("cboMifareBlock.Items49"), resources.GetString("cboMifareBlock.Items50"), resources.GetString("cboMifareBlock.Items51"), resources.GetString("cboMifareBlock.Items52"), resources.GetString("cboMifareBlock.Items53"), resources.GetString("cboMifareBlock.Items54"), resources.GetString("cboMifareBlock.Items55"), resources.GetString("cboMifareBlock.Items56"), resources.GetString("cboMifareBlock.Items57"), resources.GetString("cboMifareBlock.Items58"), resources.GetString("cboMifareBlock.Items59"), resources.GetString("cboMifareBlock.Items60"), resources.GetString("cboMifareBlock.Items61"), resources.GetString("cboMifareBlock.Items62"), resources.GetString("cboMifareBlock.Items63"), resources.GetString("cboMifareBlock.Items64"), resources.GetString("cboMifareBlock.Items65"), resources.GetString("cboMifareBlock.Items66"), resources.GetString("cboMifareBlock.Items67"), resources.GetString("cboMifareBlock.Items68"), resources.GetString("cboMifareBlock.Items69"), resources.GetString("cboMifareBlock.Items70"), resources.GetString("cboMifareBlock.Items71"), resources.GetString("cboMifareBlock.Items72"), resources.GetString("cboMifareBlock.Items73"), resources.GetString("cboMifareBlock.Items74"), resources.GetString("cboMifareBlock.Items75"), resources.GetString("cboMifareBlock.Items76"), resources.GetString("cboMifareBlock.Items77"), resources.GetString("cboMifareBlock.Items78"), resources.GetString("cboMifareBlock.Items79"), resources.GetString("cboMifareBlock.Items80"), resources.GetString("cboMifareBlock.Items81"), resources.GetString("cboMifareBlock.Items82"), resources.GetString("cboMifareBlock.Items83"), resources.GetString("cboMifareBlock.Items84"), resources.GetString("cboMifareBlock.Items85"), resources.GetString("cboMifareBlock.Items86"), resources.GetString("cboMifareBlock.Items87"), resources.GetString("cboMifareBlock.Items88"), resources.GetString("cboMifareBlock.Items89"), resources.GetString("cboMifareBlock.Items90"), resources.GetString("cboMifareBlock.Items91"), resources.GetString("cboMifareBlock.Items92"), resources.GetString("cboMifareBlock.Items93"), resources.GetString("cboMifareBlock.Items94"), resources.GetString("cboMifareBlock.Items95"), resources.GetString("cboMifareBlock.Items96"), resources.GetString("cboMifareBlock.Items97"), resources.GetString("cboMifareBlock.Items98"), resources.GetString("cboMifareBlock.Items99"), resources.GetString("cboMifareBlock.Items100")})
        resources.ApplyResources(Me.cboMifareBlock, "cboMifareBlock")
        Me.cboMifareBlock.Name = "cboMifareBlock"
        '
        'txtMifareStartByte
        '
        resources.ApplyResources(Me.txtMifareStartByte, "txtMifareStartByte")
        Me.txtMifareStartByte.Name = "txtMifareStartByte"
        '
        'cboMifareSector
        '
        Me.cboMifareSector.FormattingEnabled = True
        Me.cboMifareSector.Items.AddRange(New Object() {resources.GetString("cboMifareSector.Items"), resources.GetString("cboMifareSector.Items1"), resources.GetString("cboMifareSector.Items2"), resources.GetString("cboMifareSector.Items3"), resources.GetString("cboMifareSector.Items4"), resources.GetString("cboMifareSector.Items5"), resources.GetString("cboMifareSector.Items6"), resources.GetString("cboMifareSector.Items7"), resources.GetString("cboMifareSector.Items8"), resources.GetString("cboMifareSector.Items9"), resources.GetString("cboMifareSector.Items10"), resources.GetString("cboMifareSector.Items11"), resources.GetString("cboMifareSector.Items12"), resources.GetString("cboMifareSector.Items13"), resources.GetString("cboMifareSector.Items14"), resources.GetString("cboMifareSector.Items15"), resources.GetString("cboMifareSector.Items16"), resources.GetString("cboMifareSector.Items17"), resources.GetString("cboMifareSector.Items18"), resources.GetString("cboMifareSector.Items19"), resources.GetString("cboMifareSector.Items20"), resources.GetString("cboMifareSector.Items21"), resources.GetString("cboMifareSector.Items22"), resources.GetString("cboMifareSector.Items23"), resources.GetString("cboMifareSector.Items24"), resources.GetString("cboMifareSector.Items25"), resources.GetString("cboMifareSector.Items26"), resources.GetString("cboMifareSector.Items27"), resources.GetString("cboMifareSector.Items28"), resources.GetString("cboMifareSector.Items29"), resources.GetString("cboMifareSector.Items30"), resources.GetString("cboMifareSector.Items31"), resources.GetString("cboMifareSector.Items32"), resources.GetString("cboMifareSector.Items33"), resources.GetString("cboMifareSector.Items34"), resources.GetString("cboMifareSector.Items35"), resources.GetString("cboMifareSector.Items36"), resources.GetString("cboMifareSector.Items37"), resources.GetString("cboMifareSector.Items38"), resources.GetString("cboMifareSector.Items39")})
        resources.ApplyResources(Me.cboMifareSector, "cboMifareSector")
        Me.cboMifareSector.Name = "cboMifareSector"
        '
        'lblStartBit
        '
        resources.ApplyResources(Me.lblStartBit, "lblStartBit")
        Me.lblStartBit.Name = "lblStartBit"
        '
        'txtMifareStartBit
        '
        resources.ApplyResources(Me.txtMifareStartBit, "txtMifareStartBit")
        Me.txtMifareStartBit.Name = "txtMifareStartBit"
        '
        'lblBitLength
        '
        resources.ApplyResources(Me.lblBitLength, "lblBitLength")
        Me.lblBitLength.Name = "lblBitLength"
        '
        'txtMifareBitLength
        '
        resources.ApplyResources(Me.txtMifareBitLength, "txtMifareBitLength")
        Me.txtMifareBitLength.Name = "txtMifareBitLength"
        '
        'Label69
        '
        resources.ApplyResources(Me.Label69, "Label69")
        Me.Label69.Name = "Label69"
        '
        'cboReaderSmartcardType
        '
        Me.cboReaderSmartcardType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboReaderSmartcardType.FormattingEnabled = True
        resources.ApplyResources(Me.cboReaderSmartcardType, "cboReaderSmartcardType")
        Me.cboReaderSmartcardType.Name = "cboReaderSmartcardType"
        '
        'frmRdSmartcardSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlMifareCard)
        Me.Controls.Add(Me.Label69)
        Me.Controls.Add(Me.cboReaderSmartcardType)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdSmartcardSettings"
        Me.pnlMifareCard.ResumeLayout(False)
        Me.pnlMifareCard.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlMifareCard As Panel
    Friend WithEvents lblMifareNumberBits As Label
    Friend WithEvents txtMifareNumberBits As TextBox
    Friend WithEvents txtMifareSettingsDebug As TextBox
    Friend WithEvents lblSector As Label
    Friend WithEvents txtMifareKeyB As TextBox
    Friend WithEvents lblBlock As Label
    Friend WithEvents lblMifareKeyB As Label
    Friend WithEvents lblStartByte As Label
    Friend WithEvents txtMifareKeyA As TextBox
    Friend WithEvents lblMifareKeyA As Label
    Friend WithEvents lblByteLength As Label
    Friend WithEvents txtMifareByteLength As TextBox
    Friend WithEvents cboMifareBlock As ComboBox
    Friend WithEvents txtMifareStartByte As TextBox
    Friend WithEvents cboMifareSector As ComboBox
    Friend WithEvents lblStartBit As Label
    Friend WithEvents txtMifareStartBit As TextBox
    Friend WithEvents lblBitLength As Label
    Friend WithEvents txtMifareBitLength As TextBox
    Friend WithEvents Label69 As Label
    Friend WithEvents cboReaderSmartcardType As ComboBox
    Friend WithEvents chkUseWiegandMifareClassicNFC As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cboSelectedKey As ComboBox
End Class
