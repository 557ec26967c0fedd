' Stand-in for the ACT Enterprise public API service (duplex net.tcp, contract IActEnterprisePublicAPI_Ext at
' net.tcp://host:port/ActEnterprisePublicUintAPI) that 037_IxsaNexACTPublicAPI's ZenbebexActProDataManager calls. It
' serves the operations that plug-in calls, with the part's own data contracts, from a store (cActStore) seeded in code
' or from a DataContract XML file; manual logins/logouts are kept, log events are pushed to registered clients.
' Mono's WCF has no Windows transport security on net.tcp: the host uses NetTcpBinding(SecurityMode.None).
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports IxsaNex.ACTPublicAPI

<DataContract(Namespace:="urn:standin")>
Public Class cActStore
    <DataMember> Public DBName As String = "", DBPassword As String = "", Version As String = "ACT Enterprise stand-in 1.0"
    <DataMember> Public ChunkSize As Integer = 1024
    <DataMember> Public Users As New List(Of UserValueExt), UserGroups As New List(Of UserGroupValue), Doors As New List(Of DoorValueExt)
    <DataMember> Public DoorGroups As New List(Of DoorGroupValue), TimeZones As New List(Of TimeZoneValue), Logs As New List(Of LogValueExt)
    <DataMember> Public Tracks As New List(Of UserTrackValueExt), Photos As New Dictionary(Of Integer, Byte())
    ' "login <user> <time>" / "logout <user> <time>" as they arrive.
    <DataMember> Public ManualMoves As New List(Of String)
End Class

<ServiceContract(Name:="IActEnterprisePublicAPI_Ext", [Namespace]:="http://www.accesscontrol.ie/ActEnterprise", CallbackContract:=GetType(IActEnterprisePublicAPI_ExtCallback), SessionMode:=SessionMode.Required)>
Public Interface IActStandInAPI
    <OperationContract> Function EstablishPublicSession(DBName As String, DBPassword As String, logonUserName As String, logonPC As String, clientName As String) As UInteger
    <OperationContract> Function GetActEnterpriseVersion() As String
    <OperationContract> Function GetDoors(systemIndex As Integer, max As Integer, [next] As Boolean, enabled As Boolean) As DoorValueExt()
    <OperationContract> Function GetTimeZone(timezone As Integer, order As Boolean) As TimeZoneValue
    <OperationContract> Function ManualLogin(user As Integer, time As Date) As Boolean
    <OperationContract> Function ManualLogout(user As Integer, time As Date) As Boolean
    <OperationContract(IsOneWay:=True)> Sub RegisterForLogEvents(ClientName As String)
    <OperationContract(IsOneWay:=True)> Sub UnRegisterForLogEvents(ClientName As String)
    <OperationContract> Function GetLogsOfUserTracking(type As UInteger, startWhen As Date, endWhen As Date, doorGroup As Integer, perimeter As Boolean, antipassback As Boolean, userGroup As Integer, monitored As Boolean, enabledUser As Boolean, startUser As Integer, maxCount As Integer, order As Boolean, OptionalUserField As Integer) As UserTrackValueExt()
    <OperationContract> Function GetLogsOfGlobalDoor(startWhen As Date, endWhen As Date, GlobalDoor As Integer, start As Integer, maxCount As Integer, order As Boolean) As LogValueExt()
    <OperationContract> Function GetUsers(matchers As Dictionary(Of String, String), exactMatchers As Dictionary(Of String, Integer), start As Integer, finish As Integer, maxCount As Integer, order As Boolean, enabled As Boolean, enabledOption As UInteger) As UserValueExt()
    <OperationContract> Function GetChunkSize() As Integer
    <OperationContract> Function GetUserPhotoChunk(request As GetUserPhotoChunkRequest) As GetUserPhotoChunkResponse
    <OperationContract> Function GetUserGroups(matchers As Dictionary(Of String, String), start As Integer, maxCount As Integer, order As Boolean) As UserGroupValue()
    <OperationContract> Function GetDoorGroups(index As Integer, max As Integer, [next] As Boolean) As DoorGroupValue()
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class cIxsaNexACTStandIn
    Implements IActStandInAPI
    Public ReadOnly Store As cActStore
    Private m_host As ServiceHost
    Private ReadOnly m_dicListeners As New Dictionary(Of String, IActEnterprisePublicAPI_ExtCallback)

    Public Sub New(Optional sSeedFile As String = "")
        Store = If(sSeedFile = "", New cActStore, CType(New DataContractSerializer(GetType(cActStore)).ReadObject(IO.File.OpenRead(sSeedFile)), cActStore))
    End Sub

    Public Sub Start(iPort As Integer)
        m_host = New ServiceHost(Me)
        m_host.AddServiceEndpoint(GetType(IActStandInAPI), New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}, "net.tcp://localhost:" & iPort & "/ActEnterprisePublicUintAPI")
        m_host.Open()
    End Sub

    Public Sub [Stop]()
        m_host.Close(TimeSpan.FromSeconds(2))
    End Sub

    ' A new door event: kept, and pushed to every client registered for log events.
    Public Sub AddLogEvent(ev As LogValueExt)
        SyncLock Store
            Store.Logs.Add(ev)
        End SyncLock
        For Each cb In m_dicListeners.Values.ToList()
            cb.OnLogEvents({ev})
        Next
    End Sub

    Private Shared Function Page(Of T As BaseValue)(lst As List(Of T), iStart As Integer, iMax As Integer) As T()
        Return lst.OrderBy(Function(x) x.PrimaryKey).Skip(iStart).Take(If(iMax < 0, Integer.MaxValue, iMax)).ToArray()
    End Function

    Public Function EstablishPublicSession(DBName As String, DBPassword As String, logonUserName As String, logonPC As String, clientName As String) As UInteger Implements IActStandInAPI.EstablishPublicSession
        Return If(DBName = Store.DBName AndAlso DBPassword = Store.DBPassword, 1UI, 2UI)
    End Function

    Public Function GetActEnterpriseVersion() As String Implements IActStandInAPI.GetActEnterpriseVersion
        Return Store.Version
    End Function

    Public Function GetDoors(systemIndex As Integer, max As Integer, [next] As Boolean, enabled As Boolean) As DoorValueExt() Implements IActStandInAPI.GetDoors
        Return Page(Store.Doors, systemIndex, max)
    End Function

    Public Function GetTimeZone(timezone As Integer, order As Boolean) As TimeZoneValue Implements IActStandInAPI.GetTimeZone
        Return Store.TimeZones.FirstOrDefault(Function(t) t.TimezoneNumber = timezone)
    End Function

    Public Function ManualLogin(user As Integer, time As Date) As Boolean Implements IActStandInAPI.ManualLogin
        Return ManualMove("login", user, time)
    End Function

    Public Function ManualLogout(user As Integer, time As Date) As Boolean Implements IActStandInAPI.ManualLogout
        Return ManualMove("logout", user, time)
    End Function

    Private Function ManualMove(sWhat As String, iUser As Integer, dt As Date) As Boolean
        If Not Store.Users.Any(Function(u) u.UserNumber = iUser) Then Return False
        SyncLock Store
            Store.ManualMoves.Add(sWhat & " " & iUser & " " & dt.ToString("s"))
        End SyncLock
        Return True
    End Function

    Public Sub RegisterForLogEvents(ClientName As String) Implements IActStandInAPI.RegisterForLogEvents
        m_dicListeners(ClientName) = OperationContext.Current.GetCallbackChannel(Of IActEnterprisePublicAPI_ExtCallback)()
    End Sub

    Public Sub UnRegisterForLogEvents(ClientName As String) Implements IActStandInAPI.UnRegisterForLogEvents
        m_dicListeners.Remove(ClientName)
    End Sub

    Public Function GetLogsOfUserTracking(type As UInteger, startWhen As Date, endWhen As Date, doorGroup As Integer, perimeter As Boolean, antipassback As Boolean, userGroup As Integer, monitored As Boolean, enabledUser As Boolean, startUser As Integer, maxCount As Integer, order As Boolean, OptionalUserField As Integer) As UserTrackValueExt() Implements IActStandInAPI.GetLogsOfUserTracking
        Return Store.Tracks.Where(Function(t) t.UserNumber >= startUser).Take(maxCount).ToArray()
    End Function

    ' The door's logs after startWhen, up to endWhen: the plug-in starts its next window at the last log it stored.
    Public Function GetLogsOfGlobalDoor(startWhen As Date, endWhen As Date, GlobalDoor As Integer, start As Integer, maxCount As Integer, order As Boolean) As LogValueExt() Implements IActStandInAPI.GetLogsOfGlobalDoor
        SyncLock Store
            Return Store.Logs.Where(Function(l) l.Door = GlobalDoor AndAlso l.When > startWhen AndAlso l.When <= endWhen).OrderBy(Function(l) l.When).Skip(start).Take(maxCount).ToArray()
        End SyncLock
    End Function

    Public Function GetUsers(matchers As Dictionary(Of String, String), exactMatchers As Dictionary(Of String, Integer), start As Integer, finish As Integer, maxCount As Integer, order As Boolean, enabled As Boolean, enabledOption As UInteger) As UserValueExt() Implements IActStandInAPI.GetUsers
        Return Page(Store.Users, start, maxCount)
    End Function

    Public Function GetChunkSize() As Integer Implements IActStandInAPI.GetChunkSize
        Return Store.ChunkSize
    End Function

    ' Piece number chunk of the user's photo; the answer carries the number of the next piece.
    Public Function GetUserPhotoChunk(request As GetUserPhotoChunkRequest) As GetUserPhotoChunkResponse Implements IActStandInAPI.GetUserPhotoChunk
        Dim photo As Byte() = Nothing
        If Not Store.Photos.TryGetValue(request.user, photo) Then photo = {}
        Dim iFrom = request.chunk * Store.ChunkSize
        Return New GetUserPhotoChunkResponse(photo.Skip(iFrom).Take(Store.ChunkSize).ToArray(), request.chunk + 1, iFrom + Store.ChunkSize >= photo.Length)
    End Function

    Public Function GetUserGroups(matchers As Dictionary(Of String, String), start As Integer, maxCount As Integer, order As Boolean) As UserGroupValue() Implements IActStandInAPI.GetUserGroups
        Return Page(Store.UserGroups, start, maxCount)
    End Function

    Public Function GetDoorGroups(index As Integer, max As Integer, [next] As Boolean) As DoorGroupValue() Implements IActStandInAPI.GetDoorGroups
        Return Page(Store.DoorGroups, index, max)
    End Function

    Public Shared Sub Main(args As String())
        Dim host As New cIxsaNexACTStandIn(If(args.Length > 1, args(1), ""))
        host.Start(CInt(args(0)))
        Console.WriteLine("ACT Enterprise stand-in on net.tcp://localhost:" & args(0) & "/ActEnterprisePublicUintAPI; Enter stops it.")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
