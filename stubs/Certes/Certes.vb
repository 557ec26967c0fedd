' Stands in for the Certes ACME client library (AcmeContext, KeyFactory, order/authorization/challenge contexts,
' CsrInfo, PfxBuilder): an ACME v2 (RFC 8555) client over HTTPS with ES256-signed JWS requests (BouncyCastle keys).
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

Namespace Global.Certes

    ''' <summary>
    ''' Only ES256 exists here; the Certes enum also offers ES384, ES512 and RS256.
    ''' </summary>
    Public Enum KeyAlgorithm
        ES256
    End Enum

    ''' <summary>
    ''' Only ToPem is offered; Certes' IKey also exposes the algorithm, the JSON web key and ToDer.
    ''' </summary>
    Public Interface IKey
        Function ToPem() As String
    End Interface

    Friend Class EcKey
        Implements IKey
        Friend Pair As AsymmetricCipherKeyPair
        Friend Sub New(p As AsymmetricCipherKeyPair)
            Pair = p
        End Sub
        Public Function ToPem() As String Implements IKey.ToPem
            Using sw As New System.IO.StringWriter()
                Dim w As New Org.BouncyCastle.OpenSsl.PemWriter(sw)
                w.WriteObject(Pair.Private)
                Return sw.ToString()
            End Using
        End Function
        ' RFC 7638: the public key as the members crv, kty, x, y in this order.
        Friend Function Jwk() As JObject
            Dim q = CType(Pair.Public, ECPublicKeyParameters).Q.Normalize()
            Return New JObject(New JProperty("crv", "P-256"), New JProperty("kty", "EC"),
                New JProperty("x", B64(q.AffineXCoord.GetEncoded())), New JProperty("y", B64(q.AffineYCoord.GetEncoded())))
        End Function
        Friend Function Sign(data As Byte()) As Byte()
            Dim s = SignerUtilities.GetSigner("SHA-256withPLAIN-ECDSA")
            s.Init(True, Pair.Private)
            s.BlockUpdate(data, 0, data.Length)
            Return s.GenerateSignature()
        End Function
        Friend Shared Function B64(b As Byte()) As String
            Return Convert.ToBase64String(b).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function
    End Class

    Public NotInheritable Class KeyFactory
        ''' <summary>
        ''' The algorithm argument is ignored: every key made here is a P-256 ECDSA key, and only
        ''' such keys can sign requests or CSRs in this stub.
        ''' </summary>
        Public Shared Function NewKey(alg As KeyAlgorithm) As IKey
            Dim g = GeneratorUtilities.GetKeyPairGenerator("ECDSA")
            g.Init(New ECKeyGenerationParameters(Org.BouncyCastle.Asn1.X9.X9ObjectIdentifiers.Prime256v1, New SecureRandom()))
            Return New EcKey(g.GenerateKeyPair())
        End Function
        Public Shared Function FromPem(sPem As String) As IKey
            Return New EcKey(CType(New Org.BouncyCastle.OpenSsl.PemReader(New System.IO.StringReader(sPem)).ReadObject(), AsymmetricCipherKeyPair))
        End Function
    End Class

    Public Class CsrInfo
        Public Property CommonName As String
        Public Property CountryName As String
        Public Property State As String
        Public Property Locality As String
        Public Property Organization As String
        Public Property OrganizationUnit As String
    End Class

    Public Class PfxBuilder
        Private ReadOnly m_lstPem As List(Of String)
        Private ReadOnly m_Key As EcKey
        Friend Sub New(lstPem As List(Of String), key As EcKey)
            m_lstPem = lstPem
            m_Key = key
        End Sub
        ''' <summary>
        ''' The PEM certificates of the downloaded chain go into the PFX as they are; unlike Certes'
        ''' PfxBuilder there is no AddIssuer or FullChain and no lookup of issuers.
        ''' </summary>
        Public Function Build(friendlyName As String, password As String) As Byte()
            Dim store = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().Build()
            Dim chain As New List(Of Org.BouncyCastle.Pkcs.X509CertificateEntry)
            For Each sPem In m_lstPem
                chain.Add(New Org.BouncyCastle.Pkcs.X509CertificateEntry(CType(New Org.BouncyCastle.OpenSsl.PemReader(New System.IO.StringReader(sPem)).ReadObject(), Org.BouncyCastle.X509.X509Certificate)))
            Next
            store.SetKeyEntry(friendlyName, New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(m_Key.Pair.Private), chain.ToArray())
            Using ms As New System.IO.MemoryStream()
                store.Save(ms, password.ToCharArray(), New SecureRandom())
                Return ms.ToArray()
            End Using
        End Function
    End Class

    Public Class CertificateChain
        Private ReadOnly m_lstPem As New List(Of String)
        Friend Sub New(sPemChain As String)
            For Each sPart In sPemChain.Split(New String() {"-----END CERTIFICATE-----"}, StringSplitOptions.RemoveEmptyEntries)
                If sPart.Contains("-----BEGIN CERTIFICATE-----") Then m_lstPem.Add(sPart.Trim() & vbLf & "-----END CERTIFICATE-----")
            Next
        End Sub
        Public Function ToPfx(key As IKey) As PfxBuilder
            Return New PfxBuilder(m_lstPem, CType(key, EcKey))
        End Function
    End Class

End Namespace

Namespace Global.Certes.Acme

    Public NotInheritable Class WellKnownServers
        Public Shared ReadOnly LetsEncryptV2 As New Uri("https://acme-v02.api.letsencrypt.org/directory")
    End Class

    ''' <summary>
    ''' Carries only a message of the form status code, colon, detail, without the Error object that
    ''' Certes attaches.
    ''' </summary>
    Public Class AcmeRequestException
        Inherits Exception
        Public Sub New(sMsg As String)
            MyBase.New(sMsg)
        End Sub
    End Class

    Public Class AcmeContext
        Private ReadOnly m_http As New HttpClient()
        Private ReadOnly m_Directory As Uri
        Private m_dir As JObject
        Private m_sNonce As String
        Private m_Kid As String
        Public ReadOnly Property AccountKey As IKey

        Public Sub New(directoryUri As Uri, Optional accountKey As IKey = Nothing)
            m_Directory = directoryUri
            Me.AccountKey = If(accountKey, KeyFactory.NewKey(KeyAlgorithm.ES256))
        End Sub

        Public Function NewAccount(email As String, termsOfServiceAgreed As Boolean) As Task(Of IAccountContext)
            Return NewAccountRequest(New JObject(New JProperty("termsOfServiceAgreed", termsOfServiceAgreed), New JProperty("contact", New JArray("mailto:" & email))))
        End Function

        Public Function Account() As Task(Of IAccountContext)
            Return NewAccountRequest(New JObject(New JProperty("onlyReturnExisting", True)))
        End Function

        Private Async Function NewAccountRequest(payload As JObject) As Task(Of IAccountContext)
            Dim r = Await Post(Await DirUrl("newAccount"), payload, True)
            m_Kid = r.Item1.ToString()
            Return New AccountContext(Me, r.Item1)
        End Function

        Public Async Function NewOrder(identifiers As IList(Of String)) As Task(Of IOrderContext)
            Dim ids As New JArray(identifiers.Select(Function(s) New JObject(New JProperty("type", "dns"), New JProperty("value", s.Trim()))))
            Dim r = Await Post(Await DirUrl("newOrder"), New JObject(New JProperty("identifiers", ids)))
            Return New OrderContext(Me, r.Item1)
        End Function

        Private Async Function DirUrl(sName As String) As Task(Of Uri)
            If m_dir Is Nothing Then m_dir = JObject.Parse(Await m_http.GetStringAsync(m_Directory))
            Return New Uri(CStr(m_dir(sName)))
        End Function

        ''' <summary>A JWS-signed POST (payload Nothing = POST-as-GET); returns the Location header (or the url) and the body.</summary>
        Friend Async Function Post(url As Uri, payload As JObject, Optional bJwk As Boolean = False) As Task(Of Tuple(Of Uri, String))
            If m_sNonce Is Nothing Then
                Dim h = Await m_http.SendAsync(New HttpRequestMessage(HttpMethod.Head, Await DirUrl("newNonce")))
                m_sNonce = h.Headers.GetValues("Replay-Nonce").First()
            End If
            Dim key = CType(AccountKey, EcKey)
            Dim prot As New JObject(New JProperty("alg", "ES256"), New JProperty("nonce", m_sNonce), New JProperty("url", url.ToString()))
            If bJwk OrElse m_Kid Is Nothing Then prot("jwk") = key.Jwk() Else prot("kid") = m_Kid
            Dim sProt = EcKey.B64(Text.Encoding.UTF8.GetBytes(prot.ToString(Newtonsoft.Json.Formatting.None)))
            Dim sPay = If(payload Is Nothing, "", EcKey.B64(Text.Encoding.UTF8.GetBytes(payload.ToString(Newtonsoft.Json.Formatting.None))))
            Dim jws As New JObject(New JProperty("protected", sProt), New JProperty("payload", sPay),
                New JProperty("signature", EcKey.B64(key.Sign(Text.Encoding.ASCII.GetBytes(sProt & "." & sPay)))))
            Dim content As New StringContent(jws.ToString(), Text.Encoding.UTF8)
            content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/jose+json")
            Dim resp = Await m_http.PostAsync(url, content)
            Dim vals As IEnumerable(Of String) = Nothing
            If resp.Headers.TryGetValues("Replay-Nonce", vals) Then m_sNonce = vals.First()
            Dim sBody = Await resp.Content.ReadAsStringAsync()
            ' Any error answer throws at once, a badNonce included; Certes retries such a request
            ' up to its BadNonceRetryCount.
            If Not resp.IsSuccessStatusCode Then
                Dim sDetail As String = sBody
                Try
                    sDetail = CStr(JObject.Parse(sBody)("detail"))
                Catch
                End Try
                Throw New AcmeRequestException(CInt(resp.StatusCode) & ": " & sDetail)
            End If
            Return Tuple.Create(If(resp.Headers.Location, url), sBody)
        End Function

        Friend Function KeyAuthorization(sToken As String) As String
            Dim jwk = CType(AccountKey, EcKey).Jwk().ToString(Newtonsoft.Json.Formatting.None)
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Return sToken & "." & EcKey.B64(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(jwk)))
            End Using
        End Function
    End Class

    Public Interface IAccountContext
        ReadOnly Property Location As Uri
        Function Orders() As Task(Of IOrderListContext)
    End Interface

    Public Interface IOrderListContext
        Function Orders() As Task(Of IEnumerable(Of IOrderContext))
    End Interface

    Public Interface IOrderContext
        Function Authorizations() As Task(Of IEnumerable(Of IAuthorizationContext))
        Function Generate(csr As CsrInfo, key As IKey) As Task(Of CertificateChain)
    End Interface

    ''' <summary>
    ''' Only the http-01 challenge is reachable here; Certes' authorization context also offers Dns,
    ''' TlsAlpn, Challenges, Resource and Deactivate.
    ''' </summary>
    Public Interface IAuthorizationContext
        Function Http() As Task(Of IChallengeContext)
    End Interface

    Public Interface IChallengeContext
        ReadOnly Property Token As String
        ReadOnly Property KeyAuthz As String
        Function Validate() As Task(Of Resource.Challenge)
        Function Resource() As Task(Of Resource.Challenge)
    End Interface

    Friend Class AccountContext
        Implements IAccountContext, IOrderListContext
        Private ReadOnly m_ctx As AcmeContext
        Public ReadOnly Property Location As Uri Implements IAccountContext.Location
        Private m_OrdersUrl As Uri
        Friend Sub New(ctx As AcmeContext, loc As Uri)
            m_ctx = ctx
            Location = loc
        End Sub
        Public Async Function Orders() As Task(Of IOrderListContext) Implements IAccountContext.Orders
            Dim o = JObject.Parse((Await m_ctx.Post(Location, Nothing)).Item2)
            m_OrdersUrl = If(o("orders") Is Nothing, Nothing, New Uri(CStr(o("orders"))))
            Return Me
        End Function
        Private Async Function OrderList() As Task(Of IEnumerable(Of IOrderContext)) Implements IOrderListContext.Orders
            Dim lst As New List(Of IOrderContext)
            If m_OrdersUrl Is Nothing Then Return lst
            For Each u In JObject.Parse((Await m_ctx.Post(m_OrdersUrl, Nothing)).Item2)("orders")
                lst.Add(New OrderContext(m_ctx, New Uri(CStr(u))))
            Next
            Return lst
        End Function
    End Class

    Friend Class OrderContext
        Implements IOrderContext
        Private ReadOnly m_ctx As AcmeContext
        Private ReadOnly m_Url As Uri
        Friend Sub New(ctx As AcmeContext, url As Uri)
            m_ctx = ctx
            m_Url = url
        End Sub
        Private Async Function Resource() As Task(Of JObject)
            Return JObject.Parse((Await m_ctx.Post(m_Url, Nothing)).Item2)
        End Function
        Public Async Function Authorizations() As Task(Of IEnumerable(Of IAuthorizationContext)) Implements IOrderContext.Authorizations
            Return (Await Resource())("authorizations").Select(Function(u) CType(New AuthorizationContext(m_ctx, New Uri(CStr(u))), IAuthorizationContext)).ToList()
        End Function
        ''' <summary>Finalizes the order with a CSR for its names signed by key, waits for issue and downloads the chain.</summary>
        Public Async Function Generate(csr As CsrInfo, key As IKey) As Task(Of CertificateChain) Implements IOrderContext.Generate
            Dim order = Await Resource()
            Dim names = order("identifiers").Select(Function(i) CStr(i("value"))).ToList()
            Dim attrs As New Dictionary(Of Org.BouncyCastle.Asn1.DerObjectIdentifier, String) From {
                {X509Name.CN, If(String.IsNullOrEmpty(csr.CommonName), names(0), csr.CommonName)}, {X509Name.C, csr.CountryName},
                {X509Name.ST, csr.State}, {X509Name.L, csr.Locality}, {X509Name.O, csr.Organization}, {X509Name.OU, csr.OrganizationUnit}}
            attrs = attrs.Where(Function(kv) Not String.IsNullOrEmpty(kv.Value)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
            Dim subject As New X509Name(attrs.Keys.ToList(), attrs.Values.ToList())
            Dim san As New GeneralNames(names.Select(Function(n) New GeneralName(GeneralName.DnsName, n)).ToArray())
            Dim ext As New X509Extensions(New Dictionary(Of Object, Object) From {{X509Extensions.SubjectAlternativeName, New X509Extension(False, New Org.BouncyCastle.Asn1.DerOctetString(san))}})
            Dim attr As New Org.BouncyCastle.Asn1.Pkcs.AttributePkcs(Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.Pkcs9AtExtensionRequest, New Org.BouncyCastle.Asn1.DerSet(ext))
            Dim pair = CType(key, EcKey).Pair
            Dim req As New Org.BouncyCastle.Pkcs.Pkcs10CertificationRequest("SHA256withECDSA", subject, pair.Public, New Org.BouncyCastle.Asn1.DerSet(attr), pair.Private)
            Await m_ctx.Post(New Uri(CStr(order("finalize"))), New JObject(New JProperty("csr", EcKey.B64(req.GetDerEncoded()))))
            order = Await Resource()
            ' Polls once a second with no limit while the order is processing, pending or ready,
            ' where Certes' Generate gives up after its retry count.
            Do While CStr(order("status")) = "processing" OrElse CStr(order("status")) = "pending" OrElse CStr(order("status")) = "ready"
                Await Task.Delay(1000)
                order = Await Resource()
            Loop
            If CStr(order("status")) <> "valid" Then Throw New AcmeRequestException("Order " & CStr(order("status")))
            Return New CertificateChain((Await m_ctx.Post(New Uri(CStr(order("certificate"))), Nothing)).Item2)
        End Function
    End Class

    Friend Class AuthorizationContext
        Implements IAuthorizationContext
        Private ReadOnly m_ctx As AcmeContext
        Private ReadOnly m_Url As Uri
        Friend Sub New(ctx As AcmeContext, url As Uri)
            m_ctx = ctx
            m_Url = url
        End Sub
        Public Async Function Http() As Task(Of IChallengeContext) Implements IAuthorizationContext.Http
            Dim o = JObject.Parse((Await m_ctx.Post(m_Url, Nothing)).Item2)
            ' Throws when the authorization has no http-01 challenge, where Certes' Http gives
            ' null.
            Dim c = o("challenges").First(Function(x) CStr(x("type")) = "http-01")
            Return New ChallengeContext(m_ctx, New Uri(CStr(c("url"))), CStr(c("token")))
        End Function
    End Class

    Friend Class ChallengeContext
        Implements IChallengeContext
        Private ReadOnly m_ctx As AcmeContext
        Private ReadOnly m_Url As Uri
        Public ReadOnly Property Token As String Implements IChallengeContext.Token
        Public ReadOnly Property KeyAuthz As String Implements IChallengeContext.KeyAuthz
        Friend Sub New(ctx As AcmeContext, url As Uri, sToken As String)
            m_ctx = ctx
            m_Url = url
            Token = sToken
            KeyAuthz = ctx.KeyAuthorization(sToken)
        End Sub
        Public Async Function Validate() As Task(Of Resource.Challenge) Implements IChallengeContext.Validate
            Return Global.Certes.Acme.Resource.Challenge.FromJson((Await m_ctx.Post(m_Url, New JObject())).Item2)
        End Function
        Public Async Function Resource() As Task(Of Resource.Challenge) Implements IChallengeContext.Resource
            Return Global.Certes.Acme.Resource.Challenge.FromJson((Await m_ctx.Post(m_Url, Nothing)).Item2)
        End Function
    End Class

End Namespace

Namespace Global.Certes.Acme.Resource

    Public Enum ChallengeStatus
        Pending
        Processing
        Valid
        Invalid
    End Enum

    Public Class AcmeError
        Public Property Detail As String
    End Class

    Public Class Challenge
        Public Property Status As ChallengeStatus?
        Public Property Validated As DateTimeOffset?
        Public Property [Error] As AcmeError

        Friend Shared Function FromJson(sJson As String) As Challenge
            Dim o = JObject.Parse(sJson)
            Dim c As New Challenge With {.Status = CType([Enum].Parse(GetType(ChallengeStatus), CStr(o("status")), True), ChallengeStatus)}
            If o("validated") IsNot Nothing Then c.Validated = DateTimeOffset.Parse(CStr(o("validated")), Globalization.CultureInfo.InvariantCulture)
            If o("error") IsNot Nothing Then c.Error = New AcmeError With {.Detail = CStr(o("error")("detail"))}
            Return c
        End Function
    End Class

End Namespace
