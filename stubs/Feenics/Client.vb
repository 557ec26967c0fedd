' Stands in for the Feenics Keep Web API wrapper client (Feenics.Keep.WebApi.Wrapper.Client) and the MQTT event listener
' (FeenicsMQTT.FeenicsXpeMqttListener) that 030 FeenicsDataManager calls. The Keep service is a JSON file (cKeepStore)
' that the client's base address names: its instance, users, apps and event types, access levels, badge types,
' controllers, readers, card formats, local areas, people with cards, images, schedules, holidays and events. A
' missing file is a service that is down. Published events are kept; the listener raises each new event as the
' service's BSON change notice.
Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports Feenics.Keep.WebApi.Model
Imports MongoDB.Bson
Imports Newtonsoft.Json

Namespace Feenics.Keep.WebApi.Wrapper
    Public Class cKeepStore
        Public InstanceName As String
        Public Instance As New InstanceInfo
        Public Users As New Dictionary(Of String, String)
        Public Apps As New List(Of AppInfo)
        Public EventTypes As New List(Of EventTypeInfo)
        Public AccessLevels As New List(Of AccessLevelInfo)
        Public BadgeTypes As New List(Of BadgeTypeInfo)
        Public Controllers As New List(Of ControllerInfo)
        Public Readers As New List(Of MercuryReaderInfo)
        Public CardFormats As New List(Of CardFormatInfo)
        Public LocalAreas As New List(Of LocalAreaInfo)
        Public People As New List(Of PersonInfo)
        Public Images As New List(Of ImageInfo)
        Public Schedules As New List(Of ScheduleInfo)
        Public HolidayDays As New List(Of HolidayDayInfo)
        Public Events As New List(Of EventMessageData)

        Private Shared ReadOnly s_oLock As New Object
        Private Shared ReadOnly s_settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        Public Sub Save(sFile As String)
            File.WriteAllText(sFile, JsonConvert.SerializeObject(Me, s_settings))
        End Sub
        ''' <summary>
        ''' Every call rereads the whole store file under one lock shared by all clients in the
        ''' process and, when bSave is set, writes all of it back, so each call sees the last saved
        ''' state; the real wrapper instead sends an HTTP request to the Keep Web API at the base
        ''' address.
        ''' </summary>
        Friend Shared Function Use(Of T)(sFile As String, fn As Func(Of cKeepStore, T), bSave As Boolean) As T
            SyncLock s_oLock
                If Not File.Exists(sFile) Then Throw New Http.HttpRequestException("No Keep service at " & sFile)
                Dim st = JsonConvert.DeserializeObject(Of cKeepStore)(File.ReadAllText(sFile), s_settings)
                Use = fn(st)
                If bSave Then st.Save(sFile)
            End SyncLock
        End Function
    End Class

    Public Class Client
        Private ReadOnly m_sFile As String
        Private m_bLoggedIn As Boolean

        ' The base address names the service's store; the message handler and user agent of the web client are not used here.
        Public Sub New(sBaseAddress As String, oMessageHandler As Object, sUserAgent As String)
            m_sFile = sBaseAddress
        End Sub

        Friend Function Use(Of T)(fn As Func(Of cKeepStore, T), Optional bSave As Boolean = False) As T
            If Not m_bLoggedIn Then Throw New FailedOutcomeException(HttpStatusCode.Unauthorized, "Not logged in")
            Return cKeepStore.Use(m_sFile, fn, bSave)
        End Function

        Private Function InFolder(Of T)(oFolder As BaseInfo, fn As Func(Of cKeepStore, IEnumerable(Of T)), Optional bSave As Boolean = False) As Task(Of IEnumerable(Of T))
            Return Task.FromResult(Use(Function(st)
                                           If oFolder Is Nothing OrElse oFolder.Key <> st.Instance.Key Then Throw New FailedOutcomeException(HttpStatusCode.NotFound, "No such folder")
                                           Return fn(st)
                                       End Function, bSave))
        End Function

        Private Shared Function Page(Of T)(lst As IEnumerable(Of T), iPage As Integer, iPageSize As Integer) As IEnumerable(Of T)
            Dim iSize = If(iPageSize > 0, iPageSize, 100)
            Return lst.Skip(iPage * iSize).Take(iSize).ToList()
        End Function

        Private Shared Function Linked(o As BaseInfo, sRelation As String, sKey As String) As Boolean
            Return o.ObjectLinks.Any(Function(l) l.Relation = sRelation AndAlso l.LinkedObjectKey = sKey)
        End Function

        ''' <summary>
        ''' oScope, oClientId and bUseRefreshToken are not read, and the token returned is a fresh
        ''' GUID that no later call checks: only the logged-in flag gates Use, whereas with the real
        ''' web API the service issues the token and later requests carry it.
        ''' </summary>
        Public Function LoginAsync(sInstance As String, sUserName As String, sPassword As String, oScope As Object, oClientId As Object, bUseRefreshToken As Boolean) As Task(Of Tuple(Of Boolean, String, String))
            Dim bOk = cKeepStore.Use(m_sFile, Function(st) st.InstanceName = sInstance AndAlso st.Users.ContainsKey(sUserName) AndAlso st.Users(sUserName) = sPassword, False)
            m_bLoggedIn = bOk
            Return Task.FromResult(If(bOk, Tuple.Create(True, Guid.NewGuid().ToString("N"), ""), Tuple.Create(False, "", "Invalid instance, user name or password")))
        End Function

        Public Function GetCurrentInstanceAsync() As Task(Of InstanceInfo)
            Return Task.FromResult(Use(Function(st) st.Instance))
        End Function

        Public Function GetFolderAsync(sHref As String) As Task(Of FolderInfo)
            Return Task.FromResult(Use(Function(st) If(st.Instance.Href = sHref, CType(st.Instance, FolderInfo), Nothing)))
        End Function

        Public Function GetAccessLevelsAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of AccessLevelInfo))
            Return InFolder(oFolder, Function(st) st.AccessLevels)
        End Function
        Public Function GetBadgeTypesAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of BadgeTypeInfo))
            Return InFolder(oFolder, Function(st) st.BadgeTypes)
        End Function
        Public Function GetMercuryReadersAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of MercuryReaderInfo))
            Return InFolder(oFolder, Function(st) st.Readers)
        End Function
        Public Function GetControllersAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of ControllerInfo))
            Return InFolder(oFolder, Function(st) st.Controllers)
        End Function
        Public Function GetSchedulesAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of ScheduleInfo))
            Return InFolder(oFolder, Function(st) st.Schedules)
        End Function
        Public Function GetHolidayDaysAsync(oFolder As BaseInfo) As Task(Of IEnumerable(Of HolidayDayInfo))
            Return InFolder(oFolder, Function(st) st.HolidayDays)
        End Function
        Public Function GetPeopleAsync(oFolder As BaseInfo, iPage As Integer, iPageSize As Integer) As Task(Of IEnumerable(Of PersonInfo))
            Return InFolder(oFolder, Function(st) Page(st.People, iPage, iPageSize))
        End Function

        Public Function GetPeopleForAccessLevelAsync(oAccessLevel As AccessLevelInfo) As Task(Of IEnumerable(Of PersonInfo))
            Return Task.FromResult(Use(Function(st) st.People.Where(Function(p) Linked(p, "AccessLevel", oAccessLevel.Key))))
        End Function
        Public Function GetAccessLevelsForPersonAsync(oPerson As PersonInfo) As Task(Of IEnumerable(Of AccessLevelInfo))
            Return Task.FromResult(Use(Function(st) st.AccessLevels.Where(Function(a) st.People.Any(Function(p) p.Key = oPerson.Key AndAlso Linked(p, "AccessLevel", a.Key)))))
        End Function
        Public Function GetPeopleInLocalAreaAsync(oArea As LocalAreaInfo) As Task(Of IEnumerable(Of PersonInfo))
            Return Task.FromResult(Use(Function(st) st.People.Where(Function(p) Linked(p, "LocalArea", oArea.Key))))
        End Function
        Public Function GetLocalAreasForControllerAsync(oController As ControllerInfo) As Task(Of IEnumerable(Of LocalAreaInfo))
            Return Task.FromResult(Use(Function(st) st.LocalAreas.Where(Function(a) a.ControllerKey = oController.Key)))
        End Function
        Public Function GetCardFormatsForControllerAsync(oController As ControllerInfo) As Task(Of IEnumerable(Of CardFormatInfo))
            Return Task.FromResult(Use(Function(st) st.CardFormats.Where(Function(c) c.ControllerKey = oController.Key)))
        End Function

        Public Function GetImageByCategoryAsync(oObject As BaseInfo, sCategory As String) As Task(Of ImageInfo)
            Return Task.FromResult(Use(Function(st)
                                           Dim img = st.Images.FirstOrDefault(Function(i) i.OwnerKey = oObject.Key AndAlso i.Category = sCategory)
                                           If img Is Nothing Then Throw New FailedOutcomeException(HttpStatusCode.NotFound, "No " & sCategory & " image")
                                           Return img
                                       End Function))
        End Function

        Public Function GetAppsAsync(oInstance As InstanceInfo) As Task(Of IEnumerable(Of AppInfo))
            Return InFolder(oInstance, Function(st) st.Apps)
        End Function
        Public Function GetEventTypesAsync(oApp As AppInfo) As Task(Of IEnumerable(Of EventTypeInfo))
            Return Task.FromResult(Use(Function(st) st.EventTypes.Where(Function(t) t.AppKey = oApp.Key)))
        End Function

        ' Events of the given types, oldest first, a page at a time; the other filters of the web API are not used.
        Public Function GetEventsAsync(oFolder As BaseInfo, iPage As Integer, iPageSize As Integer, bSpanScope As Boolean, bIncludeChildren As Boolean, bRequiresAck As Boolean, bPriorityOnly As Boolean,
                                       oStart As Object, oEnd As Object, sSearch As Object, oObjectKeys As Object, oPriority As Object, saEventTypeKeys As String(), oAppKeys As Object, oSort As Object, oTags As Object, oFields As Object) As Task(Of IEnumerable(Of EventMessageData))
            Return InFolder(oFolder, Function(st) Page(st.Events.Where(Function(e) saEventTypeKeys Is Nothing OrElse saEventTypeKeys.Contains(e.EventTypeKey)).OrderBy(Function(e) e.OccurredOn), iPage, iPageSize))
        End Function

        ' Kept as an event of the type the moniker names, linked to the given objects and to its type.
        Public Function PublishEventAsync(oFolder As BaseInfo, sAppKey As String, oEventType As MonikerItem, dtOccurred As Date, oData As Object, aLinks As ObjectLinkItem()) As Task
            Return InFolder(oFolder, Function(st)
                                         Dim et = st.EventTypes.FirstOrDefault(Function(t) t.Nickname = oEventType.Nickname)
                                         If et Is Nothing Then Throw New FailedOutcomeException(HttpStatusCode.BadRequest, "Unknown event type " & oEventType.Nickname)
                                         Dim sJson = JsonConvert.SerializeObject(oData)
                                         Dim lstLinks = aLinks.Where(Function(l) l IsNot Nothing).ToList()
                                         lstLinks.Add(New ObjectLinkItem With {.Relation = "PublishingEventType", .CommonName = et.CommonName, .LinkedObjectKey = et.Key})
                                         st.Events.Add(New EventMessageData With {.EventTypeKey = et.Key, .OccurredOn = dtOccurred, .MessageLong = sJson,
                                                       .EventDataBsonBase64 = Convert.ToBase64String(BsonDocument.Parse(sJson).ToBson()), .ObjectLinks = lstLinks.ToArray()})
                                         Return st.Events
                                     End Function, True)
        End Function
    End Class
End Namespace

Namespace FeenicsMQTT
    ' Subscribes to the instance's events: each event kept after the start is raised as a BSON EventMessageData whose
    ' EventDataBsonBase64 holds the change notice {Types: ["EventMessage"], AfterData: the event with _t}.
    Public Class FeenicsXpeMqttListener
        Public Event incomingData(bytes As Byte())
        Private m_client As Feenics.Keep.WebApi.Wrapper.Client
        Private m_tmr As Threading.Timer
        Private m_iSeen As Integer

        ''' <summary>
        ''' Instead of connecting to an MQTT broker as the real listener does, this polls the store
        ''' every 500 ms from a timer, starting after the events already kept (m_iSeen), and
        ''' sInstanceKey is only compared with the store's one instance.
        ''' </summary>
        Public Function startMqttConnectionAsync(client As Feenics.Keep.WebApi.Wrapper.Client, sInstanceKey As String) As Task
            m_client = client
            m_iSeen = client.Use(Function(st) If(st.Instance.Key = sInstanceKey, st.Events.Count, -1))
            If m_iSeen < 0 Then Throw New Feenics.Keep.WebApi.Wrapper.FailedOutcomeException(HttpStatusCode.NotFound, "No such instance")
            m_tmr = New Threading.Timer(AddressOf RaiseNewEvents, Nothing, 500, 500)
            Return Task.CompletedTask
        End Function

        Public Sub StopMQTTEventSubscription()
            If m_tmr IsNot Nothing Then m_tmr.Dispose()
            m_tmr = Nothing
        End Sub

        Private Sub RaiseNewEvents(o As Object)
            Try
                Dim lst = m_client.Use(Function(st) st.Events.Skip(m_iSeen).ToList())
                m_iSeen += lst.Count
                For Each ev In lst
                    Dim docAfter = BsonDocument.Parse(JsonConvert.SerializeObject(ev))
                    docAfter.Set("_t", New BsonArray(New String() {"EventMessageData"}))
                    Dim docNotice As New BsonDocument From {{"Types", New BsonArray(New String() {"EventMessage"})}, {"AfterData", docAfter}}
                    RaiseEvent incomingData(New EventMessageData With {.EventDataBsonBase64 = Convert.ToBase64String(docNotice.ToBson())}.ToBson())
                Next
            Catch ex As Exception
                Trace.WriteLine("Feenics event subscription: " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
