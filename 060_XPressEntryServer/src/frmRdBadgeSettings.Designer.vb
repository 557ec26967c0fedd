<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdBadgeSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdBadgeSettings))
        Me.chkBarcodeOnlyNumeric = New System.Windows.Forms.CheckBox()
        Me.chkRequireScanForBadge = New System.Windows.Forms.CheckBox()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.txtReaderFascNFormat = New System.Windows.Forms.TextBox()
        Me.lblPersonOrgAssc = New System.Windows.Forms.Label()
        Me.lblOrgID = New System.Windows.Forms.Label()
        Me.lblOrgCategory = New System.Windows.Forms.Label()
        Me.lblPersonID = New System.Windows.Forms.Label()
        Me.lblCredentialNumber = New System.Windows.Forms.Label()
        Me.lblIndivCredIssue = New System.Windows.Forms.Label()
        Me.lblCredSeries = New System.Windows.Forms.Label()
        Me.lblSystemCode = New System.Windows.Forms.Label()
        Me.lblAgencyCode = New System.Windows.Forms.Label()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.txtDefaultFacilityCode = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBarcodeLookupField = New System.Windows.Forms.TextBox()
        Me.chkDisplayEmployeeNoInsteadofBadgeNo = New System.Windows.Forms.CheckBox()
        Me.chkAllowSearchOfInvalidBadges = New System.Windows.Forms.CheckBox()
        Me.chkValidateBiometricFromCard = New System.Windows.Forms.CheckBox()
        Me.chkReaderUseEmployeeNumberInsteadOfBadgeNumber = New System.Windows.Forms.CheckBox()
        Me.chkOcrReadSingleLine = New System.Windows.Forms.CheckBox()
        Me.grpBarcode = New System.Windows.Forms.GroupBox()
        Me.txtBarcodePostfix = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtBarcodePrefix = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboBarcodeRegexFilter = New System.Windows.Forms.ComboBox()
        Me.txtBarcodeRegex = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.grpOcr = New System.Windows.Forms.GroupBox()
        Me.txtOcrPostfix = New System.Windows.Forms.TextBox()
        Me.txtOcrPrefix = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboOcrRegexFilter = New System.Windows.Forms.ComboBox()
        Me.txtOcrRegex = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkUHFValidation = New System.Windows.Forms.CheckBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtUHFKey = New System.Windows.Forms.TextBox()
        Me.chkMultiUserSubmitFromExternal = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkUHFEPCParse = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.chkRequireValidBadgeForAccess = New System.Windows.Forms.CheckBox()
        Me.chkRequireBadgeOnEnroll = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblDefaultWiegandFormat = New System.Windows.Forms.Label()
        Me.txtDefaultWiegandFormat = New System.Windows.Forms.TextBox()
        Me.GroupBox12.SuspendLayout()
        Me.grpBarcode.SuspendLayout()
        Me.grpOcr.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkBarcodeOnlyNumeric
        '
        resources.ApplyResources(Me.chkBarcodeOnlyNumeric, "chkBarcodeOnlyNumeric")
        Me.chkBarcodeOnlyNumeric.Name = "chkBarcodeOnlyNumeric"
        Me.chkBarcodeOnlyNumeric.UseVisualStyleBackColor = True
        '
        'chkRequireScanForBadge
        '
        resources.ApplyResources(Me.chkRequireScanForBadge, "chkRequireScanForBadge")
        Me.chkRequireScanForBadge.Name = "chkRequireScanForBadge"
        Me.chkRequireScanForBadge.UseVisualStyleBackColor = True
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.txtReaderFascNFormat)
        Me.GroupBox12.Controls.Add(Me.lblPersonOrgAssc)
        Me.GroupBox12.Controls.Add(Me.lblOrgID)
        Me.GroupBox12.Controls.Add(Me.lblOrgCategory)
        Me.GroupBox12.Controls.Add(Me.lblPersonID)
        Me.GroupBox12.Controls.Add(Me.lblCredentialNumber)
        Me.GroupBox12.Controls.Add(Me.lblIndivCredIssue)
        Me.GroupBox12.Controls.Add(Me.lblCredSeries)
        Me.GroupBox12.Controls.Add(Me.lblSystemCode)
        Me.GroupBox12.Controls.Add(Me.lblAgencyCode)
        Me.GroupBox12.Controls.Add(Me.Label56)
        resources.ApplyResources(Me.GroupBox12, "GroupBox12")
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.TabStop = False
        '
        'txtReaderFascNFormat
        '
        resources.ApplyResources(Me.txtReaderFascNFormat, "txtReaderFascNFormat")
        Me.txtReaderFascNFormat.Name = "txtReaderFascNFormat"
        '
        'lblPersonOrgAssc
        '
        resources.ApplyResources(Me.lblPersonOrgAssc, "lblPersonOrgAssc")
        Me.lblPersonOrgAssc.Name = "lblPersonOrgAssc"
        Me.lblPersonOrgAssc.Tag = "%PERSON_ORGANIZATION_ASSOCIATION%"
        '
        'lblOrgID
        '
        resources.ApplyResources(Me.lblOrgID, "lblOrgID")
        Me.lblOrgID.Name = "lblOrgID"
        Me.lblOrgID.Tag = "%ORGANIZATION_IDENTIFIER%"
        '
        'lblOrgCategory
        '
        resources.ApplyResources(Me.lblOrgCategory, "lblOrgCategory")
        Me.lblOrgCategory.Name = "lblOrgCategory"
        Me.lblOrgCategory.Tag = "%ORGANIZATION_CATEGORY%"
        '
        'lblPersonID
        '
        resources.ApplyResources(Me.lblPersonID, "lblPersonID")
        Me.lblPersonID.Name = "lblPersonID"
        Me.lblPersonID.Tag = "%PERSON_IDENTIFIER%"
        '
        'lblCredentialNumber
        '
        resources.ApplyResources(Me.lblCredentialNumber, "lblCredentialNumber")
        Me.lblCredentialNumber.Name = "lblCredentialNumber"
        Me.lblCredentialNumber.Tag = "%CREDENTIAL_NUMBER%"
        '
        'lblIndivCredIssue
        '
        resources.ApplyResources(Me.lblIndivCredIssue, "lblIndivCredIssue")
        Me.lblIndivCredIssue.Name = "lblIndivCredIssue"
        Me.lblIndivCredIssue.Tag = "%INDIVIDUAL_CREDENTIAL_ISSUE%"
        '
        'lblCredSeries
        '
        resources.ApplyResources(Me.lblCredSeries, "lblCredSeries")
        Me.lblCredSeries.Name = "lblCredSeries"
        Me.lblCredSeries.Tag = "%CREDENTIAL_SERIES%"
        '
        'lblSystemCode
        '
        resources.ApplyResources(Me.lblSystemCode, "lblSystemCode")
        Me.lblSystemCode.Name = "lblSystemCode"
        Me.lblSystemCode.Tag = "%SYSTEM_CODE%"
        '
        'lblAgencyCode
        '
        resources.ApplyResources(Me.lblAgencyCode, "lblAgencyCode")
        Me.lblAgencyCode.Name = "lblAgencyCode"
        Me.lblAgencyCode.Tag = "%AGENCY_CODE%"
        '
        'Label56
        '
        resources.ApplyResources(Me.Label56, "Label56")
        Me.Label56.Name = "Label56"
        '
        'Label64
        '
        resources.ApplyResources(Me.Label64, "Label64")
        Me.Label64.Name = "Label64"
        '
        'txtDefaultFacilityCode
        '
        resources.ApplyResources(Me.txtDefaultFacilityCode, "txtDefaultFacilityCode")
        Me.txtDefaultFacilityCode.Name = "txtDefaultFacilityCode"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtBarcodeLookupField
        '
        resources.ApplyResources(Me.txtBarcodeLookupField, "txtBarcodeLookupField")
        Me.txtBarcodeLookupField.Name = "txtBarcodeLookupField"
        '
        'chkDisplayEmployeeNoInsteadofBadgeNo
        '
        resources.ApplyResources(Me.chkDisplayEmployeeNoInsteadofBadgeNo, "chkDisplayEmployeeNoInsteadofBadgeNo")
        Me.chkDisplayEmployeeNoInsteadofBadgeNo.Name = "chkDisplayEmployeeNoInsteadofBadgeNo"
        Me.chkDisplayEmployeeNoInsteadofBadgeNo.UseVisualStyleBackColor = True
        '
        'chkAllowSearchOfInvalidBadges
        '
        resources.ApplyResources(Me.chkAllowSearchOfInvalidBadges, "chkAllowSearchOfInvalidBadges")
        Me.chkAllowSearchOfInvalidBadges.Name = "chkAllowSearchOfInvalidBadges"
        Me.chkAllowSearchOfInvalidBadges.UseVisualStyleBackColor = True
        '
        'chkValidateBiometricFromCard
        '
        resources.ApplyResources(Me.chkValidateBiometricFromCard, "chkValidateBiometricFromCard")
        Me.chkValidateBiometricFromCard.Name = "chkValidateBiometricFromCard"
        Me.chkValidateBiometricFromCard.UseVisualStyleBackColor = True
        '
        'chkReaderUseEmployeeNumberInsteadOfBadgeNumber
        '
        resources.ApplyResources(Me.chkReaderUseEmployeeNumberInsteadOfBadgeNumber, "chkReaderUseEmployeeNumberInsteadOfBadgeNumber")
        Me.chkReaderUseEmployeeNumberInsteadOfBadgeNumber.Name = "chkReaderUseEmployeeNumberInsteadOfBadgeNumber"
        Me.chkReaderUseEmployeeNumberInsteadOfBadgeNumber.UseVisualStyleBackColor = True
        '
        'chkOcrReadSingleLine
        '
        resources.ApplyResources(Me.chkOcrReadSingleLine, "chkOcrReadSingleLine")
        Me.chkOcrReadSingleLine.Checked = True
        Me.chkOcrReadSingleLine.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOcrReadSingleLine.Name = "chkOcrReadSingleLine"
        Me.chkOcrReadSingleLine.UseVisualStyleBackColor = True
        '
        'grpBarcode
        '
        Me.grpBarcode.Controls.Add(Me.txtBarcodePostfix)
        Me.grpBarcode.Controls.Add(Me.Label5)
        Me.grpBarcode.Controls.Add(Me.txtBarcodePrefix)
        Me.grpBarcode.Controls.Add(Me.Label6)
        Me.grpBarcode.Controls.Add(Me.Label7)
        Me.grpBarcode.Controls.Add(Me.cboBarcodeRegexFilter)
        Me.grpBarcode.Controls.Add(Me.txtBarcodeRegex)
        Me.grpBarcode.Controls.Add(Me.Label8)
        Me.grpBarcode.Controls.Add(Me.txtBarcodeLookupField)
        Me.grpBarcode.Controls.Add(Me.chkBarcodeOnlyNumeric)
        Me.grpBarcode.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.grpBarcode, "grpBarcode")
        Me.grpBarcode.Name = "grpBarcode"
        Me.grpBarcode.TabStop = False
        '
        'txtBarcodePostfix
        '
        resources.ApplyResources(Me.txtBarcodePostfix, "txtBarcodePostfix")
        Me.txtBarcodePostfix.Name = "txtBarcodePostfix"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtBarcodePrefix
        '
        resources.ApplyResources(Me.txtBarcodePrefix, "txtBarcodePrefix")
        Me.txtBarcodePrefix.Name = "txtBarcodePrefix"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'cboBarcodeRegexFilter
        '
        resources.ApplyResources(Me.cboBarcodeRegexFilter, "cboBarcodeRegexFilter")
        Me.cboBarcodeRegexFilter.FormattingEnabled = True
        Me.cboBarcodeRegexFilter.Name = "cboBarcodeRegexFilter"
        '
        'txtBarcodeRegex
        '
        resources.ApplyResources(Me.txtBarcodeRegex, "txtBarcodeRegex")
        Me.txtBarcodeRegex.Name = "txtBarcodeRegex"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'grpOcr
        '
        Me.grpOcr.Controls.Add(Me.txtOcrPostfix)
        Me.grpOcr.Controls.Add(Me.txtOcrPrefix)
        Me.grpOcr.Controls.Add(Me.Label4)
        Me.grpOcr.Controls.Add(Me.Label3)
        Me.grpOcr.Controls.Add(Me.Label2)
        Me.grpOcr.Controls.Add(Me.cboOcrRegexFilter)
        Me.grpOcr.Controls.Add(Me.chkOcrReadSingleLine)
        Me.grpOcr.Controls.Add(Me.txtOcrRegex)
        Me.grpOcr.Controls.Add(Me.Label9)
        resources.ApplyResources(Me.grpOcr, "grpOcr")
        Me.grpOcr.Name = "grpOcr"
        Me.grpOcr.TabStop = False
        '
        'txtOcrPostfix
        '
        resources.ApplyResources(Me.txtOcrPostfix, "txtOcrPostfix")
        Me.txtOcrPostfix.Name = "txtOcrPostfix"
        '
        'txtOcrPrefix
        '
        resources.ApplyResources(Me.txtOcrPrefix, "txtOcrPrefix")
        Me.txtOcrPrefix.Name = "txtOcrPrefix"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'cboOcrRegexFilter
        '
        resources.ApplyResources(Me.cboOcrRegexFilter, "cboOcrRegexFilter")
        Me.cboOcrRegexFilter.FormattingEnabled = True
        Me.cboOcrRegexFilter.Name = "cboOcrRegexFilter"
        '
        'txtOcrRegex
        '
        resources.ApplyResources(Me.txtOcrRegex, "txtOcrRegex")
        Me.txtOcrRegex.Name = "txtOcrRegex"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'chkUHFValidation
        '
        resources.ApplyResources(Me.chkUHFValidation, "chkUHFValidation")
        Me.chkUHFValidation.Name = "chkUHFValidation"
        Me.chkUHFValidation.UseVisualStyleBackColor = True
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'txtUHFKey
        '
        resources.ApplyResources(Me.txtUHFKey, "txtUHFKey")
        Me.txtUHFKey.Name = "txtUHFKey"
        '
        'chkMultiUserSubmitFromExternal
        '
        resources.ApplyResources(Me.chkMultiUserSubmitFromExternal, "chkMultiUserSubmitFromExternal")
        Me.chkMultiUserSubmitFromExternal.Name = "chkMultiUserSubmitFromExternal"
        Me.chkMultiUserSubmitFromExternal.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkUHFEPCParse)
        Me.GroupBox1.Controls.Add(Me.chkMultiUserSubmitFromExternal)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtUHFKey)
        Me.GroupBox1.Controls.Add(Me.chkUHFValidation)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'chkUHFEPCParse
        '
        resources.ApplyResources(Me.chkUHFEPCParse, "chkUHFEPCParse")
        Me.chkUHFEPCParse.Name = "chkUHFEPCParse"
        Me.chkUHFEPCParse.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblDefaultWiegandFormat)
        Me.GroupBox2.Controls.Add(Me.txtDefaultWiegandFormat)
        Me.GroupBox2.Controls.Add(Me.chkRequireValidBadgeForAccess)
        Me.GroupBox2.Controls.Add(Me.chkAllowSearchOfInvalidBadges)
        Me.GroupBox2.Controls.Add(Me.chkRequireBadgeOnEnroll)
        Me.GroupBox2.Controls.Add(Me.Label64)
        Me.GroupBox2.Controls.Add(Me.txtDefaultFacilityCode)
        Me.GroupBox2.Controls.Add(Me.chkRequireScanForBadge)
        Me.GroupBox2.Controls.Add(Me.chkDisplayEmployeeNoInsteadofBadgeNo)
        Me.GroupBox2.Controls.Add(Me.chkReaderUseEmployeeNumberInsteadOfBadgeNumber)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'chkRequireValidBadgeForAccess
        '
        resources.ApplyResources(Me.chkRequireValidBadgeForAccess, "chkRequireValidBadgeForAccess")
        Me.chkRequireValidBadgeForAccess.Name = "chkRequireValidBadgeForAccess"
        Me.chkRequireValidBadgeForAccess.UseVisualStyleBackColor = True
        '
        'chkRequireBadgeOnEnroll
        '
        resources.ApplyResources(Me.chkRequireBadgeOnEnroll, "chkRequireBadgeOnEnroll")
        Me.chkRequireBadgeOnEnroll.Name = "chkRequireBadgeOnEnroll"
        Me.chkRequireBadgeOnEnroll.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkValidateBiometricFromCard)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'lblDefaultWiegandFormat
        '
        resources.ApplyResources(Me.lblDefaultWiegandFormat, "lblDefaultWiegandFormat")
        Me.lblDefaultWiegandFormat.Name = "lblDefaultWiegandFormat"
        '
        'txtDefaultWiegandFormat
        '
        resources.ApplyResources(Me.txtDefaultWiegandFormat, "txtDefaultWiegandFormat")
        Me.txtDefaultWiegandFormat.Name = "txtDefaultWiegandFormat"
        '
        'frmRdBadgeSettings
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpBarcode)
        Me.Controls.Add(Me.grpOcr)
        Me.Controls.Add(Me.GroupBox12)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdBadgeSettings"
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        Me.grpBarcode.ResumeLayout(False)
        Me.grpBarcode.PerformLayout()
        Me.grpOcr.ResumeLayout(False)
        Me.grpOcr.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkBarcodeOnlyNumeric As System.Windows.Forms.CheckBox
    Friend WithEvents chkRequireScanForBadge As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents txtReaderFascNFormat As System.Windows.Forms.TextBox
    Friend WithEvents lblPersonOrgAssc As System.Windows.Forms.Label
    Friend WithEvents lblOrgID As System.Windows.Forms.Label
    Friend WithEvents lblOrgCategory As System.Windows.Forms.Label
    Friend WithEvents lblPersonID As System.Windows.Forms.Label
    Friend WithEvents lblCredentialNumber As System.Windows.Forms.Label
    Friend WithEvents lblIndivCredIssue As System.Windows.Forms.Label
    Friend WithEvents lblCredSeries As System.Windows.Forms.Label
    Friend WithEvents lblSystemCode As System.Windows.Forms.Label
    Friend WithEvents lblAgencyCode As System.Windows.Forms.Label
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents txtDefaultFacilityCode As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtBarcodeLookupField As System.Windows.Forms.TextBox
    Friend WithEvents chkDisplayEmployeeNoInsteadofBadgeNo As System.Windows.Forms.CheckBox
    Friend WithEvents chkAllowSearchOfInvalidBadges As System.Windows.Forms.CheckBox
    Friend WithEvents chkValidateBiometricFromCard As System.Windows.Forms.CheckBox
    Friend WithEvents chkReaderUseEmployeeNumberInsteadOfBadgeNumber As System.Windows.Forms.CheckBox
    Friend WithEvents chkOcrReadSingleLine As System.Windows.Forms.CheckBox
    Friend WithEvents grpBarcode As System.Windows.Forms.GroupBox
    Friend WithEvents txtBarcodePostfix As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtBarcodePrefix As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cboBarcodeRegexFilter As System.Windows.Forms.ComboBox
    Friend WithEvents txtBarcodeRegex As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents grpOcr As System.Windows.Forms.GroupBox
    Friend WithEvents txtOcrPrefix As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboOcrRegexFilter As System.Windows.Forms.ComboBox
    Friend WithEvents txtOcrRegex As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtOcrPostfix As System.Windows.Forms.TextBox
    Friend WithEvents chkUHFValidation As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtUHFKey As System.Windows.Forms.TextBox
    Friend WithEvents chkMultiUserSubmitFromExternal As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkUHFEPCParse As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkRequireBadgeOnEnroll As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkRequireValidBadgeForAccess As System.Windows.Forms.CheckBox
    Friend WithEvents lblDefaultWiegandFormat As System.Windows.Forms.Label
    Friend WithEvents txtDefaultWiegandFormat As System.Windows.Forms.TextBox
End Class
