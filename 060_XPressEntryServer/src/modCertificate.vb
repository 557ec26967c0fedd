' Locates the service's X.509 certificate in the Windows certificate store. It can also regenerate
' the certificate by running a PowerShell script and format a certificate's details as text.
' GetCertificate picks its search from an explicit thumbprint, else from the store and search
' settings in g_Settings, else from built-in defaults. When only the fallback subject-name search
' succeeds, it rewrites g_Settings to a LocalMachine/My thumbprint lookup so later calls search by
' that thumbprint. CreateCertificate and GetCertificateInfo report only through their return
' values and share no state with it.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Module modCertificate

    ''' <summary>
    ''' Returns the first matching certificate, or Nothing when both the chosen search and the
    ''' default subject-name search find none.
    ''' </summary>
    Public Function GetCertificate(Optional ByVal certThumbPrint As String = "") As X509Certificate2
        ' Get the service certificate by its thumbprint
        Dim sStoreName As System.Security.Cryptography.X509Certificates.StoreName = StoreName.My
        Dim sStoreLocation As System.Security.Cryptography.X509Certificates.StoreLocation = StoreLocation.LocalMachine
        Dim findType As System.Security.Cryptography.X509Certificates.X509FindType = X509FindType.FindBySubjectName
        Dim sFindValue As String = "XPressEntryService"

        Dim result As X509Certificate2 = Nothing
        Dim bFoundUsingDefaultName As Boolean = False

        If (String.IsNullOrWhiteSpace(certThumbPrint) = False) Then
            findType = X509FindType.FindByThumbprint
            sFindValue = certThumbPrint
        Else
            ' Settings replace the defaults only when both location and store name are non-zero.
            ' Neither enum has a member 0, so 0 marks them as unset. The find type is taken as
            ' stored, with no check of its own.
            If g_Settings IsNot Nothing AndAlso g_Settings.ServiceCertStoreLocation <> 0 AndAlso g_Settings.ServiceCertStoreName <> 0 Then
                sStoreLocation = CType(g_Settings.ServiceCertStoreLocation, StoreLocation)
                sStoreName = CType(g_Settings.ServiceCertStoreName, StoreName)
                findType = CType(g_Settings.ServiceCertX509FindType, X509FindType)
                sFindValue = g_Settings.ServiceCertFindValue
            End If

        End If

        Dim certStore As New X509Store(sStoreName, sStoreLocation)
        'open the store
        certStore.Open(OpenFlags.ReadOnly)
        ' validOnly False returns expired or untrusted certificates too. FindBySubjectName matches
        ' substrings, so several certificates can match, and only the first one is kept.
        Dim x5cc As X509CertificateCollection = certStore.Certificates.Find(findType, sFindValue, False)
        certStore.Close()
        If x5cc.Count = 0 Then
            'may be different location/name now. Check for default
            'open the store
            certStore.Open(OpenFlags.ReadOnly)
            ' The retry uses the same store object, so when settings are in force it searches the
            ' configured location and name, not necessarily LocalMachine/My.
            Dim x5cc_default_name As X509CertificateCollection = certStore.Certificates.Find(X509FindType.FindBySubjectName, "XPressEntryService", False)
            certStore.Close()

            If x5cc_default_name.Count > 0 Then
                result = x5cc_default_name.Item(0)
                bFoundUsingDefaultName = True
            Else
                Return Nothing
            End If
        Else
            result = x5cc.Item(0)
        End If

        ' Only a hit from the default-name search rewrites settings. The lookup becomes
        ' find-by-thumbprint in LocalMachine/My with the found thumbprint, stored in g_Settings as
        ' integers.
        If ((result IsNot Nothing) And bFoundUsingDefaultName = True) Then
            'save 
            sStoreName = StoreName.My
            sStoreLocation = StoreLocation.LocalMachine
            findType = X509FindType.FindByThumbprint
            sFindValue = result.Thumbprint

            If g_Settings IsNot Nothing Then

                g_Settings.ServiceCertStoreLocation = CType(sStoreLocation, Integer)
                g_Settings.ServiceCertStoreName = CType(sStoreName, Integer)
                g_Settings.ServiceCertX509FindType = CType(findType, Integer)
                g_Settings.ServiceCertFindValue = sFindValue
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Success is judged only by whether the script wrote anything to standard error. Any
    ''' exception, such as powershell.exe failing to start, also returns False with sErr set.
    ''' </summary>
    Public Function CreateCertificate(ByRef sErr As String) As Boolean
        'go over to /Scripts and run updateXPressEntryServiceCert.ps1
        Dim bResult As Boolean = True

        Try
            ' The script path is relative, so it resolves against the process's current working
            ' directory. Bypass lets an unsigned script run under a restrictive execution policy.
            Dim psscript_arguments As String = "-ExecutionPolicy Bypass -File ""./Scripts/updateXPressEntryServiceCert.ps1"""

            Dim start_info As ProcessStartInfo = New ProcessStartInfo("powershell.exe", psscript_arguments)

            start_info.CreateNoWindow = True
            start_info.UseShellExecute = False

            ' We need to redirect the output if we want to capture the streams 
            start_info.RedirectStandardOutput = True
            start_info.RedirectStandardError = True

            Using proc As Process = New Process()
                proc.StartInfo = start_info
                proc.Start()

                ' Standard error is drained asynchronously while standard output is read
                ' synchronously. Reading the two streams one after the other could block if the
                ' child fills the pipe that is not being read.
                Dim errTask As System.Threading.Tasks.Task(Of String) = proc.StandardError.ReadToEndAsync()

                ' Capture any output from the Process.
                Dim output As String = proc.StandardOutput.ReadToEnd()

                ' Wait until the process terminates.
                proc.WaitForExit()

                ' If there was no output in the StandardError, this will likely be
                ' the empty string "" .
                Dim errval As String = errTask.Result
                If Not String.IsNullOrEmpty(errval) Then
                    sErr = "Error running script: " + errval
                    bResult = False
                End If


            End Using

        Catch ex As Exception

            sErr = "Fatal error running script: " + ex.Message
            bResult = False

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Builds one "Label: value" line per property and returns an empty string for Nothing. Verify
    ''' runs chain validation at call time, so that line reflects trust when the text is built.
    ''' </summary>
    Public Function GetCertificateInfo(ByVal cert As X509Certificate2) As String
        Dim sRes As String = ""

        If cert IsNot Nothing Then
            sRes = sRes + String.Format("Subject: {0}{1}", cert.Subject, Environment.NewLine)
            sRes = sRes + String.Format("Issuer: {0}{1}", cert.Issuer, Environment.NewLine)
            sRes = sRes + String.Format("Thumbprint: {0}{1}", cert.Thumbprint, Environment.NewLine)
            sRes = sRes + String.Format("Friendly Name: {0}{1}", cert.FriendlyName, Environment.NewLine)
            sRes = sRes + String.Format("Certificate Verified?: {0}{1}", cert.Verify(), Environment.NewLine)
            sRes = sRes + String.Format("Simple Name: {0}{1}", cert.GetNameInfo(X509NameType.SimpleName, True), Environment.NewLine)
            sRes = sRes + String.Format("Signature Algorithm: {0}{1}", cert.SignatureAlgorithm.FriendlyName, Environment.NewLine)
            sRes = sRes + String.Format("Certificate Archived?: {0}{1}", cert.Archived, Environment.NewLine)
            sRes = sRes + String.Format("Length of Raw Data: {0}{1}", cert.RawData.Length, Environment.NewLine)
        End If

        Return sRes
    End Function

End Module
