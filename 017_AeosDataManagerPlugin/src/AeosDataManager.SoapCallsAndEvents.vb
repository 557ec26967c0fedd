' Builds SOAP search requests for persons, visitors and identifiers, posts them over HTTPS with
' basic authentication, and reads a version reply; it also runs the TCP clients that receive
' pushed events and send activities. Each request builder creates its own XmlDocument, gets the
' envelope body from getSoapRequestBody, may add a search range through
' addPaginationToSoapRequest, and returns the serialized text that callSoapRequest posts.
' StartWatchingTables creates one subscription client and wires its events, and its raw data
' reaches the incoming-data handler. That handler splits the text into records and stores selected
' ones in the message queue or database. Stored records come back through
' ProcessMessageQueueSoftwareEventList or ProcessSoftwareEvent, and both parse them with
' ParseSingleEventRow.
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports System.IO
Imports Ralvaria.Utilities.GeneralEnums

Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Ralvaria.Models.BaseData
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral

Partial Public Class AeosDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Private Member Variables"

#End Region

#Region "API Functions"
    ''' <summary>
    ''' Builds the Soap request for a single user.
    ''' </summary>
    ''' <param name="lastName">The user's last name.</param>
    ''' <param name="firstName">Optionally, the user's first name.</param>
    ''' <param name="userId">Optionally, specify the user id. If set, this is used as the search criteria instead of the name.</param>
    ''' <returns>The raw xml of the request.</returns>
    Private Function getSoapRequestXmlForSingleUser(Optional lastName As String = "", Optional firstName As String = "", Optional userId As Integer = -1, Optional nrMovements As Integer = -1) As String
        ' A fresh document is built on every call, so no request state is shared between calls or
        ' threads.
        Dim requestXml = New XmlDocument()

        Dim body = getSoapRequestBody(requestXml)

        Dim personSearchInfo = requestXml.CreateElement("PersonSearchInfo", "http://www.nedap.com/aeosws/schema")
        body.AppendChild(personSearchInfo)

        Dim personInfo = requestXml.CreateElement("PersonInfo", "http://www.nedap.com/aeosws/schema")
        personSearchInfo.AppendChild(personInfo)

        ' -1 means "search by name". Any other value, including 0, switches to a search by Id
        ' alone, with no carrier filter, movement count or paging.
        If userId = -1 Then
            'Currently Filtering by Events
            If m_bEnableUserEventFilter AndAlso Not String.IsNullOrEmpty(m_sUserEventFilter) Then
                ' The carrier-type filter is only added when the flag is enabled and the filter
                ' text is non-empty. A blank filter is ignored even when the flag is on.
                Dim filter_CarrierType = requestXml.CreateElement("CarrierType", "http://www.nedap.com/aeosws/schema")
                filter_CarrierType.InnerText = m_sUserEventFilter
                personInfo.AppendChild(filter_CarrierType)
            End If

            If nrMovements > -1 Then
                Dim nrMovementsElement = requestXml.CreateElement("NrMovements", "http://www.nedap.com/aeosws/schema")
                ' Relies on implicit Integer-to-String conversion, so 5 is written as "5".
                nrMovementsElement.InnerText = nrMovements
                personInfo.AppendChild(nrMovementsElement)
            End If

            'No user specified, use the name as search criteria. First name is not mandatory.
            Dim lastNameElement = requestXml.CreateElement("LastName", "http://www.nedap.com/aeosws/schema")
            ' The LastName element is written even when lastName is empty. A call with no
            ' arguments therefore sends an empty LastName.
            lastNameElement.InnerText = lastName
            personInfo.AppendChild(lastNameElement)

            If Not String.IsNullOrEmpty(firstName) Then
                Dim firstNameElement = requestXml.CreateElement("FirstName", "http://www.nedap.com/aeosws/schema")
                firstNameElement.InnerText = firstName
                personInfo.AppendChild(firstNameElement)
            End If

            ' SearchRange goes under PersonSearchInfo, after PersonInfo, as a sibling of it. It
            ' always asks for the first page, starting at record 0, with m_iEventsUserSearchLimit
            ' records.
            addPaginationToSoapRequest(requestXml, personSearchInfo, 0, m_iEventsUserSearchLimit)

        Else
            'User specified, use the user id as search criteria.
            Dim userIdElement = requestXml.CreateElement("Id", "http://www.nedap.com/aeosws/schema")
            userIdElement.InnerText = userId

            personInfo.AppendChild(userIdElement)
        End If

        Dim requestXmlStr = requestXml.OuterXml

        ' The full request text is only logged when debug data is enabled.
        If m_bDebugData Then RaiseLoggedEvent("Request:  " & Environment.NewLine & requestXmlStr, LOG_TYPE.VERBOSE)

        Return requestXmlStr
    End Function

    ''' <summary>
    ''' Builds the Soap request for a single visitor.
    ''' </summary>
    ''' <param name="lastName">The visitor's last name.</param>
    ''' <param name="firstName">Optionally, the visitor's first name.</param>
    ''' <param name="userId">Optionally, specify the visitor id. If set, this is used as the search criteria instead of the name.</param>
    ''' <returns>The raw xml of the request.</returns>
    Private Function getSoapRequestXmlForSingleVisitor(Optional lastName As String = "", Optional firstName As String = "", Optional userId As Integer = -1, Optional nrMovements As Integer = -1, Optional modificationDateFrom As String = Nothing, Optional modificationDateUntil As String = Nothing) As String
        Dim requestXml = New XmlDocument()

        Dim body = getSoapRequestBody(requestXml)

        Dim visitorSearchInfo = requestXml.CreateElement("VisitorSearchInfo", "http://www.nedap.com/aeosws/schema")
        body.AppendChild(visitorSearchInfo)

        Dim visitorInfo = requestXml.CreateElement("VisitorInfo", "http://www.nedap.com/aeosws/schema")
        visitorSearchInfo.AppendChild(visitorInfo)

        ' Same sentinel as the person builder: -1 selects a name search, and any other Id sends
        ' only the Id element.
        If userId = -1 Then
            'No user specified, use the name as search criteria. First name is not mandatory.

            If nrMovements > -1 Then
                Dim nrMovementsElement = requestXml.CreateElement("NrMovements", "http://www.nedap.com/aeosws/schema")
                nrMovementsElement.InnerText = nrMovements
                visitorInfo.AppendChild(nrMovementsElement)
            End If

            ' Here the last name is optional. With both names empty, no movement count and no
            ' dates, VisitorInfo goes out empty, and only the paging limits the result.
            If Not String.IsNullOrEmpty(lastName) Then
                Dim lastNameElement = requestXml.CreateElement("LastName", "http://www.nedap.com/aeosws/schema")
                lastNameElement.InnerText = lastName
                visitorInfo.AppendChild(lastNameElement)
            End If

            If Not String.IsNullOrEmpty(firstName) Then
                Dim firstNameElement = requestXml.CreateElement("FirstName", "http://www.nedap.com/aeosws/schema")
                firstNameElement.InnerText = firstName
                visitorInfo.AppendChild(firstNameElement)
            End If

            'Add modification-date range parameters, if provided
            If modificationDateFrom IsNot Nothing AndAlso modificationDateUntil IsNot Nothing Then
                ' The range is only added when both bounds are given; a single bound is ignored.
                ' The strings are written verbatim, so the caller supplies them already in the
                ' format the service accepts.
                Dim modificationDateRange = requestXml.CreateElement("ModificationDateRange", "http://www.nedap.com/aeosws/schema")
                Dim fromElement = requestXml.CreateElement("From", "http://www.nedap.com/aeosws/schema")
                Dim untilElement = requestXml.CreateElement("Until", "http://www.nedap.com/aeosws/schema")

                fromElement.InnerText = modificationDateFrom
                untilElement.InnerText = modificationDateUntil

                modificationDateRange.AppendChild(fromElement)
                modificationDateRange.AppendChild(untilElement)
                visitorInfo.AppendChild(modificationDateRange)
            End If

            ' Paging is attached to VisitorSearchInfo with the same start of 0 and the same user
            ' search limit as the person search.
            addPaginationToSoapRequest(requestXml, visitorSearchInfo, 0, m_iEventsUserSearchLimit)
        Else
            'User specified, use the user id as search criteria.
            Dim userIdElement = requestXml.CreateElement("Id", "http://www.nedap.com/aeosws/schema")
            userIdElement.InnerText = userId

            visitorInfo.AppendChild(userIdElement)
        End If

        Dim requestXmlStr = requestXml.OuterXml

        If m_bDebugData Then RaiseLoggedEvent("Request:  " & Environment.NewLine & requestXmlStr, LOG_TYPE.VERBOSE)

        Return requestXmlStr
    End Function

    ''' <summary>
    ''' Builds the Soap request for all badges.
    ''' </summary>
    ''' <param name="idType">Optionally, filter on a specific identifier type. Can be card, plate, chip...</param>
    ''' <param name="startRecordNumber">Optionally, specify a startrecord address used for pagination.</param>
    ''' <param name="pageSize">Optionally, specify the amount of records returned.</param>
    ''' <returns>The raw xml of the request.</returns>
    Private Function getSoapRequestXmlForBadges(idType As String, Optional startRecordNumber As Integer = 0, Optional pageSize As Integer = 1000, Optional badgeNumber As String = "", Optional badgeTypeId As Integer = -1) As String
        Dim requestXml = New XmlDocument()

        Dim body = getSoapRequestBody(requestXml)

        Dim identifierSearchInfo = requestXml.CreateElement("IdentifierSearchInfo", "http://www.nedap.com/aeosws/schema")
        body.AppendChild(identifierSearchInfo)

        Dim identifierSearch = requestXml.CreateElement("IdentifierSearch", "http://www.nedap.com/aeosws/schema")
        identifierSearchInfo.AppendChild(identifierSearch)

        ' Without a badge number, the search filters on idType and is paged. With a badge number,
        ' there is no paging, idType is ignored, and the optional type filter uses the numeric
        ' badgeTypeId instead.
        If String.IsNullOrEmpty(badgeNumber) Then

            Dim identifierTypeElement = requestXml.CreateElement("IdentifierType", "http://www.nedap.com/aeosws/schema")
            identifierTypeElement.InnerText = idType
            identifierSearch.AppendChild(identifierTypeElement)

            ' Paging example: startRecordNumber 1000 with pageSize 1000 requests the second block
            ' of 1000 identifiers.
            addPaginationToSoapRequest(requestXml, identifierSearchInfo, startRecordNumber, pageSize)
        Else
            Dim badgeNumberElement = requestXml.CreateElement("BadgeNumber", "http://www.nedap.com/aeosws/schema")
            badgeNumberElement.InnerText = badgeNumber
            identifierSearch.AppendChild(badgeNumberElement)
            If badgeTypeId <> -1 Then
                Dim identifierTypeElement = requestXml.CreateElement("IdentifierType", "http://www.nedap.com/aeosws/schema")
                ' Implicit conversion writes the numeric type id as text, so 3 is written as "3".
                identifierTypeElement.InnerText = badgeTypeId
                identifierSearch.AppendChild(identifierTypeElement)
            End If
        End If

        Dim requestXmlStr = requestXml.OuterXml

        If m_bDebugData Then RaiseLoggedEvent("Request:  " & Environment.NewLine & requestXmlStr, LOG_TYPE.VERBOSE)

        Return requestXmlStr
    End Function

    ''' <summary>
    ''' Appends a SearchRange element with startRecordNo and then nrOfRecords under the given
    ''' element. The start and count are written as their decimal text.
    ''' </summary>
    Private Sub addPaginationToSoapRequest(ByRef soapRequestXml As XmlDocument, xmlElement As XmlElement, start As Integer, pageSize As Integer)
        Dim searchRange = soapRequestXml.CreateElement("SearchRange", "http://www.nedap.com/aeosws/schema")
        xmlElement.AppendChild(searchRange)

        Dim startRecordNo = soapRequestXml.CreateElement("startRecordNo", "http://www.nedap.com/aeosws/schema")
        Dim nrOfRecords = soapRequestXml.CreateElement("nrOfRecords", "http://www.nedap.com/aeosws/schema")

        startRecordNo.InnerText = start
        nrOfRecords.InnerText = pageSize

        searchRange.AppendChild(startRecordNo)
        searchRange.AppendChild(nrOfRecords)
    End Sub

    ''' <summary>
    ''' Sends the Soap request.
    ''' </summary>
    ''' <param name="soapRequest">The soap xml request.</param>
    ''' <returns>The string of all returned data, xml serialized.</returns>
    Private Function callSoapRequest(soapRequest As String, Optional ByRef sErr As String = "") As String
        ' resp stays Nothing on every failure path, so callers must check for Nothing before
        ' parsing.
        Dim resp As String = Nothing
        Try

            Dim postBytes = Encoding.UTF8.GetBytes(soapRequest)

            ' The endpoint is built from the configured server address and port on every call.
            ' Each call opens a new HTTPS POST.
            Dim request As HttpWebRequest = WebRequest.Create($"https://{m_sServerIP}:{m_iServerPort}/aeosws")
            request.Method = WebRequestMethods.Http.Post
            request.ContentType = "text/xml"
            request.Accept = "text/xml"
            ' ContentLength is the UTF-8 byte count, not the string length. A non-ASCII character
            ' such as "é" counts as 2 bytes, so using Length of the string would truncate the
            ' body.
            request.ContentLength = postBytes.Length

            Dim authString = $"{m_sLogin}:{m_sPassword}"
            ' The basic authentication header is built by hand as Base64 of the UTF-8 bytes of
            ' "login:password".
            authString = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(authString))

            request.Headers("Authorization") = $"Basic {authString}"
            ' The body must be fully written and its stream closed before GetResponse is called,
            ' which is why the Using block ends first.
            Using dataSteam = request.GetRequestStream()
                dataSteam.Write(postBytes, 0, postBytes.Length)
            End Using
            Using response As HttpWebResponse = request.GetResponse()
                Dim dataStream = response.GetResponseStream()
                ' The whole reply is read into one string. Any HTTP error status raises a
                ' WebException instead of reaching this line.
                resp = New StreamReader(dataStream).ReadToEnd()
                If m_bDebugData Then RaiseLoggedEvent("Response:  " & Environment.NewLine & resp, LOG_TYPE.VERBOSE)
            End Using
        Catch ex As WebException
            ' When the server answered with an error status, its status description is returned in
            ' sErr. On connection, name-resolution or TLS failures there is no response object, so
            ' the exception message is used instead.
            If ex.Response IsNot Nothing Then
                Dim exResp = CType(ex.Response, HttpWebResponse)
                sErr = exResp.StatusDescription
                RaiseLoggedEvent($"Api Error: {exResp.StatusDescription}", LOG_TYPE.ERROR)
            Else
                sErr = ex.Message
                RaiseLoggedEvent($"Api Error: {ex.Message}{vbCrLf}", LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            ' For non-web exceptions, the error is logged but sErr is left unchanged.
            RaiseLoggedEvent($"Api Error: {vbCrLf}{GetExceptionText(ex, 25)}", LOG_TYPE.ERROR)
        End Try

        Return resp
    End Function
#End Region

#Region "NEDAP Event Parsing"
    Private Function parseVersionResponse(soapResponse As String) As String
        Dim sAeosVersion = ""
        Try
            ' A Nothing reply, as returned by callSoapRequest on failure, is logged and yields an
            ' empty version string.
            If soapResponse Is Nothing Then
                RaiseLoggedEvent("Error Parsing VersionResponse from AEOS Nedap:", LOG_TYPE.ERROR)
                Return sAeosVersion
            End If

            Dim xmlResp = New XmlDocument()
            xmlResp.LoadXml(soapResponse)

            ' The namespace manager maps the prefixes used in the XPath queries, because the reply
            ' elements are namespace-qualified and unprefixed names would not match.
            Dim nsmgr = New XmlNamespaceManager(xmlResp.NameTable)
            nsmgr.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            nsmgr.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

            Dim bodyElement As XmlElement = xmlResp.SelectSingleNode("//soap:Body", nsmgr)
            ' A path that begins with "//" searches from the document root whatever node it is
            ' called on. These lookups therefore take the first match anywhere in the reply, not
            ' just under the node they are called on.
            Dim versionDetails As XmlElement = bodyElement.SelectSingleNode("//aeosws:VersionInfo", nsmgr)
            Dim aeosVersion As XmlElement = versionDetails.SelectSingleNode("//aeosws:AeosVersion", nsmgr)
            Dim wsVersion As XmlElement = versionDetails.SelectSingleNode("//aeosws:WebServiceVersion", nsmgr)
            Dim wsBuild As XmlElement = versionDetails.SelectSingleNode("//aeosws:WebServiceBuild", nsmgr)

            ' If any expected element is missing, the lookup returns Nothing, the InnerText access
            ' throws, and the Catch returns the empty string.
            sAeosVersion = aeosVersion.InnerText
            Dim sWsVersion = wsVersion.InnerText
            Dim sWsBuild = wsBuild.InnerText

            Return sAeosVersion
        Catch ex As Exception
            RaiseLoggedEvent($"Error Parsing VersionResponse from AEOS Nedap:{vbCrLf}{GetExceptionText(ex, 25)}", LOG_TYPE.ERROR)
        End Try
        Return sAeosVersion
    End Function
#End Region

#Region "Incoming Nedap TCP-IP Events"
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()

        ' The client is only created on the first call. Later calls reuse it, keep its handlers,
        ' and just call StartThread again.
        If m_SubscriptionClient Is Nothing Then
            If m_bEnableEventFilter AndAlso Not String.IsNullOrEmpty(m_sEventFilter) Then
                ' With a usable event filter, the filter text is passed to the client. Otherwise
                ' an empty filter is passed and the client gets a different label.
                m_SubscriptionClient = New AEOSNedapThreadedTCPClient("EventFilter", m_sLogin, m_sPassword, True, False, m_sServerIP, m_iEventsPort, 10000, m_bVerboseTCP, m_sEventFilter)
            Else
                m_SubscriptionClient = New AEOSNedapThreadedTCPClient("EventSubscrier", m_sLogin, m_sPassword, True, False, m_sServerIP, m_iEventsPort, 10000, m_bVerboseTCP, "")
            End If
            AddHandler m_SubscriptionClient.RawDataProcessed, AddressOf SubscriptionMessage
            ' ProcessTcpData carries the raw received bytes to the incoming-data handler below.
            AddHandler m_SubscriptionClient.ProcessTcpData, AddressOf NedapIncomingEventReceived
            AddHandler m_SubscriptionClient.ClientError, AddressOf ClientErrorMessage
            AddHandler m_SubscriptionClient.ClientConnect, AddressOf ClientConnected
        End If
        m_SubscriptionClient.StartThread()
    End Sub

    Public Overrides Sub StopWatchingTables()
        ' Handlers are detached before Dispose, and the field is cleared, so the next
        ' StartWatchingTables builds a new client.
        If m_SubscriptionClient IsNot Nothing Then
            RemoveHandler m_SubscriptionClient.RawDataProcessed, AddressOf SubscriptionMessage
            RemoveHandler m_SubscriptionClient.ProcessTcpData, AddressOf NedapIncomingEventReceived
            RemoveHandler m_SubscriptionClient.ClientError, AddressOf ClientErrorMessage
            m_SubscriptionClient.Dispose()
            m_SubscriptionClient = Nothing
        End If
        MyBase.StopWatchingTables()
    End Sub
#End Region

#Region "Send Nedap TCP-IP Events"
    Private Function StartActivitySendingObject() As Boolean
        ' First pass: each settings entry without a sending client gets one created and started.
        ' Entries that already have a client are left as they are.
        For Each oSettings As SocketInterfaceModel In m_htSocketInterfaceSettings.Values
            If oSettings.SendingEventsClient Is Nothing Then
                ' The first entry with a missing user name, password, name or port stops the
                ' method with False. Clients already started earlier in this loop keep running.
                If String.IsNullOrEmpty(oSettings.AEPUUsername) OrElse String.IsNullOrEmpty(oSettings.AEPUPassword) OrElse String.IsNullOrEmpty(oSettings.AEPUName) OrElse String.IsNullOrEmpty(oSettings.AEPUPort) Then
                    RaiseLoggedEvent("Invalid AEPU Settings for Sending Activities", LOG_TYPE.ERROR)
                    Return False
                End If
                ' CInt throws if the configured port text is not numeric. That exception is not
                ' caught in this method.
                oSettings.SendingEventsClient = New AEOSNedapThreadedTCPClient("EventPush " & oSettings.AEPUName, oSettings.AEPUUsername, oSettings.AEPUPassword, False, True, oSettings.AEPUIp, CInt(oSettings.AEPUPort), 10000, m_bVerboseTCP, "")

                AddHandler oSettings.SendingEventsClient.RawDataProcessed, AddressOf SubscriptionMessage
                AddHandler oSettings.SendingEventsClient.ClientError, AddressOf ClientErrorMessage
                AddHandler oSettings.SendingEventsClient.ClientConnect, AddressOf ClientConnected
                oSettings.SendingEventsClient.StartThread()
            End If
        Next

        ' One deadline covers all clients. The wait ends 5 seconds after this point in total, not
        ' per client, so later clients only get whatever time remains.
        Dim dtNow = Now()
        Dim bReturn As Boolean = True

        For Each oSettings As SocketInterfaceModel In m_htSocketInterfaceSettings.Values
            If oSettings.SendingEventsClient IsNot Nothing Then
                'Wait for a login or timeout
                Do Until oSettings.SendingEventsClient.LoggedIn
                    ' Polls the login state every 50 ms.
                    Thread.Sleep(50)
                    If Now() - dtNow > TimeSpan.FromSeconds(5) Then Exit Do
                Loop

                ' The result is True only if every client, new or existing, is logged in. Clients
                ' that failed are disposed and cleared, so the next call creates them again.
                bReturn = bReturn AndAlso oSettings.SendingEventsClient.LoggedIn
                If Not oSettings.SendingEventsClient.LoggedIn Then
                    oSettings.SendingEventsClient.Dispose()
                    oSettings.SendingEventsClient = Nothing
                End If
            End If
        Next
        Return bReturn
    End Function

    Private Sub StopActivitySendingObject()
        ' Disposes every sending client and clears its reference, so StartActivitySendingObject
        ' can rebuild them.
        For Each oSettings As SocketInterfaceModel In m_htSocketInterfaceSettings.Values
            If oSettings IsNot Nothing Then
                If oSettings.SendingEventsClient IsNot Nothing Then
                    oSettings.SendingEventsClient.Dispose()
                    oSettings.SendingEventsClient = Nothing
                End If
            End If
        Next
    End Sub
#End Region

#Region "ThreadedTCP Client Event Handling"
    Private Sub ClientConnected(sender As Object)
        RaiseLoggedEvent("TCP Client Connected", LOG_TYPE.INFORMATION)
    End Sub

    Private Sub ClientErrorMessage(sender As Object, sMsg As String)
        RaiseLoggedEvent("Error from TCP Client:" & sMsg, LOG_TYPE.ERROR)
    End Sub

    Private Sub SubscriptionMessage(sender As Object, sMsg As String)
        ' Raw traffic is logged at debug level only.
        RaiseLoggedEvent(sMsg, LOG_TYPE.DEBUG)
    End Sub

    Private Sub NedapIncomingEventReceived(sender As Object, baRecvBytes As Byte(), iReadLen As Integer)
        Dim sErr As String = ""
        Try
            ' Only the first iReadLen bytes are decoded, capped at the buffer length. For example,
            ' a 4096-byte buffer with iReadLen 120 yields 120 characters. ASCII decoding turns any
            ' byte above 127 into "?".
            Dim sRecvMsg As String = System.Text.Encoding.ASCII.GetString(baRecvBytes, 0, Math.Min(baRecvBytes.Length, iReadLen)).Trim()
            ' One read can carry several records separated by ";", and each record is handled on
            ' its own.
            Dim aSplitEvents() As String = sRecvMsg.Split(CChar(";"))
            For Each sEvent In aSplitEvents
                ' Blank segments, such as the empty one after a trailing ";", are skipped.
                If String.IsNullOrWhiteSpace(sEvent) Then Continue For
                If String.IsNullOrEmpty(sEvent) Then
                    RaiseLoggedEvent("Unknown Single Event from Nedap:" & sEvent, LOG_TYPE.VERBOSE)
                Else
                    sEvent = sEvent.TrimStart()
                    ' A closing "|" is added if missing, so the stored record always ends with
                    ' one. For example, "Event:GE|a|b" becomes "Event:GE|a|b|", which splits into
                    ' four parts, the last one empty.
                    If Not sEvent.EndsWith("|") Then sEvent = sEvent & "|"
                    Dim aParts() As String = sEvent.Split(CChar("|"))

                    ' At least 13 parts are required, which is 12 separators once the trailing "|"
                    ' is counted. Field 0 is the record type, and field 5 is the source id that is
                    ' checked below.
                    If aParts.Length > 12 Then
                        Dim sSourceId = aParts(5)
                        If sSourceId Is Nothing Then sSourceId = ""
                        ' Only "Event:GE" records are handled; every other record type is dropped
                        ' without logging.
                        Select Case aParts(0)
                            Case "Event:GE"
                                ' A record is kept only if its source id is in m_lstValidAPBEvents
                                ' or is one of the three fixed ids.
                                If m_lstValidAPBEvents.Contains(sSourceId) OrElse sSourceId = "1405" OrElse sSourceId = "1411" OrElse sSourceId = "1416" Then
                                    ' The MSMQ flag chooses where the normalized record text,
                                    ' including its trailing "|", is stored: the message queue or
                                    ' the database software-event list.
                                    If Me.m_bEnableMSMQ Then
                                        'Add to MSMQ Software Event
                                        If Not Me.InsertSoftwareEventObjectIntoMessageQueue(sEvent, sErr, False) Then
                                            RaiseLoggedEvent($"Failed TypeOf insert software event into queue- {sErr}", LOG_TYPE.ERROR)
                                        End If
                                    Else
                                        'Add to Software Event
                                        If Not Me.InsertSoftwareEventObjectIntoDatabase(sEvent, LISTS.SOFTWARE_EVENTS, False, sErr, "", False) Then
                                            RaiseLoggedEvent($"Failed TypeOf insert software event into queue- {sErr}", LOG_TYPE.ERROR)
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Software Event Processing"
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        ' Queue payloads are Base64-serialized. They are decoded back to the event text and parsed
        ' inside the caller's connection and transaction. sErr is not set here.
        Dim oData As Object = DeSerializeDataFromB64(CStr(obj))
        Return ParseSingleEventRow(CStr(oData), lst, conn, trans)
    End Function

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub

    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        ' A Nothing list is replaced with a new one, so the caller gets a usable list back through
        ' ByRef.
        If lBaseData Is Nothing Then lBaseData = New List(Of BaseData)

        ' Parses without a connection or transaction, unlike the message-queue path.
        Dim bParsed As Boolean = ParseSingleEventRow(obj.ToString(), lBaseData, Nothing, Nothing)
        ' Data-changed is only raised when parsing succeeded and produced items, and its result
        ' becomes the return value. A successful parse that adds nothing returns True without
        ' raising it.
        If bParsed AndAlso lBaseData.Count > 0 Then
            Return RaiseMessageQueueDataChanged(lBaseData)
        Else
            Return bParsed
        End If
    End Function
#End Region

End Class
