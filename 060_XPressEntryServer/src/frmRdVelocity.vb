''' <summary>
''' A settings panel that edits a reader profile's Identiv parsing flag and up to four
''' bit-length/format pairs. LoadReaderProfile fills the four format combo boxes from
''' CredentialCardType and then restores the controls from the profile object. SaveReaderProfile
''' writes the controls back to that object. The pairs travel as one string such as
''' "bit=26:format=1&amp;bit=37:format=47", built by GetIdentivFormats and parsed by
''' FillIdentivFormats. A shared flag keeps the SetRecordDirty event silent while controls are being
''' filled, so only user edits mark the record dirty.
''' </summary>
Public Class frmRdVelocity
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' The numeric values, not the names, are what get saved in the format string, so renumbering a
    ''' member changes which format a saved profile selects; 45 has no member.
    ''' </summary>
    Enum CredentialCardType As Integer
        STANDARD_26_BIT_WIEGAND = 1
        STANDARD_27_BIT_WEIGAND = 2
        STANDARD_28_BIT_WIEGAND = 3
        STANDARD_29_BIT_WIEGAND = 4
        ONE_FIELD_ABA = 5
        SPECIAL_1 = 6
        SPECIAL_2 = 7
        SPECIAL_3 = 8
        SPECIAL_4 = 9
        SPECIAL_5 = 10
        SPECIAL_6 = 11
        SPECIAL_7 = 12
        SPECIAL_8 = 13
        SPECIAL_9 = 14
        SPECIAL_10 = 15
        SPECIAL_11 = 16
        SPECIAL_12 = 17
        SPECIAL_13 = 18
        SPECIAL_14 = 19
        SPECIAL_15 = 20
        SPECIAL_16 = 21
        SPECIAL_17 = 22
        SPECIAL_18 = 23
        SPECIAL_19 = 24
        SPECIAL_20 = 25
        SPECIAL_21 = 26
        SPECIAL_22 = 27
        SPECIAL_23 = 28
        SPECIAL_24 = 29
        SPECIAL_25 = 30
        SPECIAL_26 = 31
        SPECIAL_27 = 32
        SPECIAL_28 = 33
        SPECIAL_29 = 34
        SPECIAL_30 = 35
        PASS_THRU = 36
        SPECIAL_32 = 37
        SPECIAL_33 = 38
        SPECIAL_34 = 39
        SPECIAL_35 = 40
        SPECIAL_36 = 41
        SPECIAL_37 = 42
        OCTAL_PASS_THRU = 43
        SPECIAL_39 = 44
        SPECIAL_200_BIT = 46
        CFMT_STD_WIEGAND_37E_PASS = 47
        CFMT_STD_WIEGAND_37NP_PASS = 48

    End Enum

    ''' <summary>
    ''' True only while LoadReaderProfile sets controls, whose change events would otherwise report
    ''' the record as dirty.
    ''' </summary>
    Private m_bFillingFields As Boolean = False
    Public Event SetRecordDirty(ByVal isDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' Clearing first keeps repeated loads from duplicating items. GetValues returns members sorted
    ''' by value; each item shows the name with spaces, e.g. "STANDARD 26 BIT WIEGAND", and carries
    ''' the enum value as its ID.
    ''' </summary>
    Private Sub FillComboBoxFromEnum(ByRef cbo As ComboBox)
        cbo.Items.Clear()
        For Each val As CredentialCardType In [Enum].GetValues(GetType(CredentialCardType))
            Dim ct As CredentialCardType = val
            cbo.Items.Add(New Ralvaria.Forms.ItemWithID(ct.ToString.Replace("_", " "), ct))
        Next
    End Sub

    ''' <summary>
    ''' Copies the checkbox and the serialized pairs from GetIdentivFormats onto profileObj.
    ''' </summary>
    Public Sub SaveReaderProfile(updateCommand As System.Data.Common.DbCommand, ByRef profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        profileObj.parse_identiv_card_number = chkParseIdentivCardNumber.Checked
        profileObj.identiv_formats = GetIdentivFormats()
    End Sub

    Public Sub LoadReaderProfile(drProfile As DataRow, profileObj As Ralvaria.Models.ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Raised before any control is touched, since filling combos and setting values fires
        ' SettingsChanged.
        m_bFillingFields = True

        ' The combos must hold their items before FillIdentivFormats selects entries by ID.
        FillComboBoxFromEnum(cboVelocityFormat1)
        FillComboBoxFromEnum(cboVelocityFormat2)
        FillComboBoxFromEnum(cboVelocityFormat3)
        FillComboBoxFromEnum(cboVelocityFormat4)

        chkParseIdentivCardNumber.Checked = profileObj.parse_identiv_card_number
        FillIdentivFormats(profileObj.identiv_formats)

        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' A row is included only when its bit count is at least 1 and its combo yields an ID above -1.
    ''' For example, row 1 = 26/format 1, row 2 = 0, row 3 = 37/format 47 gives
    ''' "bit=26:format=1&amp;bit=37:format=47". If no row qualifies, the result is "".
    ''' </summary>
    Private Function GetIdentivFormats() As String
        GetIdentivFormats = ""

        If nudBits1.Value >= 1 Then
            Dim fmt1 As Integer = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboVelocityFormat1, -1)
            If fmt1 > -1 Then
                GetIdentivFormats = "bit=" & nudBits1.Value & ":format=" & fmt1
            End If
        End If
        If nudBits2.Value >= 1 Then
            Dim fmt2 As Integer = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboVelocityFormat2, -1)
            If fmt2 > -1 Then
                ' The "&" is added only when something precedes it, so the string never starts
                ' with a separator.
                If GetIdentivFormats <> "" Then GetIdentivFormats &= "&"
                GetIdentivFormats &= "bit=" & nudBits2.Value & ":format=" & fmt2
            End If
        End If
        If nudBits3.Value >= 1 Then
            Dim fmt3 As Integer = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboVelocityFormat3, -1)
            If fmt3 > -1 Then
                If GetIdentivFormats <> "" Then GetIdentivFormats &= "&"
                GetIdentivFormats &= "bit=" & nudBits3.Value & ":format=" & fmt3
            End If
        End If
        If nudBits4.Value >= 1 Then
            Dim fmt4 As Integer = Ralvaria.Forms.ItemWithID.GetComboIDValue(cboVelocityFormat4, -1)
            If fmt4 > -1 Then
                If GetIdentivFormats <> "" Then GetIdentivFormats &= "&"
                GetIdentivFormats &= "bit=" & nudBits4.Value & ":format=" & fmt4
            End If
        End If
    End Function

    ''' <summary>
    ''' A null or empty string returns without resetting anything, so the controls keep whatever
    ''' values they already hold.
    ''' </summary>
    Private Sub FillIdentivFormats(sFormats As String)
        If Not String.IsNullOrEmpty(sFormats) Then
            ' clear existing prior to filling.
            nudBits1.Value = 0
            nudBits2.Value = 0
            nudBits3.Value = 0
            nudBits4.Value = 0

            cboVelocityFormat1.SelectedIndex = -1
            cboVelocityFormat2.SelectedIndex = -1
            cboVelocityFormat3.SelectedIndex = -1
            cboVelocityFormat4.SelectedIndex = -1

            ' Each "&" segment is expected to hold one "bit=N:format=M" pair.
            Dim sLines() As String = sFormats.Split("&")
            ' Counts accepted entries, not segments, so empty or rejected segments leave no gap. A
            ' fifth or later entry also lands in row 4, and the last one wins.
            Dim iLine As Integer = 1
            If sLines.Length > 0 Then
                For Each sLine As String In sLines
                    If Not String.IsNullOrEmpty(sLine) Then
                        Dim sBit As String = sLine.Split(":")(0)
                        Dim iBits As Integer = -1
                        ' TryParse sets iBits to 0 when parsing fails, so a malformed number loads
                        ' as 0 rather than being rejected by the check below.
                        Integer.TryParse(sBit.Replace("bit=", ""), iBits)
                        Dim sFmt As String = sLine.Split(":")(1)
                        Dim iFmt As Integer = -1
                        Integer.TryParse(sFmt.Replace("format=", ""), iFmt)


                        If iFmt > -1 And iBits > -1 Then
                            'Load from data base
                            If iLine = 1 Then
                                nudBits1.Value = iBits
                                Ralvaria.Forms.ItemWithID.SetComboEntry(cboVelocityFormat1, iFmt, False)
                            ElseIf iLine = 2 Then
                                nudBits2.Value = iBits
                                Ralvaria.Forms.ItemWithID.SetComboEntry(cboVelocityFormat2, iFmt, False)
                            ElseIf iLine = 3 Then
                                nudBits3.Value = iBits
                                Ralvaria.Forms.ItemWithID.SetComboEntry(cboVelocityFormat3, iFmt, False)
                            Else
                                nudBits4.Value = iBits
                                Ralvaria.Forms.ItemWithID.SetComboEntry(cboVelocityFormat4, iFmt, False)

                            End If
                            iLine += 1
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler serves every editable control and reports a change only when it comes from the
    ''' user, not from loading.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles chkParseIdentivCardNumber.CheckedChanged, nudBits4.ValueChanged, cboVelocityFormat4.SelectedIndexChanged, nudBits3.ValueChanged, cboVelocityFormat3.SelectedIndexChanged, nudBits2.ValueChanged, cboVelocityFormat2.SelectedIndexChanged, nudBits1.ValueChanged, cboVelocityFormat1.SelectedIndexChanged
        If m_bFillingFields = False Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
End Class
