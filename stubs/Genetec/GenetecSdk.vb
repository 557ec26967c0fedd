' Stands in for the Genetec Security Center SDK (Genetec.Sdk.dll) that 050 GenetecDataManager calls: the Engine with
' its logon and entity events, GetEntity/GetEntityType/CreateEntity, the entities it reads (cardholders, visitors,
' credentials and their formats, access rules, cardholder groups, schedules, areas, access points, doors, the system
' configuration with its custom fields and custom events), the report queries (entity configuration, door activity)
' and events raised through event transactions; Engine.Push raises an event of the Directory (an entity changed, an
' access event) on the engines logged on to it. The Directory is a JSON file that the logon's server name names:
' {"users":[{"name","password"}], "entities":[{"guid","type",...}], "custom_events":[{"id","name"}],
'  "door_activities":[{column: value}]}; committed events are added to its "raised_events". A missing file is a
' Directory that is down.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.IO
Imports System.Threading.Tasks
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Events
Imports Genetec.Sdk.Queries
Imports Newtonsoft.Json.Linq

Namespace Genetec.Sdk
    ''' <summary>
    ''' Engine is the hub: LogOn checks that the named Directory file exists and lists the user with
    ''' that password, then records the file and adds the engine to a shared list, raising LoggedOn
    ''' or LogonFailed; BeginLogOn does the same on a task. Entity lookups and changes go through
    ''' Store, which parses the file afresh under one lock shared by all engines; a file that has
    ''' gone away makes a connected engine raise LoggedOff before SdkException is thrown, and
    ''' ChangeStore reads, applies its change and writes the file back under that same lock. Push
    ''' finds the connected engines on a given file and raises EntitiesInvalidated or EventReceived
    ''' on each of them. Events built by ActionManager are gathered in an EventTransaction and
    ''' appended to the file's "raised_events" by CommitEventTransaction.
    ''' </summary>
    Public Enum EntityType
        None = 0
        AccessPoint = 1
        AccessRule = 2
        Area = 5
        Cardholder = 7
        Credential = 9
        Door = 11
        Schedule = 13
        CardholderGroup = 14
        SystemConfiguration = 16
        Visitor = 22
    End Enum
    Public Enum EventType
        None = 0
        AccessGranted = 1
        EnterArea = 2
        DoorOpened = 3
        DoorClosed = 4
        DoorOpenWhileLockSecured = 5
        DoorOpenedForTooLong = 6
        DoorForcedOpen = 7
        CardholderStatusCleared = 8
        CustomEvent = 9
    End Enum
    Public Enum ReportType
        EntityConfiguration
        DoorActivity
    End Enum
    Public Enum ReportError
        None
        PartialResult
        NotConnected
    End Enum
    Public Enum ErrorSeverity
        None
        [Error]
    End Enum
    Public Enum ConnectionStateCode
        Success
        InvalidCredential
        ServerNotFound
    End Enum
    Public Enum OfflinePeriodType
        Never
    End Enum
    Public Enum AccessPointType
        CardReader
        Rex
    End Enum
    Public Enum AccessPointSide
        Alpha
        Omega
        [In]
        Out
    End Enum
    Public Enum CardholderState
        Active
        Inactive
        Expired
    End Enum
    Public Enum CredentialState
        Active
        Inactive
        Lost
        Stolen
        Expired
    End Enum

    Public Class SdkException
        Inherits Exception
        Public Sub New(sMsg As String)
            MyBase.New(sMsg)
        End Sub
    End Class

    ' Points the process at the SDK's folder (GSC_SDK, else the folder this assembly was loaded from) and loads the
    ' SDK's own assemblies from there when the runtime asks for them.
    Public Class SdkAssemblyLoader
        Public Shared Function GetSdkLocation() As String
            Dim s = Environment.GetEnvironmentVariable("GSC_SDK")
            Return If(String.IsNullOrEmpty(s), Path.GetDirectoryName(GetType(SdkAssemblyLoader).Assembly.Location), s)
        End Function
        Public Shared Sub Start()
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(o, e)
                    Dim sFile = Path.Combine(GetSdkLocation(), New Reflection.AssemblyName(e.Name).Name & ".dll")
                    Return If(File.Exists(sFile), Reflection.Assembly.LoadFrom(sFile), Nothing)
                End Function
        End Sub
    End Class

    Public Class LoggedOnEventArgs
        Inherits EventArgs
        Public Property ServerName As String
    End Class
    Public Class LoggedOffEventArgs
        Inherits EventArgs
    End Class
    Public Class LogonStatusChangedEventArgs
        Inherits EventArgs
    End Class
    Public Class LogonFailedEventArgs
        Inherits EventArgs
        Public Property FailureCode As ConnectionStateCode
        Public Property ServerName As String
        Public Property FormattedErrorMessage As String
        Public Property SdkException As SdkException
    End Class
    Public Class EntityUpdateInfo
        Public Property EntityGuid As Guid
        Public Property EntityType As EntityType
    End Class
    Public Class EntitiesAddedEventArgs
        Inherits EventArgs
        Public Property Entities As ReadOnlyCollection(Of EntityUpdateInfo)
    End Class
    Public Class EntitiesRemovedEventArgs
        Inherits EventArgs
        Public Property Entities As ReadOnlyCollection(Of EntityUpdateInfo)
    End Class
    Public Class EntitiesInvalidatedEventArgs
        Inherits EventArgs
        Public Property Entities As ReadOnlyCollection(Of EntityUpdateInfo)
    End Class
    Public Class EventReceivedEventArgs
        Inherits EventArgs
        Public Property EventType As EventType
        Public Property [Event] As [Event]
        Public Property SourceGuid As Guid
    End Class

    Public Class Engine
        Private Shared ReadOnly s_oStoreLock As New Object
        Private Shared ReadOnly s_lstEngines As New List(Of Engine)
        Private m_sFile As String = ""
        Private m_bConnected As Boolean
        Public Property ClientCertificate As String
        Public Property ConnectionRetry As Integer
        Public ReadOnly Property ReportManager As ReportManager
        Public ReadOnly Property ActionManager As ActionManager
        Public ReadOnly Property TransactionManager As TransactionManager
        Public Event LoggedOn As EventHandler(Of LoggedOnEventArgs)
        Public Event LoggedOff As EventHandler(Of LoggedOffEventArgs)
        Public Event LogonFailed As EventHandler(Of LogonFailedEventArgs)
        Public Event EntitiesAdded As EventHandler(Of EntitiesAddedEventArgs)
        Public Event EntitiesRemoved As EventHandler(Of EntitiesRemovedEventArgs)
        Public Event EntitiesInvalidated As EventHandler(Of EntitiesInvalidatedEventArgs)
        Public Event EventReceived As EventHandler(Of EventReceivedEventArgs)

        Public Sub New()
            ReportManager = New ReportManager(Me)
            ActionManager = New ActionManager()
            TransactionManager = New TransactionManager(Me)
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return m_bConnected AndAlso File.Exists(m_sFile)
            End Get
        End Property

        Public Function LogOn(sServer As String, sUser As String, sPassword As String) As ConnectionStateCode
            Dim eCode = ConnectionStateCode.Success
            If Not File.Exists(sServer) Then
                eCode = ConnectionStateCode.ServerNotFound
            ElseIf Not JObject.Parse(File.ReadAllText(sServer))("users").Any(Function(u) CStr(u("name")) = sUser AndAlso CStr(u("password")) = sPassword) Then
                eCode = ConnectionStateCode.InvalidCredential
            End If
            m_bConnected = (eCode = ConnectionStateCode.Success)
            If m_bConnected Then
                m_sFile = sServer
                SyncLock s_lstEngines
                    If Not s_lstEngines.Contains(Me) Then s_lstEngines.Add(Me)
                End SyncLock
                RaiseEvent LoggedOn(Me, New LoggedOnEventArgs With {.ServerName = sServer})
            Else
                RaiseEvent LogonFailed(Me, New LogonFailedEventArgs With {.FailureCode = eCode, .ServerName = sServer, .FormattedErrorMessage = "Logon to " & sServer & " failed: " & eCode.ToString()})
            End If
            Return eCode
        End Function

        Public Sub BeginLogOn(sServer As String, sUser As String, sPassword As String)
            Task.Run(Sub() LogOn(sServer, sUser, sPassword))
        End Sub

        ' The Directory's content; a Directory gone away logs the engine off.
        Friend Function Store() As JObject
            SyncLock s_oStoreLock
                If IsConnected Then Return JObject.Parse(File.ReadAllText(m_sFile))
            End SyncLock
            If m_bConnected Then
                m_bConnected = False
                RaiseEvent LoggedOff(Me, New LoggedOffEventArgs())
            End If
            Throw New SdkException("Not logged on to the Directory " & m_sFile)
        End Function

        Friend Sub ChangeStore(act As Action(Of JObject))
            SyncLock s_oStoreLock
                Dim jo = Store()
                act(jo)
                File.WriteAllText(m_sFile, jo.ToString())
            End SyncLock
        End Sub

        Public Function GetEntity(g As Guid) As Entity
            If g = SystemConfiguration.SystemConfigurationGuid Then Return New SystemConfiguration(Me, New JObject From {{"guid", g.ToString()}, {"type", "SystemConfiguration"}})
            Dim jo = Store()("entities").FirstOrDefault(Function(e) New Guid(CStr(e("guid"))) = g)
            Return If(jo Is Nothing, Nothing, Entity.Make(Me, jo))
        End Function

        Public Function GetEntityType(g As Guid) As EntityType
            Dim e = GetEntity(g)
            Return If(e Is Nothing, EntityType.None, e.EntityType)
        End Function

        Public Function CreateEntity(sName As String, eType As EntityType) As Entity
            Dim jo As New JObject From {{"guid", Guid.NewGuid().ToString()}, {"type", eType.ToString()}, {"name", sName}}
            ChangeStore(Sub(s) CType(s("entities"), JArray).Add(jo))
            Dim e = Entity.Make(Me, jo)
            RaiseEvent EntitiesAdded(Me, New EntitiesAddedEventArgs With {.Entities = New ReadOnlyCollection(Of EntityUpdateInfo)({New EntityUpdateInfo With {.EntityGuid = e.Guid, .EntityType = eType}})})
            Return e
        End Function
        ' The Directory sServer pushes an event to the engines logged on to it: {"entity": guid} is a change of that entity
        ' of the store (EntitiesInvalidated); {"type": EventType name, "source", "timestamp", and for AccessGranted
        ' "access_point", "door_side", "credentials": [guid]} an event (EventReceived).
        Public Shared Sub Push(sServer As String, j As JObject)
            Dim lst As List(Of Engine)
            SyncLock s_lstEngines
                lst = s_lstEngines.Where(Function(e) e.m_sFile = sServer AndAlso e.IsConnected).ToList()
            End SyncLock
            For Each eng In lst
                eng.RaisePushed(j)
            Next
        End Sub

        Private Sub RaisePushed(j As JObject)
            If j("entity") IsNot Nothing Then
                Dim g = New Guid(CStr(j("entity")))
                RaiseEvent EntitiesInvalidated(Me, New EntitiesInvalidatedEventArgs With {.Entities = New ReadOnlyCollection(Of EntityUpdateInfo)({New EntityUpdateInfo With {.EntityGuid = g, .EntityType = GetEntityType(g)}})})
                Return
            End If
            Dim eType = CType([Enum].Parse(GetType(EventType), CStr(j("type"))), EventType)
            Dim ev = If(eType = EventType.AccessGranted, New Events.Cardholder.CardholderAccessGrantedEvent With {.AccessPoint = New Guid(CStr(j("access_point"))),
                .DoorSide = New Guid(CStr(j("door_side"))), .Credentials = j("credentials").Select(Function(c) New Guid(CStr(c))).ToList()}, New [Event]())
            ev.EventType = eType
            ev.SourceEntity = New Guid(CStr(j("source")))
            ev.Timestamp = CDate(j("timestamp"))
            RaiseEvent EventReceived(Me, New EventReceivedEventArgs With {.EventType = eType, .[Event] = ev, .SourceGuid = ev.SourceEntity})
        End Sub
    End Class

    Public Class QueryCompletedEventArgs
        Inherits EventArgs
        Public Property Success As Boolean
        Public Property Data As DataTable
        Public Property [Error] As ReportError
        Public Property ErrorSeverity As ErrorSeverity
        Public Property TimedOut As Boolean
    End Class

    Public Class ReportManager
        Private ReadOnly m_engine As Engine
        Friend Sub New(engine As Engine)
            m_engine = engine
        End Sub
        Public Function CreateReportQuery(eType As ReportType) As ReportQuery
            If eType = ReportType.DoorActivity Then Return New DoorActivityQuery(m_engine)
            Return New EntityConfigurationQuery(m_engine)
        End Function
    End Class

    Public Class ActionManager
        Public Function BuildEvent(eType As EventType, gSource As Guid) As [Event]
            Dim ev = If(eType = EventType.CustomEvent, New CustomEventInstance(), New [Event]())
            ev.EventType = eType
            ev.SourceEntity = gSource
            ev.Timestamp = Date.UtcNow
            Return ev
        End Function
    End Class

    Public Class EventTransaction
        Friend ReadOnly lstEvents As New List(Of [Event])
    End Class

    Public Class TransactionManager
        Private ReadOnly m_engine As Engine
        Friend Sub New(engine As Engine)
            m_engine = engine
        End Sub
        Public Function CreateEventTransaction() As EventTransaction
            Return New EventTransaction()
        End Function
        Public Sub AddEventToTransaction(tx As EventTransaction, ev As [Event])
            tx.lstEvents.Add(ev)
        End Sub
        ' Writes the transaction's events into the Directory's "raised_events".
        Public Function CommitEventTransaction(tx As EventTransaction) As Boolean
            m_engine.ChangeStore(Sub(s)
                                     If s("raised_events") Is Nothing Then s("raised_events") = New JArray()
                                     For Each ev In tx.lstEvents
                                         Dim ce = TryCast(ev, CustomEventInstance)
                                         CType(s("raised_events"), JArray).Add(New JObject From {{"type", ev.EventType.ToString()}, {"source", ev.SourceEntity.ToString()},
                                             {"group", ev.GroupId.ToString()}, {"timestamp", ev.Timestamp}, {"custom_event_id", If(ce?.Id Is Nothing, -1, ce.Id.Value)}, {"message", ce?.Message}})
                                     Next
                                 End Sub)
            Return tx.lstEvents.Count > 0
        End Function
        Public Function ExecuteTransactionAsync(act As Action) As Task
            Return Task.Run(act)
        End Function
    End Class
End Namespace

Namespace Genetec.Sdk.Events
    Public Class [Event]
        Public Property EventType As EventType
        Public Property SourceEntity As Guid
        Public Property GroupId As Guid
        Public Property Timestamp As Date
    End Class
    Public Class CustomEventId
        Public ReadOnly Property Value As Integer
        Public Sub New(iId As Integer)
            Value = iId
        End Sub
    End Class
    Public Class CustomEventInstance
        Inherits [Event]
        Public Property Id As CustomEventId
        Public Property Message As String
        Public Property OfflinePeriod As OfflinePeriodType
        Public ReadOnly Property SourceEntityTypes As New List(Of EntityType) From {EntityType.Cardholder, EntityType.Credential, EntityType.Area}
    End Class
End Namespace

Namespace Genetec.Sdk.Events.Cardholder
    Public Class CardholderAccessGrantedEvent
        Inherits [Event]
        Public Property AccessPoint As Guid
        Public Property DoorSide As Guid
        Public Property Credentials As New List(Of Guid)
    End Class
End Namespace

Namespace Genetec.Sdk.Entities.AccessControl
    Public Enum ActivationType
        Immediate
        ActivationDate
    End Enum
    Public Enum ExpirationType
        Never
        ExpirationDate
    End Enum
End Namespace
