' Stands in for the Open Options DNA Fusion Flex API client (OpenOptions.dnaFusion.Flex: .V1 contracts and records,
' .Client FlexV1Client and FlexEventReceiver) that 053 OpenOptionsDataManager calls. The Flex service is a JSON file
' that the service address names (layout as in OpenOptionsSeed.json); a call with another API key is refused, a
' missing file is a service that is down. Records added or deleted through the client are written back to the file.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace OpenOptions.dnaFusion.Flex.V1
    ''' <summary>
    ''' Every client call rereads and parses the whole file through Store, which checks the key on
    ''' each read, so nothing is cached between calls. Add and DeleteCredential write the whole
    ''' document back under the shared lock. The Async methods run the same file reads on a pool
    ''' thread. FlexEventReceiver polls through a new client every second.
    ''' </summary>
    Public Class DNASite
        Public ID As Integer, Name As String
    End Class
    Public Class DNAController
        Public ID As Integer, Site As Integer, Name As String
    End Class
    Public Class DNACompany
        Public ID As Integer, Name As String
    End Class
    Public Class DNAArea
        Public ID As Integer, Name As String
    End Class
    Public Class DNADoor
        Public DoorID As Integer, Controller As Integer, Name As String, PairReader As Integer, EntryArea As Integer, ExitArea As Integer
    End Class
    Public Class DNACardholder
        Public ID As Integer, FirstName As String, MiddleName As String, LastName As String, CompanyID As Integer, Email As String
        Public Active As Boolean = True, LastModified As Date
        Public CustomText As New Dictionary(Of String, String)
    End Class
    Public Class DNACredential
        Public ID As Integer, CardholderID As Integer, CardNumber As String, Active As Boolean = True, LastModified As Date
    End Class
    Public Class DNAAccessLevel
        Public ID As Integer, Controller As Integer, AccessLevel As Integer, Description As String
    End Class
    Public Class DNAAccessLevelGroup
        Public UniqueKey As Integer, Name As String
    End Class
    Public Class DNAAccessLevelMember
        Public DoorID As Integer, Controller As Integer, TimeSchedule As Integer
    End Class
    Public Class DNACardAccessLevel
        Public ID As Integer, Controller As Integer
    End Class
    Public Class DNATimeInterval
        Public StartTime As String, EndTime As String, Days As New List(Of DayOfWeek)
    End Class
    Public Class DNATimeSchedule
        Public ID As Integer, Name As String, Intervals As List(Of DNATimeInterval)
    End Class
    Public Class DNAFusionEvent
        Public ID As Integer, Category As Integer, EventTime As Date, CardholderID As Integer, CredentialID As Integer, CardNumber As String
        Public DoorID As Integer, Controller As Integer, Granted As Boolean, Description As String
    End Class

    Public Interface IFlexV1
        Function RetrieveAllowedFunctions() As List(Of String)
        Function RetrieveSites() As List(Of DNASite)
        Function RetrieveControllers(iSite As Integer) As List(Of DNAController)
        Function RetrieveCompanies() As List(Of DNACompany)
        Function RetrieveAreas() As List(Of DNAArea)
        Function RetrieveCardholders(dtModifiedSince As Date, sCriteria As String, bActiveOnly As Boolean) As List(Of DNACardholder)
        Function RetrieveCredentials(dtModifiedSince As Date) As List(Of DNACredential)
        Function RetrieveCardholderPhoto(iCardholder As Integer) As Byte()
        Function RetrieveCredentialAccessLevels(iCredential As Integer) As List(Of DNACardAccessLevel)
        Function RetrieveCredentialAccessLevelGroups(iCredential As Integer) As List(Of DNAAccessLevelGroup)
        Function RetrieveTimeSchedules() As List(Of DNATimeSchedule)
        Function RetrieveTimeSchedule(iID As Integer) As DNATimeSchedule
        Function AddCardholder(ch As DNACardholder) As Integer
        Function AddCredential(cr As DNACredential) As Integer
        Function DeleteCredential(iID As Integer) As Boolean
    End Interface
    Public Interface IFlexV1_Hardware_Async
        Function FindDoorAsync(iController As Integer) As Task(Of List(Of DNADoor))
        Function RetrieveAccessLevelsAsync(iController As Integer) As Task(Of List(Of DNAAccessLevel))
        Function RetrieveAccessLevelGroupsAsync() As Task(Of List(Of DNAAccessLevelGroup))
        Function RetrieveAccessLevelMembersAsync(iAccessLevel As Integer, iController As Integer) As Task(Of List(Of DNAAccessLevelMember))
        Function RetrieveAccessLevelGroupMembersAsync(iGroupKey As Integer) As Task(Of List(Of DNAAccessLevel))
    End Interface
    Public Interface IFlexV1_Events_Async
        Function RetrieveEventsAsync(iAfterEventID As Integer) As Task(Of List(Of DNAFusionEvent))
    End Interface
End Namespace

Namespace OpenOptions.dnaFusion.Flex.Client
    Public Delegate Sub DNAFusionEventHandler(o As Object)

    Public Class FlexV1Client
        Implements V1.IFlexV1, V1.IFlexV1_Hardware_Async, V1.IFlexV1_Events_Async
        Private Shared ReadOnly s_oLock As New Object
        Private ReadOnly m_sFile As String, m_sKey As String

        Public Sub New(sServiceUrl As String, sApiKey As String)
            m_sFile = If(sServiceUrl, "")
            If m_sFile.StartsWith("file://") Then m_sFile = New Uri(m_sFile).LocalPath
            m_sKey = sApiKey
        End Sub

        Private Function Store() As JObject
            If Not File.Exists(m_sFile) Then Throw New IOException("No Flex service at " & m_sFile)
            Dim o As JObject
            SyncLock s_oLock
                o = JObject.Parse(File.ReadAllText(m_sFile))
            End SyncLock
            ' The key is compared on every read, so a wrong key fails each call, not only the
            ' first.
            If CStr(o("api_key")) <> m_sKey Then Throw New UnauthorizedAccessException("The API key is not valid")
            Return o
        End Function

        Private Sub Save(o As JObject)
            SyncLock s_oLock
                File.WriteAllText(m_sFile, o.ToString())
            End SyncLock
        End Sub

        Private Function List(Of T)(sName As String, Optional fWhere As Func(Of JToken, Boolean) = Nothing) As List(Of T)
            Dim a As IEnumerable(Of JToken) = If(Store()(sName), New JArray)
            Return a.Where(Function(o) fWhere Is Nothing OrElse fWhere(o)).Select(Function(o) o.ToObject(Of T)()).ToList()
        End Function

        Private Function Ids(sMap As String, iKey As Integer) As List(Of Integer)
            Dim a = Store()(sMap)?(CStr(iKey))
            Return If(a Is Nothing, New List(Of Integer), a.ToObject(Of List(Of Integer))())
        End Function

        Private Function Add(sName As String, o As Object) As Integer
            Dim st = Store()
            If st(sName) Is Nothing Then st(sName) = New JArray
            Dim j = JObject.FromObject(o)
            ' The stub picks the ID itself as the highest existing ID plus one, starting at 1 on
            ' an empty list, and it replaces LastModified with the current time. Any ID or
            ' LastModified the caller set is overwritten.
            j("ID") = CType(st(sName), JArray).Select(Function(x) CInt(x("ID"))).DefaultIfEmpty(0).Max() + 1
            j("LastModified") = Date.Now
            CType(st(sName), JArray).Add(j)
            Save(st)
            Return CInt(j("ID"))
        End Function

        Public Function RetrieveAllowedFunctions() As List(Of String) Implements V1.IFlexV1.RetrieveAllowedFunctions
            Return Store()("functions").ToObject(Of List(Of String))()
        End Function
        Public Function RetrieveSites() As List(Of V1.DNASite) Implements V1.IFlexV1.RetrieveSites
            Return List(Of V1.DNASite)("sites")
        End Function
        Public Function RetrieveControllers(iSite As Integer) As List(Of V1.DNAController) Implements V1.IFlexV1.RetrieveControllers
            Return List(Of V1.DNAController)("controllers", Function(o) CInt(o("Site")) = iSite)
        End Function
        Public Function RetrieveCompanies() As List(Of V1.DNACompany) Implements V1.IFlexV1.RetrieveCompanies
            Return List(Of V1.DNACompany)("companies")
        End Function
        Public Function RetrieveAreas() As List(Of V1.DNAArea) Implements V1.IFlexV1.RetrieveAreas
            Return List(Of V1.DNAArea)("areas")
        End Function

        ' sCriteria "Field=Value" (a cardholder field or custom text) keeps the cardholders whose field holds that value.
        Public Function RetrieveCardholders(dtModifiedSince As Date, sCriteria As String, bActiveOnly As Boolean) As List(Of V1.DNACardholder) Implements V1.IFlexV1.RetrieveCardholders
            ' Splitting at the first "=" only, "Dept=A=B" gives field "Dept" and value "A=B". A
            ' criteria string without "=" filters nothing. A top-level field takes precedence over
            ' a CustomText entry of the same name.
            Dim a = If(sCriteria, "").Split({"="c}, 2)
            Return List(Of V1.DNACardholder)("cardholders", Function(o) CDate(o("LastModified")) > dtModifiedSince AndAlso (Not bActiveOnly OrElse CBool(o("Active"))) AndAlso
                                                 (a.Length < 2 OrElse CStr(If(o(a(0).Trim()), o("CustomText")?(a(0).Trim()))) = a(1).Trim()))
        End Function
        Public Function RetrieveCredentials(dtModifiedSince As Date) As List(Of V1.DNACredential) Implements V1.IFlexV1.RetrieveCredentials
            Return List(Of V1.DNACredential)("credentials", Function(o) CDate(o("LastModified")) > dtModifiedSince)
        End Function
        Public Function RetrieveCardholderPhoto(iCardholder As Integer) As Byte() Implements V1.IFlexV1.RetrieveCardholderPhoto
            Dim s = CStr(Store()("photos")?(CStr(iCardholder)))
            Return If(String.IsNullOrEmpty(s), Nothing, Convert.FromBase64String(s))
        End Function
        Public Function RetrieveCredentialAccessLevels(iCredential As Integer) As List(Of V1.DNACardAccessLevel) Implements V1.IFlexV1.RetrieveCredentialAccessLevels
            Dim lst = Ids("credential_levels", iCredential)
            Return List(Of V1.DNACardAccessLevel)("access_levels", Function(o) lst.Contains(CInt(o("ID"))))
        End Function
        Public Function RetrieveCredentialAccessLevelGroups(iCredential As Integer) As List(Of V1.DNAAccessLevelGroup) Implements V1.IFlexV1.RetrieveCredentialAccessLevelGroups
            Dim lst = Ids("credential_groups", iCredential)
            Return List(Of V1.DNAAccessLevelGroup)("access_level_groups", Function(o) lst.Contains(CInt(o("UniqueKey"))))
        End Function
        Public Function RetrieveTimeSchedules() As List(Of V1.DNATimeSchedule) Implements V1.IFlexV1.RetrieveTimeSchedules
            Dim lst = List(Of V1.DNATimeSchedule)("time_schedules")
            ' The list form drops the intervals, while RetrieveTimeSchedule keeps them for the one
            ' schedule asked for.
            lst.ForEach(Sub(t) t.Intervals = Nothing)
            Return lst
        End Function
        Public Function RetrieveTimeSchedule(iID As Integer) As V1.DNATimeSchedule Implements V1.IFlexV1.RetrieveTimeSchedule
            Return List(Of V1.DNATimeSchedule)("time_schedules", Function(o) CInt(o("ID")) = iID).FirstOrDefault()
        End Function
        Public Function AddCardholder(ch As V1.DNACardholder) As Integer Implements V1.IFlexV1.AddCardholder
            Return Add("cardholders", ch)
        End Function
        Public Function AddCredential(cr As V1.DNACredential) As Integer Implements V1.IFlexV1.AddCredential
            Return Add("credentials", cr)
        End Function
        Public Function DeleteCredential(iID As Integer) As Boolean Implements V1.IFlexV1.DeleteCredential
            Dim st = Store()
            Dim o = CType(st("credentials"), JArray).FirstOrDefault(Function(x) CInt(x("ID")) = iID)
            If o Is Nothing Then Return False
            o.Remove()
            Save(st)
            Return True
        End Function

        Public Function FindDoorAsync(iController As Integer) As Task(Of List(Of V1.DNADoor)) Implements V1.IFlexV1_Hardware_Async.FindDoorAsync
            ' The file is read inside Task.Run, so a missing file or a bad key surfaces only when
            ' the task is awaited, or wrapped in an AggregateException through Result.
            Return Task.Run(Function() List(Of V1.DNADoor)("doors", Function(o) CInt(o("Controller")) = iController))
        End Function
        Public Function RetrieveAccessLevelsAsync(iController As Integer) As Task(Of List(Of V1.DNAAccessLevel)) Implements V1.IFlexV1_Hardware_Async.RetrieveAccessLevelsAsync
            Return Task.Run(Function() List(Of V1.DNAAccessLevel)("access_levels", Function(o) CInt(o("Controller")) = iController))
        End Function
        Public Function RetrieveAccessLevelGroupsAsync() As Task(Of List(Of V1.DNAAccessLevelGroup)) Implements V1.IFlexV1_Hardware_Async.RetrieveAccessLevelGroupsAsync
            Return Task.Run(Function() List(Of V1.DNAAccessLevelGroup)("access_level_groups"))
        End Function
        ' An access level's "Doors" list holds its members.
        Public Function RetrieveAccessLevelMembersAsync(iAccessLevel As Integer, iController As Integer) As Task(Of List(Of V1.DNAAccessLevelMember)) Implements V1.IFlexV1_Hardware_Async.RetrieveAccessLevelMembersAsync
            Return Task.Run(Function() Store()("access_levels").Where(Function(o) CInt(o("AccessLevel")) = iAccessLevel AndAlso CInt(o("Controller")) = iController).
                                SelectMany(Function(o) If(o("Doors"), New JArray)).Select(Function(o) o.ToObject(Of V1.DNAAccessLevelMember)()).ToList())
        End Function
        ' A group's "AccessLevels" list holds the IDs of its access levels.
        Public Function RetrieveAccessLevelGroupMembersAsync(iGroupKey As Integer) As Task(Of List(Of V1.DNAAccessLevel)) Implements V1.IFlexV1_Hardware_Async.RetrieveAccessLevelGroupMembersAsync
            Return Task.Run(Function()
                                Dim g = Store()("access_level_groups").FirstOrDefault(Function(o) CInt(o("UniqueKey")) = iGroupKey)
                                Dim lst = If(g?("AccessLevels")?.ToObject(Of List(Of Integer))(), New List(Of Integer))
                                Return List(Of V1.DNAAccessLevel)("access_levels", Function(o) lst.Contains(CInt(o("ID"))))
                            End Function)
        End Function
        Public Function RetrieveEventsAsync(iAfterEventID As Integer) As Task(Of List(Of V1.DNAFusionEvent)) Implements V1.IFlexV1_Events_Async.RetrieveEventsAsync
            Return Task.Run(Function() List(Of V1.DNAFusionEvent)("events", Function(o) CInt(o("ID")) > iAfterEventID))
        End Function
    End Class

    ' Once subscribed and listening, hands each new event of the SubscribeTo category to OnEvent (polling once a second).
    Public Class FlexEventReceiver
        Public Property ApiKey As String
        Public Property ServiceUrl As String
        Public Property SubscribeTo As Integer
        Public Property OnEvent As DNAFusionEventHandler
        Public ReadOnly Property Active As Boolean
            Get
                Return m_th IsNot Nothing
            End Get
        End Property
        ''' <summary>
        ''' Until Subscribe runs the value is -1, so listening without subscribing first delivers
        ''' every stored event of the category.
        ''' </summary>
        Private m_iLast As Integer = -1
        Private m_th As Thread

        Public Sub Subscribe()
            m_iLast = New FlexV1Client(ServiceUrl, ApiKey).RetrieveEventsAsync(0).Result.Select(Function(e) e.ID).DefaultIfEmpty(0).Max()
        End Sub

        Public Sub StartListening()
            m_th = New Thread(Sub()
                                  Do
                                      Thread.Sleep(1000)
                                      Try
                                          For Each ev In New FlexV1Client(ServiceUrl, ApiKey).RetrieveEventsAsync(m_iLast).Result
                                              ' The mark advances for events of every category, so
                                              ' an event skipped by the filter is not fetched
                                              ' again.
                                              m_iLast = Math.Max(m_iLast, ev.ID)
                                              If ev.Category = SubscribeTo Then OnEvent?.Invoke(ev)
                                          Next
                                      Catch ex As Exception When TypeOf ex.GetBaseException() Is IOException
                                          Continue Do
                                      End Try
                                  Loop
                              End Sub) With {.IsBackground = True}
            m_th.Start()
        End Sub
    End Class
End Namespace
