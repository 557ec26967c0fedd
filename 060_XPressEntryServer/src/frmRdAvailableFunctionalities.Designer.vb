<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRdAvailableFunctionalities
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
        Me.gbModes = New System.Windows.Forms.GroupBox()
        Me.chkEnableEntryExitItem = New System.Windows.Forms.CheckBox()
        Me.chkEnableEntryExit = New System.Windows.Forms.CheckBox()
        Me.chkEnableOccupancyView = New System.Windows.Forms.CheckBox()
        Me.chkEnableVerification = New System.Windows.Forms.CheckBox()
        Me.chkEnableActivityView = New System.Windows.Forms.CheckBox()
        Me.chkEnableMuster = New System.Windows.Forms.CheckBox()
        Me.chkEnableAutoEntry = New System.Windows.Forms.CheckBox()
        Me.chkEnableMultiUserEntryExit = New System.Windows.Forms.CheckBox()
        Me.chkEnableEnrollment = New System.Windows.Forms.CheckBox()
        Me.chkEnableFreedom = New System.Windows.Forms.CheckBox()
        Me.chkEnableEvents = New System.Windows.Forms.CheckBox()
        Me.chkEnableExtDevSetup = New System.Windows.Forms.CheckBox()
        Me.chkEnableMultiUserTemperatureScan = New System.Windows.Forms.CheckBox()
        Me.chkEnableFormFieldOnExit = New System.Windows.Forms.CheckBox()
        Me.chkDisableExitMode = New System.Windows.Forms.CheckBox()
        Me.chkActivityOnGuardLoginOut = New System.Windows.Forms.CheckBox()
        Me.chkEnableFormFieldOnEntry = New System.Windows.Forms.CheckBox()
        Me.chkUseOcrScan = New System.Windows.Forms.CheckBox()
        Me.chkEnableGrabba = New System.Windows.Forms.CheckBox()
        Me.chkDisableLauncher = New System.Windows.Forms.CheckBox()
        Me.chkAutoSearchEntryExitVerify = New System.Windows.Forms.CheckBox()
        Me.chkEncryptHHDatabase = New System.Windows.Forms.CheckBox()
        Me.chkEncryptWPassword = New System.Windows.Forms.CheckBox()
        Me.chkSmartcardEnabled = New System.Windows.Forms.CheckBox()
        Me.chkUseBarcode = New System.Windows.Forms.CheckBox()
        Me.chkEnableBiometric = New System.Windows.Forms.CheckBox()
        Me.chkShowSearchUsers = New System.Windows.Forms.CheckBox()
        Me.chkEnableLiveStream = New System.Windows.Forms.CheckBox()
        Me.chkEnableVisitorEntry = New System.Windows.Forms.CheckBox()
        Me.chkEnableIrisLookup = New System.Windows.Forms.CheckBox()
        Me.chkEnableFingerPrint = New System.Windows.Forms.CheckBox()
        Me.chkEnableActivityPhotos = New System.Windows.Forms.CheckBox()
        Me.chkDisableReaderLogin = New System.Windows.Forms.CheckBox()
        Me.gpDisplay = New System.Windows.Forms.GroupBox()
        Me.chkShowSearchFilter = New System.Windows.Forms.CheckBox()
        Me.chkUseMrzScan = New System.Windows.Forms.CheckBox()
        Me.chkOverrideDeniedAccessInEvents = New System.Windows.Forms.CheckBox()
        Me.chkEnableZKTecoFaceLookup = New System.Windows.Forms.CheckBox()
        Me.gbSecurityAndSyncSettings = New System.Windows.Forms.GroupBox()
        Me.grpSupplementalModes = New System.Windows.Forms.GroupBox()
        Me.chkEnableVehicleMultiScan = New System.Windows.Forms.CheckBox()
        Me.chkEnableLocationTracking = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkConfirmReaderLogout = New System.Windows.Forms.CheckBox()
        Me.chkReaderLoginByGroup = New System.Windows.Forms.CheckBox()
        Me.chkEnableLiveValidation = New System.Windows.Forms.CheckBox()
        Me.gbModes.SuspendLayout()
        Me.gpDisplay.SuspendLayout()
        Me.gbSecurityAndSyncSettings.SuspendLayout()
        Me.grpSupplementalModes.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbModes
        '
        Me.gbModes.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.gbModes.Controls.Add(Me.chkEnableEntryExitItem)
        Me.gbModes.Controls.Add(Me.chkEnableEntryExit)
        Me.gbModes.Controls.Add(Me.chkEnableOccupancyView)
        Me.gbModes.Controls.Add(Me.chkEnableVerification)
        Me.gbModes.Controls.Add(Me.chkEnableActivityView)
        Me.gbModes.Controls.Add(Me.chkEnableMuster)
        Me.gbModes.Controls.Add(Me.chkEnableAutoEntry)
        Me.gbModes.Controls.Add(Me.chkEnableMultiUserEntryExit)
        Me.gbModes.Controls.Add(Me.chkEnableEnrollment)
        Me.gbModes.Controls.Add(Me.chkEnableFreedom)
        Me.gbModes.Controls.Add(Me.chkEnableEvents)
        Me.gbModes.Location = New System.Drawing.Point(3, 1)
        Me.gbModes.Name = "gbModes"
        Me.gbModes.Size = New System.Drawing.Size(221, 312)
        Me.gbModes.TabIndex = 0
        Me.gbModes.TabStop = False
        Me.gbModes.Text = "Handheld Modes"
        '
        'chkEnableEntryExitItem
        '
        Me.chkEnableEntryExitItem.AutoSize = True
        Me.chkEnableEntryExitItem.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableEntryExitItem.Location = New System.Drawing.Point(6, 201)
        Me.chkEnableEntryExitItem.Name = "chkEnableEntryExitItem"
        Me.chkEnableEntryExitItem.Size = New System.Drawing.Size(166, 17)
        Me.chkEnableEntryExitItem.TabIndex = 44
        Me.chkEnableEntryExitItem.Text = "ENABLE ENTRY/EXIT ITEM"
        Me.chkEnableEntryExitItem.UseVisualStyleBackColor = True
        '
        'chkEnableEntryExit
        '
        Me.chkEnableEntryExit.AutoSize = True
        Me.chkEnableEntryExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableEntryExit.Location = New System.Drawing.Point(6, 19)
        Me.chkEnableEntryExit.Name = "chkEnableEntryExit"
        Me.chkEnableEntryExit.Size = New System.Drawing.Size(137, 17)
        Me.chkEnableEntryExit.TabIndex = 1
        Me.chkEnableEntryExit.Text = "ENABLE ENTRY/EXIT"
        Me.chkEnableEntryExit.UseVisualStyleBackColor = True
        '
        'chkEnableOccupancyView
        '
        Me.chkEnableOccupancyView.AutoSize = True
        Me.chkEnableOccupancyView.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableOccupancyView.Location = New System.Drawing.Point(6, 246)
        Me.chkEnableOccupancyView.Name = "chkEnableOccupancyView"
        Me.chkEnableOccupancyView.Size = New System.Drawing.Size(168, 17)
        Me.chkEnableOccupancyView.TabIndex = 9
        Me.chkEnableOccupancyView.Text = "ENABLE OCCUPANCY VIEW"
        Me.chkEnableOccupancyView.UseVisualStyleBackColor = True
        '
        'chkEnableVerification
        '
        Me.chkEnableVerification.AutoSize = True
        Me.chkEnableVerification.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableVerification.Location = New System.Drawing.Point(6, 42)
        Me.chkEnableVerification.Name = "chkEnableVerification"
        Me.chkEnableVerification.Size = New System.Drawing.Size(145, 17)
        Me.chkEnableVerification.TabIndex = 3
        Me.chkEnableVerification.Text = "ENABLE VERIFICATION"
        Me.chkEnableVerification.UseVisualStyleBackColor = True
        '
        'chkEnableActivityView
        '
        Me.chkEnableActivityView.AutoSize = True
        Me.chkEnableActivityView.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableActivityView.Location = New System.Drawing.Point(6, 224)
        Me.chkEnableActivityView.Name = "chkEnableActivityView"
        Me.chkEnableActivityView.Size = New System.Drawing.Size(150, 17)
        Me.chkEnableActivityView.TabIndex = 8
        Me.chkEnableActivityView.Text = "ENABLE ACTIVITY VIEW"
        Me.chkEnableActivityView.UseVisualStyleBackColor = True
        '
        'chkEnableMuster
        '
        Me.chkEnableMuster.AutoSize = True
        Me.chkEnableMuster.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableMuster.Location = New System.Drawing.Point(6, 64)
        Me.chkEnableMuster.Name = "chkEnableMuster"
        Me.chkEnableMuster.Size = New System.Drawing.Size(117, 17)
        Me.chkEnableMuster.TabIndex = 4
        Me.chkEnableMuster.Text = "ENABLE MUSTER"
        Me.chkEnableMuster.UseVisualStyleBackColor = True
        '
        'chkEnableAutoEntry
        '
        Me.chkEnableAutoEntry.AutoSize = True
        Me.chkEnableAutoEntry.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableAutoEntry.Location = New System.Drawing.Point(6, 110)
        Me.chkEnableAutoEntry.Name = "chkEnableAutoEntry"
        Me.chkEnableAutoEntry.Size = New System.Drawing.Size(170, 17)
        Me.chkEnableAutoEntry.TabIndex = 2
        Me.chkEnableAutoEntry.Text = "ENABLE AUTO ENTRY/EXIT"
        Me.chkEnableAutoEntry.UseVisualStyleBackColor = True
        '
        'chkEnableMultiUserEntryExit
        '
        Me.chkEnableMultiUserEntryExit.AutoSize = True
        Me.chkEnableMultiUserEntryExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableMultiUserEntryExit.Location = New System.Drawing.Point(6, 178)
        Me.chkEnableMultiUserEntryExit.Name = "chkEnableMultiUserEntryExit"
        Me.chkEnableMultiUserEntryExit.Size = New System.Drawing.Size(204, 17)
        Me.chkEnableMultiUserEntryExit.TabIndex = 43
        Me.chkEnableMultiUserEntryExit.Text = "ENABLE MULTI USER ENTRY EXIT"
        Me.chkEnableMultiUserEntryExit.UseVisualStyleBackColor = True
        '
        'chkEnableEnrollment
        '
        Me.chkEnableEnrollment.AutoSize = True
        Me.chkEnableEnrollment.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableEnrollment.Location = New System.Drawing.Point(6, 87)
        Me.chkEnableEnrollment.Name = "chkEnableEnrollment"
        Me.chkEnableEnrollment.Size = New System.Drawing.Size(145, 17)
        Me.chkEnableEnrollment.TabIndex = 5
        Me.chkEnableEnrollment.Text = "ENABLE ENROLLMENT"
        Me.chkEnableEnrollment.UseVisualStyleBackColor = True
        '
        'chkEnableFreedom
        '
        Me.chkEnableFreedom.AutoSize = True
        Me.chkEnableFreedom.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableFreedom.Location = New System.Drawing.Point(6, 133)
        Me.chkEnableFreedom.Name = "chkEnableFreedom"
        Me.chkEnableFreedom.Size = New System.Drawing.Size(124, 17)
        Me.chkEnableFreedom.TabIndex = 6
        Me.chkEnableFreedom.Text = "ENABLE FREEDOM"
        Me.chkEnableFreedom.UseVisualStyleBackColor = True
        '
        'chkEnableEvents
        '
        Me.chkEnableEvents.AutoSize = True
        Me.chkEnableEvents.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableEvents.Location = New System.Drawing.Point(6, 155)
        Me.chkEnableEvents.Name = "chkEnableEvents"
        Me.chkEnableEvents.Size = New System.Drawing.Size(114, 17)
        Me.chkEnableEvents.TabIndex = 7
        Me.chkEnableEvents.Text = "ENABLE EVENTS"
        Me.chkEnableEvents.UseVisualStyleBackColor = True
        '
        'chkEnableExtDevSetup
        '
        Me.chkEnableExtDevSetup.AutoSize = True
        Me.chkEnableExtDevSetup.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableExtDevSetup.Location = New System.Drawing.Point(6, 88)
        Me.chkEnableExtDevSetup.Name = "chkEnableExtDevSetup"
        Me.chkEnableExtDevSetup.Size = New System.Drawing.Size(186, 17)
        Me.chkEnableExtDevSetup.TabIndex = 46
        Me.chkEnableExtDevSetup.Text = "ENABLE BLUETOOTH DEVICES"
        Me.chkEnableExtDevSetup.UseVisualStyleBackColor = True
        '
        'chkEnableMultiUserTemperatureScan
        '
        Me.chkEnableMultiUserTemperatureScan.AutoSize = True
        Me.chkEnableMultiUserTemperatureScan.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableMultiUserTemperatureScan.Location = New System.Drawing.Point(6, 180)
        Me.chkEnableMultiUserTemperatureScan.Name = "chkEnableMultiUserTemperatureScan"
        Me.chkEnableMultiUserTemperatureScan.Size = New System.Drawing.Size(202, 17)
        Me.chkEnableMultiUserTemperatureScan.TabIndex = 45
        Me.chkEnableMultiUserTemperatureScan.Text = "ENABLE MULTI USER TEMP SCAN"
        Me.chkEnableMultiUserTemperatureScan.UseVisualStyleBackColor = True
        '
        'chkEnableFormFieldOnExit
        '
        Me.chkEnableFormFieldOnExit.AutoSize = True
        Me.chkEnableFormFieldOnExit.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableFormFieldOnExit.Location = New System.Drawing.Point(6, 157)
        Me.chkEnableFormFieldOnExit.Name = "chkEnableFormFieldOnExit"
        Me.chkEnableFormFieldOnExit.Size = New System.Drawing.Size(206, 17)
        Me.chkEnableFormFieldOnExit.TabIndex = 42
        Me.chkEnableFormFieldOnExit.Text = "ENABLE QUESTIONNAIRE ON EXIT"
        Me.chkEnableFormFieldOnExit.UseVisualStyleBackColor = True
        '
        'chkDisableExitMode
        '
        Me.chkDisableExitMode.AutoSize = True
        Me.chkDisableExitMode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkDisableExitMode.Location = New System.Drawing.Point(6, 19)
        Me.chkDisableExitMode.Name = "chkDisableExitMode"
        Me.chkDisableExitMode.Size = New System.Drawing.Size(133, 17)
        Me.chkDisableExitMode.TabIndex = 41
        Me.chkDisableExitMode.Text = "DISABLE EXIT MODE"
        Me.chkDisableExitMode.UseVisualStyleBackColor = True
        '
        'chkActivityOnGuardLoginOut
        '
        Me.chkActivityOnGuardLoginOut.AutoSize = True
        Me.chkActivityOnGuardLoginOut.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkActivityOnGuardLoginOut.Location = New System.Drawing.Point(6, 65)
        Me.chkActivityOnGuardLoginOut.Name = "chkActivityOnGuardLoginOut"
        Me.chkActivityOnGuardLoginOut.Size = New System.Drawing.Size(199, 17)
        Me.chkActivityOnGuardLoginOut.TabIndex = 40
        Me.chkActivityOnGuardLoginOut.Text = "ACTIVITY ON GUARD LOGIN/OUT"
        Me.chkActivityOnGuardLoginOut.UseVisualStyleBackColor = True
        '
        'chkEnableFormFieldOnEntry
        '
        Me.chkEnableFormFieldOnEntry.AutoSize = True
        Me.chkEnableFormFieldOnEntry.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableFormFieldOnEntry.Location = New System.Drawing.Point(6, 134)
        Me.chkEnableFormFieldOnEntry.Name = "chkEnableFormFieldOnEntry"
        Me.chkEnableFormFieldOnEntry.Size = New System.Drawing.Size(219, 17)
        Me.chkEnableFormFieldOnEntry.TabIndex = 38
        Me.chkEnableFormFieldOnEntry.Text = "ENABLE QUESTIONNAIRE ON ENTRY"
        Me.chkEnableFormFieldOnEntry.UseVisualStyleBackColor = True
        '
        'chkUseOcrScan
        '
        Me.chkUseOcrScan.AutoSize = True
        Me.chkUseOcrScan.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkUseOcrScan.Location = New System.Drawing.Point(6, 132)
        Me.chkUseOcrScan.Name = "chkUseOcrScan"
        Me.chkUseOcrScan.Size = New System.Drawing.Size(106, 17)
        Me.chkUseOcrScan.TabIndex = 37
        Me.chkUseOcrScan.Text = "USE OCR SCAN"
        Me.chkUseOcrScan.UseVisualStyleBackColor = True
        '
        'chkEnableGrabba
        '
        Me.chkEnableGrabba.AutoSize = True
        Me.chkEnableGrabba.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableGrabba.Location = New System.Drawing.Point(6, 223)
        Me.chkEnableGrabba.Name = "chkEnableGrabba"
        Me.chkEnableGrabba.Size = New System.Drawing.Size(163, 17)
        Me.chkEnableGrabba.TabIndex = 36
        Me.chkEnableGrabba.Text = "ENABLE GRABBA READER"
        Me.chkEnableGrabba.UseVisualStyleBackColor = True
        '
        'chkDisableLauncher
        '
        Me.chkDisableLauncher.AutoSize = True
        Me.chkDisableLauncher.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkDisableLauncher.Location = New System.Drawing.Point(190, 41)
        Me.chkDisableLauncher.Name = "chkDisableLauncher"
        Me.chkDisableLauncher.Size = New System.Drawing.Size(133, 17)
        Me.chkDisableLauncher.TabIndex = 33
        Me.chkDisableLauncher.Text = "DISABLE LAUNCHER"
        Me.chkDisableLauncher.UseVisualStyleBackColor = True
        '
        'chkAutoSearchEntryExitVerify
        '
        Me.chkAutoSearchEntryExitVerify.AutoSize = True
        Me.chkAutoSearchEntryExitVerify.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkAutoSearchEntryExitVerify.Location = New System.Drawing.Point(6, 65)
        Me.chkAutoSearchEntryExitVerify.Name = "chkAutoSearchEntryExitVerify"
        Me.chkAutoSearchEntryExitVerify.Size = New System.Drawing.Size(143, 17)
        Me.chkAutoSearchEntryExitVerify.TabIndex = 32
        Me.chkAutoSearchEntryExitVerify.Text = "AUTO SEARCH USERS"
        Me.chkAutoSearchEntryExitVerify.UseVisualStyleBackColor = True
        '
        'chkEncryptHHDatabase
        '
        Me.chkEncryptHHDatabase.AutoSize = True
        Me.chkEncryptHHDatabase.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEncryptHHDatabase.Location = New System.Drawing.Point(6, 42)
        Me.chkEncryptHHDatabase.Name = "chkEncryptHHDatabase"
        Me.chkEncryptHHDatabase.Size = New System.Drawing.Size(156, 17)
        Me.chkEncryptHHDatabase.TabIndex = 31
        Me.chkEncryptHHDatabase.Text = "ENCRYPT HH DATABASE"
        Me.chkEncryptHHDatabase.UseVisualStyleBackColor = True
        '
        'chkEncryptWPassword
        '
        Me.chkEncryptWPassword.AutoSize = True
        Me.chkEncryptWPassword.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEncryptWPassword.Location = New System.Drawing.Point(6, 19)
        Me.chkEncryptWPassword.Name = "chkEncryptWPassword"
        Me.chkEncryptWPassword.Size = New System.Drawing.Size(159, 17)
        Me.chkEncryptWPassword.TabIndex = 15
        Me.chkEncryptWPassword.Text = "ENCRYPT W/PASSWORD"
        Me.chkEncryptWPassword.UseVisualStyleBackColor = True
        '
        'chkSmartcardEnabled
        '
        Me.chkSmartcardEnabled.AutoSize = True
        Me.chkSmartcardEnabled.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkSmartcardEnabled.Location = New System.Drawing.Point(6, 246)
        Me.chkSmartcardEnabled.Name = "chkSmartcardEnabled"
        Me.chkSmartcardEnabled.Size = New System.Drawing.Size(100, 17)
        Me.chkSmartcardEnabled.TabIndex = 29
        Me.chkSmartcardEnabled.Text = "NFC ENABLED"
        Me.chkSmartcardEnabled.UseVisualStyleBackColor = True
        '
        'chkUseBarcode
        '
        Me.chkUseBarcode.AutoSize = True
        Me.chkUseBarcode.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkUseBarcode.Location = New System.Drawing.Point(6, 109)
        Me.chkUseBarcode.Name = "chkUseBarcode"
        Me.chkUseBarcode.Size = New System.Drawing.Size(151, 17)
        Me.chkUseBarcode.TabIndex = 28
        Me.chkUseBarcode.Text = "USE CAMERA BARCODE"
        Me.chkUseBarcode.UseVisualStyleBackColor = True
        '
        'chkEnableBiometric
        '
        Me.chkEnableBiometric.AutoSize = True
        Me.chkEnableBiometric.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableBiometric.Location = New System.Drawing.Point(6, 200)
        Me.chkEnableBiometric.Name = "chkEnableBiometric"
        Me.chkEnableBiometric.Size = New System.Drawing.Size(144, 17)
        Me.chkEnableBiometric.TabIndex = 20
        Me.chkEnableBiometric.Text = "ENABLE FINGERPRINT"
        Me.chkEnableBiometric.UseVisualStyleBackColor = True
        '
        'chkShowSearchUsers
        '
        Me.chkShowSearchUsers.AutoSize = True
        Me.chkShowSearchUsers.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowSearchUsers.Location = New System.Drawing.Point(6, 42)
        Me.chkShowSearchUsers.Name = "chkShowSearchUsers"
        Me.chkShowSearchUsers.Size = New System.Drawing.Size(147, 17)
        Me.chkShowSearchUsers.TabIndex = 16
        Me.chkShowSearchUsers.Text = "SHOW SEARCH USERS"
        Me.chkShowSearchUsers.UseVisualStyleBackColor = True
        '
        'chkEnableLiveStream
        '
        Me.chkEnableLiveStream.AutoSize = True
        Me.chkEnableLiveStream.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableLiveStream.Location = New System.Drawing.Point(190, 19)
        Me.chkEnableLiveStream.Name = "chkEnableLiveStream"
        Me.chkEnableLiveStream.Size = New System.Drawing.Size(190, 17)
        Me.chkEnableLiveStream.TabIndex = 14
        Me.chkEnableLiveStream.Text = "ENABLE READER LIVE STREAM"
        Me.chkEnableLiveStream.UseVisualStyleBackColor = True
        '
        'chkEnableVisitorEntry
        '
        Me.chkEnableVisitorEntry.AutoSize = True
        Me.chkEnableVisitorEntry.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableVisitorEntry.Location = New System.Drawing.Point(6, 42)
        Me.chkEnableVisitorEntry.Name = "chkEnableVisitorEntry"
        Me.chkEnableVisitorEntry.Size = New System.Drawing.Size(154, 17)
        Me.chkEnableVisitorEntry.TabIndex = 13
        Me.chkEnableVisitorEntry.Text = "ENABLE VISITOR ENTRY"
        Me.chkEnableVisitorEntry.UseVisualStyleBackColor = True
        '
        'chkEnableIrisLookup
        '
        Me.chkEnableIrisLookup.AutoSize = True
        Me.chkEnableIrisLookup.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableIrisLookup.Location = New System.Drawing.Point(6, 177)
        Me.chkEnableIrisLookup.Name = "chkEnableIrisLookup"
        Me.chkEnableIrisLookup.Size = New System.Drawing.Size(139, 17)
        Me.chkEnableIrisLookup.TabIndex = 12
        Me.chkEnableIrisLookup.Text = "ENABLE IRIS LOOKUP"
        Me.chkEnableIrisLookup.UseVisualStyleBackColor = True
        '
        'chkEnableFingerPrint
        '
        Me.chkEnableFingerPrint.AutoSize = True
        Me.chkEnableFingerPrint.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableFingerPrint.Location = New System.Drawing.Point(6, 19)
        Me.chkEnableFingerPrint.Name = "chkEnableFingerPrint"
        Me.chkEnableFingerPrint.Size = New System.Drawing.Size(191, 17)
        Me.chkEnableFingerPrint.TabIndex = 11
        Me.chkEnableFingerPrint.Text = "ENABLE FINGERPRINT LOOKUP"
        Me.chkEnableFingerPrint.UseVisualStyleBackColor = True
        '
        'chkEnableActivityPhotos
        '
        Me.chkEnableActivityPhotos.AutoSize = True
        Me.chkEnableActivityPhotos.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkEnableActivityPhotos.Location = New System.Drawing.Point(6, 111)
        Me.chkEnableActivityPhotos.Name = "chkEnableActivityPhotos"
        Me.chkEnableActivityPhotos.Size = New System.Drawing.Size(167, 17)
        Me.chkEnableActivityPhotos.TabIndex = 10
        Me.chkEnableActivityPhotos.Text = "ENABLE ACTIVITY PHOTOS"
        Me.chkEnableActivityPhotos.UseVisualStyleBackColor = True
        '
        'chkDisableReaderLogin
        '
        Me.chkDisableReaderLogin.AutoSize = True
        Me.chkDisableReaderLogin.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkDisableReaderLogin.Location = New System.Drawing.Point(10, 19)
        Me.chkDisableReaderLogin.Name = "chkDisableReaderLogin"
        Me.chkDisableReaderLogin.Size = New System.Drawing.Size(155, 17)
        Me.chkDisableReaderLogin.TabIndex = 0
        Me.chkDisableReaderLogin.Text = "DISABLE READER LOGIN"
        Me.chkDisableReaderLogin.UseVisualStyleBackColor = True
        '
        'gpDisplay
        '
        Me.gpDisplay.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.gpDisplay.Controls.Add(Me.chkShowSearchFilter)
        Me.gpDisplay.Controls.Add(Me.chkUseMrzScan)
        Me.gpDisplay.Controls.Add(Me.chkOverrideDeniedAccessInEvents)
        Me.gpDisplay.Controls.Add(Me.chkEnableZKTecoFaceLookup)
        Me.gpDisplay.Controls.Add(Me.chkSmartcardEnabled)
        Me.gpDisplay.Controls.Add(Me.chkEnableFingerPrint)
        Me.gpDisplay.Controls.Add(Me.chkEnableGrabba)
        Me.gpDisplay.Controls.Add(Me.chkShowSearchUsers)
        Me.gpDisplay.Controls.Add(Me.chkUseOcrScan)
        Me.gpDisplay.Controls.Add(Me.chkUseBarcode)
        Me.gpDisplay.Controls.Add(Me.chkEnableIrisLookup)
        Me.gpDisplay.Controls.Add(Me.chkEnableBiometric)
        Me.gpDisplay.Controls.Add(Me.chkAutoSearchEntryExitVerify)
        Me.gpDisplay.Location = New System.Drawing.Point(464, 1)
        Me.gpDisplay.Name = "gpDisplay"
        Me.gpDisplay.Size = New System.Drawing.Size(207, 312)
        Me.gpDisplay.TabIndex = 47
        Me.gpDisplay.TabStop = False
        Me.gpDisplay.Text = "Scan Settings"
        '
        'chkShowSearchFilter
        '
        Me.chkShowSearchFilter.AutoSize = True
        Me.chkShowSearchFilter.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkShowSearchFilter.Location = New System.Drawing.Point(6, 87)
        Me.chkShowSearchFilter.Name = "chkShowSearchFilter"
        Me.chkShowSearchFilter.Size = New System.Drawing.Size(147, 17)
        Me.chkShowSearchFilter.TabIndex = 50
        Me.chkShowSearchFilter.Text = "SHOW SEARCH FILTER"
        Me.chkShowSearchFilter.UseVisualStyleBackColor = True
        '
        'chkUseMrzScan
        '
        Me.chkUseMrzScan.AutoSize = True
        Me.chkUseMrzScan.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkUseMrzScan.Location = New System.Drawing.Point(6, 154)
        Me.chkUseMrzScan.Name = "chkUseMrzScan"
        Me.chkUseMrzScan.Size = New System.Drawing.Size(107, 17)
        Me.chkUseMrzScan.TabIndex = 49
        Me.chkUseMrzScan.Text = "USE MRZ SCAN"
        Me.chkUseMrzScan.UseVisualStyleBackColor = True
        '
        'chkOverrideDeniedAccessInEvents
        '
        Me.chkOverrideDeniedAccessInEvents.AutoSize = True
        Me.chkOverrideDeniedAccessInEvents.Location = New System.Drawing.Point(6, 290)
        Me.chkOverrideDeniedAccessInEvents.Name = "chkOverrideDeniedAccessInEvents"
        Me.chkOverrideDeniedAccessInEvents.Size = New System.Drawing.Size(187, 17)
        Me.chkOverrideDeniedAccessInEvents.TabIndex = 48
        Me.chkOverrideDeniedAccessInEvents.Text = "OVERRIDE ACCESS IN EVENTS"
        Me.chkOverrideDeniedAccessInEvents.UseVisualStyleBackColor = True
        '
        'chkEnableZKTecoFaceLookup
        '
        Me.chkEnableZKTecoFaceLookup.AutoSize = True
        Me.chkEnableZKTecoFaceLookup.Location = New System.Drawing.Point(6, 269)
        Me.chkEnableZKTecoFaceLookup.Name = "chkEnableZKTecoFaceLookup"
        Me.chkEnableZKTecoFaceLookup.Size = New System.Drawing.Size(167, 17)
        Me.chkEnableZKTecoFaceLookup.TabIndex = 48
        Me.chkEnableZKTecoFaceLookup.Text = "ENABLE FACIAL MATCHING"
        Me.chkEnableZKTecoFaceLookup.UseVisualStyleBackColor = True
        '
        'gbSecurityAndSyncSettings
        '
        Me.gbSecurityAndSyncSettings.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.gbSecurityAndSyncSettings.Controls.Add(Me.chkEncryptHHDatabase)
        Me.gbSecurityAndSyncSettings.Controls.Add(Me.chkEncryptWPassword)
        Me.gbSecurityAndSyncSettings.Controls.Add(Me.chkEnableLiveStream)
        Me.gbSecurityAndSyncSettings.Controls.Add(Me.chkDisableLauncher)
        Me.gbSecurityAndSyncSettings.Location = New System.Drawing.Point(3, 319)
        Me.gbSecurityAndSyncSettings.Name = "gbSecurityAndSyncSettings"
        Me.gbSecurityAndSyncSettings.Size = New System.Drawing.Size(400, 87)
        Me.gbSecurityAndSyncSettings.TabIndex = 48
        Me.gbSecurityAndSyncSettings.TabStop = False
        Me.gbSecurityAndSyncSettings.Text = "Security and Sync Settings"
        '
        'grpSupplementalModes
        '
        Me.grpSupplementalModes.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableLiveValidation)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableVehicleMultiScan)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableLocationTracking)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableVisitorEntry)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableExtDevSetup)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableMultiUserTemperatureScan)
        Me.grpSupplementalModes.Controls.Add(Me.chkActivityOnGuardLoginOut)
        Me.grpSupplementalModes.Controls.Add(Me.chkDisableExitMode)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableActivityPhotos)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableFormFieldOnExit)
        Me.grpSupplementalModes.Controls.Add(Me.chkEnableFormFieldOnEntry)
        Me.grpSupplementalModes.Location = New System.Drawing.Point(230, 1)
        Me.grpSupplementalModes.Name = "grpSupplementalModes"
        Me.grpSupplementalModes.Size = New System.Drawing.Size(228, 312)
        Me.grpSupplementalModes.TabIndex = 48
        Me.grpSupplementalModes.TabStop = False
        Me.grpSupplementalModes.Text = "Supplemental Modes"
        '
        'chkEnableVehicleMultiScan
        '
        Me.chkEnableVehicleMultiScan.AutoSize = True
        Me.chkEnableVehicleMultiScan.Location = New System.Drawing.Point(6, 223)
        Me.chkEnableVehicleMultiScan.Name = "chkEnableVehicleMultiScan"
        Me.chkEnableVehicleMultiScan.Size = New System.Drawing.Size(156, 17)
        Me.chkEnableVehicleMultiScan.TabIndex = 48
        Me.chkEnableVehicleMultiScan.Text = "ENABLE VEHICLE ENTRY"
        Me.chkEnableVehicleMultiScan.UseVisualStyleBackColor = True
        '
        'chkEnableLocationTracking
        '
        Me.chkEnableLocationTracking.AutoSize = True
        Me.chkEnableLocationTracking.Location = New System.Drawing.Point(6, 201)
        Me.chkEnableLocationTracking.Name = "chkEnableLocationTracking"
        Me.chkEnableLocationTracking.Size = New System.Drawing.Size(183, 17)
        Me.chkEnableLocationTracking.TabIndex = 47
        Me.chkEnableLocationTracking.Text = "ENABLE LOCATION TRACKING"
        Me.chkEnableLocationTracking.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.AutoScroll = True
        Me.Panel1.Controls.Add(Me.GroupBox1)
        Me.Panel1.Controls.Add(Me.gbModes)
        Me.Panel1.Controls.Add(Me.gbSecurityAndSyncSettings)
        Me.Panel1.Controls.Add(Me.gpDisplay)
        Me.Panel1.Controls.Add(Me.grpSupplementalModes)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(678, 445)
        Me.Panel1.TabIndex = 49
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkConfirmReaderLogout)
        Me.GroupBox1.Controls.Add(Me.chkReaderLoginByGroup)
        Me.GroupBox1.Controls.Add(Me.chkDisableReaderLogin)
        Me.GroupBox1.Location = New System.Drawing.Point(411, 319)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(249, 87)
        Me.GroupBox1.TabIndex = 49
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Reader Login"
        '
        'chkConfirmReaderLogout
        '
        Me.chkConfirmReaderLogout.AutoSize = True
        Me.chkConfirmReaderLogout.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkConfirmReaderLogout.Location = New System.Drawing.Point(10, 64)
        Me.chkConfirmReaderLogout.Name = "chkConfirmReaderLogout"
        Me.chkConfirmReaderLogout.Size = New System.Drawing.Size(171, 17)
        Me.chkConfirmReaderLogout.TabIndex = 3
        Me.chkConfirmReaderLogout.Text = "CONFIRM READER LOGOUT"
        Me.chkConfirmReaderLogout.UseVisualStyleBackColor = True
        '
        'chkReaderLoginByGroup
        '
        Me.chkReaderLoginByGroup.AutoSize = True
        Me.chkReaderLoginByGroup.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.chkReaderLoginByGroup.Location = New System.Drawing.Point(10, 41)
        Me.chkReaderLoginByGroup.Name = "chkReaderLoginByGroup"
        Me.chkReaderLoginByGroup.Size = New System.Drawing.Size(166, 17)
        Me.chkReaderLoginByGroup.TabIndex = 1
        Me.chkReaderLoginByGroup.Text = "READER LOGIN BY GROUP"
        Me.chkReaderLoginByGroup.UseVisualStyleBackColor = True
        '
        'chkEnableLiveValidation
        '
        Me.chkEnableLiveValidation.AutoSize = True
        Me.chkEnableLiveValidation.Location = New System.Drawing.Point(6, 246)
        Me.chkEnableLiveValidation.Name = "chkEnableLiveValidation"
        Me.chkEnableLiveValidation.Size = New System.Drawing.Size(161, 17)
        Me.chkEnableLiveValidation.TabIndex = 49
        Me.chkEnableLiveValidation.Text = "ENABLE LIVE VALIDATION"
        Me.chkEnableLiveValidation.UseVisualStyleBackColor = True
        '
        'frmRdAvailableFunctionalities
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(678, 445)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmRdAvailableFunctionalities"
        Me.Text = "15"
        Me.gbModes.ResumeLayout(False)
        Me.gbModes.PerformLayout()
        Me.gpDisplay.ResumeLayout(False)
        Me.gpDisplay.PerformLayout()
        Me.gbSecurityAndSyncSettings.ResumeLayout(False)
        Me.gbSecurityAndSyncSettings.PerformLayout()
        Me.grpSupplementalModes.ResumeLayout(False)
        Me.grpSupplementalModes.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbModes As GroupBox
    Friend WithEvents chkEncryptHHDatabase As CheckBox
    Friend WithEvents chkEncryptWPassword As CheckBox
    Friend WithEvents chkSmartcardEnabled As CheckBox
    Friend WithEvents chkUseBarcode As CheckBox
    Friend WithEvents chkEnableBiometric As CheckBox
    Friend WithEvents chkShowSearchUsers As CheckBox
    Friend WithEvents chkEnableLiveStream As CheckBox
    Friend WithEvents chkEnableVisitorEntry As CheckBox
    Friend WithEvents chkEnableIrisLookup As CheckBox
    Friend WithEvents chkEnableFingerPrint As CheckBox
    Friend WithEvents chkEnableActivityPhotos As CheckBox
    Friend WithEvents chkEnableOccupancyView As CheckBox
    Friend WithEvents chkEnableActivityView As CheckBox
    Friend WithEvents chkEnableEvents As CheckBox
    Friend WithEvents chkEnableFreedom As CheckBox
    Friend WithEvents chkEnableEnrollment As CheckBox
    Friend WithEvents chkEnableMuster As CheckBox
    Friend WithEvents chkEnableVerification As CheckBox
    Friend WithEvents chkEnableAutoEntry As CheckBox
    Friend WithEvents chkEnableEntryExit As CheckBox
    Friend WithEvents chkDisableReaderLogin As CheckBox
    Friend WithEvents chkAutoSearchEntryExitVerify As CheckBox
    Friend WithEvents chkDisableLauncher As CheckBox
    Friend WithEvents chkEnableGrabba As CheckBox
    Friend WithEvents chkUseOcrScan As CheckBox
    Friend WithEvents chkEnableFormFieldOnEntry As CheckBox
    Friend WithEvents chkActivityOnGuardLoginOut As CheckBox
    Friend WithEvents chkDisableExitMode As CheckBox
    Friend WithEvents chkEnableFormFieldOnExit As CheckBox
    Friend WithEvents chkEnableMultiUserEntryExit As CheckBox
    Friend WithEvents chkEnableMultiUserTemperatureScan As CheckBox
    Friend WithEvents chkEnableExtDevSetup As CheckBox
    Friend WithEvents gpDisplay As GroupBox
    Friend WithEvents gbSecurityAndSyncSettings As GroupBox
    Friend WithEvents grpSupplementalModes As GroupBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents chkEnableEntryExitItem As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkReaderLoginByGroup As CheckBox
    Friend WithEvents chkEnableLocationTracking As CheckBox
    Friend WithEvents chkEnableZKTecoFaceLookup As CheckBox
    Friend WithEvents chkOverrideDeniedAccessInEvents As CheckBox
    Friend WithEvents chkConfirmReaderLogout As CheckBox
    Friend WithEvents chkUseMrzScan As CheckBox
    Friend WithEvents chkShowSearchFilter As CheckBox
    Friend WithEvents chkEnableVehicleMultiScan As CheckBox
    Friend WithEvents chkEnableLiveValidation As CheckBox
End Class
