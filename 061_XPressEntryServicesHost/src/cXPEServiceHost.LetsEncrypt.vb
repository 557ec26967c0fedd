' Obtains a TLS certificate from Let's Encrypt through the Certes ACME client and installs it for
' the service's secure endpoints. It checks settings and then loads or registers an ACME account,
' keeping the account key in g_Settings. It then reuses an existing order or opens a new one and
' answers each authorization's http-01 challenge by placing the token and key authorization in
' g_Settings. Finally it generates a certificate with a fresh key, adds it to the LocalMachine
' personal store, binds it to the SSL port, saves its thumbprint and restarts the HTTPS and
' WebSocket servers.
Imports System.Data.SQLite
Imports System.ServiceModel
Imports System.ServiceModel.Syndication
Imports Ralvaria.RFID
Imports XPressEntry
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Alerts
Imports System.Xml.Serialization
Imports Ralvaria.DatabaseSync
Imports System.Threading
Imports System.Threading.Tasks
Imports Ralvaria.Models
Imports Ralvaria.Forms
Imports System.Security.Cryptography.X509Certificates
Imports Certes
Imports Certes.Acme
Imports Certes.Acme.Resource
Imports Ralvaria.ScheduleTimer
Imports ScheduleTimer

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryCommonAPI
    Implements IXPressEntryAPICallbacks

#Region "Lets Encrypt"
    ''' <summary>
    ''' Returns True only when issuance, store insertion and the settings save all complete; each
    ''' earlier failure logs a Critical entry and returns False. A failed port binding is only
    ''' logged and does not change the result.
    ''' </summary>
    Private Async Function RenewLetsEncryptCert() As Task(Of Boolean)
        If String.IsNullOrEmpty(g_Settings.LetsEncryptEmail) Then
            AddLELog("Let's Encrypt Admin Email is Required", LOG_TYPE.Critical)
            Return False
        End If
        If String.IsNullOrEmpty(g_Settings.LetsEncryptDomains) Then
            AddLELog("Let's Encrypt Domain is Required", LOG_TYPE.Critical)
            Return False
        End If

        Dim account_key As IKey = Nothing
        Dim new_account = True
        ' An empty stored key means no account exists yet; otherwise the saved PEM text is parsed
        ' back into the account key.
        If Not String.IsNullOrEmpty(g_Settings.LetsEncryptAccountKey) Then
            account_key = KeyFactory.FromPem(g_Settings.LetsEncryptAccountKey)
            new_account = False
            AddLELog("Let's Encrypt Account Key Found in Settings", LOG_TYPE.INFORMATION)
        End If
        Dim account As IAccountContext = Nothing
        ' With account_key left as Nothing, the key that NewAccount registers is read back
        ' afterwards from acme.AccountKey.
        Dim acme As New AcmeContext(WellKnownServers.LetsEncryptV2, account_key)
        If new_account Then
            AddLELog("Creating a new Let's Encrypt Account for " & g_Settings.LetsEncryptEmail, LOG_TYPE.INFORMATION)
            ' The True argument agrees to the server's terms of service, which account creation
            ' requires.
            account = Await acme.NewAccount(g_Settings.LetsEncryptEmail, True)
            AddLELog("Saving new Let's Encrypt Private Key to settings", LOG_TYPE.INFORMATION)
            ' Persisting the PEM lets later runs look up this same account instead of registering
            ' a new one each time.
            g_Settings.LetsEncryptAccountKey = acme.AccountKey.ToPem
            SettingsSaved(g_Settings.AllVariables)
        Else
            Try
                AddLELog("Looking up account with Private Key", LOG_TYPE.INFORMATION)
                account = Await acme.Account()
                AddLELog("Account Found!" & account.Location.ToString, LOG_TYPE.INFORMATION)
            Catch ex As AcmeRequestException
                g_Settings.LetsEncryptAccountKey = ""
                SettingsSaved(g_Settings.AllVariables)
                AddLELog("Error Getting Let's Encrypt Account: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.Critical)
                Return False
            Catch ex As Exception
                AddLELog("Error Getting Let's Encrypt Account: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.Critical)
                Return False
            End Try
        End If

        If account Is Nothing Then
            Dim msg = "Let's Encrypt Account is Nothing. That's bad."
            AddLELog(msg, LOG_TYPE.Critical)
            Return False
        End If

        Try
            Dim orders = Await account.Orders
            Dim order As IOrderContext
            Dim exOrder As IOrderContext = Nothing
            AddLELog("Looking Up Existing Orders", LOG_TYPE.INFORMATION)
            ' Only the last listed order survives the loop, and it is reused without checking its
            ' status.
            For Each order In Await orders.Orders
                exOrder = order
                AddLELog("Existing Order Found", LOG_TYPE.INFORMATION)
            Next
            ' Takes the first comma-separated entry without trimming; for
            ' "a.example.com,b.example.com" this gives "a.example.com", the name used for the CSR
            ' and the PFX friendly name.
            Dim domain1 As String = g_Settings.LetsEncryptDomains.Split(","c)(0)
            Dim tlsOrder As IOrderContext = Nothing
            If exOrder Is Nothing Then
                AddLELog("Creating a New Order for " & g_Settings.LetsEncryptDomains, LOG_TYPE.INFORMATION)
                Dim domains = g_Settings.LetsEncryptDomains.Split(","c)
                ' String.Split returns at least one element, so domain1 is set from the same first
                ' entry as above.
                If domains.Length > 0 Then
                    domain1 = domains(0)
                End If
                ' A new order covers every listed domain, so each one gets its own authorization
                ' below.
                tlsOrder = Await acme.NewOrder(New List(Of String)(domains))
            Else
                tlsOrder = exOrder
            End If
            Dim tlsAuthz As IEnumerable(Of IAuthorizationContext) = Nothing
            AddLELog("Getting Order Authorizations for " & g_Settings.LetsEncryptDomains, LOG_TYPE.INFORMATION)
            tlsAuthz = Await tlsOrder.Authorizations
            For Each Authz In tlsAuthz
                Dim challenge1 = Await Authz.Http()
                AddLELog("HTTP TOKEN: " & challenge1.Token, LOG_TYPE.INFORMATION)
                AddLELog("HTTP   KEY: " & challenge1.KeyAuthz, LOG_TYPE.INFORMATION)
                AddLELog("Saving Key/Token to HTTP Service", LOG_TYPE.INFORMATION)
                ' The token and key authorization are set in memory only (SettingsSaved is not
                ' called), for the HTTP service that answers the challenge request.
                g_Settings.LetsEncryptToken = challenge1.Token
                g_Settings.LetsEncryptKey = challenge1.KeyAuthz
                AddLELog("Telling Let's Encrypt to Validate us.", LOG_TYPE.INFORMATION)
                ' Asks the server to fetch the challenge response; the result is learned only by
                ' polling the resource.
                Await challenge1.Validate
                Dim timeOut As Integer = 0
                Dim startTime = Now
                Dim resource As Challenge
                Dim validateCount As Integer = 0
                AddLELog("Checking Status of Authorization", LOG_TYPE.INFORMATION)
                resource = Await challenge1.Resource()
                AddLELog("Status of Authorization: " & resource.Status.Value.ToString(), LOG_TYPE.INFORMATION)
                ' Polls once per second until the challenge is Valid or Invalid. Thread.Sleep
                ' blocks the thread between polls, and timeOut only counts attempts for the log,
                ' so nothing ends the loop early.
                Do While resource.Status.Value <> ChallengeStatus.Valid AndAlso resource.Status.Value <> ChallengeStatus.Invalid
                    Thread.Sleep(1000)
                    timeOut += 1
                    AddLELog(timeOut & " Checking Status of Authorization", LOG_TYPE.INFORMATION)
                    resource = Await challenge1.Resource()
                    Dim StatusString = "Status of Authorization: " & resource.Status.Value.ToString()
                    If resource.Validated IsNot Nothing Then
                        StatusString &= " Validated: " & resource.Validated.Value.ToString()
                    Else
                        StatusString &= " Not Validated Yet"
                    End If
                    AddLELog(StatusString, LOG_TYPE.INFORMATION)
                Loop

                ' Cleared after every authorization, pass or fail, so the next domain's challenge
                ' starts from empty values.
                g_Settings.LetsEncryptToken = ""
                g_Settings.LetsEncryptKey = ""
                ' The first domain that fails aborts the whole renewal, and later authorizations
                ' are not attempted.
                If resource.Status.Value <> ChallengeStatus.Valid Then
                    If resource.Error IsNot Nothing Then
                        AddLELog("http-01 Authorization Failed: " & resource.Error.Detail, LOG_TYPE.Critical)
                    Else
                        AddLELog("http-01 Authorization Failed", LOG_TYPE.Critical)
                    End If

                    Return False
                End If
            Next


            ' The common name is the first domain; the remaining subject fields are fixed values.
            Dim csr As New CsrInfo With {
                .CommonName = domain1,
                .CountryName = "US",
                .State = "CA",
                .Locality = "San Diego",
                .Organization = "Ralvaria Inc",
                .OrganizationUnit = "XPressEntry"
            }

            ' A new ES256 key is made for each certificate, separate from the account key.
            Dim privateKey As IKey = KeyFactory.NewKey(KeyAlgorithm.ES256)
            AddLELog("Downloading Certificate", LOG_TYPE.INFORMATION)
            ' Finalizes the order with the CSR and downloads the issued certificate.
            Dim cert = Await tlsOrder.Generate(csr, privateKey)
            Dim pfxBuilder = cert.ToPfx(privateKey)
            ' Built with an empty password, which the X509Certificate2 constructor below uses to
            ' open it.
            Dim pfx = pfxBuilder.Build(domain1, "")
            Dim pfxPath = GetAndCreateAppDataPath(True) & "cert.pfx"
            ' MachineKeySet with PersistKeySet keeps the private key in the machine key store, so
            ' the stored certificate keeps its key after this object is gone.
            Dim flagToUse = X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet
            Dim pfxCert1 As New X509Certificate2(pfx, "", flagToUse)

            'add the cert without a password
            Try
                ' Writing to the LocalMachine store needs administrative rights; if it fails, the
                ' method returns before the thumbprint or servers change.
                Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
                Try
                    store.Open(OpenFlags.ReadWrite)
                    store.Add(pfxCert1)
                Finally
                    store.Close()
                End Try
            Catch ex As Exception
                AddLELog("Error adding certificate : " & ex.Message & vbCrLf & GetExceptionText(ex), LOG_TYPE.Critical)
                Return False
            End Try

            Dim ErrorText = ""
            'Set the Cert for the ports
            If g_Settings.SSLEnabled Then
                ' The port is bound only when SSL is enabled. ErrorText returns the reason when
                ' the binding fails.
                If modSSLCommandLineHelpers.SetupSSLForPortWithCert(g_Settings.ServerSSLPort, pfxCert1, StoreName.My, False, ErrorText) Then
                    AddLELog("Cert Set Successfully for https port!", LOG_TYPE.INFORMATION)
                Else
                    AddLELog("Error setting cert for port : " & vbCrLf & ErrorText, LOG_TYPE.Critical)
                End If
            End If
            ' The thumbprint is saved even when the port binding failed.
            g_Settings.SSLCertThumbprint = pfxCert1.Thumbprint
            SettingsSaved(g_Settings.AllVariables)

            ' Both servers are restarted only after the new thumbprint has been saved.
            StopHTTPSServer()
            StartHTTPSServer()
            StopWebSocketServer()
            StartWebSocketServer()
            AddLELog("Successfully Issued Cert", LOG_TYPE.INFORMATION)

        Catch ex As Exception
            ' Catches failures from listing orders, the challenges, generation and the server
            ' restarts, and reports them all as one issuance error.
            AddLELog("Error in Cert Issuance: " & GetExceptionText(ex), LOG_TYPE.Critical)
            Return False
        End Try

        Return True
    End Function

#End Region

End Class
