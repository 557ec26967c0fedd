' Encrypts text with AES under a pass phrase and a fresh random salt, packing the salt with the
' cipher text into one base64 string. Decrypt reads the salt back from bytes 8-15 and derives the
' same key and IV through DeriveKeyAndIV. Aes.Create defaults to CBC with PKCS7 padding, and the
' 32-byte key makes it AES-256. The file also holds an MD5-of-bytes helper, a SHA-1 hex helper and
' a lookup of the machine id.
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption

    ''' <summary>
    ''' AES-256-CBC with a pass phrase, in the OpenSSL "Salted__" format the browser front end reads: base64 of
    ''' "Salted__" + 8-byte salt + cipher text, key and IV derived from pass phrase and salt with MD5 (EVP_BytesToKey).
    ''' </summary>
    Public Class cAES256

        ''' <summary>
        ''' Each round hashes the previous digest, the pass phrase and the salt, starting with an
        ''' empty digest. Three 16-byte MD5 digests give 48 bytes, split into a 32-byte key and a
        ''' 16-byte IV.
        ''' </summary>
        Private Shared Sub DeriveKeyAndIV(sPassPhrase As String, abSalt As Byte(), ByRef abKey As Byte(), ByRef abIV As Byte())
            Dim abPass As Byte() = Encoding.UTF8.GetBytes(sPassPhrase)
            Dim lstOut As New List(Of Byte)
            Dim abPrev As Byte() = {}
            Using md5 As MD5 = MD5.Create()
                While lstOut.Count < 48
                    abPrev = md5.ComputeHash(abPrev.Concat(abPass).Concat(abSalt).ToArray())
                    lstOut.AddRange(abPrev)
                End While
            End Using
            abKey = lstOut.Take(32).ToArray()
            abIV = lstOut.Skip(32).Take(16).ToArray()
        End Sub

        Public Function Encrypt(sPlain As String, sPassPhrase As String) As String
            ' A new salt on every call means the same text and pass phrase encrypt to different
            ' output each time.
            Dim abSalt(7) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(abSalt)
            End Using
            Dim abKey As Byte() = Nothing, abIV As Byte() = Nothing
            DeriveKeyAndIV(sPassPhrase, abSalt, abKey, abIV)
            Using aes As Aes = Aes.Create()
                Using enc As ICryptoTransform = aes.CreateEncryptor(abKey, abIV)
                    Dim abPlain As Byte() = Encoding.UTF8.GetBytes(sPlain)
                    Dim abCipher As Byte() = enc.TransformFinalBlock(abPlain, 0, abPlain.Length)
                    ' The layout is bytes 0-7 "Salted__", bytes 8-15 the salt, and the cipher text
                    ' from byte 16. For example, 5 bytes of text pad to one 16-byte block, giving
                    ' 32 bytes in total, or 44 base64 characters.
                    Return Convert.ToBase64String(Encoding.ASCII.GetBytes("Salted__").Concat(abSalt).Concat(abCipher).ToArray())
                End Using
            End Using
        End Function

        Public Function Decrypt(sEncrypted As String, sPassPhrase As String) As String
            Dim abAll As Byte() = Convert.FromBase64String(sEncrypted)
            Dim abKey As Byte() = Nothing, abIV As Byte() = Nothing
            DeriveKeyAndIV(sPassPhrase, abAll.Skip(8).Take(8).ToArray(), abKey, abIV)
            Using aes As Aes = Aes.Create()
                Using dec As ICryptoTransform = aes.CreateDecryptor(abKey, abIV)
                    ' The cipher text starts at offset 16. A wrong pass phrase gives a wrong key,
                    ' which usually fails the padding check with a CryptographicException.
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(abAll, 16, abAll.Length - 16))
                End Using
            End Using
        End Function

    End Class

    Public Class cMD5Crypt
        ''' <summary>
        ''' Returns the 16-byte MD5 digest of the bytes.
        ''' </summary>
        Public Shared Function RunMd5HashAsByteArray(abSource As Byte()) As Byte()
            Using md5 As MD5 = MD5.Create()
                Return md5.ComputeHash(abSource)
            End Using
        End Function
    End Class

    Public Class clsSHA1
        ''' <summary>The lower-case hex SHA-1 of the UTF-8 text.</summary>
        Public Function CalcHashSHA1(sText As String) As String
            Using sha As SHA1 = SHA1.Create()
                ' "x2" writes two lower-case hex digits per byte, so the result is 40 characters.
                Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(sText)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class

    Public Class DeviceManagement
        ''' <summary>This machine's id as a GUID string: Windows' MachineGuid, else the Linux machine-id.</summary>
        Public Shared Function GetDeviceId() As String
            ' The 64-bit registry view is opened explicitly, so a 32-bit process reads the same
            ' key as a 64-bit one.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Using key = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    Return CStr(key.GetValue("MachineGuid"))
                End Using
            End If
            For Each sFile As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                ' A machine-id file holds 32 hex digits without dashes; ParseExact with "N" reads
                ' them, and ToString returns the 36-character dashed form. The first file found
                ' wins, and malformed content throws FormatException.
                If IO.File.Exists(sFile) Then Return Guid.ParseExact(IO.File.ReadAllText(sFile).Trim(), "N").ToString()
            Next
            ' With no registry value path taken and neither file present, the result is the empty
            ' GUID's string.
            Return Guid.Empty.ToString()
        End Function
    End Class

End Namespace
