' Stand-in for the access-control server's SOAP service (IService1 over BasicHttp at
' http://localhost:<port>/<path>/Service.svc), with the operations 040's protegeDataManager calls: GetVersion, ListRecords,
' GetRecord, FindRecords, GetImageData, GetLatestEvents, AddRecord. It keeps record XML per table id (users 100, access
' levels 101, doors 102, sites 103, areas 110, images 501, SOAP events 503, ...), seeded through its own AddRecord or from
' a seed file (<Seed><Record Table="100">...</Record></Seed>), checks the operator logon and answers from what it holds.
Imports System.ServiceModel
Imports System.Xml.Linq
Imports ProtegeStandIn.GXSV
Imports ProtegeStandIn.GXWCF2

Namespace Global.ProtegeStandIn

    <ServiceContract(Name:="IService1", [Namespace]:="http://tempuri.org/")>
    Public Interface IService1
        <OperationContract(Action:="http://tempuri.org/IService1/AddRecord", ReplyAction:="http://tempuri.org/IService1/AddRecordResponse")>
        Function AddRecord(ByVal LD As Logon, ByVal nTableID As Long, ByVal nSiteID As Long, ByVal strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/GetRecord", ReplyAction:="http://tempuri.org/IService1/GetRecordResponse")>
        Function GetRecord(ByVal LD As Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/ListRecords", ReplyAction:="http://tempuri.org/IService1/ListRecordsResponse")>
        Function ListRecords(ByVal LD As Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nRecordGroup As Long, ByVal nReserved As Long, ByRef bAtStart As Boolean, ByRef bAtEnd As Boolean, ByRef RData As DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/GetLatestEvents", ReplyAction:="http://tempuri.org/IService1/GetLatestEventsResponse")>
        Function GetLatestEvents(ByVal LD As Logon, ByVal strWorkStation As String, ByVal nSiteID As Long, ByVal nReportID As Long, ByVal nMostRecentCount As Long, ByVal nLastID As Long, ByVal nLastAckID As Long, ByRef strEventReportSettings As String, ByRef strEventReportDataCollection As String, ByRef strAckReportDataCollection As String, ByRef nRecordSetID As Long, ByRef nNewLastID As Long, ByRef nNewAckLastID As Long, ByRef nErrorCode As Long) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/FindRecords", ReplyAction:="http://tempuri.org/IService1/FindRecordsResponse")>
        Function FindRecords(ByVal L As Logon, ByVal nTableID As Long, ByVal nParent As Long, ByVal nPage As Long, ByVal nSortField As Long, ByVal bSortDirection As Boolean, ByVal strFieldName As String, ByVal bContain As Boolean, ByVal strSearchString As String, ByVal nMinValue As Long, ByVal nMaxValue As Long, ByVal startDate As Date, ByVal endDate As Date, ByVal list() As Long, ByRef bNoMoreRows As Boolean, ByRef RData As DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/GetImageData", ReplyAction:="http://tempuri.org/IService1/GetImageDataResponse")>
        Function GetImageData(ByVal L As Logon, ByVal nSiteID As Long, ByVal nImageID As Long, ByRef Data As CImageData, ByRef nErrorCode As Long) As Boolean
        <OperationContract(Action:="http://tempuri.org/IService1/GetVersion", ReplyAction:="http://tempuri.org/IService1/GetVersionResponse")>
        Function GetVersion(ByVal L As Logon, ByRef version As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    End Interface

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single, UseSynchronizationContext:=False)>
    Public Class cProtegeStandIn
        Implements IService1

        Private Const ACCESS_DENIED As Long = 5, NOT_FOUND As Long = 11
        Public Const EVENTS_TABLE As Long = 503, IMAGES_TABLE As Long = 501
        ' The flags of a table: access levels, schedules (a day of each of the eight slots, "Sunday", "Sunday1" ...), area groups.
        Private Shared ReadOnly FLAGS As New Dictionary(Of Long, String()) From {{101, {"IncludeAllDoors"}}, {112, {"IncludeAllAreas"}},
            {107, (From i In Enumerable.Range(0, 8) From d In [Enum].GetNames(GetType(DayOfWeek)) Select d & If(i = 0, "", CStr(i))).ToArray()}}
        ' Table id -> record id -> record XML.
        Public ReadOnly Tables As New Dictionary(Of Long, SortedDictionary(Of Long, XElement))
        Public UserName As String, Password As String
        Private m_host As ServiceHost

        Public Sub New(sUserName As String, sPassword As String)
            UserName = sUserName : Password = sPassword
        End Sub

        Public Sub Start(iPort As Integer, Optional sPath As String = "SecurityExpertSOAPService")
            m_host = New ServiceHost(Me)
            m_host.AddServiceEndpoint(GetType(IService1), New BasicHttpBinding With {.MaxReceivedMessageSize = Int32.MaxValue}, "http://localhost:" & iPort & "/" & sPath & "/Service.svc")
            m_host.Open()
        End Sub

        Public Sub [Stop]()
            If m_host IsNot Nothing Then m_host.Close(TimeSpan.FromSeconds(2))
            m_host = Nothing
        End Sub

        Private Function Table(nTableID As Long) As SortedDictionary(Of Long, XElement)
            If Not Tables.ContainsKey(nTableID) Then Tables(nTableID) = New SortedDictionary(Of Long, XElement)
            Return Tables(nTableID)
        End Function

        ' A plain logon carries the password, an encrypted one the Base64 MD5 of its UTF-16 bytes.
        Private Function LoggedOn(L As Logon, ByRef nErrorCode As Long) As Boolean
            Dim sPass As String = Password
            If L IsNot Nothing AndAlso L.LogonType = 1 Then
                Using md5 = System.Security.Cryptography.MD5.Create()
                    sPass = Convert.ToBase64String(md5.ComputeHash(Text.Encoding.Unicode.GetBytes(Password)))
                End Using
            End If
            LoggedOn = L IsNot Nothing AndAlso L.UserName = UserName AndAlso L.Password = sPass
            nErrorCode = If(LoggedOn, -1, ACCESS_DENIED)
        End Function

        Private Function Names(recs As IEnumerable(Of KeyValuePair(Of Long, XElement))) As DeviceNames
            Return New DeviceNames With {.RecordData = recs.Select(Function(kv) New DeviceName With {.ID = kv.Key,
                .Name1 = If(kv.Value.Element("Name")?.Value, (kv.Value.Element("FirstName")?.Value & " " & kv.Value.Element("LastName")?.Value).Trim())}).ToArray()}
        End Function

        Public Function AddRecord(LD As Logon, nTableID As Long, nSiteID As Long, strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements IService1.AddRecord
            If Not LoggedOn(LD, nErrorCode) Then Return False
            Dim xEl As XElement
            Try
                xEl = XElement.Parse(strXML)
            Catch ex As Xml.XmlException
                nErrorCode = NOT_FOUND : strErrorXML = "<Error>" & ex.Message & "</Error>"
                Return False
            End Try
            If xEl.Element("SiteID") Is Nothing Then xEl.Add(New XElement("SiteID", nSiteID))
            ' The server keeps every field of a record: a flag not given is false.
            For Each sFlag In If(FLAGS.ContainsKey(nTableID), FLAGS(nTableID), {})
                If xEl.Element(sFlag) Is Nothing Then xEl.Add(New XElement(sFlag, False))
            Next
            Dim t = Table(nTableID)
            nNewID = If(t.Count = 0, 1, t.Keys.Max() + 1)
            t(nNewID) = xEl
            Return True
        End Function

        Public Function GetRecord(LD As Logon, nTableID As Long, nParentID As Long, nRecordID As Long, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements IService1.GetRecord
            If Not LoggedOn(LD, nErrorCode) Then Return False
            If Not Table(nTableID).ContainsKey(nRecordID) Then
                nErrorCode = NOT_FOUND : strErrorXML = "<Error>No record " & nRecordID & "</Error>"
                Return False
            End If
            strXML = Table(nTableID)(nRecordID).ToString()
            Return True
        End Function

        Public Function ListRecords(LD As Logon, nTableID As Long, nParentID As Long, nStart As Long, nNumberOfRows As Long, nRecordGroup As Long, nReserved As Long, ByRef bAtStart As Boolean, ByRef bAtEnd As Boolean, ByRef RData As DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements IService1.ListRecords
            If Not LoggedOn(LD, nErrorCode) Then Return False
            Dim t = Table(nTableID)
            RData = Names(t.Skip(CInt(nStart)).Take(CInt(nNumberOfRows)))
            bAtStart = (nStart = 0)
            bAtEnd = nStart + nNumberOfRows >= t.Count
            Return True
        End Function

        ' Records whose LastModified lies between the two dates.
        Public Function FindRecords(L As Logon, nTableID As Long, nParent As Long, nPage As Long, nSortField As Long, bSortDirection As Boolean, strFieldName As String, bContain As Boolean, strSearchString As String, nMinValue As Long, nMaxValue As Long, startDate As Date, endDate As Date, list() As Long, ByRef bNoMoreRows As Boolean, ByRef RData As DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements IService1.FindRecords
            If Not LoggedOn(L, nErrorCode) Then Return False
            RData = Names(Table(nTableID).Where(Function(kv)
                                                    Dim dt As Date
                                                    Return Date.TryParse(kv.Value.Element(strFieldName)?.Value, dt) AndAlso dt >= startDate AndAlso dt <= endDate
                                                End Function))
            bNoMoreRows = True
            Return True
        End Function

        ' Images are kept as <Image><Data>base64</Data></Image> records of the images table.
        Public Function GetImageData(L As Logon, nSiteID As Long, nImageID As Long, ByRef Data As CImageData, ByRef nErrorCode As Long) As Boolean Implements IService1.GetImageData
            If Not LoggedOn(L, nErrorCode) Then Return False
            If Not Table(IMAGES_TABLE).ContainsKey(nImageID) Then
                nErrorCode = NOT_FOUND
                Return False
            End If
            Data = New CImageData With {.Bytes = New ByteCollection}
            Data.Bytes.AddRange(Convert.FromBase64String(Table(IMAGES_TABLE)(nImageID).Element("Data").Value))
            Return True
        End Function

        ' The event log: SOAP events it was given after nLastID, in the report data shape.
        Public Function GetLatestEvents(LD As Logon, strWorkStation As String, nSiteID As Long, nReportID As Long, nMostRecentCount As Long, nLastID As Long, nLastAckID As Long, ByRef strEventReportSettings As String, ByRef strEventReportDataCollection As String, ByRef strAckReportDataCollection As String, ByRef nRecordSetID As Long, ByRef nNewLastID As Long, ByRef nNewAckLastID As Long, ByRef nErrorCode As Long) As Boolean Implements IService1.GetLatestEvents
            If Not LoggedOn(LD, nErrorCode) Then Return False
            Dim evs = Table(EVENTS_TABLE).Where(Function(kv) kv.Key > nLastID).Take(CInt(nMostRecentCount)).ToList()
            strEventReportDataCollection = New XElement("EventReportDataCollection", evs.Select(Function(kv) New XElement("EventReportData",
                New XElement("EventID", kv.Key), New XElement("EventTypeID", kv.Value.Element("EventTypeID")?.Value),
                New XElement("RecordIndex1", kv.Value.Element("RecordIndex1")?.Value), New XElement("RecordIndex2", kv.Value.Element("RecordIndex2")?.Value),
                New XElement("Field", kv.Value.Element("EventDateTime")?.Value), New XElement("UserName", kv.Value.Element("RecordName1")?.Value)))).ToString()
            nNewLastID = If(evs.Count > 0, evs.Last().Key, nLastID)
            Return True
        End Function

        Public Function GetVersion(L As Logon, ByRef version As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements IService1.GetVersion
            If Not LoggedOn(L, nErrorCode) Then
                strErrorXML = "<Error>Access Denied</Error>"
                Return False
            End If
            version = GetType(cProtegeStandIn).Assembly.GetName().Version.ToString()
            Return True
        End Function

        ' ProtegeStandIn.exe <port> <user> <password> [seed.xml]
        Public Shared Sub Main(args() As String)
            Dim host As New cProtegeStandIn(args(1), args(2))
            If args.Length > 3 Then
                For Each xRec In XElement.Load(args(3)).Elements("Record")
                    Dim lNew As Long, lErr As Long, sErr As String = ""
                    host.AddRecord(New Logon With {.UserName = args(1), .Password = args(2)}, CLng(xRec.@Table), 1, xRec.Elements().First().ToString(), lNew, lErr, sErr)
                Next
            End If
            host.Start(CInt(args(0)))
            Console.WriteLine("Protege stand-in on http://localhost:" & args(0) & "/SecurityExpertSOAPService/Service.svc; Enter stops it.")
            Console.ReadLine()
            host.Stop()
        End Sub
    End Class
End Namespace
