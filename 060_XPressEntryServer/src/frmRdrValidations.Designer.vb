<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdrValidations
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRdrValidations))
        Me.chkValidationMethodsIris = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsTimeWarnings = New System.Windows.Forms.CheckBox()
        Me.lblEventsHours = New System.Windows.Forms.Label()
        Me.nudEventHours = New System.Windows.Forms.NumericUpDown()
        Me.txtEventErrorMessage = New System.Windows.Forms.TextBox()
        Me.chkValidationMethodsEventAntiPassback = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsDoorReaders = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsFingerprints = New System.Windows.Forms.CheckBox()
        Me.txtValidationFacilityCodes = New System.Windows.Forms.TextBox()
        Me.chkValidationMethodsFacilityCodes = New System.Windows.Forms.CheckBox()
        Me.lblValidationMethodExplanations = New System.Windows.Forms.Label()
        Me.chkValidationMethodsReaders = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsTimes = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsZones = New System.Windows.Forms.CheckBox()
        Me.txtReaderVerificationMethods = New System.Windows.Forms.TextBox()
        Me.chkValidationMethodsHolidays = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsFpRequired = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsIrisRequired = New System.Windows.Forms.CheckBox()
        Me.chkNextCheckDate = New System.Windows.Forms.CheckBox()
        Me.txtNextCheckWarningMessage = New System.Windows.Forms.TextBox()
        Me.lblChkWarningMsg = New System.Windows.Forms.Label()
        Me.lblCheckUDF = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboNextCheckField = New System.Windows.Forms.ComboBox()
        Me.chkEnableSoftAntiPassback = New System.Windows.Forms.CheckBox()
        Me.chkIgnoreAntiPassbackExit = New System.Windows.Forms.CheckBox()
        Me.chkEnableAntiPassback = New System.Windows.Forms.CheckBox()
        Me.chkLookupFacilityCode = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkValidationMethodsUserStartEndTimes = New System.Windows.Forms.CheckBox()
        Me.chkGroupUsersActExp = New System.Windows.Forms.CheckBox()
        Me.nudChallangePct = New System.Windows.Forms.NumericUpDown()
        Me.chkRandomChallenge = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsPINUsesReaderSetting = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsBadgeActivationExpirationDate = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsUserStartEndDate = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsPIN = New System.Windows.Forms.CheckBox()
        Me.chkValidationMethodsPINRequired = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkIndividualTypeValidation = New System.Windows.Forms.CheckBox()
        Me.btnNavigateToSettings = New System.Windows.Forms.Button()
        Me.chkAllowHandheldResetUserAccessCount = New System.Windows.Forms.CheckBox()
        Me.cboUserAccessCountResetTimeAmPm = New System.Windows.Forms.ComboBox()
        Me.nudUserAccessCountResetTime = New System.Windows.Forms.NumericUpDown()
        Me.lblAccessCountResetTime = New System.Windows.Forms.Label()
        Me.cboAccessCountValidationType = New System.Windows.Forms.ComboBox()
        Me.lblValidationType = New System.Windows.Forms.Label()
        Me.chkEnableUserAccessCount = New System.Windows.Forms.CheckBox()
        Me.lblMaxLimit = New System.Windows.Forms.Label()
        Me.nudMaxAccessLimit = New System.Windows.Forms.NumericUpDown()
        CType(Me.nudEventHours, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.nudChallangePct, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudUserAccessCountResetTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxAccessLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkValidationMethodsIris
        '
        resources.ApplyResources(Me.chkValidationMethodsIris, "chkValidationMethodsIris")
        Me.chkValidationMethodsIris.Name = "chkValidationMethodsIris"
        Me.chkValidationMethodsIris.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsTimeWarnings
        '
        resources.ApplyResources(Me.chkValidationMethodsTimeWarnings, "chkValidationMethodsTimeWarnings")
        Me.chkValidationMethodsTimeWarnings.Name = "chkValidationMethodsTimeWarnings"
        Me.chkValidationMethodsTimeWarnings.UseVisualStyleBackColor = True
        '
        'lblEventsHours
        '
        resources.ApplyResources(Me.lblEventsHours, "lblEventsHours")
        Me.lblEventsHours.Name = "lblEventsHours"
        '
        'nudEventHours
        '
        resources.ApplyResources(Me.nudEventHours, "nudEventHours")
        Me.nudEventHours.Minimum = New Decimal(New Integer() {1, 0, 0, -2147483648})
        Me.nudEventHours.Name = "nudEventHours"
        '
        'txtEventErrorMessage
        '
        resources.ApplyResources(Me.txtEventErrorMessage, "txtEventErrorMessage")
        Me.txtEventErrorMessage.Name = "txtEventErrorMessage"
        '
        'chkValidationMethodsEventAntiPassback
        '
        resources.ApplyResources(Me.chkValidationMethodsEventAntiPassback, "chkValidationMethodsEventAntiPassback")
        Me.chkValidationMethodsEventAntiPassback.Name = "chkValidationMethodsEventAntiPassback"
        Me.chkValidationMethodsEventAntiPassback.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsDoorReaders
        '
        resources.ApplyResources(Me.chkValidationMethodsDoorReaders, "chkValidationMethodsDoorReaders")
        Me.chkValidationMethodsDoorReaders.Name = "chkValidationMethodsDoorReaders"
        Me.chkValidationMethodsDoorReaders.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsFingerprints
        '
        resources.ApplyResources(Me.chkValidationMethodsFingerprints, "chkValidationMethodsFingerprints")
        Me.chkValidationMethodsFingerprints.Name = "chkValidationMethodsFingerprints"
        Me.chkValidationMethodsFingerprints.UseVisualStyleBackColor = True
        '
        'txtValidationFacilityCodes
        '
        resources.ApplyResources(Me.txtValidationFacilityCodes, "txtValidationFacilityCodes")
        Me.txtValidationFacilityCodes.Name = "txtValidationFacilityCodes"
        '
        'chkValidationMethodsFacilityCodes
        '
        resources.ApplyResources(Me.chkValidationMethodsFacilityCodes, "chkValidationMethodsFacilityCodes")
        Me.chkValidationMethodsFacilityCodes.Name = "chkValidationMethodsFacilityCodes"
        Me.chkValidationMethodsFacilityCodes.UseVisualStyleBackColor = True
        '
        'lblValidationMethodExplanations
        '
        resources.ApplyResources(Me.lblValidationMethodExplanations, "lblValidationMethodExplanations")
        Me.lblValidationMethodExplanations.Name = "lblValidationMethodExplanations"
        '
        'chkValidationMethodsReaders
        '
        resources.ApplyResources(Me.chkValidationMethodsReaders, "chkValidationMethodsReaders")
        Me.chkValidationMethodsReaders.Name = "chkValidationMethodsReaders"
        Me.chkValidationMethodsReaders.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsTimes
        '
        resources.ApplyResources(Me.chkValidationMethodsTimes, "chkValidationMethodsTimes")
        Me.chkValidationMethodsTimes.Name = "chkValidationMethodsTimes"
        Me.chkValidationMethodsTimes.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsZones
        '
        resources.ApplyResources(Me.chkValidationMethodsZones, "chkValidationMethodsZones")
        Me.chkValidationMethodsZones.Name = "chkValidationMethodsZones"
        Me.chkValidationMethodsZones.UseVisualStyleBackColor = True
        '
        'txtReaderVerificationMethods
        '
        resources.ApplyResources(Me.txtReaderVerificationMethods, "txtReaderVerificationMethods")
        Me.txtReaderVerificationMethods.Name = "txtReaderVerificationMethods"
        Me.txtReaderVerificationMethods.ReadOnly = True
        '
        'chkValidationMethodsHolidays
        '
        resources.ApplyResources(Me.chkValidationMethodsHolidays, "chkValidationMethodsHolidays")
        Me.chkValidationMethodsHolidays.Name = "chkValidationMethodsHolidays"
        Me.chkValidationMethodsHolidays.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsFpRequired
        '
        resources.ApplyResources(Me.chkValidationMethodsFpRequired, "chkValidationMethodsFpRequired")
        Me.chkValidationMethodsFpRequired.Name = "chkValidationMethodsFpRequired"
        Me.chkValidationMethodsFpRequired.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsIrisRequired
        '
        resources.ApplyResources(Me.chkValidationMethodsIrisRequired, "chkValidationMethodsIrisRequired")
        Me.chkValidationMethodsIrisRequired.Name = "chkValidationMethodsIrisRequired"
        Me.chkValidationMethodsIrisRequired.UseVisualStyleBackColor = True
        '
        'chkNextCheckDate
        '
        resources.ApplyResources(Me.chkNextCheckDate, "chkNextCheckDate")
        Me.chkNextCheckDate.Name = "chkNextCheckDate"
        Me.chkNextCheckDate.UseVisualStyleBackColor = True
        '
        'txtNextCheckWarningMessage
        '
        resources.ApplyResources(Me.txtNextCheckWarningMessage, "txtNextCheckWarningMessage")
        Me.txtNextCheckWarningMessage.Name = "txtNextCheckWarningMessage"
        '
        'lblChkWarningMsg
        '
        resources.ApplyResources(Me.lblChkWarningMsg, "lblChkWarningMsg")
        Me.lblChkWarningMsg.Name = "lblChkWarningMsg"
        '
        'lblCheckUDF
        '
        resources.ApplyResources(Me.lblCheckUDF, "lblCheckUDF")
        Me.lblCheckUDF.Name = "lblCheckUDF"
        '
        'cboNextCheckField
        '
        Me.cboNextCheckField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNextCheckField.FormattingEnabled = True
        resources.ApplyResources(Me.cboNextCheckField, "cboNextCheckField")
        Me.cboNextCheckField.Name = "cboNextCheckField"
        '
        'chkEnableSoftAntiPassback
        '
        resources.ApplyResources(Me.chkEnableSoftAntiPassback, "chkEnableSoftAntiPassback")
        Me.chkEnableSoftAntiPassback.Name = "chkEnableSoftAntiPassback"
        Me.chkEnableSoftAntiPassback.UseVisualStyleBackColor = True
        '
        'chkIgnoreAntiPassbackExit
        '
        resources.ApplyResources(Me.chkIgnoreAntiPassbackExit, "chkIgnoreAntiPassbackExit")
        Me.chkIgnoreAntiPassbackExit.Name = "chkIgnoreAntiPassbackExit"
        Me.chkIgnoreAntiPassbackExit.UseVisualStyleBackColor = True
        '
        'chkEnableAntiPassback
        '
        resources.ApplyResources(Me.chkEnableAntiPassback, "chkEnableAntiPassback")
        Me.chkEnableAntiPassback.Name = "chkEnableAntiPassback"
        Me.chkEnableAntiPassback.UseVisualStyleBackColor = True
        '
        'chkLookupFacilityCode
        '
        resources.ApplyResources(Me.chkLookupFacilityCode, "chkLookupFacilityCode")
        Me.chkLookupFacilityCode.Name = "chkLookupFacilityCode"
        Me.chkLookupFacilityCode.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsUserStartEndTimes)
        Me.GroupBox1.Controls.Add(Me.chkGroupUsersActExp)
        Me.GroupBox1.Controls.Add(Me.nudChallangePct)
        Me.GroupBox1.Controls.Add(Me.chkRandomChallenge)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsPINUsesReaderSetting)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsBadgeActivationExpirationDate)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsUserStartEndDate)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsPIN)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsPINRequired)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsZones)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsFingerprints)
        Me.GroupBox1.Controls.Add(Me.chkEnableSoftAntiPassback)
        Me.GroupBox1.Controls.Add(Me.chkNextCheckDate)
        Me.GroupBox1.Controls.Add(Me.txtReaderVerificationMethods)
        Me.GroupBox1.Controls.Add(Me.lblChkWarningMsg)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsDoorReaders)
        Me.GroupBox1.Controls.Add(Me.chkIgnoreAntiPassbackExit)
        Me.GroupBox1.Controls.Add(Me.txtValidationFacilityCodes)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsIris)
        Me.GroupBox1.Controls.Add(Me.txtNextCheckWarningMessage)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsTimeWarnings)
        Me.GroupBox1.Controls.Add(Me.lblCheckUDF)
        Me.GroupBox1.Controls.Add(Me.chkEnableAntiPassback)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsEventAntiPassback)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsHolidays)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsFacilityCodes)
        Me.GroupBox1.Controls.Add(Me.chkLookupFacilityCode)
        Me.GroupBox1.Controls.Add(Me.txtEventErrorMessage)
        Me.GroupBox1.Controls.Add(Me.lblEventsHours)
        Me.GroupBox1.Controls.Add(Me.cboNextCheckField)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsTimes)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsIrisRequired)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsFpRequired)
        Me.GroupBox1.Controls.Add(Me.chkValidationMethodsReaders)
        Me.GroupBox1.Controls.Add(Me.nudEventHours)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'chkValidationMethodsUserStartEndTimes
        '
        resources.ApplyResources(Me.chkValidationMethodsUserStartEndTimes, "chkValidationMethodsUserStartEndTimes")
        Me.chkValidationMethodsUserStartEndTimes.Name = "chkValidationMethodsUserStartEndTimes"
        Me.chkValidationMethodsUserStartEndTimes.UseVisualStyleBackColor = True
        '
        'chkGroupUsersActExp
        '
        resources.ApplyResources(Me.chkGroupUsersActExp, "chkGroupUsersActExp")
        Me.chkGroupUsersActExp.Name = "chkGroupUsersActExp"
        Me.chkGroupUsersActExp.UseVisualStyleBackColor = True
        '
        'nudChallangePct
        '
        resources.ApplyResources(Me.nudChallangePct, "nudChallangePct")
        Me.nudChallangePct.Name = "nudChallangePct"
        '
        'chkRandomChallenge
        '
        resources.ApplyResources(Me.chkRandomChallenge, "chkRandomChallenge")
        Me.chkRandomChallenge.Name = "chkRandomChallenge"
        Me.chkRandomChallenge.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsPINUsesReaderSetting
        '
        resources.ApplyResources(Me.chkValidationMethodsPINUsesReaderSetting, "chkValidationMethodsPINUsesReaderSetting")
        Me.chkValidationMethodsPINUsesReaderSetting.Name = "chkValidationMethodsPINUsesReaderSetting"
        Me.chkValidationMethodsPINUsesReaderSetting.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsBadgeActivationExpirationDate
        '
        resources.ApplyResources(Me.chkValidationMethodsBadgeActivationExpirationDate, "chkValidationMethodsBadgeActivationExpirationDate")
        Me.chkValidationMethodsBadgeActivationExpirationDate.Name = "chkValidationMethodsBadgeActivationExpirationDate"
        Me.chkValidationMethodsBadgeActivationExpirationDate.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsUserStartEndDate
        '
        resources.ApplyResources(Me.chkValidationMethodsUserStartEndDate, "chkValidationMethodsUserStartEndDate")
        Me.chkValidationMethodsUserStartEndDate.Name = "chkValidationMethodsUserStartEndDate"
        Me.chkValidationMethodsUserStartEndDate.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsPIN
        '
        resources.ApplyResources(Me.chkValidationMethodsPIN, "chkValidationMethodsPIN")
        Me.chkValidationMethodsPIN.Name = "chkValidationMethodsPIN"
        Me.chkValidationMethodsPIN.UseVisualStyleBackColor = True
        '
        'chkValidationMethodsPINRequired
        '
        resources.ApplyResources(Me.chkValidationMethodsPINRequired, "chkValidationMethodsPINRequired")
        Me.chkValidationMethodsPINRequired.Name = "chkValidationMethodsPINRequired"
        Me.chkValidationMethodsPINRequired.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblValidationMethodExplanations)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkIndividualTypeValidation)
        Me.GroupBox3.Controls.Add(Me.btnNavigateToSettings)
        Me.GroupBox3.Controls.Add(Me.chkAllowHandheldResetUserAccessCount)
        Me.GroupBox3.Controls.Add(Me.cboUserAccessCountResetTimeAmPm)
        Me.GroupBox3.Controls.Add(Me.nudUserAccessCountResetTime)
        Me.GroupBox3.Controls.Add(Me.lblAccessCountResetTime)
        Me.GroupBox3.Controls.Add(Me.cboAccessCountValidationType)
        Me.GroupBox3.Controls.Add(Me.lblValidationType)
        Me.GroupBox3.Controls.Add(Me.chkEnableUserAccessCount)
        Me.GroupBox3.Controls.Add(Me.lblMaxLimit)
        Me.GroupBox3.Controls.Add(Me.nudMaxAccessLimit)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'chkIndividualTypeValidation
        '
        resources.ApplyResources(Me.chkIndividualTypeValidation, "chkIndividualTypeValidation")
        Me.chkIndividualTypeValidation.Name = "chkIndividualTypeValidation"
        Me.chkIndividualTypeValidation.UseVisualStyleBackColor = True
        '
        'btnNavigateToSettings
        '
        resources.ApplyResources(Me.btnNavigateToSettings, "btnNavigateToSettings")
        Me.btnNavigateToSettings.Name = "btnNavigateToSettings"
        Me.btnNavigateToSettings.UseVisualStyleBackColor = True
        '
        'chkAllowHandheldResetUserAccessCount
        '
        resources.ApplyResources(Me.chkAllowHandheldResetUserAccessCount, "chkAllowHandheldResetUserAccessCount")
        Me.chkAllowHandheldResetUserAccessCount.Name = "chkAllowHandheldResetUserAccessCount"
        Me.chkAllowHandheldResetUserAccessCount.UseVisualStyleBackColor = True
        '
        'cboUserAccessCountResetTimeAmPm
        '
        Me.cboUserAccessCountResetTimeAmPm.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUserAccessCountResetTimeAmPm.FormattingEnabled = True
        Me.cboUserAccessCountResetTimeAmPm.Items.AddRange(New Object() {resources.GetString("cboUserAccessCountResetTimeAmPm.Items"), resources.GetString("cboUserAccessCountResetTimeAmPm.Items1")})
        resources.ApplyResources(Me.cboUserAccessCountResetTimeAmPm, "cboUserAccessCountResetTimeAmPm")
        Me.cboUserAccessCountResetTimeAmPm.Name = "cboUserAccessCountResetTimeAmPm"
        '
        'nudUserAccessCountResetTime
        '
        resources.ApplyResources(Me.nudUserAccessCountResetTime, "nudUserAccessCountResetTime")
        Me.nudUserAccessCountResetTime.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.nudUserAccessCountResetTime.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudUserAccessCountResetTime.Name = "nudUserAccessCountResetTime"
        Me.nudUserAccessCountResetTime.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'lblAccessCountResetTime
        '
        resources.ApplyResources(Me.lblAccessCountResetTime, "lblAccessCountResetTime")
        Me.lblAccessCountResetTime.Name = "lblAccessCountResetTime"
        '
        'cboAccessCountValidationType
        '
        Me.cboAccessCountValidationType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAccessCountValidationType.FormattingEnabled = True
        Me.cboAccessCountValidationType.Items.AddRange(New Object() {resources.GetString("cboAccessCountValidationType.Items"), resources.GetString("cboAccessCountValidationType.Items1"), resources.GetString("cboAccessCountValidationType.Items2")})
        resources.ApplyResources(Me.cboAccessCountValidationType, "cboAccessCountValidationType")
        Me.cboAccessCountValidationType.Name = "cboAccessCountValidationType"
        '
        'lblValidationType
        '
        resources.ApplyResources(Me.lblValidationType, "lblValidationType")
        Me.lblValidationType.Name = "lblValidationType"
        '
        'chkEnableUserAccessCount
        '
        resources.ApplyResources(Me.chkEnableUserAccessCount, "chkEnableUserAccessCount")
        Me.chkEnableUserAccessCount.Name = "chkEnableUserAccessCount"
        Me.chkEnableUserAccessCount.UseVisualStyleBackColor = True
        '
        'lblMaxLimit
        '
        resources.ApplyResources(Me.lblMaxLimit, "lblMaxLimit")
        Me.lblMaxLimit.Name = "lblMaxLimit"
        '
        'nudMaxAccessLimit
        '
        resources.ApplyResources(Me.nudMaxAccessLimit, "nudMaxAccessLimit")
        Me.nudMaxAccessLimit.Name = "nudMaxAccessLimit"
        '
        'frmRdrValidations
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdrValidations"
        CType(Me.nudEventHours, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.nudChallangePct, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudUserAccessCountResetTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxAccessLimit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents chkValidationMethodsIris As CheckBox
    Friend WithEvents chkValidationMethodsTimeWarnings As CheckBox
    Friend WithEvents lblEventsHours As Label
    Friend WithEvents nudEventHours As NumericUpDown
    Friend WithEvents txtEventErrorMessage As TextBox
    Friend WithEvents chkValidationMethodsEventAntiPassback As CheckBox
    Friend WithEvents chkValidationMethodsDoorReaders As CheckBox
    Friend WithEvents chkValidationMethodsFingerprints As CheckBox
    Friend WithEvents txtValidationFacilityCodes As TextBox
    Friend WithEvents chkValidationMethodsFacilityCodes As CheckBox
    Friend WithEvents lblValidationMethodExplanations As Label
    Friend WithEvents chkValidationMethodsReaders As CheckBox
    Friend WithEvents chkValidationMethodsTimes As CheckBox
    Friend WithEvents chkValidationMethodsZones As CheckBox
    Public WithEvents txtReaderVerificationMethods As TextBox
    Friend WithEvents chkValidationMethodsHolidays As CheckBox
    Friend WithEvents chkValidationMethodsFpRequired As CheckBox
    Friend WithEvents chkValidationMethodsIrisRequired As CheckBox
    Friend WithEvents chkNextCheckDate As CheckBox
    Public WithEvents txtNextCheckWarningMessage As TextBox
    Friend WithEvents lblChkWarningMsg As Label
    Friend WithEvents lblCheckUDF As Label
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents cboNextCheckField As ComboBox
    Friend WithEvents chkEnableSoftAntiPassback As CheckBox
    Friend WithEvents chkIgnoreAntiPassbackExit As CheckBox
    Friend WithEvents chkEnableAntiPassback As CheckBox
    Friend WithEvents chkLookupFacilityCode As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents chkValidationMethodsPIN As CheckBox
    Friend WithEvents chkValidationMethodsPINRequired As CheckBox
    Friend WithEvents chkValidationMethodsBadgeActivationExpirationDate As CheckBox
    Friend WithEvents chkValidationMethodsUserStartEndDate As CheckBox
    Friend WithEvents chkValidationMethodsPINUsesReaderSetting As CheckBox
    Friend WithEvents nudChallangePct As NumericUpDown
    Friend WithEvents chkRandomChallenge As CheckBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents lblMaxLimit As Label
    Friend WithEvents nudMaxAccessLimit As NumericUpDown
    Friend WithEvents chkEnableUserAccessCount As CheckBox
    Friend WithEvents cboAccessCountValidationType As ComboBox
    Friend WithEvents lblValidationType As Label
    Friend WithEvents lblAccessCountResetTime As Label
    Friend WithEvents nudUserAccessCountResetTime As NumericUpDown
    Friend WithEvents cboUserAccessCountResetTimeAmPm As ComboBox
    Friend WithEvents chkAllowHandheldResetUserAccessCount As CheckBox
    Friend WithEvents btnNavigateToSettings As Button
    Friend WithEvents chkIndividualTypeValidation As CheckBox
    Friend WithEvents chkGroupUsersActExp As CheckBox
    Friend WithEvents chkValidationMethodsUserStartEndTimes As CheckBox
End Class
