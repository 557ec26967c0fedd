Namespace Utilities

    ''' <summary>
    ''' Wiegand card formats, kept as text (the wiegand_format_file_data setting, WF.INI):
    '''   [Format name]
    '''   Bits=26
    '''   Field=Facility Code,1,8            (name, first bit (0 = leftmost), length[, READ_HEXADECIMAL])
    '''   Field=Employee No,9,16
    '''   Parity=E,0,1,12                    (E/O, parity bit, first bit covered, bits covered)
    ''' </summary>
    Public Module modWiegandFormats

        Public Enum WIEGAND_READ_CONVERSIONS
            READ_DECIMAL = 0
            READ_HEXADECIMAL = 1
        End Enum

        Public Class WIEGAND_FIELD
            Public Field_Name As String
            Public Start_Bit As Integer
            Public Length As Integer
            Public Read_Conversion As WIEGAND_READ_CONVERSIONS = WIEGAND_READ_CONVERSIONS.READ_DECIMAL
        End Class

        Public Class WIEGAND_PARITY
            Public bEven As Boolean
            Public Parity_Bit As Integer
            Public Start_Bit As Integer
            Public Length As Integer
        End Class

        Public Class WIEGAND_FORMAT
            Public Format_Name As String
            Public Number_Bits As Integer
            Public Fields As New List(Of WIEGAND_FIELD)
            Public Parities As New List(Of WIEGAND_PARITY)
        End Class

        Public g_aWF As WIEGAND_FORMAT() = Nothing

        ''' <summary>Parses the formats text into g_aWF; False with sErr set when a line cannot be read.</summary>
        Public Function ReadWiegandFormats(sData As String, Optional ByRef sErr As String = "") As Boolean
            Dim lst As New List(Of WIEGAND_FORMAT)
            Try
                For Each sRaw As String In If(sData, "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim sLine As String = sRaw.Trim()
                    If sLine = "" OrElse sLine.StartsWith(";") Then Continue For
                    If sLine.StartsWith("[") Then
                        lst.Add(New WIEGAND_FORMAT With {.Format_Name = sLine.Trim("["c, "]"c)})
                        Continue For
                    End If
                    Dim sKey As String = sLine.Split("="c)(0).Trim().ToLowerInvariant()
                    Dim a As String() = sLine.Substring(sLine.IndexOf("="c) + 1).Split(","c).Select(Function(s) s.Trim()).ToArray()
                    Dim wf As WIEGAND_FORMAT = lst.Last()
                    Select Case sKey
                        Case "bits" : wf.Number_Bits = CInt(a(0))
                        Case "field"
                            wf.Fields.Add(New WIEGAND_FIELD With {.Field_Name = a(0), .Start_Bit = CInt(a(1)), .Length = CInt(a(2)),
                                          .Read_Conversion = If(a.Length > 3, CType([Enum].Parse(GetType(WIEGAND_READ_CONVERSIONS), a(3), True), WIEGAND_READ_CONVERSIONS), WIEGAND_READ_CONVERSIONS.READ_DECIMAL)})
                        Case "parity"
                            wf.Parities.Add(New WIEGAND_PARITY With {.bEven = a(0).ToUpperInvariant() = "E", .Parity_Bit = CInt(a(1)), .Start_Bit = CInt(a(2)), .Length = CInt(a(3))})
                    End Select
                Next
            Catch ex As Exception
                sErr = "Invalid Wiegand format data: " & ex.Message
                Return False
            End Try
            g_aWF = If(lst.Count = 0, Nothing, lst.ToArray())
            Return g_aWF IsNot Nothing
        End Function

    End Module

    ''' <summary>Reads a raw Wiegand read ("0x" + bit count as two hex digits + the bits as hex) by the known formats, or builds one.</summary>
    Public Class cWiegandBadgeInput

        Public Enum DATA_SOURCE
            DATA_SOURCE_HID_RFID_READER = 0
            eNumberPad = 1
        End Enum

        Private ReadOnly m_iBits As Integer
        Private ReadOnly m_aFormats As WIEGAND_FORMAT()

        Public Property FacilityCode As Long = -1
        Public Property EmployeeID As Long = -1
        Private Property Format As WIEGAND_FORMAT = Nothing
        Private ReadOnly m_dicFields As New Dictionary(Of String, String)

        ''' <summary>iBits is the bit count assumed when a read does not give one; iDefaultFacility is used for formats without a facility field.</summary>
        Public Sub New(eSource As DATA_SOURCE, iBits As Integer, iDefaultFacility As Integer, aFormats As WIEGAND_FORMAT())
            m_iBits = iBits
            FacilityCode = iDefaultFacility
            m_aFormats = aFormats
        End Sub

        Public Sub New(eSource As DATA_SOURCE, sRaw As String, iBits As Integer, iDefaultFacility As Integer, aFormats As WIEGAND_FORMAT())
            Me.New(eSource, iBits, iDefaultFacility, aFormats)
            InterpretRawInput(sRaw)
        End Sub

        ''' <summary>Finds the format with the read's bit count and reads its facility code and employee number.</summary>
        Public Function InterpretRawInput(sRaw As String) As Boolean
            Dim sHex As String = sRaw.Trim()
            If sHex.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then sHex = sHex.Substring(2)
            If sHex.Length < 3 OrElse Not modByteFunctions.IsValidHex(sHex) Then Return False
            Dim iBits As Integer = Convert.ToInt32(sHex.Substring(0, 2), 16)
            If iBits <= 0 Then iBits = m_iBits
            Dim sBin As String = modByteFunctions.HexStringToBinStr(sHex.Substring(2)).PadLeft(iBits, "0"c)
            If sBin.Length < iBits OrElse m_aFormats Is Nothing Then Return False
            sBin = sBin.Substring(sBin.Length - iBits)
            Format = m_aFormats.FirstOrDefault(Function(f) f IsNot Nothing AndAlso f.Number_Bits = iBits)
            If Format Is Nothing Then Return False
            For Each fld As WIEGAND_FIELD In Format.Fields
                Dim sBits As String = sBin.Substring(fld.Start_Bit, fld.Length)
                Dim lValue As Long = Convert.ToInt64(sBits, 2)
                If fld.Read_Conversion = WIEGAND_READ_CONVERSIONS.READ_HEXADECIMAL Then lValue = CLng(lValue.ToString("X"))
                m_dicFields(fld.Field_Name) = lValue.ToString()
                If fld.Field_Name.Contains("Facility") Then FacilityCode = lValue
                If fld.Field_Name.Contains("Employee No") Then EmployeeID = lValue
            Next
            Return EmployeeID >= 0
        End Function

        ''' <summary>The bits (as "0"/"1" text) of wf holding the employee number and facility code, with its parity bits set.</summary>
        Public Function CreateBinaryFromFormat(lEmployeeID As Long, iFacilityCode As Long, wf As WIEGAND_FORMAT) As String
            Dim aBits As Char() = New String("0"c, wf.Number_Bits).ToCharArray()
            For Each fld As WIEGAND_FIELD In wf.Fields
                Dim lValue As Long = If(fld.Field_Name.Contains("Facility"), iFacilityCode, If(fld.Field_Name.Contains("Employee No"), lEmployeeID, 0))
                If fld.Read_Conversion = WIEGAND_READ_CONVERSIONS.READ_HEXADECIMAL Then lValue = Convert.ToInt64(lValue.ToString(), 16)
                Dim sBits As String = Convert.ToString(lValue, 2).PadLeft(fld.Length, "0"c)
                sBits.Substring(sBits.Length - fld.Length).CopyTo(0, aBits, fld.Start_Bit, fld.Length)
            Next
            For Each p As WIEGAND_PARITY In wf.Parities
                Dim iOnes As Integer = aBits.Skip(p.Start_Bit).Take(p.Length).Count(Function(c) c = "1"c)
                aBits(p.Parity_Bit) = If((iOnes Mod 2 = 1) = p.bEven, "1"c, "0"c)
            Next
            Return New String(aBits)
        End Function

        ''' <summary>The value read for the named field of the format, or "".</summary>
        Public Function GetParsedFieldValue(sFieldName As String) As String
            Return If(m_dicFields.ContainsKey(sFieldName), m_dicFields(sFieldName), "")
        End Function

        ''' <summary>The employee number read, or "" when the read matched no format.</summary>
        Public Overrides Function ToString() As String
            Return If(Format Is Nothing, "", EmployeeID.ToString())
        End Function
    End Class

End Namespace
