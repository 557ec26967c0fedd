' Converts between bytes, text, hex and binary digit strings, and writes bytes to files. The
' functions share no state and work independently. Hex from ByteArrayToHexString or
' BytesToHexString reads back through HexStringToByteArray. BinToHex and HexStringToBinStr convert
' between binary and hex four digits at a time.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Utilities

    Public Module modByteFunctions

        ''' <summary>Writes the bytes (or the text's UTF-8 bytes) at lOffset, or appended.</summary>
        Public Function ByteArrayToFile(sFileName As String, oData As Object, Optional bAppend As Boolean = False, Optional lOffset As Long = 0) As Boolean
            ' Anything but text is cast to a Byte array before the Try, so a wrong type throws
            ' instead of returning False.
            Dim ab As Byte() = If(TypeOf oData Is String, Text.Encoding.UTF8.GetBytes(CStr(oData)), CType(oData, Byte()))
            Try
                Using fs As New IO.FileStream(sFileName, If(bAppend, IO.FileMode.Append, IO.FileMode.Create), IO.FileAccess.Write)
                    ' Append mode cannot seek back before the end, so lOffset applies only with
                    ' Create, which empties any existing file first.
                    If Not bAppend Then fs.Seek(lOffset, IO.SeekOrigin.Begin)
                    fs.Write(ab, 0, ab.Length)
                End Using
                Return True
            Catch ex As Exception
                ' Any failure in opening or writing gives False, with no cause reported.
                Return False
            End Try
        End Function

        Public Function StringToByteArrayASCII(s As String) As Byte()
            Return Encoding.ASCII.GetBytes(If(s, ""))
        End Function

        Public Function ConvertStringToByteArray(s As String) As Byte()
            Return Encoding.UTF8.GetBytes(If(s, ""))
        End Function

        Public Function ConvertIconToByteArray(ic As Icon) As Byte()
            Using ms As New IO.MemoryStream()
                ic.Save(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Upper-case hex of lLen bytes from lStart (all when -1), optionally space separated.</summary>
        Public Function ByteArrayToHexString(ba As Byte(), Optional bAddSpaces As Boolean = False, Optional lLen As Long = -1, Optional lStart As Long = -1) As String
            If ba Is Nothing Then Return ""
            Dim iStart As Integer = CInt(Math.Max(lStart, 0))
            ' For example, with 5 bytes, lStart 1 and lLen 10, iStart is 1 and iLen is Min(10, 4)
            ' = 4, so bytes 1 to 4 are used; a start past the end gives "".
            Dim iLen As Integer = If(lLen < 0, ba.Length - iStart, CInt(Math.Min(lLen, ba.Length - iStart)))
            Return String.Join(If(bAddSpaces, " ", ""), ba.Skip(iStart).Take(iLen).Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>Lower-case hex of the bytes.</summary>
        Public Function BytesToHexString(ba As Byte()) As String
            Return String.Concat(ba.Select(Function(b) b.ToString("x2")))
        End Function

        Public Function Left(s As String, iLength As Integer) As String
            Return Strings.Left(s, iLength)
        End Function

        ''' <summary>True when every character of sInput is in the character class sAllowed (e.g. "0-9").</summary>
        Public Function ValidateString(sInput As String, sAllowed As String) As Boolean
            ' sAllowed goes into the class as written, so ranges work, and the * lets empty input
            ' pass.
            Return Regex.IsMatch(If(sInput, ""), "^[" & sAllowed & "]*$")
        End Function

        Public Function IsValidHex(s As String) As Boolean
            ' Empty text fails, and so does a "0x" prefix, though HexStringToByteArray accepts
            ' one.
            Return Regex.IsMatch(If(s, ""), "^[0-9A-Fa-f]+$")
        End Function

        ''' <summary>The hex text without its leading "00" bytes.</summary>
        Public Function ShaveNullOffFrontOfHexString(sHex As String) As String
            ' Stopping at two characters keeps one byte: "0000" gives "00" and "00A1" gives "A1".
            While sHex.Length > 2 AndAlso sHex.StartsWith("00")
                sHex = sHex.Substring(2)
            End While
            Return sHex
        End Function

        ''' <summary>Binary digits as a number.</summary>
        Public Function b2d(sBin As String) As Long
            ' For example, "1010" gives 10, and a 64th digit of 1 makes the result negative.
            Return Convert.ToInt64(sBin, 2)
        End Function

        Public Function HexStringToByteArray(sHex As String) As Byte()
            If sHex.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then sHex = sHex.Substring(2)
            ' Odd length is padded on the left, so "ABC" becomes "0ABC" and gives {&H0A, &HBC}; a
            ' pair that is not hex throws.
            If sHex.Length Mod 2 = 1 Then sHex = "0" & sHex
            Return Enumerable.Range(0, sHex.Length \ 2).Select(Function(i) Convert.ToByte(sHex.Substring(i * 2, 2), 16)).ToArray()
        End Function

        ''' <summary>The bytes as (ANSI) text.</summary>
        Public Function ByteArrayToString(ab As Byte()) As String
            ' Encoding.Default is the ANSI code page on .NET Framework but UTF-8 on .NET Core and
            ' later.
            Return Encoding.Default.GetString(ab)
        End Function

        ''' <summary>Each character's code as two hex digits, e.g. "AB" gives "4142".</summary>
        Public Function strAsHexString(s As String) As String
            ' Only the low byte of each character code is kept, so "é" (U+00E9) gives "E9".
            Return String.Concat(s.Select(Function(c) (AscW(c) And &HFF).ToString("X2")))
        End Function

        ''' <summary>Each hex digit as four binary digits.</summary>
        Public Function HexStringToBinStr(sHex As String) As String
            ' For example, "A3" gives "10100011", and a character that is not hex throws.
            Return String.Concat(sHex.Select(Function(c) Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, "0"c)))
        End Function

    End Module

    Public Module modBaseConversions
        Public Class Conversions
            ''' <summary>Hex of i, at least iDigits digits.</summary>
            Public Shared Function IntToHex(i As Long, Optional iDigits As Integer = 1) As String
                ' -1 gives sixteen F digits (its two's-complement form), and iDigits pads but
                ' never shortens.
                Return i.ToString("X").PadLeft(iDigits, "0"c)
            End Function

            ''' <summary>Binary digits as hex, four to a digit.</summary>
            Public Shared Function BinToHex(sBin As String) As String
                ' The digits are padded on the left to a multiple of four, so "11111" becomes
                ' "00011111" and gives "1F".
                sBin = sBin.PadLeft(((sBin.Length + 3) \ 4) * 4, "0"c)
                Return String.Concat(Enumerable.Range(0, sBin.Length \ 4).Select(Function(i) Convert.ToInt32(sBin.Substring(i * 4, 4), 2).ToString("X")))
            End Function
        End Class
    End Module

End Namespace
