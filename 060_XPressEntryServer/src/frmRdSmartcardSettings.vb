' Provides the smartcard part of a reader profile editor: it loads a profile's card type, MIFARE
' keys and MIFARE read settings into the controls and writes them back on save. LoadReaderProfile
' fills the card-type list, picks the stored type and unpacks the stored settings string through
' LoadMifareSettings, with m_bFillingFields set for the whole fill. SaveReaderProfile reads the
' controls and packs the MIFARE settings back into a string with BuildMifareSettings. Control
' change handlers raise SetRecordDirty so the host knows there are unsaved edits, except while a
' load is in progress.
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Public Class frmRdSmartcardSettings
    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' True only while LoadReaderProfile is setting controls from code, so the change handlers
    ''' below skip raising SetRecordDirty for values that did not come from the user.
    ''' </summary>
    Private m_bFillingFields As Boolean = False

    Public Event SetRecordDirty As ISubReaderProfileSettings.SetRecordDirtyEventHandler Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' Copies the control values into profileObj. The card type is stored as the selected item's
    ''' ID, or -1 when nothing is selected, and the MIFARE fields are stored as one
    ''' semicolon-separated string.
    ''' </summary>
    Public Sub SaveReaderProfile(ByVal updateCommand As System.Data.Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile
        Dim selSmartcardType As ItemWithID = CType(cboReaderSmartcardType.SelectedItem, ItemWithID)
        Dim smartcardType As Integer = -1
        If selSmartcardType IsNot Nothing Then
            smartcardType = CInt(selSmartcardType.ID)
        End If
        profileObj.smartcard_type = smartcardType
        profileObj.mifare_key_a = txtMifareKeyA.Text
        profileObj.mifare_key_b = txtMifareKeyB.Text
        profileObj.mifare_settings = BuildMifareSettings()
    End Sub
    ''' <summary>
    ''' Repopulates the card-type list on every load, so its items and their order are fixed here.
    ''' Index 7 ("MIFARE ANDROID", ID 8) is the index the selection handler uses to show the MIFARE
    ''' panel.
    ''' </summary>
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        m_bFillingFields = True

        cboReaderSmartcardType.Items.Clear()
        cboReaderSmartcardType.Items.Add(New ItemWithID("PCSC Reader", CStr(1)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("iClass", CStr(2)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("GAO", CStr(3)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("AT HF PIV", CStr(4)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("XPressProx", CStr(5)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("AT HF UID", CStr(6)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("iClass SE", CStr(7)))
        cboReaderSmartcardType.Items.Add(New ItemWithID("MIFARE ANDROID", CStr(8)))

        Dim nSmartcardType As Integer = profileObj.smartcard_type
        ' Selects the item whose ID equals the stored type. If no item matches, the list stays
        ' empty after Clear, and a later save then writes -1.
        For i As Integer = 0 To cboReaderSmartcardType.Items.Count - 1
            Dim itemData As ItemWithID = CType(cboReaderSmartcardType.Items(i), ItemWithID)
            If nSmartcardType = CDbl(itemData.ID) Then
                ' Setting SelectedIndex fires the selection handler, which still shows or hides
                ' the MIFARE panel during a load even though it raises no dirty event.
                cboReaderSmartcardType.SelectedIndex = i
                Exit For
            End If
        Next
        If profileObj.mifare_key_a IsNot DBNull.Value Then
            txtMifareKeyA.Text = NullToString(profileObj.mifare_key_a, "")
        Else
            txtMifareKeyA.Text = ""
        End If
        If profileObj.mifare_key_b IsNot DBNull.Value Then
            txtMifareKeyB.Text = profileObj.mifare_key_b
        Else
            txtMifareKeyB.Text = ""
        End If
        ' Runs while m_bFillingFields is still True, so the many control changes it makes do not
        ' mark the record dirty.
        LoadMifareSettings(profileObj.mifare_settings)
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Marks the record dirty for user edits to the MIFARE location fields, key choice and Wiegand
    ''' option. Number-of-bits and the key text boxes are handled by SettingsChanged instead.
    ''' </summary>
    Private Sub MifareSettingsDebug() Handles cboMifareSector.SelectedIndexChanged, cboMifareBlock.SelectedIndexChanged, cboSelectedKey.SelectedIndexChanged, txtMifareStartByte.TextChanged, txtMifareByteLength.TextChanged, txtMifareStartBit.TextChanged, txtMifareBitLength.TextChanged, chkUseWiegandMifareClassicNFC.CheckedChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub cboReaderSmartcardType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboReaderSmartcardType.SelectedIndexChanged
        If m_bFillingFields = False Then RaiseEvent SetRecordDirty(True)

        ' Index 7 is the eighth item added in LoadReaderProfile, the "MIFARE ANDROID" entry with
        ' ID 8. The MIFARE panel is visible only for that type.
        If cboReaderSmartcardType.SelectedIndex = 7 Then
            pnlMifareCard.Visible = True
        Else
            pnlMifareCard.Visible = False
        End If
    End Sub

    Private Function BuildMifareSettings() As String
        'Sectors	Data 512	Data 1024	Data 2048	Data 4096
        '0		16		32		64
        '0		0x00	16Hex	32Hex	64Hex
        '1-15	1	16Hex	32Hex	64Hex
        '16-31	1	16Hex	64Hex	128Hex
        '32-39	1		256Hex	512Hex
        Dim strSector As String = CStr(cboMifareSector.SelectedIndex)
        ' Sector and block are stored as combo indexes rather than item text, so
        ' LoadMifareSettings must set the same indexes back. With nothing selected the index is
        ' -1, and Hex(-1) gives "FFFFFFFF".
        Dim strBlock As String = CStr(cboMifareBlock.SelectedIndex)
        Dim strStartByte As String = txtMifareStartByte.Text
        Dim strByteLength As String = txtMifareByteLength.Text
        Dim strStartBit As String = txtMifareStartBit.Text
        Dim strBitLength As String = txtMifareBitLength.Text
        Dim strNumbersOfBits As String = txtMifareNumberBits.Text
        Dim selectedKey As String = cboSelectedKey.Text

        Dim sectorHex As String = ""
        Dim blockHex As String = ""
        Dim startByteHex As String = ""
        Dim byteLengthHex As String = ""
        Dim startBitHex As String = ""
        Dim bitLengthHex As String = ""
        Dim numbersOfBitHex As String = ""
        Dim sUseWiegandMifareClassicNFC As String = ""

        ' Each numeric field is written as uppercase hex with no prefix. A blank or non-integer
        ' entry leaves that field empty, so the string always keeps nine fields.
        If strSector <> "" Then
            Dim nSector As Integer = -1
            If Integer.TryParse(strSector, nSector) Then
                sectorHex = Hex(nSector)
            End If
        End If
        If strBlock <> "" Then
            Dim nBlock As Integer = -1
            If Integer.TryParse(strBlock, nBlock) Then
                blockHex = Hex(nBlock)
            End If
        End If
        If strStartByte <> "" Then
            Dim nStartByte As Integer = -1
            If Integer.TryParse(strStartByte, nStartByte) Then
                startByteHex = Hex(nStartByte)
            End If
        End If
        If strByteLength <> "" Then
            Dim nByteLength As Integer = -1
            If Integer.TryParse(strByteLength, nByteLength) Then
                byteLengthHex = Hex(nByteLength)
            End If
        End If
        If strStartBit <> "" Then
            Dim nStartBit As Integer = -1
            If Integer.TryParse(strStartBit, nStartBit) Then
                startBitHex = Hex(nStartBit)
            End If
        End If
        If strBitLength <> "" Then
            Dim nbitLength As Integer = -1
            If Integer.TryParse(strBitLength, nbitLength) Then
                bitLengthHex = Hex(nbitLength)
            End If
        End If
        If strNumbersOfBits <> "" Then
            Dim nNumbersOfBit As Integer = -1
            If Integer.TryParse(strNumbersOfBits, nNumbersOfBit) Then
                numbersOfBitHex = Hex(nNumbersOfBit)
            End If
        End If
        If chkUseWiegandMifareClassicNFC.Checked = True Then
            sUseWiegandMifareClassicNFC = "True"
        Else
            sUseWiegandMifareClassicNFC = "False"
        End If
        ' Field order is
        ' sector;block;startByte;byteLength;startBit;bitLength;numberOfBits;key;wiegand, and
        ' LoadMifareSettings reads the fields by these positions. Example: sector 3, block 1,
        ' start byte 10, length 4, start bit 0, bit length 26, number of bits 26, KeyA, checked
        ' gives "3;1;A;4;0;1A;1A;KeyA;True".
        Return sectorHex & ";" & blockHex & ";" & startByteHex & ";" & byteLengthHex & ";" & startBitHex & ";" & bitLengthHex & ";" & numbersOfBitHex & ";" & selectedKey & ";" & sUseWiegandMifareClassicNFC
    End Function
    ''' <summary>
    ''' Fills the MIFARE controls from a string built by BuildMifareSettings. A null or empty value
    ''' leaves the controls unchanged.
    ''' </summary>
    Private Sub LoadMifareSettings(ByVal sSettingsValue As String)
        If String.IsNullOrEmpty(sSettingsValue) = False Then
            Dim sectorHex As String = ""
            Dim blockHex As String = ""
            Dim startByteHex As String = ""
            Dim byteLengthHex As String = ""
            Dim startBitHex As String = ""
            Dim bitLengthHex As String = ""
            Dim numbersOfBitHex As String = ""
            Dim selectedkey As String = ""
            Dim sUseWiegandMifareClassicNFC As String = ""

            Dim nSector As Integer
            Dim nBlock As Integer
            Dim nStartByte As Integer
            Dim nByteLength As Integer
            Dim nStartBit As Integer
            Dim nBitLength As Integer
            Dim nNumbersOfBit As Integer
            Dim bUseWiegandMifareClassicNFC As Boolean
            Dim nSelectedKey As Integer

            Dim settingArray() As String = sSettingsValue.Split(";"c)
            ' Any string without exactly nine fields is replaced as a whole by the defaults:
            ' sector 0, block 0, blank numeric fields, KeyA, Wiegand on.
            If settingArray.Length <> 9 Then
                sSettingsValue = "0;0;;;;;;KeyA;True"
                settingArray = Nothing
                settingArray = sSettingsValue.Split(";"c)
            End If
            If settingArray.Length = 9 Then
                sectorHex = settingArray(0)
                blockHex = settingArray(1)
                startByteHex = settingArray(2)
                byteLengthHex = settingArray(3)
                startBitHex = settingArray(4)
                bitLengthHex = settingArray(5)
                numbersOfBitHex = settingArray(6)
                selectedkey = settingArray(7)
                sUseWiegandMifareClassicNFC = settingArray(8)

                ' Each hex field is parsed base 16. A blank value, or one IsValidHex rejects,
                ' becomes 0.
                If sectorHex <> "" And IsValidHex(sectorHex) = True Then
                    nSector = Convert.ToInt32(sectorHex, 16)
                Else
                    nSector = 0
                End If
                If blockHex <> "" And IsValidHex(blockHex) = True Then
                    nBlock = Convert.ToInt32(blockHex, 16)
                Else
                    nBlock = 0
                End If
                If startByteHex <> "" And IsValidHex(startByteHex) = True Then
                    nStartByte = Convert.ToInt32(startByteHex, 16)
                Else
                    nStartByte = 0
                End If
                If byteLengthHex <> "" And IsValidHex(byteLengthHex) = True Then
                    nByteLength = Convert.ToInt32(byteLengthHex, 16)
                Else
                    nByteLength = 0
                End If
                If startBitHex <> "" And IsValidHex(startBitHex) = True Then
                    nStartBit = Convert.ToInt32(startBitHex, 16)
                Else
                    nStartBit = 0
                End If
                If bitLengthHex <> "" And IsValidHex(bitLengthHex) = True Then
                    nBitLength = Convert.ToInt32(bitLengthHex, 16)
                Else
                    nBitLength = 0
                End If
                If numbersOfBitHex <> "" And IsValidHex(numbersOfBitHex) = True Then
                    nNumbersOfBit = Convert.ToInt32(numbersOfBitHex, 16)
                Else
                    ' Unlike the other numeric fields, a blank or invalid number-of-bits falls
                    ' back to 26, not 0.
                    nNumbersOfBit = 26
                End If
                ' Only the exact text "KeyB" selects index 1. Anything else, including a different
                ' casing, selects index 0.
                If selectedkey = "KeyB" Then
                    nSelectedKey = 1
                Else
                    nSelectedKey = 0
                End If
                ' The comparison is case-sensitive, so only "True" as written by
                ' BuildMifareSettings turns the option on.
                If sUseWiegandMifareClassicNFC.Equals("True") Then
                    bUseWiegandMifareClassicNFC = True
                Else
                    bUseWiegandMifareClassicNFC = False
                End If

                ' The parsed numbers are used directly as combo indexes, so they must lie within
                ' each combo's item range when this runs.
                cboMifareSector.SelectedIndex = nSector
                cboMifareBlock.SelectedIndex = nBlock
                txtMifareStartByte.Text = CStr(nStartByte)
                txtMifareByteLength.Text = CStr(nByteLength)
                txtMifareStartBit.Text = CStr(nStartBit)
                txtMifareBitLength.Text = CStr(nBitLength)
                txtMifareNumberBits.Text = CStr(nNumbersOfBit)
                cboSelectedKey.SelectedIndex = nSelectedKey
                chkUseWiegandMifareClassicNFC.Checked = bUseWiegandMifareClassicNFC
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared dirty handler for the key text boxes, the number-of-bits box and the debug text box.
    ''' It is suppressed during a load in the same way as the other handlers.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles txtMifareKeyA.TextChanged, txtMifareKeyB.TextChanged, txtMifareNumberBits.TextChanged, txtMifareSettingsDebug.TextChanged
        If m_bFillingFields = False Then RaiseEvent SetRecordDirty(True)

    End Sub
End Class
