' Stands in for the AEOS server that 017 AeosDataManager talks to: its SOAP web service (POST https://<host>:<port>/aeosws,
' Basic auth, namespace http://www.nedap.com/aeosws/schema) answering each *SearchInfo / CarrierId* request from the
' <Answer request="..."> lists of its store (filtered by the request's criteria, paged by its SearchRange), and its
' TCP event socket (greeting, login, subscribeEvents, createEvent(...) kept in lstCreatedEvents, logout; each event
' line given to AddEvent is sent to the subscribed clients, with a heartbeat), and an IP badge reader port
' (StartIPBadgeReader: the card number of each framed badge is kept in lstIPBadges).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Public Class cAeosStandIn
    Inherits cStandInHttps

    Public Shared ReadOnly NS As XNamespace = "http://www.nedap.com/aeosws/schema"
    Private Shared ReadOnly SOAP As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Public Store As XElement
    Public ReadOnly lstCreatedEvents As New List(Of String)
    Public ReadOnly lstIPBadges As New List(Of String)
    Public ReadOnly lstSubscribers As New List(Of NetworkStream)
    Private ReadOnly m_lstTcp As New List(Of TcpListener)

    Public Sub New(xSeed As XElement)
        Store = xSeed
    End Sub

    Protected Overrides Function Answer(req As cRequest) As cReply
        If req.sPath <> "/aeosws" Then Return New cReply(404)
        Dim sAuth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Store.@login & ":" & Store.@password))
        If CStr(req.htHeaders("Authorization")) <> sAuth Then Return New cReply(401)
        Dim xReq = XDocument.Parse(req.sBody).Root.Element(SOAP + "Body").Elements().First()
        Dim xAns = Store.Elements(NS + "Answer").FirstOrDefault(Function(a) a.@request = xReq.Name.LocalName)
        If xAns Is Nothing Then Return Reply(New XElement(SOAP + "Fault", New XElement("faultstring", "Unknown request " & xReq.Name.LocalName)), 500)

        ' Criteria: every filled leaf of the request (outside its SearchRange); a bare CarrierId* request names a carrier.
        Dim lstCrit = xReq.Descendants().Where(Function(e) Not e.HasElements AndAlso e.Value <> "" AndAlso e.Parent.Name <> NS + "SearchRange").Select(Function(e) Tuple.Create(e.Name, e.Value, e.Parent.Name.LocalName)).ToList()
        If Not xReq.HasElements Then lstCrit.Add(Tuple.Create(NS + "CarrierId", xReq.Value, ""))
        Dim items = xAns.Elements().Where(Function(it) lstCrit.All(Function(c)
                                                                       ' From<Field> bounds the item's <Field> from below, the From and Until of a <Field>Range
                                                                       ' from below and above (ISO times compare as text).
                                                                       Dim sName = c.Item1.LocalName, bRange = c.Item3.EndsWith("Range") AndAlso (sName = "From" OrElse sName = "Until")
                                                                       If bRange OrElse sName.StartsWith("From") AndAlso sName.Length > 4 Then
                                                                           Dim xField = it.Descendants(NS + If(bRange, c.Item3.Substring(0, c.Item3.Length - 5), sName.Substring(4))).FirstOrDefault()
                                                                           Return xField Is Nothing OrElse String.CompareOrdinal(xField.Value, c.Item2) * If(sName = "Until", -1, 1) >= 0
                                                                       End If
                                                                       Dim x = it.DescendantsAndSelf(c.Item1).FirstOrDefault()
                                                                       Return x Is Nothing OrElse x.Value = c.Item2
                                                                   End Function))
        Dim xRange = xReq.Element(NS + "SearchRange")
        If xRange IsNot Nothing Then items = items.Skip(CInt(xRange.Element(NS + "startRecordNo"))).Take(CInt(xRange.Element(NS + "nrOfRecords")))
        If String.IsNullOrEmpty(xAns.@list) Then Return Reply(items.ToArray())
        Return Reply(New XElement(NS + xAns.@list, items.ToArray()))
    End Function

    Private Shared Function Reply(oContent As Object, Optional iStatus As Integer = 200) As cReply
        Dim x As New XElement(SOAP + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SOAP.NamespaceName), New XElement(SOAP + "Body", oContent))
        Return New cReply(iStatus, x.ToString(SaveOptions.DisableFormatting)) With {.sType = "text/xml"}
    End Function

    ' The event socket: one thread per client, commands end with ';' and replies go back per read.
    Public Sub StartEvents(iPort As Integer)
        Listen(iPort, AddressOf ServeEvents)
    End Sub

    ' An IP badge reader's port: each connection writes one frame (STX, length, card data, XOR of length and data, ETX);
    ' the card number (the data as ASCII text, or as hex digits) is kept.
    Public Sub StartIPBadgeReader(iPort As Integer, bASCII As Boolean)
        Listen(iPort, Sub(o)
                          Using cli = DirectCast(o, TcpClient), ms As New MemoryStream
                              cli.GetStream().CopyTo(ms)
                              Dim ba = ms.ToArray()
                              If ba.Length < 4 OrElse ba(0) <> 2 OrElse ba(1) <> ba.Length - 4 OrElse ba(ba.Length - 1) <> 3 Then Return
                              Dim baCard = ba.Skip(2).Take(ba(1)).ToArray()
                              If baCard.Aggregate(ba(1), Function(x, b) x Xor b) <> ba(ba.Length - 2) Then Return
                              SyncLock lstIPBadges : lstIPBadges.Add(If(bASCII, Encoding.ASCII.GetString(baCard), BitConverter.ToString(baCard).Replace("-", ""))) : End SyncLock
                          End Using
                      End Sub)
    End Sub

    Private Sub Listen(iPort As Integer, serve As Action(Of Object))
        Dim lis As New TcpListener(IPAddress.Loopback, iPort)
        lis.Start()
        SyncLock m_lstTcp : m_lstTcp.Add(lis) : End SyncLock
        Dim th As New Thread(Sub()
                                 Try
                                     While True
                                         Dim cli = lis.AcceptTcpClient()
                                         Dim thc As New Thread(Sub(o) serve(o)) With {.IsBackground = True}
                                         thc.Start(cli)
                                     End While
                                 Catch ex As Exception
                                 End Try
                             End Sub) With {.IsBackground = True}
        th.Start()
    End Sub

    Public Sub StopEvents()
        SyncLock m_lstTcp
            m_lstTcp.ForEach(Sub(l) l.Stop())
            m_lstTcp.Clear()
        End SyncLock
    End Sub

    ' Sends an event line as the socket sends it (Event:GE|<fields>|) to each subscribed client.
    Public Sub AddEvent(sEvent As String)
        SyncLock lstSubscribers
            For Each nsSub In lstSubscribers.ToList()
                Send(nsSub, sEvent & ";")
            Next
        End SyncLock
    End Sub

    Private Sub ServeEvents(o As Object)
        Dim tmBeat As Timer = Nothing
        Using cli = DirectCast(o, TcpClient)
            Dim ns = cli.GetStream()
            Try
                Send(ns, "Status:connected to AEOS" & vbCrLf)
                Dim bLoggedIn = False
                Dim ba(4095) As Byte
                While True
                    Dim n = ns.Read(ba, 0, ba.Length)
                    If n <= 0 Then Exit While
                    Dim sb As New StringBuilder
                    For Each sCmd In Encoding.ASCII.GetString(ba, 0, n).Split(";"c).Select(Function(s) s.Trim()).Where(Function(s) s <> "")
                        Dim i = sCmd.IndexOf("("c)
                        Dim sArgs = If(i < 0, "", sCmd.Substring(i + 1).TrimEnd(")"c))
                        Select Case If(i < 0, sCmd, sCmd.Substring(0, i))
                            Case "login"
                                bLoggedIn = (sArgs = Store.@login & "," & Store.@password)
                                sb.Append("Response:" & bLoggedIn.ToString().ToLower() & ";")
                            Case "createEvent"
                                If bLoggedIn Then SyncLock lstCreatedEvents : lstCreatedEvents.Add(sArgs) : End SyncLock
                                sb.Append("Response:" & bLoggedIn.ToString().ToLower() & ";")
                            Case "unsubscribeEvents"
                                SyncLock lstSubscribers : lstSubscribers.Remove(ns) : End SyncLock
                                sb.Append("Response: acknowledgement=off;")
                            Case "logout"
                                Send(ns, "Response:;")
                                Exit While
                            Case "subscribeEvents", "setEventGenerateConnection", "setRmiEventConnection", "setRmiEventFilter"
                                ' A subscriber gets the events added from now on, and a line break each heartbeat (ms).
                                If sCmd.StartsWith("subscribeEvents(") AndAlso bLoggedIn AndAlso tmBeat Is Nothing Then
                                    SyncLock lstSubscribers : lstSubscribers.Add(ns) : End SyncLock
                                    tmBeat = New Timer(Sub() Send(ns, vbCrLf), Nothing, CInt(sArgs), CInt(sArgs))
                                End If
                                If Not sb.ToString().Contains("Response:") Then sb.Append("Response:" & bLoggedIn.ToString().ToLower() & ";")
                        End Select
                    Next
                    If sb.Length > 0 Then Send(ns, sb.ToString())
                End While
            Catch ex As Exception
            End Try
            If tmBeat IsNot Nothing Then tmBeat.Dispose()
            SyncLock lstSubscribers : lstSubscribers.Remove(ns) : End SyncLock
        End Using
    End Sub

    ' Writes under one lock, so replies, events and heartbeats don't interleave; a client gone is dropped.
    Private Sub Send(ns As NetworkStream, s As String)
        Dim ba = Encoding.ASCII.GetBytes(s)
        SyncLock lstSubscribers
            Try
                ns.Write(ba, 0, ba.Length)
            Catch ex As Exception
                lstSubscribers.Remove(ns)
            End Try
        End SyncLock
    End Sub

    Public Shared Sub Main(args As String())
        Dim iPort = If(args.Length > 0, CInt(args(0)), 8443)
        Dim host As New cAeosStandIn(XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AeosSeed.xml")))
        host.Start(iPort)
        host.StartEvents(If(args.Length > 1, CInt(args(1)), 8035))
        If args.Length > 2 Then host.StartIPBadgeReader(CInt(args(2)), True)
        Console.WriteLine("AEOS stand-in on https://localhost:" & iPort & "/aeosws; press Enter to stop")
        Console.ReadLine()
        host.StopEvents()
        host.Stop()
    End Sub
End Class
