' Reads one setting out of a reader's other_settings text, and turns reader type numbers into
' names for messages.
Namespace RFID

    Public Module modRFIDHelpers
        ' rfid_readers.other_settings holds "key=value" pairs separated by ";".
        Public Function GetSettingsFromOtherSetting(sOtherSettings As String, sKey As String, sDefault As String) As String
            For Each sPair As String In If(sOtherSettings, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim iEq As Integer = sPair.IndexOf("="c)
                ' A pair with no "=", or with "=" first, has no key and is skipped. The first
                ' match wins, so "a=1;A=2" with key "a" gives "1".
                If iEq > 0 AndAlso String.Equals(sPair.Substring(0, iEq).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return sPair.Substring(iEq + 1).Trim
                End If
            Next
            Return sDefault
        End Function

        Public Function GetReaderTypeName(iType As Integer) As String
            ' Numbers with no named member report as UNKNOWN, e.g. 9.
            If Not [Enum].IsDefined(GetType(RFID_READER_TYPES), iType) Then iType = RFID_READER_TYPES.UNKNOWN
            Return CType(iType, RFID_READER_TYPES).ToString
        End Function
    End Module

End Namespace
