Imports System.Text
Imports System.Text.RegularExpressions

Namespace Utilities

    Public Module modByteFunctions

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
            Return Regex.IsMatch(If(sInput, ""), "^[" & sAllowed & "]*$")
        End Function

        Public Function IsValidHex(s As String) As Boolean
            Return Regex.IsMatch(If(s, ""), "^[0-9A-Fa-f]+$")
        End Function

        ''' <summary>The hex text without its leading "00" bytes.</summary>
        Public Function ShaveNullOffFrontOfHexString(sHex As String) As String
            While sHex.Length > 2 AndAlso sHex.StartsWith("00")
                sHex = sHex.Substring(2)
            End While
            Return sHex
        End Function

        ''' <summary>Each hex digit as four binary digits.</summary>
        Public Function HexStringToBinStr(sHex As String) As String
            Return String.Concat(sHex.Select(Function(c) Convert.ToString(Convert.ToInt32(c.ToString(), 16), 2).PadLeft(4, "0"c)))
        End Function

    End Module

    Public Module modBaseConversions
        Public Class Conversions
            ''' <summary>Hex of i, at least iDigits digits.</summary>
            Public Shared Function IntToHex(i As Long, Optional iDigits As Integer = 1) As String
                Return i.ToString("X").PadLeft(iDigits, "0"c)
            End Function

            ''' <summary>Binary digits as hex, four to a digit.</summary>
            Public Shared Function BinToHex(sBin As String) As String
                sBin = sBin.PadLeft(((sBin.Length + 3) \ 4) * 4, "0"c)
                Return String.Concat(Enumerable.Range(0, sBin.Length \ 4).Select(Function(i) Convert.ToInt32(sBin.Substring(i * 4, 4), 2).ToString("X")))
            End Function
        End Class
    End Module

End Namespace
