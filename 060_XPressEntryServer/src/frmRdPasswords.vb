' Edits a reader profile's password settings: one setup password, fourteen feature passwords and
' fourteen matching "need password" check boxes. LoadReaderProfile copies a ReaderProfileData
' object into the controls, and SaveReaderProfile copies the controls back into it. While loading,
' m_bFillingFields is set, so the shared change handler does not raise SetRecordDirty for values
' the code sets itself. The show-passwords check box switches masking on every password box at
' once.
Imports System.Data.Common
Imports Ralvaria.Controls
Imports Ralvaria.Models

Public Class frmRdPasswords
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Within this class it is raised only with True, from SettingsChanged, when the user edits a
    ''' field.
    ''' </summary>
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' True only while LoadReaderProfile fills the controls, so that programmatic TextChanged and
    ''' CheckedChanged events are not reported as user edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    ''' <summary>
    ''' Copies each box's Text as entered, whatever the masking state, because PasswordChar only
    ''' changes how the text is displayed. A password is stored even when its need flag is
    ''' unchecked.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        'setup password----
        profileObj.setup_password = txtReaderSetupPassword.Text

        'Need Password Flags--------
        profileObj.pass_set_door = txtPasswordSetDoor.Text
        profileObj.pass_lock_mode = txtPasswordLockMode.Text
        profileObj.pass_occupancy = txtPasswordOccupancy.Text
        profileObj.pass_activity = txtPasswordActivity.Text
        profileObj.pass_entry_exit = txtPasswordEntryExit.Text
        profileObj.pass_muster = txtPasswordMuster.Text
        profileObj.pass_verification = txtPasswordVerification.Text
        profileObj.pass_enroll = txtPasswordEnroll.Text
        profileObj.pass_set_zone = txtPasswordSetZone.Text
        profileObj.pass_freedom = txtPasswordFreedom.Text
        profileObj.pass_search_users = txtPasswordSearchUsers.Text
        profileObj.pass_settings = txtPasswordSettings.Text
        profileObj.pass_exit_app = txtPasswordExitingApp.Text
        profileObj.pass_lockscreen = txtPasswordLockscreen.Text

        ' Each flag is stored on its own, so a checked flag with an empty password box is saved
        ' exactly as it stands.
        profileObj.need_pass_set_door = chkNeedPassSetDoor.Checked
        profileObj.need_pass_lock_mode = chkNeedPassLockMode.Checked
        profileObj.need_pass_occupancy = chkNeedPassOccupancy.Checked
        profileObj.need_pass_activity = chkNeedPassActivity.Checked
        profileObj.need_pass_entry_exit = chkNeedPassEntryExit.Checked
        profileObj.need_pass_muster = chkNeedPassMuster.Checked
        profileObj.need_pass_verification = chkNeedPassVerification.Checked
        profileObj.need_pass_enroll = chkNeedPassEnroll.Checked
        profileObj.need_pass_set_zone = chkNeedPassSetZone.Checked
        profileObj.need_pass_freedom = chkNeedPassFreedom.Checked
        profileObj.need_pass_search_users = chkNeedPassSearchUsers.Checked
        profileObj.need_pass_settings = chkNeedPassSettings.Checked
        profileObj.need_pass_exit_app = chkNeedPassExitApp.Checked
        profileObj.need_pass_lockscreen = chkNeedPassLockscreen.Checked
    End Sub

    ''' <summary>
    ''' Sets the guard flag before touching any control, fills the flags and passwords, and clears
    ''' the guard at the end. Because SettingsChanged stays silent throughout, a freshly loaded
    ''' profile is not marked dirty.
    ''' </summary>
    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        m_bFillingFields = True
        ' Each load starts with the passwords masked. If the box is already unchecked, setting
        ' Checked to False raises no CheckedChanged event, so the handler is called directly on
        ' the next line to apply the mask in every case.
        chkShowPasswords.Checked = False
        chkShowPasswords_CheckedChanged(Nothing, Nothing)

        'setup password
        txtReaderSetupPassword.Text = profileObj.setup_password

        'Need Password Flags-------
        chkNeedPassSetDoor.Checked = profileObj.need_pass_set_door
        chkNeedPassLockMode.Checked = profileObj.need_pass_lock_mode
        chkNeedPassOccupancy.Checked = profileObj.need_pass_occupancy
        chkNeedPassActivity.Checked = profileObj.need_pass_activity
        chkNeedPassEntryExit.Checked = profileObj.need_pass_entry_exit
        chkNeedPassMuster.Checked = profileObj.need_pass_muster
        chkNeedPassVerification.Checked = profileObj.need_pass_verification
        chkNeedPassEnroll.Checked = profileObj.need_pass_enroll
        chkNeedPassSetZone.Checked = profileObj.need_pass_set_zone
        chkNeedPassFreedom.Checked = profileObj.need_pass_freedom
        chkNeedPassSearchUsers.Checked = profileObj.need_pass_search_users
        chkNeedPassSettings.Checked = profileObj.need_pass_settings
        chkNeedPassExitApp.Checked = profileObj.need_pass_exit_app
        chkNeedPassLockscreen.Checked = profileObj.need_pass_lockscreen

        'Passwords------------
        txtPasswordSetDoor.Text = profileObj.pass_set_door
        txtPasswordLockMode.Text = profileObj.pass_lock_mode
        txtPasswordOccupancy.Text = profileObj.pass_occupancy
        txtPasswordActivity.Text = profileObj.pass_activity
        txtPasswordEntryExit.Text = profileObj.pass_entry_exit
        txtPasswordMuster.Text = profileObj.pass_muster
        txtPasswordVerification.Text = profileObj.pass_verification
        txtPasswordEnroll.Text = profileObj.pass_enroll
        txtPasswordSetZone.Text = profileObj.pass_set_zone
        txtPasswordFreedom.Text = profileObj.pass_freedom
        txtPasswordSearchUsers.Text = profileObj.pass_search_users
        txtPasswordSettings.Text = profileObj.pass_settings
        txtPasswordExitingApp.Text = profileObj.pass_exit_app
        txtPasswordLockscreen.Text = profileObj.pass_lockscreen

        ' This line runs only if every assignment above succeeds, because nothing wraps them in
        ' Try/Finally. Until it runs, edits raise no dirty event.
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Sets one mask character and applies it to all fifteen password boxes, the setup password
    ''' included. sender and e are not read, which lets LoadReaderProfile call it with Nothing. For
    ''' example, when checked the character stays vbNullChar, so the text shows plainly; when
    ''' unchecked it is "*", so each character shows as an asterisk.
    ''' </summary>
    Private Sub chkShowPasswords_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPasswords.CheckedChanged
        Dim iPasswordChar As Char = vbNullChar
        If chkShowPasswords.Checked = False Then iPasswordChar = "*"c

        txtReaderSetupPassword.PasswordChar = iPasswordChar
        txtPasswordSetDoor.PasswordChar = iPasswordChar
        txtPasswordLockMode.PasswordChar = iPasswordChar
        txtPasswordOccupancy.PasswordChar = iPasswordChar
        txtPasswordActivity.PasswordChar = iPasswordChar
        txtPasswordEntryExit.PasswordChar = iPasswordChar
        txtPasswordMuster.PasswordChar = iPasswordChar
        txtPasswordVerification.PasswordChar = iPasswordChar
        txtPasswordEnroll.PasswordChar = iPasswordChar
        txtPasswordSetZone.PasswordChar = iPasswordChar
        txtPasswordFreedom.PasswordChar = iPasswordChar
        txtPasswordSearchUsers.PasswordChar = iPasswordChar
        txtPasswordSettings.PasswordChar = iPasswordChar
        txtPasswordExitingApp.PasswordChar = iPasswordChar
        txtPasswordLockscreen.PasswordChar = iPasswordChar

    End Sub


    ''' <summary>
    ''' One handler serves every password box and every need-password check box. Three check boxes
    ''' are wired through CheckStateChanged instead of CheckedChanged; for a two-state check box,
    ''' both events fire on each toggle.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles _
        txtPasswordSetZone.TextChanged,
        txtPasswordFreedom.TextChanged,
        txtPasswordEnroll.TextChanged,
        txtPasswordVerification.TextChanged,
        txtPasswordMuster.TextChanged,
        txtPasswordEntryExit.TextChanged,
        txtPasswordActivity.TextChanged,
        txtPasswordOccupancy.TextChanged,
        txtReaderSetupPassword.TextChanged,
        txtPasswordSetDoor.TextChanged,
        txtPasswordSearchUsers.TextChanged,
        txtPasswordSettings.TextChanged,
        txtPasswordExitingApp.TextChanged,
        txtPasswordLockscreen.TextChanged,
        txtPasswordLockMode.TextChanged,
        chkNeedPassSetZone.CheckedChanged,
        chkNeedPassFreedom.CheckedChanged,
        chkNeedPassEnroll.CheckedChanged,
        chkNeedPassVerification.CheckedChanged,
        chkNeedPassMuster.CheckedChanged,
        chkNeedPassEntryExit.CheckedChanged,
        chkNeedPassActivity.CheckedChanged,
        chkNeedPassOccupancy.CheckedChanged,
        chkNeedPassSetDoor.CheckedChanged,
        chkNeedPassSearchUsers.CheckedChanged,
        chkNeedPassSettings.CheckStateChanged,
        chkNeedPassExitApp.CheckStateChanged,
        chkNeedPassLockscreen.CheckStateChanged,
        chkNeedPassLockMode.CheckedChanged
        ' For example, typing in txtPasswordMuster raises TextChanged with the guard False, so
        ' SetRecordDirty(True) is raised. The same change made during LoadReaderProfile raises
        ' nothing.
        If m_bFillingFields = False Then RaiseEvent SetRecordDirty(True)
    End Sub

End Class
