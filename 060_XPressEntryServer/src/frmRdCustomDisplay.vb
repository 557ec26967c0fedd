' Windows Forms panel for editing a reader profile's display settings: result time, logo, two
' custom display SQL texts, status messages, text size, name order, small images, scan history
' limit and gender filter. The host calls LoadReaderProfile to copy a ReaderProfileData into the
' controls, and SaveReaderProfile to copy the controls back. While loading, m_bFillingFields is
' set so the change handlers do not raise SetRecordDirty; edits made afterwards do raise it. The
' custom SQL text is escaped on save and unescaped on load, and a test button runs either SQL for
' a user found by the name typed in.
#Region "Imports"
Imports System.Data.Common
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.RFID
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models
#End Region

''' <summary>
''' The host talks to this panel only through ISubReaderProfileSettings: it calls LoadReaderProfile
''' and SaveReaderProfile and listens for SetRecordDirty.
''' </summary>
Public Class frmRdCustomDisplay
    Implements ISubReaderProfileSettings

#Region "Constants"
    ''' <summary>
    ''' Text placed in the first SQL box when its checkbox is ticked while empty, or when the
    ''' default button is pressed. SCANNED_BADGE_NO sits inside the quoted literal, so the query
    ''' returns it as plain text.
    ''' </summary>
    Public Const DEFAULT_CUSTOM_DISPLAY_SQL_1 As String = "SELECT IFNULL(first_name,'') || ' ' || IFNULL(last_name,'') || ' (SCANNED_BADGE_NO)' " &
                                                            " FROM users"


#End Region

#Region "Form Variables"
    Private m_bRecordDirty As Boolean = False
    Private m_bAddingRecord As Boolean = False
    Private m_frmBadgeLayoutPreview As frmBadgeLayoutPreview = Nothing
    ''' <summary>
    ''' True only while LoadReaderProfile is copying values into controls, so change events caused
    ''' by that copy are not reported as user edits.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    ''' <summary>
    ''' One dialog is reused for each logo pick.
    ''' </summary>
    Private OpenFileDialog2 As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
#End Region

#Region "Form Events"


    ''' <summary>
    ''' trigger when there been edit in field we want to check for
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

#End Region


    ''' <summary>
    ''' Common path for reporting a user edit; it stays quiet during loading.
    ''' </summary>
    Private Sub SetRecordDirtyLocal()

        If m_bFillingFields = True Then Exit Sub

        RaiseEvent SetRecordDirty(True)

    End Sub

    ''' <summary>
    ''' Builds the default second SQL: the user's first and last name, then the values of up to four
    ''' users_udfs rows, all joined by the x'0d0a' literal. LIMIT 1 OFFSET n picks the n-th row for
    ''' SCANNED_USER_ID, and IFNULL turns a missing row into an empty string, so a user with two UDF
    ''' values yields the name, two values and two empty parts. A new string is returned on each
    ''' call.
    ''' </summary>
    Private Function ReplaceCustomDisplaySQL2() As String

        ReplaceCustomDisplaySQL2 = "SELECT (first_name || ' ' || last_name || x'0d0a' ||" &
            "IFNULL((SELECT CASE WHEN uu.value Is NULL THEN '' ELSE uu.value END as udf_1_value FROM users_udfs uu WHERE uu.user_id = SCANNED_USER_ID LIMIT 1 OFFSET 0),'')" & " || x'0d0a' || " & vbCrLf &
            "IFNULL((SELECT CASE WHEN uu.value Is NULL THEN '' ELSE uu.value END as udf_2_value FROM users_udfs uu WHERE uu.user_id = SCANNED_USER_ID LIMIT 1 OFFSET 1),'')" & " || x'0d0a' || " & vbCrLf &
            "IFNULL((SELECT CASE WHEN uu.value Is NULL THEN '' ELSE uu.value END as udf_3_value FROM users_udfs uu WHERE uu.user_id = SCANNED_USER_ID LIMIT 1 OFFSET 2),'')" & " || x'0d0a' || " & vbCrLf &
            "IFNULL((SELECT CASE WHEN uu.value Is NULL THEN '' ELSE uu.value END as udf_4_value FROM users_udfs uu WHERE uu.user_id = SCANNED_USER_ID LIMIT 1 OFFSET 3),'')) " & vbCrLf &
            "FROM users WHERE users.id = SCANNED_USER_ID"

    End Function

    ''' <summary>
    ''' Copies every control value into profileObj; updateCommand is not used here.
    ''' </summary>
    Public Sub SaveReaderProfile(ByVal updateCommand As DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

        profileObj.result_display_time = txtReaderResultDisplayTime.Text
        profileObj.display_images = chkReaderDisplayImages.Checked
        profileObj.use_logo_file = chkReaderUseLogoFile.Checked
        ' CInt throws on empty or non-numeric text, so the logo height box must hold a number when
        ' saving.
        profileObj.logo_height = CInt(txtReaderLogoHeight.Text)

        ' The logo is always stored as BMP bytes whatever format it was loaded from; an empty
        ' array is stored when the logo is switched off or no image is shown.
        If chkReaderUseLogoFile.Checked Then
            If Me.picReaderLogo.Image IsNot Nothing Then
                Dim ms As New IO.MemoryStream
                Me.picReaderLogo.Image.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp)
                profileObj.logo_file = ms.ToArray
            Else
                profileObj.logo_file = New Byte() {}
            End If
        Else
            profileObj.logo_file = New Byte() {}
        End If

        profileObj.custom_display_sql1_enabled = Me.chkCustomDisplaySQL1.Checked
        profileObj.custom_display_sql2_enabled = Me.chkCustomDisplaySQL2.Checked
        ' The SQL text is stored with CR, LF, comma and apostrophe replaced by numeric entities,
        ' so "a,'b'" is saved as "a&#44;&#39;b&#39;". LoadReaderProfile reverses these same four
        ' replacements, so both lists must change together.
        profileObj.custom_display_sql1 = txtCustomDisplaySQL1.Text.Replace(vbCr, "&#13;").Replace(vbLf, "&#10;").Replace(",", "&#44;").Replace("'", "&#39;")
        profileObj.custom_display_sql2 = txtCustomDisplaySQL2.Text.Replace(vbCr, "&#13;").Replace(vbLf, "&#10;").Replace(",", "&#44;").Replace("'", "&#39;")

        profileObj.status_access_granted_entry = Me.txtStatusAccessGrantedEntry.Text
        profileObj.status_access_granted_exit = Me.txtStatusAccessGrantedExit.Text
        profileObj.status_access_denied = Me.txtStatusAccessDenied.Text
        profileObj.status_user_not_found = Me.txtStatusUserNotFound.Text
        profileObj.status_anti_passback = Me.txtStatusAntiPassback.Text
        profileObj.status_soft_anti_passback = Me.txtStatusSoftAntiPassback.Text
        profileObj.custom_present_badge = Me.txtPresentBadge.Text

        profileObj.use_text_size = Me.chkTextSize.Checked
        profileObj.text_size = Me.nudTextSize.Value
        profileObj.first_name_first = Me.rdFirstNameFirst.Checked
        profileObj.last_name_first = Me.rdLastNameFirst.Checked

        profileObj.enable_small_img = Me.chkEnableSmallImg.Checked
        profileObj.small_img_size = Me.nudSmallImgSize.Value

        ' An unticked box saves zero. On load, zero leaves the box unticked and the spinner shows
        ' the default of 30.
        profileObj.max_scan_history_count = If(Me.chkMaxScanHistoryCount.Checked, Me.nudMaxScanHistoryCount.Value, Decimal.Zero)

        profileObj.enable_gender_filter = Me.chkReaderEnableGenderFilter.Checked
    End Sub

    ''' <summary>
    ''' Sets m_bFillingFields for the whole copy and clears it at the end, so none of the handlers
    ''' wired to these controls mark the record dirty. drProfile is not read.
    ''' </summary>
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        Dim iSize As Integer
        Dim iMaxScanHistoryCount As Integer

        m_bFillingFields = True

        Me.chkCustomDisplaySQL1.Checked = NullToBoolean(profileObj.custom_display_sql1_enabled)
        Me.txtCustomDisplaySQL1.Enabled = chkCustomDisplaySQL1.Checked

        Me.chkCustomDisplaySQL2.Checked = NullToBoolean(profileObj.custom_display_sql2_enabled)
        Me.txtCustomDisplaySQL2.Enabled = chkCustomDisplaySQL2.Checked

        Me.chkReaderUseLogoFile.Checked = profileObj.use_logo_file
        Me.chkReaderDisplayImages.Checked = profileObj.display_images
        Me.txtReaderResultDisplayTime.Text = profileObj.result_display_time

        Me.txtReaderLogoHeight.Text = CStr(profileObj.logo_height)

        ' The old image is disposed before replacement so its bitmap is released. Empty or
        ' undecodable bytes leave the picture box empty instead of failing the load.
        If profileObj.logo_file IsNot DBNull.Value Then
            Try
                Dim logo() As Byte = profileObj.logo_file

                If Me.picReaderLogo.Image IsNot Nothing Then Me.picReaderLogo.Image.Dispose()
                If logo IsNot Nothing AndAlso logo.Length > 0 Then
                    ' The stream is kept open for the Bitmap, since GDI+ reads from it while the
                    ' image is in use.
                    Dim ms As New System.IO.MemoryStream(logo)
                    Me.picReaderLogo.Image = New Bitmap(ms)
                Else
                    Me.picReaderLogo.Image = Nothing
                End If
            Catch ex As Exception
                Me.picReaderLogo.Image = Nothing
            End Try
        Else
            If Me.picReaderLogo.Image IsNot Nothing Then Me.picReaderLogo.Image.Dispose()
            Me.picReaderLogo.Image = Nothing
        End If

        Me.txtStatusAccessGrantedExit.Text = NullToString(profileObj.status_access_granted_exit, "")
        Me.txtStatusAccessGrantedEntry.Text = NullToString(profileObj.status_access_granted_entry, "")
        Me.txtStatusAccessDenied.Text = NullToString(profileObj.status_access_denied, "")
        Me.txtStatusUserNotFound.Text = NullToString(profileObj.status_user_not_found, "")
        Me.txtStatusAntiPassback.Text = NullToString(profileObj.status_anti_passback, "")
        Me.txtStatusSoftAntiPassback.Text = NullToString(profileObj.status_soft_anti_passback, "")
        Me.txtPresentBadge.Text = NullToString(profileObj.custom_present_badge, "")
        ' Reverses the four replacements made in SaveReaderProfile so the user sees the original
        ' SQL with its line breaks, commas and apostrophes.
        Me.txtCustomDisplaySQL1.Text = NullToString(profileObj.custom_display_sql1, "").Replace("&#13;", vbCr).Replace("&#10;", vbLf).Replace("&#44;", ",").Replace("&#39;", "'")
        Me.txtCustomDisplaySQL2.Text = NullToString(profileObj.custom_display_sql2, "").Replace("&#13;", vbCr).Replace("&#10;", vbLf).Replace("&#44;", ",").Replace("&#39;", "'")
        Me.chkTextSize.Checked = NullToBoolean(profileObj.use_text_size)
        ' The box is ticked only when the stored count is non-empty; SaveReaderProfile writes zero
        ' for an unticked box.
        Me.chkMaxScanHistoryCount.Checked = NullToBoolean(profileObj.max_scan_history_count <> Nothing)

        ' Visibility is set here as well as in the checkbox handlers because CheckedChanged does
        ' not fire when the loaded value equals the current one.
        If chkTextSize.Checked = True Then
            nudTextSize.Visible = True
        Else
            nudTextSize.Visible = False
        End If

        If chkMaxScanHistoryCount.Checked = True Then
            nudMaxScanHistoryCount.Visible = True
        Else
            nudMaxScanHistoryCount.Visible = False
        End If

        iSize = NullToInteger(profileObj.text_size, -1)
        iMaxScanHistoryCount = NullToInteger(profileObj.max_scan_history_count, -1)

        ' Missing or non-positive values fall back to defaults: a stored text size of 0 shows 20,
        ' and a stored history count of -1 or 0 shows 30.
        If iSize <= 0 Then iSize = 20
        Me.nudTextSize.Value = iSize

        If iMaxScanHistoryCount <= 0 Then iMaxScanHistoryCount = 30
        Me.nudMaxScanHistoryCount.Value = iMaxScanHistoryCount

        Me.rdFirstNameFirst.Checked = NullToBoolean(profileObj.first_name_first)
        Me.rdLastNameFirst.Checked = NullToBoolean(profileObj.last_name_first)

        ' Repairs a profile that uses a logo but has no stored height, by taking the image height
        ' capped at 400: a 250 px logo gives "250", a 600 px logo gives "400". Because
        ' m_bFillingFields is still True this change does not mark the record dirty, hence the
        ' message asking the user to save.
        If Me.chkReaderUseLogoFile.Checked AndAlso
            Val(Me.txtReaderLogoHeight.Text) <= 0.0 AndAlso
           Me.picReaderLogo.Image IsNot Nothing Then
            If (Me.picReaderLogo.Image.Height <= 400) Then
                Me.txtReaderLogoHeight.Text = CStr(Me.picReaderLogo.Image.Height)
            Else
                Me.txtReaderLogoHeight.Text = CStr(400)
            End If
            MsgBox("Logo height has been added. Please save.")
        End If

        Me.chkEnableSmallImg.Checked = profileObj.enable_small_img
        Me.nudSmallImgSize.Enabled = Me.chkEnableSmallImg.Checked
        ' The spinner is enabled to match the checkbox before its value is set.
        Me.nudSmallImgSize.Value = profileObj.small_img_size

        ' The global setting controls only whether the gender group is shown; the filter value is
        ' loaded either way and saved from the checkbox.
        If g_Settings.EnableGenderField = True Then
            'visibility is the only difference
            Me.grpReaderGender.Visible = True
        Else
            Me.grpReaderGender.Visible = False
        End If

        Me.chkReaderEnableGenderFilter.Checked = profileObj.enable_gender_filter

        ' Change events after this point are treated as user edits.
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Shows the file dialog and, on OK, replaces the logo, fills the height box and marks the
    ''' record dirty.
    ''' </summary>
    Private Sub btnOpenLogo_Click(sender As Object, e As EventArgs) Handles btnOpenLogo.Click
        OpenFileDialog2.FileName = "*.gif"
        OpenFileDialog2.Title = "Select Logo"
        OpenFileDialog2.Filter = "Images (*.BMP;*.JPG;*.GIF)|*.BMP;*.JPG;*.GIF| All files (*.*)|*.*"
        If (OpenFileDialog2.ShowDialog(Me) = DialogResult.OK) Then
            Dim oldLogo As Image = Me.picReaderLogo.Image
            ' Copying into a new Bitmap inside Using lets the file be closed at once, since a
            ' Bitmap made from a file keeps that file open while it lives.
            Using fileLogo As New Bitmap(OpenFileDialog2.FileName.ToString)
                Me.picReaderLogo.Image = New Bitmap(fileLogo)
            End Using
            ' The previous image is disposed only after the picture box holds the new one.
            If oldLogo IsNot Nothing Then oldLogo.Dispose()
            Me.txtReaderLogoHeight.Text = CStr(Me.picReaderLogo.Image.Height)
            ' Heights above 400 are capped: a 520 px image sets the height box to "400" and warns
            ' the user.
            If (Me.picReaderLogo.Image.Height > 400) Then
                Me.txtReaderLogoHeight.Text = CStr(400)
                MsgBox("Please select an image with height < 400px to avoid size shrinking.")
            End If
            SetRecordDirtyLocal()
        End If
    End Sub

    Private Sub chkCustomDisplaySQL1_CheckedChanged(sender As Object, e As EventArgs)

        If (m_bFillingFields = True) Then Exit Sub

        Dim bEnabled As Boolean

        SetRecordDirtyLocal()

        bEnabled = False

        If chkCustomDisplaySQL1.Checked Then
            If txtCustomDisplaySQL1.Text = "" Then
                txtCustomDisplaySQL1.Text = DEFAULT_CUSTOM_DISPLAY_SQL_1
            End If
            bEnabled = True
        Else
            bEnabled = False
        End If

        txtCustomDisplaySQL1.Enabled = bEnabled

    End Sub

    Private Sub chkCustomDisplaySQL2_CheckedChanged(sender As Object, e As EventArgs)

        If (m_bFillingFields = True) Then Exit Sub

        Dim bEnabled As Boolean

        SetRecordDirtyLocal()

        bEnabled = False

        If chkCustomDisplaySQL2.Checked Then
            If txtCustomDisplaySQL2.Text = "" Then
                txtCustomDisplaySQL2.Text = ReplaceCustomDisplaySQL2()
            End If
            bEnabled = True
        Else
            bEnabled = False
        End If

        txtCustomDisplaySQL2.Enabled = bEnabled

    End Sub

    ''' <summary>
    ''' Handles both test buttons; sender selects which SQL box is run through MakeMessage with a
    ''' sample user id, and the result or the exception message is shown in lblCustomSQLTest.
    ''' </summary>
    Private Sub btnTestCustomDisplay_Click(sender As Object, e As EventArgs) Handles btnCustomSQLTestPrimary.Click, btnCustomSQLTestSecondary.Click
        Dim lTestUserId As Integer = -1
        Dim sFirstName As String
        Dim sSurname As String
        Dim sSql As String = ""
        Dim sName As String

        sName = Me.txtCustomUser.Text

        ' The typed name is split on spaces: the first word is matched against first_name and the
        ' second against last_name, each as a prefix. Apostrophes are doubled so they stay inside
        ' the SQL literal, so "Ann O'Neil" becomes 'Ann%' and 'O''Neil%'.
        Dim arrSplit() As String = sName.Split(" ")

        If Me.txtCustomUser.Text.Trim <> "" Then
            sFirstName = arrSplit(0).Replace("'", "''")

            ' With only one word, arrSplit(1) throws IndexOutOfRangeException and the Catch builds
            ' a query matching that word against either name column.
            Try
                sSurname = arrSplit(1).Replace("'", "''")

                ' MySQL limits rows with LIMIT 1, other connections with TOP 1.
                If g_iConnType = DB_TYPES.mySql Then
                    sSql = "SELECT id FROM users WHERE (first_name LIKE 'XXX%') AND (last_name LIKE 'YYY%') AND (deleted_at IS NULL) LIMIT 1"
                    sSql = sSql.Replace("XXX", sFirstName)
                    sSql = sSql.Replace("YYY", sSurname)
                Else
                    sSql = "SELECT TOP 1 id FROM users WHERE (first_name LIKE 'XXX%') AND (last_name LIKE 'YYY%') AND (deleted_at IS NULL)"
                    sSql = sSql.Replace("XXX", sFirstName)
                    sSql = sSql.Replace("YYY", sSurname)
                End If

            Catch ex As Exception
                If g_iConnType = DB_TYPES.mySql Then
                    sSql = "SELECT id FROM users WHERE ((first_name LIKE 'XXX%') || (last_name LIKE 'XXX%')) AND (deleted_at IS NULL) LIMIT 1"
                    sSql = sSql.Replace("XXX", sFirstName)
                Else
                    sSql = "SELECT TOP 1 id FROM users WHERE ((first_name LIKE 'XXX%') OR (last_name LIKE 'XXX%')) AND (deleted_at IS NULL)"
                    sSql = sSql.Replace("XXX", sFirstName)
                End If
            End Try

            lTestUserId = ExecuteScalarQuery(sSql, "", Nothing, Nothing, "")
        End If

        ' When no name was typed or the id is still -1, any user that is not deleted is used for
        ' the test.
        If lTestUserId = -1 Then
            If g_iConnType = DB_TYPES.mySql Then
                sSql = "SELECT id FROM users WHERE deleted_at IS NULL LIMIT 1"
            Else
                sSql = "SELECT TOP 1 id FROM users WHERE deleted_at IS NULL"
            End If
            lTestUserId = ExecuteScalarQuery(sSql, "", Nothing, Nothing, "")
        End If

        Dim strMessage As String = ""
        Try
            If sender Is btnCustomSQLTestPrimary Then
                strMessage = MakeMessage(lTestUserId, txtCustomDisplaySQL1.Text)
            Else
                strMessage = MakeMessage(lTestUserId, txtCustomDisplaySQL2.Text)
            End If
        Catch ex As Exception
            strMessage = ex.Message
        End Try
        lblCustomSQLTest.Text = strMessage
    End Sub

    ''' <summary>
    ''' Overwrites both SQL boxes with their defaults whether or not their checkboxes are ticked;
    ''' the resulting TextChanged events mark the record dirty.
    ''' </summary>
    Private Sub btnCustomSQLDefault_Click(sender As Object, e As EventArgs) Handles btnCustomSQLDefault.Click
        txtCustomDisplaySQL1.Text = DEFAULT_CUSTOM_DISPLAY_SQL_1
        txtCustomDisplaySQL2.Text = ReplaceCustomDisplaySQL2
    End Sub

    ''' <summary>
    ''' Marks the record dirty when either SQL text or the two access-granted texts change outside
    ''' loading.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtCustomDisplaySQL1.TextChanged, txtCustomDisplaySQL2.TextChanged, txtStatusAccessGrantedEntry.TextChanged, txtStatusAccessGrantedExit.TextChanged
        If m_bFillingFields = True Then Exit Sub

        RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' Ticking the box with an empty text fills in the default SQL and enables editing. Unticking
    ''' only disables the box; its text is kept and still saved.
    ''' </summary>
    Private Sub chkCustomDisplaySQL1_CheckedChanged_1(sender As Object, e As EventArgs) Handles chkCustomDisplaySQL1.CheckedChanged
        If (m_bFillingFields = True) Then Exit Sub

        Dim bEnabled As Boolean

        SetRecordDirtyLocal()

        bEnabled = False

        If chkCustomDisplaySQL1.Checked Then
            If txtCustomDisplaySQL1.Text = "" Then
                txtCustomDisplaySQL1.Text = DEFAULT_CUSTOM_DISPLAY_SQL_1
            End If
            bEnabled = True
        Else
            bEnabled = False
        End If

        txtCustomDisplaySQL1.Enabled = bEnabled
    End Sub


    ''' <summary>
    ''' Same rule as the first SQL checkbox, with ReplaceCustomDisplaySQL2 as the default text.
    ''' </summary>
    Private Sub chkCustomDisplaySQL2_CheckedChanged_1(sender As Object, e As EventArgs) Handles chkCustomDisplaySQL2.CheckedChanged
        If (m_bFillingFields = True) Then Exit Sub

        Dim bEnabled As Boolean

        SetRecordDirtyLocal()

        bEnabled = False

        If chkCustomDisplaySQL2.Checked Then
            If txtCustomDisplaySQL2.Text = "" Then
                txtCustomDisplaySQL2.Text = ReplaceCustomDisplaySQL2()
            End If
            bEnabled = True
        Else
            bEnabled = False
        End If
        txtCustomDisplaySQL2.Enabled = bEnabled
    End Sub

    ''' <summary>
    ''' On screens reporting a vertical DPI above 130 the layout panel keeps its own size instead of
    ''' filling the form; otherwise it fills the form.
    ''' </summary>
    Private Sub setControlDock()
        Using g As Graphics = Me.CreateGraphics
            If g.DpiY > 130 Then
                Me.TableLayoutPanel1.Dock = DockStyle.None
            Else
                Me.TableLayoutPanel1.Dock = DockStyle.Fill
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The dock choice is made once, when the form loads.
    ''' </summary>
    Private Sub frmRdCustomDisplay_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.setControlDock
    End Sub

    ''' <summary>
    ''' Shared handler that marks the record dirty for the remaining settings controls. It exits
    ''' during loading, so only user edits count.
    ''' </summary>
    Private Sub chkReaderDisplayImages_CheckedChanged(sender As Object, e As EventArgs) Handles _
        chkReaderDisplayImages.CheckedChanged,
        chkReaderUseLogoFile.CheckedChanged,
        txtReaderResultDisplayTime.TextChanged,
        txtReaderLogoHeight.TextChanged,
        nudTextSize.ValueChanged,
        chkTextSize.CheckedChanged,
        rdFirstNameFirst.CheckedChanged,
        rdLastNameFirst.CheckedChanged,
        txtStatusUserNotFound.TextChanged,
        txtStatusAccessDenied.TextChanged,
        txtStatusSoftAntiPassback.TextChanged,
        txtStatusAntiPassback.TextChanged,
        txtPresentBadge.TextChanged,
        chkEnableSmallImg.CheckedChanged,
        nudMaxScanHistoryCount.ValueChanged,
        chkMaxScanHistoryCount.CheckedChanged,
        chkReaderEnableGenderFilter.CheckedChanged
        If (m_bFillingFields = True) Then Exit Sub

        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' Runs during loading as well, since it only changes visibility and does not mark the record
    ''' dirty.
    ''' </summary>
    Private Sub chkTextSize_CheckedChanged(sender As Object, e As EventArgs) Handles chkTextSize.CheckedChanged
        If chkTextSize.Checked = True Then
            nudTextSize.Visible = True
        Else
            nudTextSize.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the history count spinner only while its limit is switched on.
    ''' </summary>
    Private Sub chkUseMaxScanCount_CheckedChanged(sender As Object, e As EventArgs) Handles chkMaxScanHistoryCount.CheckedChanged
        If chkMaxScanHistoryCount.Checked = True Then
            nudMaxScanHistoryCount.Visible = True
        Else
            nudMaxScanHistoryCount.Visible = False
        End If
    End Sub

    Private Sub txtTextSize_KeyPress(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso
         Not Char.IsDigit(e.KeyChar) AndAlso
         e.KeyChar <> "." Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The size spinner can be edited only while small images are enabled; its value is still saved
    ''' when disabled.
    ''' </summary>
    Private Sub chkEnableSmallImg_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableSmallImg.CheckedChanged
        Me.nudSmallImgSize.Enabled = Me.chkEnableSmallImg.Checked
    End Sub
End Class
