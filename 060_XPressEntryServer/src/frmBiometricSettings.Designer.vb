<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBiometricSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBiometricSettings))
        Me.grpBiometric = New System.Windows.Forms.GroupBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.nudMatchQuality = New System.Windows.Forms.NumericUpDown()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.Label145 = New System.Windows.Forms.Label()
        Me.nudFPMaxRetries = New System.Windows.Forms.NumericUpDown()
        Me.Panel14 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkRequireBiometricOnExit = New System.Windows.Forms.CheckBox()
        Me.grbZKTeco = New System.Windows.Forms.GroupBox()
        Me.chkZKTecoDebug = New System.Windows.Forms.CheckBox()
        Me.Panel19 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.nudZKTecoLiveness = New System.Windows.Forms.NumericUpDown()
        Me.Panel18 = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudZKTecoMinQuality = New System.Windows.Forms.NumericUpDown()
        Me.Panel16 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nudZKTeco1NThreshold = New System.Windows.Forms.NumericUpDown()
        Me.Panel15 = New System.Windows.Forms.Panel()
        Me.cboBioExtractorType = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cboBioMatcherType = New System.Windows.Forms.ComboBox()
        Me.Panel17 = New System.Windows.Forms.Panel()
        Me.cboBioAlgorithm = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.txtBioStartingPage = New System.Windows.Forms.TextBox()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.txtBioNoOfBytes = New System.Windows.Forms.TextBox()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.txtBioNoOfPages = New System.Windows.Forms.TextBox()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.txtBioApplicationID = New System.Windows.Forms.TextBox()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.cboBioMatchTo = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.cboBioEngine = New System.Windows.Forms.ComboBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.cboBioTemplateType = New System.Windows.Forms.ComboBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.cboBioCredential = New System.Windows.Forms.ComboBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.cboBioSensor = New System.Windows.Forms.ComboBox()
        Me.chkBioRequirePIN = New System.Windows.Forms.CheckBox()
        Me.chkBioScramblePIN = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.txtBioReadKey = New System.Windows.Forms.TextBox()
        Me.txtBioWriteKey = New System.Windows.Forms.TextBox()
        Me.btnBioReadKeyBrowse = New System.Windows.Forms.Button()
        Me.btnBioWriteKeyBrowse = New System.Windows.Forms.Button()
        Me.nudFingerprintTimeout = New System.Windows.Forms.NumericUpDown()
        Me.grpBiometric.SuspendLayout()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.Panel10.SuspendLayout()
        CType(Me.nudMatchQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel11.SuspendLayout()
        CType(Me.nudFPMaxRetries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel14.SuspendLayout()
        Me.grbZKTeco.SuspendLayout()
        Me.Panel19.SuspendLayout()
        CType(Me.nudZKTecoLiveness, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel18.SuspendLayout()
        CType(Me.nudZKTecoMinQuality, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel16.SuspendLayout()
        CType(Me.nudZKTeco1NThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel15.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel17.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.nudFingerprintTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpBiometric
        '
        resources.ApplyResources(Me.grpBiometric, "grpBiometric")
        Me.grpBiometric.Controls.Add(Me.FlowLayoutPanel1)
        Me.grpBiometric.Name = "grpBiometric"
        Me.grpBiometric.TabStop = False
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel10)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel11)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel14)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkRequireBiometricOnExit)
        Me.FlowLayoutPanel1.Controls.Add(Me.grbZKTeco)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel15)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel8)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel17)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel6)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel12)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel13)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel9)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel5)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel4)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel3)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel7)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel2)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkBioRequirePIN)
        Me.FlowLayoutPanel1.Controls.Add(Me.chkBioScramblePIN)
        Me.FlowLayoutPanel1.Controls.Add(Me.Panel1)
        resources.ApplyResources(Me.FlowLayoutPanel1, "FlowLayoutPanel1")
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.nudMatchQuality)
        Me.Panel10.Controls.Add(Me.Label18)
        resources.ApplyResources(Me.Panel10, "Panel10")
        Me.Panel10.Name = "Panel10"
        '
        'nudMatchQuality
        '
        resources.ApplyResources(Me.nudMatchQuality, "nudMatchQuality")
        Me.nudMatchQuality.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudMatchQuality.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.nudMatchQuality.Name = "nudMatchQuality"
        '
        'Label18
        '
        resources.ApplyResources(Me.Label18, "Label18")
        Me.Label18.Name = "Label18"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Label145)
        Me.Panel11.Controls.Add(Me.nudFPMaxRetries)
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Name = "Panel11"
        '
        'Label145
        '
        resources.ApplyResources(Me.Label145, "Label145")
        Me.Label145.Name = "Label145"
        '
        'nudFPMaxRetries
        '
        resources.ApplyResources(Me.nudFPMaxRetries, "nudFPMaxRetries")
        Me.nudFPMaxRetries.Name = "nudFPMaxRetries"
        '
        'Panel14
        '
        Me.Panel14.Controls.Add(Me.nudFingerprintTimeout)
        Me.Panel14.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.Panel14, "Panel14")
        Me.Panel14.Name = "Panel14"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'chkRequireBiometricOnExit
        '
        resources.ApplyResources(Me.chkRequireBiometricOnExit, "chkRequireBiometricOnExit")
        Me.chkRequireBiometricOnExit.Name = "chkRequireBiometricOnExit"
        Me.chkRequireBiometricOnExit.UseVisualStyleBackColor = True
        '
        'grbZKTeco
        '
        Me.grbZKTeco.Controls.Add(Me.chkZKTecoDebug)
        Me.grbZKTeco.Controls.Add(Me.Panel19)
        Me.grbZKTeco.Controls.Add(Me.Panel18)
        Me.grbZKTeco.Controls.Add(Me.Panel16)
        resources.ApplyResources(Me.grbZKTeco, "grbZKTeco")
        Me.grbZKTeco.Name = "grbZKTeco"
        Me.grbZKTeco.TabStop = False
        '
        'chkZKTecoDebug
        '
        resources.ApplyResources(Me.chkZKTecoDebug, "chkZKTecoDebug")
        Me.chkZKTecoDebug.Name = "chkZKTecoDebug"
        Me.chkZKTecoDebug.UseVisualStyleBackColor = True
        '
        'Panel19
        '
        Me.Panel19.Controls.Add(Me.Label6)
        Me.Panel19.Controls.Add(Me.nudZKTecoLiveness)
        resources.ApplyResources(Me.Panel19, "Panel19")
        Me.Panel19.Name = "Panel19"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'nudZKTecoLiveness
        '
        resources.ApplyResources(Me.nudZKTecoLiveness, "nudZKTecoLiveness")
        Me.nudZKTecoLiveness.Name = "nudZKTecoLiveness"
        '
        'Panel18
        '
        Me.Panel18.Controls.Add(Me.Label5)
        Me.Panel18.Controls.Add(Me.nudZKTecoMinQuality)
        resources.ApplyResources(Me.Panel18, "Panel18")
        Me.Panel18.Name = "Panel18"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'nudZKTecoMinQuality
        '
        resources.ApplyResources(Me.nudZKTecoMinQuality, "nudZKTecoMinQuality")
        Me.nudZKTecoMinQuality.Name = "nudZKTecoMinQuality"
        Me.nudZKTecoMinQuality.Value = New Decimal(New Integer() {50, 0, 0, 0})
        '
        'Panel16
        '
        Me.Panel16.Controls.Add(Me.Label3)
        Me.Panel16.Controls.Add(Me.nudZKTeco1NThreshold)
        resources.ApplyResources(Me.Panel16, "Panel16")
        Me.Panel16.Name = "Panel16"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'nudZKTeco1NThreshold
        '
        resources.ApplyResources(Me.nudZKTeco1NThreshold, "nudZKTeco1NThreshold")
        Me.nudZKTeco1NThreshold.Name = "nudZKTeco1NThreshold"
        '
        'Panel15
        '
        Me.Panel15.Controls.Add(Me.cboBioExtractorType)
        Me.Panel15.Controls.Add(Me.Label2)
        resources.ApplyResources(Me.Panel15, "Panel15")
        Me.Panel15.Name = "Panel15"
        '
        'cboBioExtractorType
        '
        Me.cboBioExtractorType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioExtractorType.FormattingEnabled = True
        Me.cboBioExtractorType.Items.AddRange(New Object() {resources.GetString("cboBioExtractorType.Items"), resources.GetString("cboBioExtractorType.Items1"), resources.GetString("cboBioExtractorType.Items2")})
        resources.ApplyResources(Me.cboBioExtractorType, "cboBioExtractorType")
        Me.cboBioExtractorType.Name = "cboBioExtractorType"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Panel8
        '
        Me.Panel8.Controls.Add(Me.Label30)
        Me.Panel8.Controls.Add(Me.cboBioMatcherType)
        resources.ApplyResources(Me.Panel8, "Panel8")
        Me.Panel8.Name = "Panel8"
        '
        'Label30
        '
        resources.ApplyResources(Me.Label30, "Label30")
        Me.Label30.Name = "Label30"
        '
        'cboBioMatcherType
        '
        Me.cboBioMatcherType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioMatcherType.FormattingEnabled = True
        Me.cboBioMatcherType.Items.AddRange(New Object() {resources.GetString("cboBioMatcherType.Items"), resources.GetString("cboBioMatcherType.Items1")})
        resources.ApplyResources(Me.cboBioMatcherType, "cboBioMatcherType")
        Me.cboBioMatcherType.Name = "cboBioMatcherType"
        '
        'Panel17
        '
        Me.Panel17.Controls.Add(Me.cboBioAlgorithm)
        Me.Panel17.Controls.Add(Me.Label4)
        resources.ApplyResources(Me.Panel17, "Panel17")
        Me.Panel17.Name = "Panel17"
        '
        'cboBioAlgorithm
        '
        Me.cboBioAlgorithm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioAlgorithm.FormattingEnabled = True
        Me.cboBioAlgorithm.Items.AddRange(New Object() {resources.GetString("cboBioAlgorithm.Items"), resources.GetString("cboBioAlgorithm.Items1"), resources.GetString("cboBioAlgorithm.Items2")})
        resources.ApplyResources(Me.cboBioAlgorithm, "cboBioAlgorithm")
        Me.cboBioAlgorithm.Name = "cboBioAlgorithm"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.Label34)
        Me.Panel6.Controls.Add(Me.txtBioStartingPage)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'Label34
        '
        resources.ApplyResources(Me.Label34, "Label34")
        Me.Label34.Name = "Label34"
        '
        'txtBioStartingPage
        '
        resources.ApplyResources(Me.txtBioStartingPage, "txtBioStartingPage")
        Me.txtBioStartingPage.Name = "txtBioStartingPage"
        '
        'Panel12
        '
        Me.Panel12.Controls.Add(Me.Label38)
        Me.Panel12.Controls.Add(Me.txtBioNoOfBytes)
        resources.ApplyResources(Me.Panel12, "Panel12")
        Me.Panel12.Name = "Panel12"
        '
        'Label38
        '
        resources.ApplyResources(Me.Label38, "Label38")
        Me.Label38.Name = "Label38"
        '
        'txtBioNoOfBytes
        '
        resources.ApplyResources(Me.txtBioNoOfBytes, "txtBioNoOfBytes")
        Me.txtBioNoOfBytes.Name = "txtBioNoOfBytes"
        '
        'Panel13
        '
        Me.Panel13.Controls.Add(Me.Label35)
        Me.Panel13.Controls.Add(Me.txtBioNoOfPages)
        resources.ApplyResources(Me.Panel13, "Panel13")
        Me.Panel13.Name = "Panel13"
        '
        'Label35
        '
        resources.ApplyResources(Me.Label35, "Label35")
        Me.Label35.Name = "Label35"
        '
        'txtBioNoOfPages
        '
        resources.ApplyResources(Me.txtBioNoOfPages, "txtBioNoOfPages")
        Me.txtBioNoOfPages.Name = "txtBioNoOfPages"
        '
        'Panel9
        '
        Me.Panel9.Controls.Add(Me.Label37)
        Me.Panel9.Controls.Add(Me.txtBioApplicationID)
        resources.ApplyResources(Me.Panel9, "Panel9")
        Me.Panel9.Name = "Panel9"
        '
        'Label37
        '
        resources.ApplyResources(Me.Label37, "Label37")
        Me.Label37.Name = "Label37"
        '
        'txtBioApplicationID
        '
        resources.ApplyResources(Me.txtBioApplicationID, "txtBioApplicationID")
        Me.txtBioApplicationID.Name = "txtBioApplicationID"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.cboBioMatchTo)
        Me.Panel5.Controls.Add(Me.Label17)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'cboBioMatchTo
        '
        Me.cboBioMatchTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioMatchTo.FormattingEnabled = True
        Me.cboBioMatchTo.Items.AddRange(New Object() {resources.GetString("cboBioMatchTo.Items"), resources.GetString("cboBioMatchTo.Items1"), resources.GetString("cboBioMatchTo.Items2")})
        resources.ApplyResources(Me.cboBioMatchTo, "cboBioMatchTo")
        Me.cboBioMatchTo.Name = "cboBioMatchTo"
        '
        'Label17
        '
        resources.ApplyResources(Me.Label17, "Label17")
        Me.Label17.Name = "Label17"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Label29)
        Me.Panel4.Controls.Add(Me.cboBioEngine)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'Label29
        '
        resources.ApplyResources(Me.Label29, "Label29")
        Me.Label29.Name = "Label29"
        '
        'cboBioEngine
        '
        Me.cboBioEngine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioEngine.FormattingEnabled = True
        Me.cboBioEngine.Items.AddRange(New Object() {resources.GetString("cboBioEngine.Items"), resources.GetString("cboBioEngine.Items1"), resources.GetString("cboBioEngine.Items2")})
        resources.ApplyResources(Me.cboBioEngine, "cboBioEngine")
        Me.cboBioEngine.Name = "cboBioEngine"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Label39)
        Me.Panel3.Controls.Add(Me.cboBioTemplateType)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'Label39
        '
        resources.ApplyResources(Me.Label39, "Label39")
        Me.Label39.Name = "Label39"
        '
        'cboBioTemplateType
        '
        Me.cboBioTemplateType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioTemplateType.FormattingEnabled = True
        Me.cboBioTemplateType.Items.AddRange(New Object() {resources.GetString("cboBioTemplateType.Items"), resources.GetString("cboBioTemplateType.Items1"), resources.GetString("cboBioTemplateType.Items2"), resources.GetString("cboBioTemplateType.Items3"), resources.GetString("cboBioTemplateType.Items4"), resources.GetString("cboBioTemplateType.Items5")})
        resources.ApplyResources(Me.cboBioTemplateType, "cboBioTemplateType")
        Me.cboBioTemplateType.Name = "cboBioTemplateType"
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.Label31)
        Me.Panel7.Controls.Add(Me.cboBioCredential)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'Label31
        '
        resources.ApplyResources(Me.Label31, "Label31")
        Me.Label31.Name = "Label31"
        '
        'cboBioCredential
        '
        Me.cboBioCredential.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioCredential.FormattingEnabled = True
        Me.cboBioCredential.Items.AddRange(New Object() {resources.GetString("cboBioCredential.Items"), resources.GetString("cboBioCredential.Items1"), resources.GetString("cboBioCredential.Items2"), resources.GetString("cboBioCredential.Items3")})
        resources.ApplyResources(Me.cboBioCredential, "cboBioCredential")
        Me.cboBioCredential.Name = "cboBioCredential"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label19)
        Me.Panel2.Controls.Add(Me.cboBioSensor)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Label19
        '
        resources.ApplyResources(Me.Label19, "Label19")
        Me.Label19.Name = "Label19"
        '
        'cboBioSensor
        '
        Me.cboBioSensor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBioSensor.FormattingEnabled = True
        Me.cboBioSensor.Items.AddRange(New Object() {resources.GetString("cboBioSensor.Items")})
        resources.ApplyResources(Me.cboBioSensor, "cboBioSensor")
        Me.cboBioSensor.Name = "cboBioSensor"
        '
        'chkBioRequirePIN
        '
        resources.ApplyResources(Me.chkBioRequirePIN, "chkBioRequirePIN")
        Me.chkBioRequirePIN.Name = "chkBioRequirePIN"
        Me.chkBioRequirePIN.UseVisualStyleBackColor = True
        '
        'chkBioScramblePIN
        '
        resources.ApplyResources(Me.chkBioScramblePIN, "chkBioScramblePIN")
        Me.chkBioScramblePIN.Name = "chkBioScramblePIN"
        Me.chkBioScramblePIN.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label32)
        Me.Panel1.Controls.Add(Me.txtBioReadKey)
        Me.Panel1.Controls.Add(Me.txtBioWriteKey)
        Me.Panel1.Controls.Add(Me.btnBioReadKeyBrowse)
        Me.Panel1.Controls.Add(Me.btnBioWriteKeyBrowse)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Label32
        '
        resources.ApplyResources(Me.Label32, "Label32")
        Me.Label32.Name = "Label32"
        '
        'txtBioReadKey
        '
        resources.ApplyResources(Me.txtBioReadKey, "txtBioReadKey")
        Me.txtBioReadKey.Name = "txtBioReadKey"
        '
        'txtBioWriteKey
        '
        resources.ApplyResources(Me.txtBioWriteKey, "txtBioWriteKey")
        Me.txtBioWriteKey.Name = "txtBioWriteKey"
        '
        'btnBioReadKeyBrowse
        '
        resources.ApplyResources(Me.btnBioReadKeyBrowse, "btnBioReadKeyBrowse")
        Me.btnBioReadKeyBrowse.Name = "btnBioReadKeyBrowse"
        Me.btnBioReadKeyBrowse.UseVisualStyleBackColor = False
        '
        'btnBioWriteKeyBrowse
        '
        resources.ApplyResources(Me.btnBioWriteKeyBrowse, "btnBioWriteKeyBrowse")
        Me.btnBioWriteKeyBrowse.Name = "btnBioWriteKeyBrowse"
        Me.btnBioWriteKeyBrowse.UseVisualStyleBackColor = False
        '
        'nudFingerprintTimeout
        '
        Me.nudFingerprintTimeout.Increment = New Decimal(New Integer() {1000, 0, 0, 0})
        resources.ApplyResources(Me.nudFingerprintTimeout, "nudFingerprintTimeout")
        Me.nudFingerprintTimeout.Maximum = New Decimal(New Integer() {120000, 0, 0, 0})
        Me.nudFingerprintTimeout.Name = "nudFingerprintTimeout"
        '
        'frmBiometricSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpBiometric)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmBiometricSettings"
        Me.grpBiometric.ResumeLayout(False)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        CType(Me.nudMatchQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        CType(Me.nudFPMaxRetries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel14.ResumeLayout(False)
        Me.Panel14.PerformLayout()
        Me.grbZKTeco.ResumeLayout(False)
        Me.grbZKTeco.PerformLayout()
        Me.Panel19.ResumeLayout(False)
        Me.Panel19.PerformLayout()
        CType(Me.nudZKTecoLiveness, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel18.ResumeLayout(False)
        Me.Panel18.PerformLayout()
        CType(Me.nudZKTecoMinQuality, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel16.ResumeLayout(False)
        Me.Panel16.PerformLayout()
        CType(Me.nudZKTeco1NThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel15.ResumeLayout(False)
        Me.Panel15.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.Panel17.ResumeLayout(False)
        Me.Panel17.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel12.ResumeLayout(False)
        Me.Panel12.PerformLayout()
        Me.Panel13.ResumeLayout(False)
        Me.Panel13.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.nudFingerprintTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpBiometric As GroupBox
    Friend WithEvents nudFPMaxRetries As NumericUpDown
    Friend WithEvents Label145 As Label
    Friend WithEvents Label39 As Label
    Friend WithEvents cboBioTemplateType As ComboBox
    Friend WithEvents Label38 As Label
    Friend WithEvents txtBioNoOfBytes As TextBox
    Friend WithEvents Label37 As Label
    Friend WithEvents txtBioApplicationID As TextBox
    Friend WithEvents Label35 As Label
    Friend WithEvents txtBioNoOfPages As TextBox
    Friend WithEvents Label34 As Label
    Friend WithEvents txtBioStartingPage As TextBox
    Friend WithEvents chkBioScramblePIN As CheckBox
    Friend WithEvents chkBioRequirePIN As CheckBox
    Friend WithEvents btnBioWriteKeyBrowse As Button
    Friend WithEvents btnBioReadKeyBrowse As Button
    Friend WithEvents txtBioWriteKey As TextBox
    Friend WithEvents txtBioReadKey As TextBox
    Friend WithEvents Label17 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents cboBioCredential As ComboBox
    Friend WithEvents Label19 As Label
    Friend WithEvents Label31 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents cboBioMatcherType As ComboBox
    Friend WithEvents cboBioMatchTo As ComboBox
    Friend WithEvents Label30 As Label
    Friend WithEvents cboBioEngine As ComboBox
    Friend WithEvents cboBioSensor As ComboBox
    Friend WithEvents Panel10 As Panel
    Friend WithEvents Panel11 As Panel
    Friend WithEvents Panel7 As Panel
    Friend WithEvents Panel8 As Panel
    Friend WithEvents Panel6 As Panel
    Friend WithEvents Panel9 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents Panel5 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel12 As Panel
    Friend WithEvents Panel13 As Panel
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents chkRequireBiometricOnExit As CheckBox
    Friend WithEvents Panel14 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel15 As Panel
    Friend WithEvents cboBioExtractorType As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel17 As Panel
    Friend WithEvents cboBioAlgorithm As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents nudMatchQuality As NumericUpDown
    Friend WithEvents grbZKTeco As GroupBox
    Friend WithEvents Panel16 As Panel
    Friend WithEvents Label3 As Label
    Friend WithEvents nudZKTeco1NThreshold As NumericUpDown
    Friend WithEvents Panel18 As Panel
    Friend WithEvents Label5 As Label
    Friend WithEvents nudZKTecoMinQuality As NumericUpDown
    Friend WithEvents Panel19 As Panel
    Friend WithEvents Label6 As Label
    Friend WithEvents nudZKTecoLiveness As NumericUpDown
    Friend WithEvents chkZKTecoDebug As CheckBox
    Friend WithEvents nudFingerprintTimeout As NumericUpDown
End Class
