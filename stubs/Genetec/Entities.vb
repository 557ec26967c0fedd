' Stands in for the Genetec.Sdk entities, credential formats, schedule coverages, custom fields/events and report
' queries that 050 GenetecDataManager reads; each entity is read from its JSON object in the Directory file.
Imports System.Drawing
Imports System.IO
Imports System.Threading.Tasks
Imports Genetec.Sdk.Credentials
Imports Genetec.Sdk.Entities.AccessControl
Imports Genetec.Sdk.Entities.Coverages
Imports Genetec.Sdk.Entities.CustomEvents
Imports Genetec.Sdk.Entities.CustomFields
Imports Newtonsoft.Json.Linq

Namespace Genetec.Sdk.Entities
    ''' <summary>
    ''' Each entity here is a view over one JSON object taken from the Directory file:
    ''' Engine.GetEntity parses the file and finds the object by "guid", and Make picks the class
    ''' from its "type" (AccessPoint gives a DoorSide, and a type with no case gives a plain
    ''' Entity). Properties read that object on each access, so setters such as Name, FirstName,
    ''' Picture or Format change only this parsed copy or a cache and never reach the file; in this
    ''' file the one write is CredentialGuids.Add, which goes through Engine.ChangeStore. Members
    ''' that look past their own object, such as Credentials, GetPeopleCount, the custom field and
    ''' custom event services and the report queries, call Engine.Store, which rereads the whole
    ''' file and throws SdkException once the engine is not connected. ReportQuery.Query turns that
    ''' exception into an unsuccessful result marked NotConnected, and BeginQuery runs Query on a
    ''' task whose result EndQuery reads.
    ''' </summary>
    Public Class Entity
        Protected ReadOnly m_engine As Engine
        Protected ReadOnly m_jo As JObject
        Friend Sub New(engine As Engine, jo As JObject)
            m_engine = engine
            m_jo = jo
        End Sub
        Friend Shared Function Make(engine As Engine, jo As JObject) As Entity
            Select Case CType([Enum].Parse(GetType(EntityType), CStr(jo("type"))), EntityType)
                Case EntityType.Cardholder : Return New Cardholder(engine, jo)
                Case EntityType.Visitor : Return New Visitor(engine, jo)
                Case EntityType.Credential : Return New Credential(engine, jo)
                Case EntityType.AccessRule : Return New AccessRule(engine, jo)
                Case EntityType.CardholderGroup : Return New CardholderGroup(engine, jo)
                Case EntityType.Schedule : Return New Schedule(engine, jo)
                Case EntityType.Area : Return New Area(engine, jo)
                Case EntityType.AccessPoint : Return New DoorSide(engine, jo)
                Case EntityType.Door : Return New Door(engine, jo)
            End Select
            Return New Entity(engine, jo)
        End Function
        Protected Function Guids(sKey As String) As List(Of Guid)
            Return If(m_jo(sKey), New JArray()).Select(Function(t) New Guid(CStr(t))).ToList()
        End Function
        Protected Function GuidOf(sKey As String) As Guid
            Return If(m_jo(sKey) Is Nothing, Guid.Empty, New Guid(CStr(m_jo(sKey))))
        End Function
        Public ReadOnly Property Guid As Guid
            Get
                Return New Guid(CStr(m_jo("guid")))
            End Get
        End Property
        Public ReadOnly Property EntityType As EntityType
            Get
                Return [Enum].Parse(GetType(EntityType), CStr(m_jo("type")))
            End Get
        End Property
        Public Property Name As String
            Get
                Return CStr(m_jo("name"))
            End Get
            Set(value As String)
                m_jo("name") = value
            End Set
        End Property
        Public ReadOnly Property Description As String
            Get
                Return CStr(m_jo("description"))
            End Get
        End Property
    End Class

    ' A cardholder's or credential's state and its activation/expiration dates ("state", "activation_date", "expiration_date").
    Public Class EntityStatus(Of TState As Structure)
        Private ReadOnly m_jo As JObject
        Friend Sub New(jo As JObject)
            m_jo = jo
        End Sub
        Public ReadOnly Property State As TState
            Get
                Return [Enum].Parse(GetType(TState), If(CStr(m_jo("state")), "Active"))
            End Get
        End Property
        Public ReadOnly Property ActivationType As ActivationType
            Get
                Return If(m_jo("activation_date") Is Nothing, ActivationType.Immediate, ActivationType.ActivationDate)
            End Get
        End Property
        Public ReadOnly Property ExpirationType As ExpirationType
            Get
                Return If(m_jo("expiration_date") Is Nothing, ExpirationType.Never, ExpirationType.ExpirationDate)
            End Get
        End Property
        Public ReadOnly Property ActivationDate As Date
            Get
                Return If(m_jo("activation_date") Is Nothing, Date.MinValue, CDate(m_jo("activation_date")))
            End Get
        End Property
        Public ReadOnly Property ExpirationDate As Date
            Get
                Return If(m_jo("expiration_date") Is Nothing, Date.MaxValue, CDate(m_jo("expiration_date")))
            End Get
        End Property
    End Class

    Public Class AccessPointInfo
        Public Property AccessPointGuid As Guid
        Public Property AccessPointDate As Date
    End Class

    Public Class Cardholder
        Inherits Entity
        Private m_lstCredentials As CredentialGuids
        Private m_img As Image
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public Property FirstName As String
            Get
                Return CStr(m_jo("first_name"))
            End Get
            Set(value As String)
                m_jo("first_name") = value
            End Set
        End Property
        Public Property LastName As String
            Get
                Return CStr(m_jo("last_name"))
            End Get
            Set(value As String)
                m_jo("last_name") = value
            End Set
        End Property
        Public ReadOnly Property Status As EntityStatus(Of CardholderState)
            Get
                Return New EntityStatus(Of CardholderState)(m_jo)
            End Get
        End Property
        Public ReadOnly Property AccessRules As List(Of Guid)
            Get
                Return Guids("access_rules")
            End Get
        End Property
        Public ReadOnly Property Parents As List(Of Guid)
            Get
                Return Guids("parents")
            End Get
        End Property
        ' The credentials whose "cardholder" is this cardholder.
        Public ReadOnly Property Credentials As CredentialGuids
            Get
                If m_lstCredentials Is Nothing Then
                    m_lstCredentials = New CredentialGuids(m_engine, Guid)
                    m_lstCredentials.AddRange(m_engine.Store()("entities").Where(Function(e) CStr(e("type")) = "Credential" AndAlso CStr(e("cardholder")) = Guid.ToString()).Select(Function(e) New Guid(CStr(e("guid")))))
                End If
                Return m_lstCredentials
            End Get
        End Property
        Public Property Picture As Image
            Get
                If m_img Is Nothing AndAlso m_jo("picture") IsNot Nothing Then m_img = Image.FromStream(New MemoryStream(Convert.FromBase64String(CStr(m_jo("picture")))))
                Return m_img
            End Get
            Set(value As Image)
                m_img = value
            End Set
        End Property
        Public ReadOnly Property LastAccessPoint As AccessPointInfo
            Get
                If m_jo("last_access_point") Is Nothing Then Return Nothing
                Return New AccessPointInfo With {.AccessPointGuid = New Guid(CStr(m_jo("last_access_point")("guid"))), .AccessPointDate = CDate(m_jo("last_access_point")("date"))}
            End Get
        End Property
    End Class

    ' Adding a credential to a cardholder's list makes it that cardholder's credential in the Directory.
    Public Class CredentialGuids
        Inherits List(Of Guid)
        Private ReadOnly m_engine As Engine
        Private ReadOnly m_gCardholder As Guid
        Friend Sub New(engine As Engine, gCardholder As Guid)
            m_engine = engine
            m_gCardholder = gCardholder
        End Sub
        Public Overloads Sub Add(cred As Credential)
            m_engine.ChangeStore(Sub(s) s("entities").First(Function(e) CStr(e("guid")) = cred.Guid.ToString())("cardholder") = m_gCardholder.ToString())
            MyBase.Add(cred.Guid)
        End Sub
    End Class

    Public Class Visitor
        Inherits Cardholder
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property Escort As Guid
            Get
                Return GuidOf("escort")
            End Get
        End Property
        Public ReadOnly Property Arrival As Date
            Get
                Return CDate(m_jo("arrival"))
            End Get
        End Property
        Public ReadOnly Property Departure As Date
            Get
                Return CDate(m_jo("departure"))
            End Get
        End Property
    End Class

    Public Class Credential
        Inherits Entity
        Private m_fmt As CredentialFormat
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property CardholderGuid As Guid
            Get
                Return GuidOf("cardholder")
            End Get
        End Property
        Public ReadOnly Property Cardholder As Cardholder
            Get
                Return If(CardholderGuid = Guid.Empty, Nothing, m_engine.GetEntity(CardholderGuid))
            End Get
        End Property
        Public ReadOnly Property Status As EntityStatus(Of CredentialState)
            Get
                Return New EntityStatus(Of CredentialState)(m_jo)
            End Get
        End Property
        ' "format": {"kind": "standard", "facility", "card"} | {"kind": "csn32", "card"} | {"kind": "plate", "plate"} | {"kind": "raw", "raw", "bits"}
        Public Property Format As CredentialFormat
            Get
                Dim f = m_jo("format")
                If m_fmt Is Nothing AndAlso f IsNot Nothing Then
                    Select Case CStr(f("kind"))
                        Case "standard" : m_fmt = New WiegandStandardCredentialFormat(CInt(f("facility")), CInt(f("card")))
                        Case "csn32" : m_fmt = New WiegandCsn32CredentialFormat(CLng(f("card")))
                        Case "plate" : m_fmt = New LicensePlateCredentialFormat(CStr(f("plate")))
                        Case Else : m_fmt = New WiegandUndecodedCredentialFormat(CStr(f("raw")), CInt(f("bits")))
                    End Select
                End If
                Return m_fmt
            End Get
            Set(value As CredentialFormat)
                m_fmt = value
            End Set
        End Property
    End Class

    Public Class AccessRule
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property Members As List(Of Guid)
            Get
                Return Guids("members")
            End Get
        End Property
        Public ReadOnly Property Cardholders As List(Of Guid)
            Get
                Return Guids("members")
            End Get
        End Property
        Public ReadOnly Property RelatedAccessPoints As List(Of Guid)
            Get
                Return Guids("access_points")
            End Get
        End Property
        Public ReadOnly Property ScheduleGuid As Guid
            Get
                Return GuidOf("schedule")
            End Get
        End Property
    End Class

    Public Class CardholderGroup
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property Members As List(Of Guid)
            Get
                Return Guids("members")
            End Get
        End Property
    End Class

    ' "coverage": {"start": "HH:mm", "end": "HH:mm"[, "days": [0..6]]}: daily without days, else weekly on those days.
    Public Class Schedule
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property Coverage As Coverage
            Get
                Dim c = m_jo("coverage")
                If c Is Nothing Then Return Nothing
                Dim item As New DailyCoverageItem With {.SdkStartTime = New SdkTime(CStr(c("start"))), .SdkEndTime = New SdkTime(CStr(c("end")))}
                If c("days") Is Nothing Then Return New DailyCoverage(item)
                Dim lstDays = c("days").Select(Function(d) CInt(d)).ToList()
                Dim d7 = Enumerable.Range(0, 7).Select(Function(i) New DailyCoverage(If(lstDays.Contains(i), item, Nothing))).ToArray()
                Return New WeeklyCoverage With {.SundayCoverage = d7(0), .MondayCoverage = d7(1), .TuesdayCoverage = d7(2), .WednesdayCoverage = d7(3), .ThursdayCoverage = d7(4), .FridayCoverage = d7(5), .SaturdayCoverage = d7(6)}
            End Get
        End Property
    End Class

    Public Class Area
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        ' The cardholders whose "area" is this area.
        Public Function GetPeopleCount() As Integer
            Return m_engine.Store()("entities").Count(Function(e) CStr(e("area")) = Guid.ToString())
        End Function
    End Class

    Public Class AccessPoint
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property AccessPointType As AccessPointType
            Get
                Return [Enum].Parse(GetType(AccessPointType), If(CStr(m_jo("ap_type")), "CardReader"))
            End Get
        End Property
        Public ReadOnly Property Door As Guid
            Get
                Return GuidOf("door")
            End Get
        End Property
        Public ReadOnly Property AccessPointSide As AccessPointSide
            Get
                Return [Enum].Parse(GetType(AccessPointSide), If(CStr(m_jo("side")), "Alpha"))
            End Get
        End Property
        Public ReadOnly Property Device As Guid
            Get
                Return GuidOf("device")
            End Get
        End Property
    End Class

    ' A door's access point seen from the door.
    Public Class DoorSide
        Inherits AccessPoint
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
    End Class

    Public Class Door
        Inherits Entity
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property DoorSides As List(Of Guid)
            Get
                Return Guids("door_sides")
            End Get
        End Property
    End Class

    Public Class CustomEventService
        Private ReadOnly m_engine As Engine
        Friend Sub New(engine As Engine)
            m_engine = engine
        End Sub
        Public ReadOnly Property CustomEvents As List(Of CustomEvent)
            Get
                Return If(m_engine.Store()("custom_events"), New JArray()).Select(Function(e) New CustomEvent With {.Id = CInt(e("id")), .Name = CStr(e("name"))}).ToList()
            End Get
        End Property
    End Class

    Public Class SystemConfiguration
        Inherits Entity
        Public Shared ReadOnly SystemConfigurationGuid As New Guid("00000000-0000-0000-0000-000000000007")
        Friend Sub New(engine As Engine, jo As JObject)
            MyBase.New(engine, jo)
        End Sub
        Public ReadOnly Property CustomFieldService As ICustomFieldService
            Get
                Return New CustomFieldService(m_engine)
            End Get
        End Property
        Public ReadOnly Property CustomEventService As CustomEventService
            Get
                Return New CustomEventService(m_engine)
            End Get
        End Property
    End Class
End Namespace

Namespace Genetec.Sdk.Entities.CustomEvents
    Public Class CustomEvent
        Public Property Id As Integer
        Public Property Name As String
    End Class
End Namespace

Namespace Genetec.Sdk.Entities.CustomFields
    Public Class CustomField
        Public Property Guid As Guid
        Public Property Name As String
        Public Property EntityType As EntityType
    End Class

    Public Interface ICustomFieldService
        Function GetCustomField(sName As String, eType As EntityType) As CustomField
        Function GetValue(gField As Guid, gEntity As Guid) As Object
        Function GetValue(sName As String, gEntity As Guid) As Object
    End Interface

    ' Custom field values are an entity's "custom_fields" {name: value}; a field's Guid is made from its name.
    Friend Class CustomFieldService
        Implements ICustomFieldService
        Private ReadOnly m_engine As Engine
        Friend Sub New(engine As Engine)
            m_engine = engine
        End Sub
        Private Shared Function FieldGuid(sName As String) As Guid
            Return New Guid(System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(sName)))
        End Function
        Private Function Fields(gEntity As Guid) As JObject
            Return If(m_engine.Store()("entities").FirstOrDefault(Function(e) CStr(e("guid")) = gEntity.ToString())?("custom_fields"), New JObject())
        End Function
        Public Function GetCustomField(sName As String, eType As EntityType) As CustomField Implements ICustomFieldService.GetCustomField
            Dim bUsed = m_engine.Store()("entities").Any(Function(e) CStr(e("type")) = eType.ToString() AndAlso e("custom_fields")?(sName) IsNot Nothing)
            Return If(bUsed, New CustomField With {.Guid = FieldGuid(sName), .Name = sName, .EntityType = eType}, Nothing)
        End Function
        Public Function GetValue(gField As Guid, gEntity As Guid) As Object Implements ICustomFieldService.GetValue
            Dim p = Fields(gEntity).Properties().FirstOrDefault(Function(x) FieldGuid(x.Name) = gField)
            Return If(p Is Nothing, Nothing, CType(p.Value, JValue).Value)
        End Function
        Public Function GetValue(sName As String, gEntity As Guid) As Object Implements ICustomFieldService.GetValue
            Dim v = TryCast(Fields(gEntity)(sName), JValue)
            Return v?.Value
        End Function
    End Class
End Namespace

Namespace Genetec.Sdk.Entities.Coverages
    Public Class SdkTime
        Public ReadOnly Property Hour As Integer
        Public ReadOnly Property Minute As Integer
        Friend Sub New(sTime As String)
            Dim a = sTime.Split(":"c)
            Hour = CInt(a(0)) : Minute = CInt(a(1))
        End Sub
    End Class
    Public Class DailyCoverageItem
        Public Property SdkStartTime As SdkTime
        Public Property SdkEndTime As SdkTime
    End Class
    Public MustInherit Class Coverage
    End Class
    Public Class DailyCoverage
        Inherits Coverage
        Public ReadOnly Property CoverageItems As New List(Of DailyCoverageItem)
        Friend Sub New(item As DailyCoverageItem)
            If item IsNot Nothing Then CoverageItems.Add(item)
        End Sub
    End Class
    Public Class WeeklyCoverage
        Inherits Coverage
        Public Property SundayCoverage As DailyCoverage
        Public Property MondayCoverage As DailyCoverage
        Public Property TuesdayCoverage As DailyCoverage
        Public Property WednesdayCoverage As DailyCoverage
        Public Property ThursdayCoverage As DailyCoverage
        Public Property FridayCoverage As DailyCoverage
        Public Property SaturdayCoverage As DailyCoverage
    End Class
End Namespace

Namespace Genetec.Sdk.Credentials
    Public MustInherit Class CredentialFormat
        Public Property RawData As String
        Public Property BitLength As Integer
        Public Overridable ReadOnly Property IsCustomFormat As Boolean
    End Class
    Public Class WiegandCredentialFormat
        Inherits CredentialFormat
        Public Property CardId As Long
    End Class
    ' 26 bits: even parity, 8 bits facility, 16 bits card number, odd parity.
    Public Class WiegandStandardCredentialFormat
        Inherits WiegandCredentialFormat
        Public Property Facility As Integer
        Public Sub New(iFacility As Integer, iCardId As Integer)
            Facility = iFacility : CardId = iCardId : BitLength = 26
            Dim iData As Long = (CLng(iFacility And &HFF) << 16) Or (iCardId And &HFFFF)
            Dim sBits = Convert.ToString(iData, 2).PadLeft(24, "0"c)
            Dim iEven = sBits.Substring(0, 12).Count(Function(c) c = "1"c) Mod 2
            Dim iOdd = 1 - sBits.Substring(12).Count(Function(c) c = "1"c) Mod 2
            RawData = ((CLng(iEven) << 25) Or (iData << 1) Or iOdd).ToString("X8")
        End Sub
    End Class
    Public Class WiegandCsn32CredentialFormat
        Inherits WiegandCredentialFormat
        Public Sub New(lCsn As Long)
            CardId = lCsn : BitLength = 32 : RawData = lCsn.ToString("X8")
        End Sub
    End Class
    Public Class WiegandUndecodedCredentialFormat
        Inherits CredentialFormat
        Public Sub New(sRaw As String, iBits As Integer)
            RawData = sRaw : BitLength = iBits
        End Sub
    End Class
    Public Class CustomCredentialFormat
        Inherits CredentialFormat
        Public Overrides ReadOnly Property IsCustomFormat As Boolean = True
    End Class
    Public Class LicensePlateCredentialFormat
        Inherits CredentialFormat
        Public Sub New(sPlate As String)
            RawData = sPlate
        End Sub
    End Class
End Namespace

Namespace Genetec.Sdk.Queries
    Public MustInherit Class ReportQuery
        Protected ReadOnly m_engine As Engine
        Friend Sub New(engine As Engine)
            m_engine = engine
        End Sub
        Protected MustOverride Function Rows(jStore As JObject) As DataTable
        Public Function Query() As QueryCompletedEventArgs
            Try
                Return New QueryCompletedEventArgs With {.Success = True, .Data = Rows(m_engine.Store())}
            Catch ex As SdkException
                Return New QueryCompletedEventArgs With {.Success = False, .Error = ReportError.NotConnected, .ErrorSeverity = ErrorSeverity.Error}
            End Try
        End Function
        Public Function BeginQuery(callback As AsyncCallback, state As Object) As IAsyncResult
            Dim t = Task.Run(Function() Query())
            If callback IsNot Nothing Then t.ContinueWith(Sub(x) callback(x))
            Return t
        End Function
        Public Function EndQuery(ar As IAsyncResult) As QueryCompletedEventArgs
            Return CType(ar, Task(Of QueryCompletedEventArgs)).Result
        End Function
    End Class

    ' One "Guid" column: the entities of the filtered types, a page at a time.
    Public Class EntityConfigurationQuery
        Inherits ReportQuery
        Public ReadOnly Property EntityTypeFilter As New List(Of EntityType)
        Public Property DownloadAllRelatedData As Boolean
        Public Property Page As Integer = 1
        Public Property PageSize As Integer = Integer.MaxValue
        Friend Sub New(engine As Engine)
            MyBase.New(engine)
        End Sub
        Protected Overrides Function Rows(jStore As JObject) As DataTable
            Dim dt As New DataTable()
            dt.Columns.Add("Guid", GetType(Guid))
            For Each e In jStore("entities").Where(Function(x) EntityTypeFilter.Any(Function(t) t.ToString() = CStr(x("type")))).Skip(CInt(Math.Min(CLng(Page - 1) * PageSize, Integer.MaxValue))).Take(PageSize)
                dt.Rows.Add(New Guid(CStr(e("guid"))))
            Next
            Return dt
        End Function
    End Class

    Public Class TimeRangeFilter
        Friend dtStart As Date = Date.MinValue
        Friend dtEnd As Date = Date.MaxValue
        Public Sub SetTimeRange(dtFrom As Date, Optional dtTo As Date = Nothing)
            dtStart = dtFrom
            If dtTo <> Nothing Then dtEnd = dtTo
        End Sub
    End Class

    ' The Directory's "door_activities" whose SourceGuid is one of Doors, from the time range's start.
    Public Class DoorActivityQuery
        Inherits ReportQuery
        Public Property SpecifiedStartTime As Boolean
        Public Property SpecifiedEndTime As Boolean
        Public ReadOnly Property Doors As New List(Of Guid)
        Public ReadOnly Property TimeRange As New TimeRangeFilter
        Friend Sub New(engine As Engine)
            MyBase.New(engine)
        End Sub
        Protected Overrides Function Rows(jStore As JObject) As DataTable
            Dim dt As New DataTable()
            dt.Columns.Add("Timestamp", GetType(Date))
            dt.Columns.Add("EventType", GetType(Integer))
            dt.Columns.Add("TimeZone", GetType(String))
            dt.Columns.Add("OccurrencePeriod", GetType(Integer))
            For Each s In {"UnitGuid", "DeviceGuid", "APGuid", "SourceGuid", "CredentialGuid", "CardholderGuid", "Credential2Guid", "AccessPointGroupGuid"}
                dt.Columns.Add(s, GetType(Guid))
            Next
            For Each a In If(jStore("door_activities"), New JArray())
                Dim dtTime = CDate(a("Timestamp"))
                If Not Doors.Contains(New Guid(CStr(a("SourceGuid")))) OrElse (SpecifiedStartTime AndAlso dtTime < TimeRange.dtStart) OrElse (SpecifiedEndTime AndAlso dtTime > TimeRange.dtEnd) Then Continue For
                Dim r = dt.NewRow()
                For Each c As DataColumn In dt.Columns
                    Dim v = a(c.ColumnName)
                    r(c) = If(c.DataType Is GetType(Guid), If(v Is Nothing, Guid.Empty, New Guid(CStr(v))), If(v Is Nothing, If(c.DataType Is GetType(String), "", CObj(0)), CType(v, JValue).Value))
                Next
                dt.Rows.Add(r)
            Next
            Return dt
        End Function
    End Class
End Namespace
