' Edits the badge, barcode, OCR, UHF and FASC-N parts of a reader profile through the form's
' controls, copying them to and from a ReaderProfileData object. LoadReaderProfile rebuilds both
' regex combo boxes and fills the controls while m_bFillingFields is set. It maps each stored
' regex back to a preset entry or to Custom. SaveReaderProfile turns the combo selections and
' controls back into profile fields. The SelectedIndexChanged handlers keep each regex text box in
' step with its combo, and a user edit raises SetRecordDirty unless a load is in progress. Option
' Strict Off lets those handlers read Key and Value off the untyped SelectedItem by late binding.
Option Strict Off
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.RFID

Public Class frmRdBadgeSettings
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Raised with True by the change handlers so the host can mark the profile as edited; it is
    ''' not raised while fields are being filled.
    ''' </summary>
    Public Event SetRecordDirty(ByVal isDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty
    ''' <summary>
    ''' Holds the barcode regex last resolved by SaveReaderProfile, or the custom regex found by
    ''' LoadReaderProfile; the barcode combo handler shows it in the text box when Custom is
    ''' selected during a load.
    ''' </summary>
    Dim m_sbarcodeCustomRegexValue As String = Nothing
    ''' <summary>
    ''' Same role as the barcode field, for the OCR character-type regex.
    ''' </summary>
    Dim m_sOcrCharacterTypeRegexValue As String = Nothing


    ''' <summary>
    ''' True only while LoadReaderProfile writes the controls, so the change events those writes
    ''' fire do not mark the record dirty and the combo handlers can restore a stored custom regex.
    ''' </summary>
    Dim m_bFillingFields As Boolean = False


    Public Sub SaveReaderProfile(ByVal updateCommand As Common.DbCommand, ByRef profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

        ' With nothing selected, SelectedItem is Nothing and this cast gives a default pair whose
        ' Key is Nothing, which is why the index check below is made before Key is read.
        Dim readerOcrRegex As KeyValuePair(Of String, String) = CType(cboOcrRegexFilter.SelectedItem, KeyValuePair(Of String, String))

        m_sOcrCharacterTypeRegexValue = ""

        ' Looks up the None entry by key; its value is empty, so the saved regex becomes "". A
        ' Custom selection saves the text box as typed, and a preset such as Numeric saves its
        ' pattern "[0-9]".
        If (cboOcrRegexFilter.SelectedIndex < 0) Then
            getValueFromKey(cboOcrRegexFilter, "None", m_sOcrCharacterTypeRegexValue)
        ElseIf (readerOcrRegex.Key.Equals("Custom")) Then
            m_sOcrCharacterTypeRegexValue = txtOcrRegex.Text
        Else
            m_sOcrCharacterTypeRegexValue = readerOcrRegex.Value
        End If

        Dim readerBarcodeRegex As KeyValuePair(Of String, String) = CType(cboBarcodeRegexFilter.SelectedItem, KeyValuePair(Of String, String))

        ' The barcode regex is resolved with the same three cases as the OCR one above.
        m_sbarcodeCustomRegexValue = ""
        If (cboBarcodeRegexFilter.SelectedIndex < 0) Then
            getValueFromKey(cboBarcodeRegexFilter, "None", m_sbarcodeCustomRegexValue)
        ElseIf (readerBarcodeRegex.Key.Equals("Custom")) Then
            m_sbarcodeCustomRegexValue = txtBarcodeRegex.Text
        Else
            m_sbarcodeCustomRegexValue = readerBarcodeRegex.Value
        End If


        ' With no profile object the two regex fields are still updated but nothing is written.
        ' Facility code, prefixes and postfixes are trimmed; the other text fields are copied
        ' exactly as typed.
        If (profileObj IsNot Nothing) Then
            profileObj.default_facility_code = txtDefaultFacilityCode.Text.Trim()
            profileObj.require_scan_for_badges = chkRequireScanForBadge.Checked
            profileObj.barcode_only_numeric = chkBarcodeOnlyNumeric.Checked
            profileObj.fascn_format = txtReaderFascNFormat.Text
            profileObj.barcode_lookup_field = txtBarcodeLookupField.Text
            profileObj.display_employee_no_instead = chkDisplayEmployeeNoInsteadofBadgeNo.Checked
            profileObj.allow_search_of_invalid_badge = chkAllowSearchOfInvalidBadges.Checked
            profileObj.validate_biometric_from_card = chkValidateBiometricFromCard.Checked
            profileObj.search_employee_no_instead_of_badge_no = chkReaderUseEmployeeNumberInsteadOfBadgeNumber.Checked
            profileObj.ocr_read_single_line = chkOcrReadSingleLine.Checked
            profileObj.barcode_prefix = txtBarcodePrefix.Text.Trim()
            profileObj.barcode_postfix = txtBarcodePostfix.Text.Trim()
            profileObj.ocr_prefix = txtOcrPrefix.Text.Trim()
            profileObj.ocr_postfix = txtOcrPostfix.Text.Trim()
            ' Receives the value resolved above: "" for None, the preset pattern, or the custom
            ' text.
            profileObj.ocr_character_type_regex = m_sOcrCharacterTypeRegexValue
            profileObj.barcode_regex = m_sbarcodeCustomRegexValue
            profileObj.uhf_validation = chkUHFValidation.Checked
            profileObj.uhf_validation_code = txtUHFKey.Text
            profileObj.multi_user_submit_from_external = chkMultiUserSubmitFromExternal.Checked
            profileObj.uhf_epc_parse = chkUHFEPCParse.Checked
            profileObj.require_badge_on_enroll = chkRequireBadgeOnEnroll.Checked
            profileObj.require_valid_badge_for_access = chkRequireValidBadgeForAccess.Checked

            profileObj.default_wiegand_format = txtDefaultWiegandFormat.Text
        End If

    End Sub

    ''' <summary>
    ''' Hover help on both regex groups explains that the filter keeps only matching characters.
    ''' </summary>
    Private Sub frmRdBadgeSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim toolTip As New ToolTip(), toolTipOcr As New ToolTip()

        toolTip.SetToolTip(grpBarcode, "Allows only certain characters or string formats " + Environment.NewLine +
                            "to be passed by Barcode scan." + Environment.NewLine + "E.g. Alpha would change ""a1B4"" to ""aB""")
        toolTipOcr.SetToolTip(grpOcr, "Allows only certain characters or string formats " + Environment.NewLine +
                              "to be passed by OCR scan. " + Environment.NewLine + "E.g. Alpha would change ""a1B4"" to ""aB""")

    End Sub

    ''' <summary>
    ''' Scans the combo's key/value pairs in order and stops at the first hit. A non-empty Value is
    ''' matched against each item's value and writes back that item's Key; otherwise a non-empty Key
    ''' writes back its Value. Index receives the item's position and stays unchanged when nothing
    ''' matches, so callers start it at -1. Example: Value "[0-9]" against the list from
    ''' SetRegexKeys stops at Numeric and sets Index to 2.
    ''' </summary>
    Private Sub getValueFromKey(ByRef cbo As ComboBox, ByRef Key As String, ByRef Value As String, Optional ByRef Index As Integer = -1)

        For Each item As KeyValuePair(Of String, String) In cbo.Items

            ' Within each item the Value test runs before the Key test.
            If Not Value.Equals("") AndAlso Value.Equals(item.Value) Then
                Key = item.Key
                Index = cbo.Items.IndexOf(item)
                Exit For
            ElseIf Not Key.Equals("") AndAlso Key.Equals(item.Key) Then
                Value = item.Value
                Index = cbo.Items.IndexOf(item)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds the fixed filter list in this order: None at index 0, then Alpha, Numeric,
    ''' AlphaNumeric, and Custom at index 4. None and Custom both carry an empty value, so only the
    ''' three presets can be found by value.
    ''' </summary>
    Private Sub SetRegexKeys(ByRef cbo As ComboBox)
        With cbo
            .Items.Add(New KeyValuePair(Of String, String)("None", ""))
            .Items.Add(New KeyValuePair(Of String, String)("Alpha", "[A-Za-z]"))
            .Items.Add(New KeyValuePair(Of String, String)("Numeric", "[0-9]"))
            .Items.Add(New KeyValuePair(Of String, String)("AlphaNumeric", "[a-zA-Z0-9_]"))
            .Items.Add(New KeyValuePair(Of String, String)("Custom", ""))
            .ValueMember = "Value"
            .DisplayMember = "Key"
            ' Selecting None fires SelectedIndexChanged, which puts the empty pattern in the text
            ' box and makes it read-only.
            .SelectedIndex = 0
        End With
    End Sub

    ''' <summary>
    ''' When profileObj is Nothing, the other controls keep their current contents; only the regex
    ''' combos are reset to None and the FASC-N box gets the default format.
    ''' </summary>
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile

        ' Set first so every change event fired below is ignored by the dirty check; it is cleared
        ' only at the end.
        m_bFillingFields = True
        Dim sOcrCharacterType As String = ""
        Dim sBarcodeCustomRegexValue As String = ""
        Dim sFascn As String = ""

        ' Clearing and re-adding the items means repeated loads do not duplicate the list and
        ' always start from None.
        cboOcrRegexFilter.Items.Clear()
        cboBarcodeRegexFilter.Items.Clear()
        SetRegexKeys(cboOcrRegexFilter)
        SetRegexKeys(cboBarcodeRegexFilter)

        If profileObj IsNot Nothing Then

            txtDefaultFacilityCode.Text = profileObj.default_facility_code
            chkRequireScanForBadge.Checked = profileObj.require_scan_for_badges
            chkBarcodeOnlyNumeric.Checked = profileObj.barcode_only_numeric
            chkRequireScanForBadge.Checked = profileObj.require_scan_for_badges
            txtBarcodeLookupField.Text = profileObj.barcode_lookup_field
            chkDisplayEmployeeNoInsteadofBadgeNo.Checked = profileObj.display_employee_no_instead
            chkAllowSearchOfInvalidBadges.Checked = profileObj.allow_search_of_invalid_badge
            chkValidateBiometricFromCard.Checked = profileObj.validate_biometric_from_card
            chkOcrReadSingleLine.Checked = profileObj.ocr_read_single_line
            chkReaderUseEmployeeNumberInsteadOfBadgeNumber.Checked = profileObj.search_employee_no_instead_of_badge_no
            txtBarcodePrefix.Text = profileObj.barcode_prefix
            txtBarcodePostfix.Text = profileObj.barcode_postfix
            txtOcrPrefix.Text = profileObj.ocr_prefix
            txtOcrPostfix.Text = profileObj.ocr_postfix
            sOcrCharacterType = profileObj.ocr_character_type_regex
            sBarcodeCustomRegexValue = profileObj.barcode_regex
            sFascn = profileObj.fascn_format
            chkUHFValidation.Checked = profileObj.uhf_validation
            txtUHFKey.Text = profileObj.uhf_validation_code
            chkMultiUserSubmitFromExternal.Checked = profileObj.multi_user_submit_from_external
            chkUHFEPCParse.Checked = profileObj.uhf_epc_parse
            chkRequireBadgeOnEnroll.Checked = profileObj.require_badge_on_enroll
            chkRequireValidBadgeForAccess.Checked = profileObj.require_valid_badge_for_access
            txtDefaultWiegandFormat.Text = profileObj.default_wiegand_format

        End If

        Dim index As Integer = -1

        ' An empty stored regex leaves the combo on None. Otherwise the value is looked up first:
        ' "[A-Za-z]" selects Alpha at index 1.
        If Not String.IsNullOrEmpty(sOcrCharacterType) Then
            getValueFromKey(cboOcrRegexFilter, "", sOcrCharacterType, index)

            ' For a stored pattern such as "[A-F]" no preset matches, so the Custom entry at index
            ' 4 is chosen. The pattern is written to the text box and the field before the
            ' selection changes, letting the handler keep it instead of clearing it.
            If (index < 0) Then ' Value from readerProfile OCR regex is a custom value
                getValueFromKey(cboOcrRegexFilter, "Custom", "", index)
                txtOcrRegex.Text = sOcrCharacterType
                m_sOcrCharacterTypeRegexValue = sOcrCharacterType
            End If
            ' The index here is 1 to 4, never the None entry's 0, so the selection changes and the
            ' OCR handler runs while m_bFillingFields is still True.
            cboOcrRegexFilter.SelectedIndex = index

        End If

        ' Reset so the barcode lookup does not start from the OCR result; without it a barcode
        ' lookup that finds nothing would keep the OCR index.
        index = -1

        ' The barcode regex is mapped with the same steps as the OCR regex above.
        If Not String.IsNullOrEmpty(sBarcodeCustomRegexValue) Then

            getValueFromKey(cboBarcodeRegexFilter, "", sBarcodeCustomRegexValue, index)

            If (index < 0) Then ' Value from readerProfile barcode regex is a custom value
                getValueFromKey(cboBarcodeRegexFilter, "Custom", "", index)
                txtBarcodeRegex.Text = sBarcodeCustomRegexValue
                m_sbarcodeCustomRegexValue = sBarcodeCustomRegexValue
            End If
            cboBarcodeRegexFilter.SelectedIndex = index

        End If

        ' An empty stored format falls back to a layout of organization identifier, system code
        ' and person identifier tokens.
        If sFascn = "" Then sFascn = "%ORGANIZATION_IDENTIFIER%%SYSTEM_CODE%%PERSON_IDENTIFIER%"
        txtReaderFascNFormat.Text = sFascn
        If profileObj IsNot Nothing Then
            chkUHFValidation.Checked = profileObj.uhf_validation
            txtUHFKey.Text = profileObj.uhf_validation_code
            chkMultiUserSubmitFromExternal.Checked = profileObj.multi_user_submit_from_external
            chkUHFEPCParse.Checked = profileObj.uhf_epc_parse
        End If

        ' From here on, edits fire SetRecordDirty.
        m_bFillingFields = False

    End Sub

    ''' <summary>
    ''' Applies the same load guard as SettingsChanged before flagging a change.
    ''' </summary>
    Private Sub SetRecordDirtyLocal()
        If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
    End Sub

    ''' <summary>
    ''' Lets the user pick a panel's colour in a dialog seeded with the current colour. Choosing
    ''' Transparent sets White instead, and cancelling leaves the colour unchanged.
    ''' </summary>
    Private Sub PanelClick(sender As Object, e As EventArgs)
        Dim colorDlg As New ColorDialog()
        Dim panel As Panel = CType(sender, Panel)

        colorDlg.Color = panel.BackColor

        If colorDlg.ShowDialog() = DialogResult.OK Then
            panel.BackColor = CType(IIf(colorDlg.Color = Color.Transparent, Color.White, colorDlg.Color), Color)
        End If

    End Sub

    Private Sub lblFascN_DoubleClick(sender As Object, e As EventArgs) Handles lblAgencyCode.DoubleClick, lblCredentialNumber.DoubleClick, _
        lblCredSeries.DoubleClick, lblIndivCredIssue.DoubleClick, lblOrgCategory.DoubleClick, lblOrgID.DoubleClick, lblPersonID.DoubleClick, lblSystemCode.DoubleClick, _
            lblPersonOrgAssc.DoubleClick
        ' Double-clicking a FASC-N field label appends that label's Tag to the end of the format
        ' text; the resulting TextChanged then flags the record dirty.
        Dim label As Label = CType(sender, Label)

        With txtReaderFascNFormat
            .Text &= label.Tag
        End With

    End Sub

    ''' <summary>
    ''' Shared handler for the editable controls: any change outside a load raises
    ''' SetRecordDirty(True).
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkBarcodeOnlyNumeric.CheckedChanged, txtBarcodePrefix.TextChanged, _
        txtBarcodePostfix.TextChanged, chkOcrReadSingleLine.CheckedChanged, txtOcrPrefix.TextChanged, txtOcrRegex.TextChanged, _
            chkValidateBiometricFromCard.CheckedChanged, chkReaderUseEmployeeNumberInsteadOfBadgeNumber.CheckedChanged, _
            chkDisplayEmployeeNoInsteadofBadgeNo.CheckedChanged, txtReaderFascNFormat.TextChanged, txtBarcodeLookupField.TextChanged, _
            txtDefaultFacilityCode.TextChanged, cboBarcodeRegexFilter.SelectedIndexChanged, cboOcrRegexFilter.SelectedIndexChanged, _
            chkAllowSearchOfInvalidBadges.CheckedChanged, chkRequireScanForBadge.CheckedChanged, chkUHFEPCParse.CheckedChanged, _
            chkRequireBadgeOnEnroll.CheckedChanged, chkUHFValidation.CheckedChanged, txtUHFKey.TextChanged, chkRequireValidBadgeForAccess.CheckedChanged, _
            txtBarcodeRegex.TextChanged, txtOcrPostfix.TextChanged, _
            chkBarcodeOnlyNumeric.CheckedChanged, txtBarcodePrefix.TextChanged, _
            txtBarcodePostfix.TextChanged, chkOcrReadSingleLine.CheckedChanged, txtOcrPrefix.TextChanged, txtOcrRegex.TextChanged, _
            chkValidateBiometricFromCard.CheckedChanged, chkReaderUseEmployeeNumberInsteadOfBadgeNumber.CheckedChanged, _
            chkDisplayEmployeeNoInsteadofBadgeNo.CheckedChanged, txtReaderFascNFormat.TextChanged, txtBarcodeLookupField.TextChanged, _
            txtDefaultFacilityCode.TextChanged, cboBarcodeRegexFilter.SelectedIndexChanged, cboOcrRegexFilter.SelectedIndexChanged, _
            chkAllowSearchOfInvalidBadges.CheckedChanged, chkRequireScanForBadge.CheckedChanged, chkUHFEPCParse.CheckedChanged, _
            chkUHFValidation.CheckedChanged, txtUHFKey.TextChanged, txtBarcodeRegex.TextChanged, txtOcrPostfix.TextChanged, _
            txtDefaultWiegandFormat.TextChanged, chkMultiUserSubmitFromExternal.CheckedChanged

        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If

    End Sub

    ''' <summary>
    ''' Keeps the OCR regex text box in step with the combo: a preset shows its pattern read-only,
    ''' while Custom is editable. Custom shows the stored custom regex only during a load, so a user
    ''' switching to Custom gets an empty box to type in.
    ''' </summary>
    Private Sub cboOcrRegexFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOcrRegexFilter.SelectedIndexChanged
        txtOcrRegex.ReadOnly = False

        ' Key and Value are read from the Object SelectedItem by late binding; for None this
        ' writes "" to the box.
        If Not cboOcrRegexFilter.SelectedItem.Key.ToString().Equals("Custom") Then
            txtOcrRegex.Text = cboOcrRegexFilter.SelectedItem.Value.ToString()
            txtOcrRegex.ReadOnly = True
        ElseIf (Not String.IsNullOrEmpty(m_sOcrCharacterTypeRegexValue)) AndAlso m_bFillingFields Then
            txtOcrRegex.Text = m_sOcrCharacterTypeRegexValue
        Else
            txtOcrRegex.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the OCR handler for the barcode regex combo and text box, using
    ''' m_sbarcodeCustomRegexValue as the stored custom value.
    ''' </summary>
    Private Sub cboBarcodeRegexFilter_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboBarcodeRegexFilter.SelectedIndexChanged
        txtBarcodeRegex.ReadOnly = False
        If Not cboBarcodeRegexFilter.SelectedItem.Key.ToString().Equals("Custom") Then
            txtBarcodeRegex.Text = cboBarcodeRegexFilter.SelectedItem.Value.ToString()
            txtBarcodeRegex.ReadOnly = True
        ElseIf (Not String.IsNullOrEmpty(m_sbarcodeCustomRegexValue)) And m_bFillingFields Then
            txtBarcodeRegex.Text = m_sbarcodeCustomRegexValue
        Else
            txtBarcodeRegex.Text = ""
        End If
    End Sub

End Class
