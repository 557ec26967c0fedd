' Encrypts and decrypts text with XTEA over 8-byte blocks, with a key given as hex. encrypt pads
' the text, turns it into bytes with Encoding.Default and reads each block as two big-endian
' 32-bit words through Word. It runs 32 cycles per block and writes 16 upper-case hex digits per
' block. decrypt runs the cycles backwards from the final sum and strips the padding. All
' arithmetic is done in ULong and masked with M32 to act as unsigned 32-bit.
Imports System.Text

Namespace Encryption.XTeaCrypto

    ''' <summary>
    ''' XTEA (32 cycles, big-endian blocks) over 8-byte blocks of the text; the key is given as 32 hex digits and the
    ''' cipher text is upper-case hex. The text is padded to iLength with NUL characters, or with spaces when bSpacePad.
    ''' </summary>
    Public Class XTea
        Private Const DELTA As ULong = &H9E3779B9UL
        ''' <summary>
        ''' Masking with M32 after each addition or left shift keeps results within 32 bits; ULong
        ''' leaves room for the carry before the mask is applied.
        ''' </summary>
        Private Const M32 As ULong = &HFFFFFFFFUL

        Private Shared Function KeyWords(sKeyHex As String) As ULong()
            Dim k(3) As ULong
            For i As Integer = 0 To 3
                ' The key is padded on the right with "0", so "ABC" reads as "ABC00000" followed
                ' by zeros, and only the first 32 digits are used. A non-hex digit throws
                ' FormatException.
                k(i) = Convert.ToUInt32(sKeyHex.PadRight(32, "0"c).Substring(i * 8, 8), 16)
            Next
            Return k
        End Function

        ' The XTEA round function of v, modulo 2^32.
        Private Shared Function F(v As ULong, sum As ULong, kk As ULong) As ULong
            ' The left shift is masked before the XOR because v << 4 can exceed 32 bits.
            Return (((((v << 4) And M32) Xor (v >> 5)) + v) And M32) Xor ((sum + kk) And M32)
        End Function

        Public Function encrypt(sData As String, sKeyHex As String, iLength As Integer, bSpacePad As Boolean) As String
            Dim k As ULong() = KeyWords(sKeyHex)
            ' PadRight only lengthens, so text longer than iLength is kept whole. Decrypting must
            ' use the same Encoding.Default to get the same text back.
            Dim ab As Byte() = Encoding.Default.GetBytes(sData.PadRight(iLength, If(bSpacePad, " "c, ChrW(0))))
            Dim sb As New StringBuilder
            For i As Integer = 0 To ab.Length - 8 Step 8
                Dim v0 As ULong = Word(ab, i), v1 As ULong = Word(ab, i + 4), sum As ULong = 0
                For r As Integer = 1 To 32
                    ' The key index comes from the low two bits of sum before DELTA is added; the
                    ' second half-round uses bits 11-12 of the updated sum.
                    v0 = (v0 + F(v1, sum, k(CInt(sum And 3UL)))) And M32
                    sum = (sum + DELTA) And M32
                    v1 = (v1 + F(v0, sum, k(CInt((sum >> 11) And 3UL)))) And M32
                Next
                ' X8 always gives eight digits; for example, 0x1A becomes "0000001A".
                sb.Append(v0.ToString("X8")).Append(v1.ToString("X8"))
            Next
            Return sb.ToString()
        End Function

        Public Function decrypt(sHex As String, sKeyHex As String, bSpacePad As Boolean) As String
            Dim k As ULong() = KeyWords(sKeyHex)
            Dim lst As New List(Of Byte)
            For i As Integer = 0 To sHex.Length - 16 Step 16
                Dim v0 As ULong = Convert.ToUInt32(sHex.Substring(i, 8), 16), v1 As ULong = Convert.ToUInt32(sHex.Substring(i + 8, 8), 16)
                ' This is the sum that encrypt reaches after 32 cycles, so the rounds can be
                ' undone in reverse order.
                Dim sum As ULong = (DELTA * 32UL) And M32
                For r As Integer = 1 To 32
                    ' Adding 2^32 (M32 + 1) before subtracting keeps the ULong from going below
                    ' zero. For example, 5 - 7 becomes 2^32 - 2, which masks to 0xFFFFFFFE.
                    v1 = (v1 + M32 + 1UL - F(v0, sum, k(CInt((sum >> 11) And 3UL)))) And M32
                    sum = (sum + M32 + 1UL - DELTA) And M32
                    v0 = (v0 + M32 + 1UL - F(v1, sum, k(CInt(sum And 3UL)))) And M32
                Next
                ' On a little-endian host, Reverse puts BitConverter's bytes into the big-endian
                ' order that Word reads.
                lst.AddRange(BitConverter.GetBytes(CUInt(v0)).Reverse())
                lst.AddRange(BitConverter.GetBytes(CUInt(v1)).Reverse())
            Next
            ' Only the chosen pad character is trimmed, and trailing copies of it in the original
            ' text are trimmed too: "ab  " padded with spaces comes back as "ab".
            Return Encoding.Default.GetString(lst.ToArray()).TrimEnd(If(bSpacePad, " "c, ChrW(0)))
        End Function

        ''' <summary>
        ''' The first byte is the most significant: 41 42 43 44 (hex) gives 0x41424344.
        ''' </summary>
        Private Shared Function Word(ab As Byte(), i As Integer) As ULong
            Return (CULng(ab(i)) << 24) Or (CULng(ab(i + 1)) << 16) Or (CULng(ab(i + 2)) << 8) Or ab(i + 3)
        End Function
    End Class

End Namespace
