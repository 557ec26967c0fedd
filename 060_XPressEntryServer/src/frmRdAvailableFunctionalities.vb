''' <summary>
''' Lets a user turn reader-profile features on or off with checkboxes and shows or hides the
''' matching sub-pages in frmSettings1's settings tree. LoadReaderProfile copies a ReaderProfileData
''' object into the checkboxes, and SaveReaderProfile copies the checkboxes back into that object.
''' During a load, m_bFillingFields stops the shared change handler from raising SetRecordDirty, so
''' only user edits mark the record dirty. Several checkbox handlers add or remove a child node
''' under frmSettings1.ndReaderProfile, and resetCheckBoxes detaches those handlers so it can flip
''' checkboxes without touching the tree.
''' </summary>
Public Class frmRdAvailableFunctionalities
    Implements ISubReaderProfileSettings
    ''' <summary>
    ''' True only while LoadReaderProfile is copying values into the checkboxes, so
    ''' RdFunctionalitiesSettingsChanged can tell a load apart from a user edit. It does not silence
    ''' the tree-node handlers, which still run during a load.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    ''' <summary>
    ''' Reports biometrics as on when either the biometric box or the ZKTeco face lookup box is
    ''' checked. For example, biometric off and face lookup on gives True. It does not include the
    ''' "fingerprints" text test that the biometric node handler also applies.
    ''' </summary>
    Public Function GetBiometricEnabled() As Boolean
        Return chkEnableBiometric.Checked OrElse chkEnableZKTecoFaceLookup.Checked
    End Function
    ''' <summary>
    ''' Keeps the smartcard settings node under the reader profile node only while smartcard is
    ''' checked. The presence check finds the profile node among trvSettings' top-level nodes by its
    ''' Name key. Checking Contains before Add or Remove stops the node from being added twice and
    ''' skips removing a node that is absent.
    ''' </summary>
    Private Sub chkSmartcardEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkSmartcardEnabled.CheckedChanged
        If CType(sender, CheckBox).Checked Then
            If Not frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdSmartcardSettings) Then frmSettings1.ndReaderProfile.Nodes.Add(frmSettings1.ndRdSmartcardSettings)
        Else
            If frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdSmartcardSettings) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdSmartcardSettings)
        End If
    End Sub
    ''' <summary>
    ''' Handles both chkEnableBiometric and chkEnableZKTecoFaceLookup, so it reads both boxes
    ''' directly instead of using sender. The biometric node stays visible while either box is
    ''' checked, or while frmRdrValidations' verification-methods text contains the case-sensitive
    ''' word "fingerprints".
    ''' </summary>
    Private Sub chkEnableBiometric_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableBiometric.CheckedChanged, chkEnableZKTecoFaceLookup.CheckedChanged
        ' Example: both boxes unchecked but the verification text reads "cards, fingerprints"
        ' still takes this branch, so the node is added or kept.
        If chkEnableBiometric.Checked OrElse chkEnableZKTecoFaceLookup.Checked OrElse frmRdrValidations.txtReaderVerificationMethods.Text.Contains("fingerprints") Then
            If Not frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdBiometricSettings) Then frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Add(frmSettings1.ndRdBiometricSettings)
        Else
            If frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdBiometricSettings) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdBiometricSettings)
        End If
    End Sub
    ''' <summary>
    ''' Shows the musters node only while muster mode is checked, with the same Contains guard
    ''' before Add and Remove.
    ''' </summary>
    Private Sub chkEnableMuster_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableMuster.CheckedChanged
        If CType(sender, CheckBox).Checked Then
            If Not frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdMusters) Then frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Add(frmSettings1.ndRdMusters)
        Else
            If frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdMusters) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdMusters)
        End If
    End Sub
    ''' <summary>
    ''' Shows the visitors node only while visitor name entry is checked. Unlike the other handlers,
    ''' this one tests and adds through ndReaderProfile.Nodes directly, without looking the node up
    ''' by name.
    ''' </summary>
    Private Sub chkEnableVisitorEntry_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableVisitorEntry.CheckedChanged
        If CType(sender, CheckBox).Checked Then
            If Not frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdVisitors) Then frmSettings1.ndReaderProfile.Nodes.Add(frmSettings1.ndRdVisitors)
        Else
            If frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdVisitors) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdVisitors)
        End If
    End Sub
    ''' <summary>
    ''' Shared by three checkboxes. The reader-questions node stays while any one of them is
    ''' checked: entry off, exit on and temperature off still keeps it. It ignores sender, which
    ''' lets LoadReaderProfile call it with Nothing arguments.
    ''' </summary>
    Private Sub chkEnableSecValidation_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableFormFieldOnEntry.CheckedChanged, chkEnableFormFieldOnExit.CheckedChanged, chkEnableMultiUserTemperatureScan.CheckedChanged
        If chkEnableFormFieldOnEntry.Checked OrElse chkEnableFormFieldOnExit.Checked OrElse chkEnableMultiUserTemperatureScan.Checked Then
            If Not frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdReaderQuestions) Then frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Add(frmSettings1.ndRdReaderQuestions)
        Else
            If frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdReaderQuestions) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdReaderQuestions)
        End If
    End Sub
    ''' <summary>
    ''' Writes the checkbox states into profileObj and does nothing when profileObj is Nothing. The
    ''' updateCommand argument is not read here.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As Common.DbCommand, ByRef profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        Dim sStartUpMode As String = ""
        ' The start-up page name is read from the reader-profiles form. When it is Nothing, the
        ' empty string stays, matches none of the mode names below, and leaves startup_mode
        ' untouched.
        If frmSettings1.m_frmReaderProfiles.m_readerStartUpPage IsNot Nothing Then
            sStartUpMode = frmSettings1.m_frmReaderProfiles.m_readerStartUpPage
        End If
        If profileObj IsNot Nothing Then
            ' Clears startup_mode when the saved start-up page names a mode whose checkbox is now
            ' off. Example: the page is "MUSTER" and muster is unchecked, so startup_mode becomes
            ' "". String.Equals is case-sensitive here, so "muster" would not match.
            If (Not Me.chkEnableEntryExit.Checked AndAlso (sStartUpMode.Equals("ENTRY") OrElse sStartUpMode.Equals("EXIT"))) _
           OrElse (Not Me.chkEnableAutoEntry.Checked AndAlso sStartUpMode.Equals("AUTO ENTRY/EXIT")) _
           OrElse (Not Me.chkEnableEnrollment.Checked AndAlso sStartUpMode.Equals("ENROLLMENT")) _
           OrElse (Not Me.chkEnableMuster.Checked AndAlso sStartUpMode.Equals("MUSTER")) _
           OrElse (Not Me.chkEnableEvents.Checked AndAlso sStartUpMode.Equals("EVENTS")) _
           OrElse (Not Me.chkEnableVerification.Checked AndAlso sStartUpMode.Equals("VERIFICATION")) _
           OrElse (Not Me.chkEnableFreedom.Checked AndAlso (sStartUpMode.Equals("FREEDOM ENTRY") OrElse sStartUpMode.Equals("FREEDOM ENTRY"))) _
           OrElse (Not Me.chkEnableEntryExitItem.Checked AndAlso sStartUpMode.Equals("ENTRY/EXIT ITEM")) Then
                profileObj.startup_mode = ""
            End If
            ' From here on, each field is overwritten from its checkbox, one to one, except a few
            ' that are always forced to False.
            profileObj.disable_login = Me.chkDisableReaderLogin.Checked
            profileObj.reader_login_by_group = Me.chkReaderLoginByGroup.Checked
            profileObj.enable_enrollment = Me.chkEnableEnrollment.Checked
            ' use_timekeeping, use_fp_for_verify, use_fp_for_enroll and muster_antipassback are
            ' always saved as False, whatever was loaded.
            profileObj.use_timekeeping = False
            profileObj.use_fp_for_verify = False
            profileObj.use_fp_for_enroll = False
            profileObj.use_barcode = Me.chkUseBarcode.Checked
            profileObj.use_smartcard = Me.chkSmartcardEnabled.Checked
            profileObj.enable_verification = Me.chkEnableVerification.Checked
            profileObj.enable_events = Me.chkEnableEvents.Checked
            profileObj.enable_entry_exit = Me.chkEnableEntryExit.Checked
            profileObj.enable_auto_entry_exit = Me.chkEnableAutoEntry.Checked
            profileObj.enable_musters = Me.chkEnableMuster.Checked
            profileObj.freedom_access = Me.chkEnableFreedom.Checked
            profileObj.activity_view = Me.chkEnableActivityView.Checked
            profileObj.occupancy_view = Me.chkEnableOccupancyView.Checked
            profileObj.activity_photos = Me.chkEnableActivityPhotos.Checked
            profileObj.fingerprint_lookup = Me.chkEnableFingerPrint.Checked
            profileObj.iris_lookup = Me.chkEnableIrisLookup.Checked
            profileObj.visitor_name_entry = Me.chkEnableVisitorEntry.Checked
            ' Only chkEnableBiometric is stored in enable_biometric. Face lookup goes separately
            ' into zkteco_enabled, although GetBiometricEnabled treats the two as one.
            profileObj.enable_biometric = Me.chkEnableBiometric.Checked
            profileObj.muster_antipassback = False
            profileObj.enable_reader_stream = Me.chkEnableLiveStream.Checked
            profileObj.show_search_users = Me.chkShowSearchUsers.Checked
            profileObj.encrypt_database = Me.chkEncryptHHDatabase.Checked
            profileObj.encrypt_database_with_password = Me.chkEncryptWPassword.Checked
            profileObj.auto_search_users = Me.chkAutoSearchEntryExitVerify.Checked
            profileObj.show_search_filter = Me.chkShowSearchFilter.Checked
            profileObj.disable_launcher = Me.chkDisableLauncher.Checked
            profileObj.enable_grabba = Me.chkEnableGrabba.Checked
            profileObj.use_ocr_scan = Me.chkUseOcrScan.Checked
            profileObj.use_mrz_scan = Me.chkUseMrzScan.Checked
            profileObj.activity_on_guard_log_in_out = Me.chkActivityOnGuardLoginOut.Checked
            profileObj.disable_exit_mode = Me.chkDisableExitMode.Checked
            profileObj.enable_form_field_on_entry = Me.chkEnableFormFieldOnEntry.Checked
            profileObj.enable_form_field_on_exit = Me.chkEnableFormFieldOnExit.Checked
            profileObj.enable_multi_user_entry_exit = Me.chkEnableMultiUserEntryExit.Checked
            profileObj.enable_multi_user_temperature_scan = Me.chkEnableMultiUserTemperatureScan.Checked
            profileObj.enable_external_devices_setup = Me.chkEnableExtDevSetup.Checked
            profileObj.enable_entry_exit_item = Me.chkEnableEntryExitItem.Checked
            profileObj.enable_location_tracking = Me.chkEnableLocationTracking.Checked
            profileObj.zkteco_enabled = Me.chkEnableZKTecoFaceLookup.Checked
            profileObj.override_denied_access_in_events = Me.chkOverrideDeniedAccessInEvents.Checked
            profileObj.confirm_reader_logout = Me.chkConfirmReaderLogout.Checked
            profileObj.enable_vehicle_multi_scan = chkEnableVehicleMultiScan.Checked
            profileObj.enable_live_validation = chkEnableLiveValidation.Checked
        End If
    End Sub
    ''' <summary>
    ''' Flips eight checkboxes without letting the tree-node handlers react. Each handler is
    ''' detached first, because each flip raises CheckedChanged. RdFunctionalitiesSettingsChanged is
    ''' not detached, so the flips still raise SetRecordDirty unless m_bFillingFields is set.
    ''' </summary>
    Private Sub resetCheckBoxes()
        RemoveHandler chkEnableVisitorEntry.CheckedChanged, AddressOf chkEnableVisitorEntry_CheckedChanged
        RemoveHandler chkSmartcardEnabled.CheckedChanged, AddressOf chkSmartcardEnabled_CheckedChanged
        RemoveHandler chkEnableMuster.CheckedChanged, AddressOf chkEnableMuster_CheckedChanged
        RemoveHandler chkEnableBiometric.CheckedChanged, AddressOf chkEnableBiometric_CheckedChanged
        ' The face lookup box is detached and reattached like the others but is not flipped below.
        ' chkEnableVerification is flipped but has no node handler to detach.
        RemoveHandler chkEnableZKTecoFaceLookup.CheckedChanged, AddressOf chkEnableBiometric_CheckedChanged
        RemoveHandler chkEnableFormFieldOnEntry.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
        RemoveHandler chkEnableFormFieldOnExit.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
        RemoveHandler chkEnableMultiUserTemperatureScan.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
        chkEnableVisitorEntry.Checked = Not chkEnableVisitorEntry.Checked
        chkEnableVerification.Checked = Not chkEnableVerification.Checked
        chkSmartcardEnabled.Checked = Not chkSmartcardEnabled.Checked
        chkEnableMuster.Checked = Not chkEnableMuster.Checked
        chkEnableBiometric.Checked = Not chkEnableBiometric.Checked
        chkEnableFormFieldOnEntry.Checked = Not chkEnableFormFieldOnEntry.Checked
        chkEnableFormFieldOnExit.Checked = Not chkEnableFormFieldOnExit.Checked
        chkEnableMultiUserTemperatureScan.Checked = Not chkEnableMultiUserTemperatureScan.Checked
        ' Reattaching restores the tree-node handlers. Until then, the tree may no longer match
        ' the flipped checkbox states.
        AddHandler chkEnableVisitorEntry.CheckedChanged, AddressOf chkEnableVisitorEntry_CheckedChanged
        AddHandler chkSmartcardEnabled.CheckedChanged, AddressOf chkSmartcardEnabled_CheckedChanged
        AddHandler chkEnableMuster.CheckedChanged, AddressOf chkEnableMuster_CheckedChanged
        AddHandler chkEnableBiometric.CheckedChanged, AddressOf chkEnableBiometric_CheckedChanged
        AddHandler chkEnableZKTecoFaceLookup.CheckedChanged, AddressOf chkEnableBiometric_CheckedChanged
        AddHandler chkEnableFormFieldOnEntry.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
        AddHandler chkEnableFormFieldOnExit.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
        AddHandler chkEnableMultiUserTemperatureScan.CheckedChanged, AddressOf chkEnableSecValidation_CheckedChanged
    End Sub
    ''' <summary>
    ''' Fills the checkboxes from profileObj and reads nothing from drProfile. Setting
    ''' m_bFillingFields first keeps the many CheckedChanged events raised by these assignments from
    ''' marking the record dirty.
    ''' </summary>
    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        m_bFillingFields = True
        If profileObj IsNot Nothing Then
            ' The tree-node handlers and the login-enable handler still run here, but only for
            ' boxes whose value actually changes. CheckedChanged does not fire when a box already
            ' holds the loaded value.
            Me.chkDisableReaderLogin.Checked = profileObj.disable_login
            Me.chkReaderLoginByGroup.Checked = profileObj.reader_login_by_group
            Me.chkEnableFreedom.Checked = profileObj.freedom_access
            Me.chkEnableActivityView.Checked = profileObj.activity_view
            Me.chkEnableOccupancyView.Checked = profileObj.occupancy_view
            Me.chkEnableActivityPhotos.Checked = profileObj.activity_photos
            Me.chkEnableFingerPrint.Checked = profileObj.fingerprint_lookup
            Me.chkEnableIrisLookup.Checked = profileObj.iris_lookup
            Me.chkEnableVisitorEntry.Checked = profileObj.visitor_name_entry
            Me.chkEnableEnrollment.Checked = profileObj.enable_enrollment
            Me.chkUseBarcode.Checked = profileObj.use_barcode
            ' Setting smartcard, muster, visitor and biometric adds or removes their tree nodes
            ' through their handlers whenever the loaded value differs from the current one.
            Me.chkSmartcardEnabled.Checked = profileObj.use_smartcard
            Me.chkEnableVerification.Checked = profileObj.enable_verification
            Me.chkEnableEvents.Checked = profileObj.enable_events
            Me.chkEnableEntryExit.Checked = profileObj.enable_entry_exit
            Me.chkEnableAutoEntry.Checked = profileObj.enable_auto_entry_exit
            Me.chkEnableMuster.Checked = profileObj.enable_musters
            Me.chkEnableBiometric.Checked = profileObj.enable_biometric
            Me.chkEncryptHHDatabase.Checked = profileObj.encrypt_database
            Me.chkEncryptWPassword.Checked = profileObj.encrypt_database_with_password
            Me.chkEnableLiveStream.Checked = profileObj.enable_reader_stream
            Me.chkShowSearchUsers.Checked = profileObj.show_search_users
            Me.chkAutoSearchEntryExitVerify.Checked = profileObj.auto_search_users
            Me.chkShowSearchFilter.Checked = profileObj.show_search_filter
            Me.chkDisableLauncher.Checked = profileObj.disable_launcher
            Me.chkEnableGrabba.Checked = profileObj.enable_grabba
            Me.chkUseOcrScan.Checked = profileObj.use_ocr_scan
            Me.chkUseMrzScan.Checked = profileObj.use_mrz_scan
            Me.chkActivityOnGuardLoginOut.Checked = profileObj.activity_on_guard_log_in_out
            Me.chkDisableExitMode.Checked = profileObj.disable_exit_mode
            Me.chkEnableFormFieldOnEntry.Checked = profileObj.enable_form_field_on_entry
            Me.chkEnableFormFieldOnExit.Checked = profileObj.enable_form_field_on_exit
            Me.chkEnableMultiUserEntryExit.Checked = profileObj.enable_multi_user_entry_exit
            Me.chkEnableMultiUserTemperatureScan.Checked = profileObj.enable_multi_user_temperature_scan
            Me.chkEnableExtDevSetup.Checked = profileObj.enable_external_devices_setup
            Me.chkEnableEntryExitItem.Checked = profileObj.enable_entry_exit_item
            Me.chkEnableLocationTracking.Checked = profileObj.enable_location_tracking
            Me.chkEnableZKTecoFaceLookup.Checked = profileObj.zkteco_enabled
            Me.chkOverrideDeniedAccessInEvents.Checked = profileObj.override_denied_access_in_events
            Me.chkConfirmReaderLogout.Checked = profileObj.confirm_reader_logout
            Me.chkEnableVehicleMultiScan.Checked = profileObj.enable_vehicle_multi_scan
            Me.chkEnableLiveValidation.Checked = profileObj.enable_live_validation
            ' Re-runs the reader-questions node logic once after all three of its checkboxes are
            ' set, so the node matches the loaded profile even when none of them changed. Passing
            ' Nothing works only because this handler ignores sender. The smartcard or muster
            ' handlers cast sender and could not be called this way.
            chkEnableSecValidation_CheckedChanged(Nothing, Nothing)
        End If
        ' Cleared only after every assignment, so later clicks count as user edits again.
        m_bFillingFields = False
    End Sub
    ''' <summary>
    ''' Raised with True on user edits. This class never raises it with False.
    ''' </summary>
    Public Event SetRecordDirty(bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty
    ''' <summary>
    ''' A single handler for every checkbox on the page, used only to report that the profile has
    ''' been edited.
    ''' </summary>
    Private Sub RdFunctionalitiesSettingsChanged(sender As Object, e As EventArgs) Handles chkEncryptHHDatabase.CheckedChanged,
        chkEncryptWPassword.CheckedChanged, chkSmartcardEnabled.CheckedChanged, chkUseBarcode.CheckedChanged, chkEnableBiometric.CheckedChanged,
        chkShowSearchUsers.CheckedChanged, chkEnableLiveStream.CheckedChanged, chkEnableVisitorEntry.CheckedChanged, chkEnableIrisLookup.CheckedChanged,
        chkEnableFingerPrint.CheckedChanged, chkEnableActivityPhotos.CheckedChanged, chkEnableOccupancyView.CheckedChanged, chkEnableActivityView.CheckedChanged,
        chkEnableEvents.CheckedChanged, chkEnableFreedom.CheckedChanged, chkEnableEnrollment.CheckedChanged, chkEnableMuster.CheckedChanged, chkEnableEntryExit.CheckedChanged,
        chkEnableVerification.CheckedChanged, chkEnableAutoEntry.CheckedChanged, chkDisableReaderLogin.CheckedChanged, chkAutoSearchEntryExitVerify.CheckedChanged,
        chkDisableLauncher.CheckedChanged, chkEnableGrabba.CheckedChanged, chkUseOcrScan.CheckedChanged, chkActivityOnGuardLoginOut.CheckedChanged,
        chkEnableFormFieldOnEntry.CheckedChanged, chkEnableFormFieldOnExit.CheckedChanged, chkEnableMultiUserEntryExit.CheckedChanged, chkEnableMultiUserTemperatureScan.CheckedChanged,
        chkEnableExtDevSetup.CheckedChanged, chkEnableEntryExitItem.CheckedChanged, chkReaderLoginByGroup.CheckedChanged, chkEnableLocationTracking.CheckedChanged, chkEnableZKTecoFaceLookup.CheckedChanged,
        chkOverrideDeniedAccessInEvents.CheckedChanged, chkConfirmReaderLogout.CheckedChanged, chkUseMrzScan.CheckedChanged, chkShowSearchFilter.CheckedChanged, chkEnableVehicleMultiScan.CheckedChanged,
        chkEnableLiveValidation.CheckedChanged
        ' Events that arrive during LoadReaderProfile are ignored, so loading a profile never
        ' marks it dirty.
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub
    ''' <summary>
    ''' Disabling reader login greys out login-by-group and confirm-logout. Their checked values are
    ''' kept and still saved by SaveReaderProfile.
    ''' </summary>
    Private Sub chkDisableReaderLogin_CheckedChanged(sender As Object, e As EventArgs) Handles chkDisableReaderLogin.CheckedChanged
        chkReaderLoginByGroup.Enabled = Not chkDisableReaderLogin.Checked
        chkConfirmReaderLogout.Enabled = Not chkDisableReaderLogin.Checked
    End Sub

    ''' <summary>
    ''' Shows the live-validation node only while live validation is checked. Adding is guarded by
    ''' the name-keyed lookup, and removing by ndReaderProfile.Nodes.
    ''' </summary>
    Private Sub chkEnableLiveValidation_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableLiveValidation.CheckedChanged
        If CType(sender, CheckBox).Checked Then
            If Not frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Contains(frmSettings1.ndRdLiveValidation) Then frmSettings1.trvSettings.Nodes(frmSettings1.ndReaderProfile.Name).Nodes.Add(frmSettings1.ndRdLiveValidation)
        Else
            If frmSettings1.ndReaderProfile.Nodes.Contains(frmSettings1.ndRdLiveValidation) Then frmSettings1.ndReaderProfile.Nodes.Remove(frmSettings1.ndRdLiveValidation)
        End If
    End Sub
End Class
