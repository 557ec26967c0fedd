' Keeps the saved connection settings for one remote server and talks to it over HTTPS with
' RestSharp. RIOGetAuth logs in and stores a session cookie. The other request builders send that
' cookie with XML updates: door connected state, a keepalive duration, offline access decisions,
' and interface setup. A background thread started by StartDoorOnlineThread repeats a cycle: log
' in, push each configured door's online or offline state, post the keepalive, then sleep.
' SetDelegates and SetTimeout must be called before the thread runs, because the cycle uses the
' log delegate, the door lookup delegate, the client and the timeout.
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntry
Imports System.Runtime.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

''' <summary>
''' The DataMember properties form the saved settings. Fields without DataMember are left out of the
''' data-contract form. After deserialization they hold type defaults, not their initializers, so
''' the delegates and timeout have to be set again.
''' </summary>
<DataContract>
<Serializable()>
Public Class RIODevice
    ''' <summary>
    ''' Defaults to -1 until a caller assigns an identifier.
    ''' </summary>
    <DataMember>
    Public Property ID As Integer = -1
    <DataMember>
    Public Property Server As String

    <DataMember>
    Public Property Username As String

    <DataMember>
    Public Property Password As String

    ''' <summary>
    ''' When True, every request builder below installs AcceptAllCertifications as the certificate
    ''' check, on that client only.
    ''' </summary>
    <DataMember>
    Public Property AcceptUntrustedCert As Boolean

    ''' <summary>
    ''' Comma-separated door ids, for example "3, 7". SetRIODevicesOnline parses it into a query
    ''' filter and also checks membership against it.
    ''' </summary>
    <DataMember>
    Public Property DoorList As String

    ''' <summary>
    ''' When True, every door id listed in DoorList counts as online. When False, a door counts as
    ''' online only if a handheld assigned to it is currently streaming.
    ''' </summary>
    <DataMember>
    Public Property AllDoorsOnline As Boolean = True

    <NonSerialized>
    Private m_logDelegate As LogDelegate

    ''' <summary>
    ''' Session cookie from the last successful login. Each update request sends it as the
    ''' ".AUTHENTICATION" cookie.
    ''' </summary>
    <NonSerialized>
    Private m_sRioCookie As String = ""

    ''' <summary>
    ''' Flags shared with the door thread. The stop method sets m_bKillThread, and the thread sets
    ''' m_bThreadDone when its loop exits.
    ''' </summary>
    <NonSerialized>
    Private m_bThreadDone As Boolean = False
    <NonSerialized>
    Private m_bKillThread As Boolean = False
    ''' <summary>
    ''' Keepalive length. It sets the middle field of the posted Duration and, multiplied by 48, the
    ''' number of seconds the thread sleeps between cycles.
    ''' </summary>
    <NonSerialized>
    Private m_iTimeout As Integer

    <NonSerialized>
    Private m_cXPEClient As IXPressEntryAPI = Nothing

    <NonSerialized>
    Private m_getXPEDoors As GetDoorsDelegate = Nothing

    <NonSerialized>
    Private m_tDoorOnlineThread As Thread = Nothing

    ''' <summary>
    ''' Must run before the door thread starts. The cycle invokes the log delegate and door lookup
    ''' unconditionally and needs the client when AllDoorsOnline is False.
    ''' </summary>
    Public Sub SetDelegates(del As LogDelegate, getDoors As GetDoorsDelegate, client As IXPressEntryAPI)
        m_logDelegate = del
        m_cXPEClient = client
        m_getXPEDoors = getDoors
    End Sub

    ''' <summary>
    ''' Lets a caller read or replace the session cookie used by all requests. RIOGetAuth overwrites
    ''' it on each successful login.
    ''' </summary>
    Public Function GetCookie() As String
        Return m_sRioCookie
    End Function

    Public Sub SetCookie(cookie As String)
        m_sRioCookie = cookie
    End Sub
    
    Public Sub SetTimeout(timeout As Integer)
        m_iTimeout = timeout
    End Sub

    ''' <summary>
    ''' Certificate callback that accepts whatever certificate and chain errors the server presents
    ''' by returning True.
    ''' </summary>
    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True when no thread is running or the thread was cleared. Returns False only if
    ''' stopping threw, and the failure is logged.
    ''' </summary>
    Public Function StopDoorOnlineThread() As Boolean
        Dim bSuccess As Boolean = False
        Dim iCount As Integer
        If m_tDoorOnlineThread IsNot Nothing Then
            Try
                m_bKillThread = True
                ' Polls the done flag up to 1001 times at 5 ms, about five seconds. The thread
                ' checks the kill flag once per second, but an HTTP call already in progress can
                ' delay it.
                For iCount = 0 To 1000
                    If m_bThreadDone Then Exit For
                    Thread.Sleep(5)
                Next
                ' If the loop has not finished in the wait window, the thread is aborted rather
                ' than left running. The reference is then cleared either way.
                If Not m_bThreadDone Then
                    m_tDoorOnlineThread.Abort()
                End If
                m_tDoorOnlineThread = Nothing
                bSuccess = True
            Catch ex As Exception
                bSuccess = False
                m_logDelegate.Invoke("Failed to stop the Auth Thread- " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            End Try
        Else
            'already stopped
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Clears the kill flag before creating the thread, so a flag left set by an earlier stop does
    ''' not end the new loop at once.
    ''' </summary>
    Public Function StartDoorOnlineThread(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        Try
            m_bKillThread = False
            m_tDoorOnlineThread = New Thread(AddressOf DoorOnlineThread)
            m_tDoorOnlineThread.Start()
            bSuccess = True
        Catch ex As Exception
            sErr = "Exception in StartDoorOnlineThread: " & GetExceptionText(ex, 25)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Thread body. Each cycle logs in again, because the cookie is refreshed before the status and
    ''' keepalive posts. A failed login is logged and skips only that cycle's posts.
    ''' </summary>
    Public Sub DoorOnlineThread()
        m_bThreadDone = False
        ' Seconds to wait between cycles. For example, m_iTimeout 5 gives 240, and the loop sleeps
        ' 241 one-second steps, about four minutes, inside the "00:05:00" keepalive posted that
        ' cycle. With 0, the wait is one second and no keepalive is posted.
        Dim timeout As Integer = m_iTimeout * 48
        Dim i As Integer
        Dim sErr As String = ""
        Do
            ' False suppresses the "RIO Auth Successful" info log that would otherwise be written
            ' every cycle.
            If RIOGetAuth(sErr, False) Then
                SetRIODevicesOnline()
                PostRIODropOfflineTimer()
            Else
                m_logDelegate.Invoke("Rio auth failed from Auth Thread " & sErr, Logging.LOG_TYPE.ERROR)
            End If

            ''check every second
            For i = 0 To timeout
                Thread.Sleep(1000)
                If m_bKillThread Then Exit For
            Next
        Loop Until (m_bKillThread)
        m_bThreadDone = True
    End Sub

    ''' <summary>
    ''' Does nothing when DoorList is empty. Otherwise it fetches the listed doors, works out which
    ''' are online, and posts one connected-state update per fetched door. Errors are logged, not
    ''' thrown.
    ''' </summary>
    Private Sub SetRIODevicesOnline()
        Dim sErr As String = ""
        Try
            If DoorList <> "" Then
                ' Entries keep their original spacing here. Only the filter below uses the
                ' trimmed, parsed values.
                Dim xpeList As List(Of String) = DoorList.Split(",").ToList()
                Dim xpeFilter As String = ""
                If xpeList IsNot Nothing AndAlso xpeList.Count > 0 Then
                    Dim ids As New List(Of String)
                    For Each sId In xpeList
                        Dim iId As Integer
                        If Integer.TryParse(sId.Trim(), iId) Then ids.Add(iId.ToString())
                    Next
                    ' Entries that are not integers are dropped. For example, "3, 7,x" gives the
                    ' filter "id in (3,7)".
                    xpeFilter = "id in (" & String.Join(",", ids) & ")"
                End If
                Dim doors As List(Of DoorData) = m_getXPEDoors.Invoke(xpeFilter, sErr)
                If doors IsNot Nothing AndAlso doors.Count > 0 Then
                    Dim availableDoorList As New List(Of String)
                    ' In this mode the available list is the split DoorList itself, so no handheld
                    ' lookup is done.
                    If AllDoorsOnline Then
                        availableDoorList = xpeList
                    End If
                    Dim unavailableDoorList As New List(Of String)
                    If AllDoorsOnline = False Then
                        ' Without a client, the method logs and returns before posting any door
                        ' status.
                        If m_cXPEClient Is Nothing Then
                            m_logDelegate.Invoke("Error updating Door status. Please add XPE Client Login in Data Manager Settings", Logging.LOG_TYPE.ERROR)
                            Exit Sub
                        End If
                        Dim handhelds As List(Of ReaderData) = m_cXPEClient.GetAllHandhelds(sErr) 'returns only handhelds that are on the system (not just client license assigned)
                        Dim connectedReaders As List(Of ReaderData) = m_cXPEClient.GetConnectedReaderStreams() 'returns only that are streaming the video.
                        For Each handheld In handhelds
                            ' A handheld counts as connected when some streaming reader has the
                            ' same guid. Its door_id, defaulting to -1 when null, is added if it
                            ' appears in DoorList.
                            Dim connectedHandheld = From x In connectedReaders Where x.guid = handheld.guid
                            If connectedHandheld IsNot Nothing Then
                                For Each ch In connectedHandheld
                                    Dim doorName = NullToInteger(handheld.door_id, -1)
                                    If xpeList.Contains(doorName) Then
                                        availableDoorList.Add(doorName)
                                    End If
                                Next
                            End If
                        Next
                        '' get list of unavailable doors
                        For Each door In xpeList
                            If availableDoorList.Contains(door) = False Then
                                unavailableDoorList.Add(door)
                            End If
                        Next
                    End If
                    ' Every fetched door gets exactly one POST: connected if its id is in the
                    ' available list, disconnected otherwise.
                    For Each door In doors
                        Dim response As IRestResponse = Nothing
                        Dim content As String = ""
                        Dim bOnline As Boolean = availableDoorList.Contains(door.id)
                        If bOnline = True Then
                            response = PostDeviceOnlineStatus(True, door.name)
                            content = response.Content
                        Else
                            response = PostDeviceOnlineStatus(False, door.name)
                            content = response.Content
                        End If
                        ' The server answers "OK" on success. Any other body is logged with the
                        ' HTTP status code and the door name.
                        If content <> "OK" Then
                            m_logDelegate.Invoke("Error in setting door " & door.name & If(bOnline = True, " online", " offline") & " with response: " & response.StatusCode & " " & content, Logging.LOG_TYPE.ERROR)
                        End If
                    Next
                Else
                    m_logDelegate.Invoke("Failed to get doors to update rio status: " & sErr, Logging.LOG_TYPE.ERROR)
                End If
            End If
        Catch ex As Exception
            m_logDelegate.Invoke("Exception in set RIO devices online: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Builds Request/BusUpdate/StatusKeepalive/Duration and posts it with the session cookie.
    ''' Returns Nothing without sending when m_iTimeout is not positive.
    ''' </summary>
    Private Function PostRIODropOfflineTimer() As IRestResponse
        If m_iTimeout > 0 Then
            Dim xmlreq As XmlDocument = New XmlDocument
            Dim req As XmlElement = xmlreq.CreateElement("Request")
            xmlreq.AppendChild(req)

            Dim bus As XmlElement = xmlreq.CreateElement("BusUpdate")
            req.AppendChild(bus)

            Dim stat As XmlElement = xmlreq.CreateElement("StatusKeepalive")
            Dim dur As XmlElement = xmlreq.CreateElement("Duration")
            Dim sTmp As String = m_iTimeout
            ' Pads single digits, so 5 becomes "00:05:00" and 12 becomes "00:12:00". Values of
            ' three or more digits go in unchanged, as in "00:120:00".
            If sTmp.Length = 1 Then sTmp = "0" & sTmp
            dur.InnerText = "00:" & sTmp & ":00"
            stat.AppendChild(dur)

            bus.AppendChild(stat)
            Dim xmlPayload As String = xmlreq.OuterXml
            Dim data As Byte() = Encoding.Default.GetBytes(xmlreq.OuterXml)
            Dim rioXpressEntryAddress As String = "https://" & Server

            Dim client As RestClient
            client = New RestClient(rioXpressEntryAddress)
            If AcceptUntrustedCert Then client.RemoteCertificateValidationCallback = AddressOf AcceptAllCertifications ' Allow untrusted certificates, for this device's requests alone.
            ' Update requests do not follow redirects, so a redirect response comes back as the
            ' result instead of being followed.
            client.FollowRedirects = False
            Dim request As RestRequest = New RestRequest("/ExternalIntegrations/xpressentry/Update", Method.POST)
            request.AddHeader("Content-Type", "application/xml")
            request.AddHeader("Accept", "text/plain")
            ' For an XmlDocument, InnerXml is the whole markup, because the document node has no
            ' tags of its own. The body therefore matches what OuterXml gives.
            request.AddParameter("application/xml", xmlreq.InnerXml, ParameterType.RequestBody)
            request.AddCookie(".AUTHENTICATION", m_sRioCookie)
            Return client.Execute(request)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts "username=...&amp;password=..." as plain text to /Login. It succeeds only when the
    ''' response completed and the body is exactly "Login successful". On failure or exception it
    ''' returns False with the reason in sErr.
    ''' </summary>
    Public Function RIOGetAuth(Optional ByRef sErr As String = "", Optional bLogSuccess As Boolean = True) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim authentication As String = "username=" & Username & "&password=" & Password
            Dim rioXpressEntryAddress As String = "https://" & Server

            Dim client As RestClient
            client = New RestClient(rioXpressEntryAddress)
            If AcceptUntrustedCert Then client.RemoteCertificateValidationCallback = AddressOf AcceptAllCertifications ' Allow untrusted certificates, for this device's requests alone.
            Dim request As RestRequest = New RestRequest("/Login", Method.POST)
            request.AddParameter("text/plain", authentication, ParameterType.RequestBody)

            Dim response As IRestResponse = client.Execute(request)
            If response.ResponseStatus = ResponseStatus.Completed Then
                If response.Content = "Login successful" Then
                    ' Takes the first cookie of the response as the session cookie for all later
                    ' requests.
                    m_sRioCookie = response.Cookies(0).Value
                    If bLogSuccess Then m_logDelegate("RIO Auth Successful", Logging.LOG_TYPE.INFORMATION)
                    bSuccess = True
                Else
                    sErr = "RIO Auth Failed: " & response.Content.ToString
                    bSuccess = False
                End If
            Else
                ' Reached when the transport did not complete, for example on a timeout or
                ' connection error, so the message comes from RestSharp rather than the server.
                sErr = "Couldn't Connect to RIO Server: " & response.ErrorMessage.ToString
                bSuccess = False
            End If
        Catch ex As Exception
            sErr = "Couldn't Connect to RIO Server: " & GetExceptionText(ex, 25)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Reports one badge event as an OfflineDecision: door interface, reader direction, timestamp,
    ''' Wiegand bit count and card code, and the grant result. The built XML is logged at debug
    ''' level before it is posted with the session cookie.
    ''' </summary>
    Public Function PostRIOActivity(sDoorNameOnly As String, sEntryExitDirection As String, sTimestamp As String, sWiegandLengthDec As String, sRawBadgeWithoutLength As String, bEntryGranted As Boolean, ByRef sErr As String) As IRestResponse

        Dim xmlreq As XmlDocument = New XmlDocument
        Dim req As XmlElement = xmlreq.CreateElement("Request")
        xmlreq.AppendChild(req)

        Dim bus As XmlElement = xmlreq.CreateElement("BusUpdate")
        req.AppendChild(bus)

        Dim offline As XmlElement = xmlreq.CreateElement("OfflineDecision")
        bus.AppendChild(offline)

        Dim iface As XmlElement = xmlreq.CreateElement("Interface")
        iface.InnerText = sDoorNameOnly
        offline.AppendChild(iface)

        Dim reader As XmlElement = xmlreq.CreateElement("Reader")
        reader.InnerText = sEntryExitDirection  ''"IN" for entry, "OUT" for exit, no - for both. 
        offline.AppendChild(reader)

        Dim timpestamp As XmlElement = xmlreq.CreateElement("Timestamp")
        timpestamp.InnerText = sTimestamp
        offline.AppendChild(timpestamp)

        Dim card As XmlElement = xmlreq.CreateElement("Card")
        Dim some As XmlElement = xmlreq.CreateElement("Some")
        Dim bitcount As XmlElement = xmlreq.CreateElement("BitCount")
        bitcount.InnerText = sWiegandLengthDec
        Dim cardcode As XmlElement = xmlreq.CreateElement("CardCode")
        cardcode.InnerText = sRawBadgeWithoutLength
        some.AppendChild(bitcount)
        some.AppendChild(cardcode)
        card.AppendChild(some)
        offline.AppendChild(card)

        Dim granted As XmlElement = xmlreq.CreateElement("Granted")
        ' Granted is written as the literal text "True" or "False", the same form IsConnected
        ' uses.
        If bEntryGranted Then
            granted.InnerText = "True"
        Else
            granted.InnerText = "False"
        End If
        offline.AppendChild(granted)

        Dim sXML As String = xmlreq.OuterXml
        m_logDelegate("RIO POST DATA: " & sXML, Logging.LOG_TYPE.DEBUG)
        Dim data As Byte() = Encoding.Default.GetBytes(xmlreq.OuterXml)

        Dim rioXpressEntryAddress As String = "https://" & Server

        Dim client As RestClient
        client = New RestClient(rioXpressEntryAddress)
        If AcceptUntrustedCert Then client.RemoteCertificateValidationCallback = AddressOf AcceptAllCertifications ' Allow untrusted certificates, for this device's requests alone.
        client.FollowRedirects = False
        Dim request As RestRequest = New RestRequest("/ExternalIntegrations/xpressentry/Update", Method.POST)
        request.AddHeader("Content-Type", "application/xml")
        request.AddHeader("Accept", "text/plain")
        request.AddParameter("application/xml", xmlreq.InnerXml, ParameterType.RequestBody)
        request.AddCookie(".AUTHENTICATION", m_sRioCookie)
        Return client.Execute(request)
    End Function

    ''' <summary>
    ''' Sends a PUT to /ExternalIntegrations/xpressentry, not the Update path. It defines one custom
    ''' interface per entry in doorList. An empty list sends an empty Interfaces element.
    ''' </summary>
    Public Function SetupRIOSettingsFromDoors(doorList As List(Of String)) As IRestResponse
        Dim xmlreq As XmlDocument = New XmlDocument
        Dim req As XmlElement = xmlreq.CreateElement("Request")

        Dim rioBus As XmlElement = xmlreq.CreateElement("RioBus")
        Dim interfaces As XmlElement = xmlreq.CreateElement("Interfaces")

        For Each door In doorList
            Dim iface As XmlElement = xmlreq.CreateElement("Interface")
            Dim customiface As XmlElement = xmlreq.CreateElement("CustomInterface")
            Dim address As XmlElement = xmlreq.CreateElement("Address")
            ' The door string becomes the interface Address. Each interface gets fixed
            ' manufacturer and model text, plus empty description, input and output labels.
            address.InnerText = door
            Dim template As XmlElement = xmlreq.CreateElement("Template")
            Dim manufact As XmlElement = xmlreq.CreateElement("Manufacturer")
            manufact.InnerText = "Ralvaria Inc."
            Dim model As XmlElement = xmlreq.CreateElement("ModelName")
            model.InnerText = "XPE Device"
            Dim descr As XmlElement = xmlreq.CreateElement("Description")
            Dim inputlbl As XmlElement = xmlreq.CreateElement("InputLabels")
            Dim outputslbl As XmlElement = xmlreq.CreateElement("OutputLabels")
            Dim readerlbl As XmlElement = xmlreq.CreateElement("ReaderLabels")

            Dim rlbl1 As XmlElement = xmlreq.CreateElement("String")
            Dim rlbl2 As XmlElement = xmlreq.CreateElement("String")
            ' Two reader labels per door. For example, door "12" yields "12-IN" and
            ' "12-OUT/Muster".
            rlbl1.InnerText = door & "-IN"
            rlbl2.InnerText = door & "-OUT/Muster"

            template.AppendChild(manufact)
            template.AppendChild(model)
            template.AppendChild(descr)
            template.AppendChild(inputlbl)
            template.AppendChild(outputslbl)
            readerlbl.AppendChild(rlbl1)
            readerlbl.AppendChild(rlbl2)
            template.AppendChild(readerlbl)
            customiface.AppendChild(address)
            customiface.AppendChild(template)
            iface.AppendChild(customiface)
            interfaces.AppendChild(iface)
        Next
        rioBus.AppendChild(interfaces)
        req.AppendChild(rioBus)

        ' The root is attached only after the whole tree is built. The serialized form is the same
        ' as attaching it first.
        xmlreq.AppendChild(req)
        Dim sXML As String = xmlreq.OuterXml

        Dim data As Byte() = Encoding.Default.GetBytes(xmlreq.OuterXml)

        Dim rioXpressEntryAddress As String = "https://" & Server

        Dim client As RestClient
        client = New RestClient(rioXpressEntryAddress)
        If AcceptUntrustedCert Then client.RemoteCertificateValidationCallback = AddressOf AcceptAllCertifications ' Allow untrusted certificates, for this device's requests alone.
        client.FollowRedirects = False
        Dim request As RestRequest = New RestRequest("/ExternalIntegrations/xpressentry", Method.PUT)
        request.AddHeader("Content-Type", "application/xml")
        request.AddHeader("Accept", "text/plain")
        request.AddParameter("application/xml", xmlreq.InnerXml, ParameterType.RequestBody)
        request.AddCookie(".AUTHENTICATION", m_sRioCookie)
        Return client.Execute(request)
    End Function

    ''' <summary>
    ''' Posts a BusUpdate/SetConnected naming the interface and its connected state.
    ''' SetRIODevicesOnline calls it once per door and reads the returned Content.
    ''' </summary>
    Public Function PostDeviceOnlineStatus(bOnline As Boolean, sDoorName As String) As IRestResponse

        Dim xmlreq As XmlDocument = New XmlDocument
        Dim req As XmlElement = xmlreq.CreateElement("Request")
        xmlreq.AppendChild(req)

        Dim bus As XmlElement = xmlreq.CreateElement("BusUpdate")
        req.AppendChild(bus)

        ' Built first and attached to the bus only after both children are added. The name offline
        ' is just a variable name here.
        Dim offline As XmlElement = xmlreq.CreateElement("SetConnected")

        Dim iface As XmlElement = xmlreq.CreateElement("Interface")
        iface.InnerText = sDoorName
        offline.AppendChild(iface)

        Dim connected As XmlElement = xmlreq.CreateElement("IsConnected")
        If bOnline Then
            connected.InnerText = "True"
        Else
            connected.InnerText = "False"
        End If
        offline.AppendChild(connected)
        bus.AppendChild(offline)

        Dim sXML As String = xmlreq.OuterXml
        Dim data As Byte() = Encoding.Default.GetBytes(xmlreq.OuterXml)
        Dim rioXpressEntryAddress As String = "https://" & Server

        Dim client As RestClient
        client = New RestClient(rioXpressEntryAddress)
        If AcceptUntrustedCert Then client.RemoteCertificateValidationCallback = AddressOf AcceptAllCertifications ' Allow untrusted certificates, for this device's requests alone.
        client.FollowRedirects = False
        Dim request As RestRequest = New RestRequest("/ExternalIntegrations/xpressentry/Update", Method.POST)
        request.AddHeader("Content-Type", "application/xml")
        request.AddHeader("Accept", "text/plain")
        request.AddParameter("application/xml", xmlreq.InnerXml, ParameterType.RequestBody)
        request.AddCookie(".AUTHENTICATION", m_sRioCookie)
        Return client.Execute(request)
    End Function
End Class
