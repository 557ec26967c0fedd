' Finds, reports and sets the certificate that serves HTTPS on a port, by a route chosen by
' IsWindows: netsh reading or changing the http.sys binding on Windows, otherwise the port's .cer
' and .pvk files in the Mono listener folder. GetBoundThumbprint is the shared read path;
' SetupSSLFunctionsFromCommandLine turns its thumbprint into store search values, and
' CheckSSLPortAndSetButtonInfo turns it into a tooltip through GetToolTipTextForCertificate.
' SetupSSLForPortWithCert is the write path, and off Windows it needs PvkBytes to write the
' private key in the file form Mono reads.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Utilities

    ''' <summary>
    ''' Which certificate serves HTTPS on a port: on Windows the http.sys binding (netsh http ... sslcert ipport=0.0.0.0:port),
    ''' elsewhere Mono's HttpListener files port.cer / port.pvk in ~/.config/.mono/httplistener.
    ''' </summary>
    Public Module modSSLCommandLineHelpers

        Private ReadOnly Property IsWindows As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        ''' <summary>
        ''' Builds the Mono file name from the trimmed port: port " 8443" with ".cer" gives
        ''' .mono/httplistener/8443.cer under the application data folder.
        ''' </summary>
        Private Function MonoCertPath(sPort As String, sExt As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener", sPort.Trim() & sExt)
        End Function

        Private Function RunNetsh(sArgs As String, ByRef sOutput As String) As Integer
            Using p As Process = Process.Start(New ProcessStartInfo("netsh", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True})
                ' Standard output is read to its end before WaitForExit, so a full output pipe
                ' cannot leave netsh blocked while this method waits for it to exit.
                sOutput = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return p.ExitCode
            End Using
        End Function

        ''' <summary>The thumbprint of the certificate bound to the port, or "".</summary>
        Private Function GetBoundThumbprint(sPort As String) As String
            Try
                If IsWindows Then
                    Dim sOut As String = ""
                    RunNetsh("http show sslcert ipport=0.0.0.0:" & sPort.Trim(), sOut)
                    ' Takes the first output line holding "Certificate Hash" and keeps the text
                    ' after its first colon, trimmed and upper-cased; with no binding no line
                    ' matches and the result is "". Any failure, such as an unreadable .cer file,
                    ' also gives "".
                    Dim sLine As String = sOut.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(l) l.Contains("Certificate Hash"))
                    Return If(sLine Is Nothing, "", sLine.Substring(sLine.IndexOf(":"c) + 1).Trim().ToUpperInvariant())
                End If
                Dim sCer As String = MonoCertPath(sPort, ".cer")
                Return If(File.Exists(sCer), New X509Certificate2(sCer).Thumbprint, "")
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>Sets the find values of the certificate bound to the port (by thumbprint, LocalMachine), when one is.</summary>
        Public Sub SetupSSLFunctionsFromCommandLine(sPort As String, ByRef storeLocation As StoreLocation, ByRef storeName As StoreName, ByRef findType As X509FindType, ByRef sFindValue As String)
            Dim sThumb As String = GetBoundThumbprint(sPort)
            ' With no bound certificate the ByRef values keep whatever the caller passed in.
            If sThumb = "" Then Return
            storeLocation = StoreLocation.LocalMachine
            storeName = StoreName.My
            findType = X509FindType.FindByThumbprint
            sFindValue = sThumb
        End Sub

        ''' <summary>Binds the certificate to the port (replacing a binding when bReplace); False with sErr set on failure.</summary>
        Public Function SetupSSLForPortWithCert(sPort As String, cert As X509Certificate2, storeName As StoreName, bReplace As Boolean, ByRef sErr As String) As Boolean
            Try
                If IsWindows Then
                    Dim sOut As String = ""
                    ' The delete's exit code is not checked, so replacing works whether or not a
                    ' binding existed; only the add decides success, and its netsh output becomes
                    ' sErr.
                    If bReplace Then RunNetsh("http delete sslcert ipport=0.0.0.0:" & sPort.Trim(), sOut)
                    If RunNetsh("http add sslcert ipport=0.0.0.0:" & sPort.Trim() & " certhash=" & cert.Thumbprint & " appid={" & Guid.NewGuid().ToString() & "} certstorename=" & storeName.ToString(), sOut) <> 0 Then
                        sErr = sOut
                        Return False
                    End If
                    Return True
                End If
                Dim sCer As String = MonoCertPath(sPort, ".cer")
                ' Without bReplace an existing .cer file means the port is taken; with it both
                ' files are overwritten.
                If File.Exists(sCer) AndAlso Not bReplace Then
                    sErr = "A certificate is already bound to port " & sPort
                    Return False
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(sCer))
                File.WriteAllBytes(sCer, cert.Export(X509ContentType.Cert))
                File.WriteAllBytes(MonoCertPath(sPort, ".pvk"), PvkBytes(cert))
                Return True
            Catch ex As Exception
                sErr = "Failed to bind the certificate to port " & sPort & ": " & ex.Message
                Return False
            End Try
        End Function

        ' The private key in the PVK layout Mono reads: header, then the CryptoAPI private key blob, unencrypted.
        Private Function PvkBytes(cert As X509Certificate2) As Byte()
            Dim rsa As New RSACryptoServiceProvider()
            ' Copies the key, private part included, into a CryptoAPI provider so ExportCspBlob
            ' can produce the blob; a certificate without an RSA private key throws here, and
            ' SetupSSLForPortWithCert turns that into sErr.
            rsa.ImportParameters(CType(cert.PrivateKey, RSA).ExportParameters(True))
            Dim abBlob As Byte() = rsa.ExportCspBlob(True)
            Using ms As New MemoryStream(), bw As New BinaryWriter(ms)
                bw.Write(&HB0B5F11EUI)
                bw.Write(0UI)
                bw.Write(1UI)
                bw.Write(0UI)
                bw.Write(0UI)
                ' The last header field is the blob's length, telling a reader how many bytes
                ' follow.
                bw.Write(CUInt(abBlob.Length))
                bw.Write(abBlob)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Sets the tooltip of the button to what is bound to the port.</summary>
        Public Sub CheckSSLPortAndSetButtonInfo(sPort As String, btn As Control, tt As ToolTip)
            Dim sThumb As String = GetBoundThumbprint(sPort)
            tt.SetToolTip(btn, If(sThumb = "", "No certificate is bound to port " & sPort, GetToolTipTextForCertificate(StoreName.My, sThumb)))
        End Sub

        ''' <summary>"Certificate Info Found" and the certificate's details, or a "not found" text.</summary>
        Public Function GetToolTipTextForCertificate(oStoreName As Object, sThumbprint As String) As String
            ' Accepts either a StoreName or its name as text, parsed case-insensitively, so "my"
            ' gives StoreName.My.
            Dim eStore As StoreName = If(TypeOf oStoreName Is StoreName, CType(oStoreName, StoreName), CType([Enum].Parse(GetType(StoreName), CStr(oStoreName), True), StoreName))
            For Each eLoc As StoreLocation In {StoreLocation.LocalMachine, StoreLocation.CurrentUser}
                Dim store As New X509Store(eStore, eLoc)
                Try
                    store.Open(OpenFlags.ReadOnly)
                    ' LocalMachine is searched before CurrentUser and the first match wins;
                    ' validOnly is False, so expired or untrusted certificates are found too, and
                    ' a Nothing thumbprint searches for "" and finds none.
                    Dim found As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByThumbprint, If(sThumbprint, ""), False)
                    If found.Count > 0 Then Return "Certificate Info Found" & vbCrLf & Encryption.modX509Cert.PrintCertInfo(found(0))
                Catch ex As CryptographicException
                    ' A store that cannot be opened is skipped.
                Finally
                    ' Runs on the early Return as well, so each opened store is closed.
                    store.Close()
                End Try
            Next
            Return "No Certificate Info Found for " & sThumbprint
        End Function

    End Module

End Namespace
