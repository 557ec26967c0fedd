' Wraps a duplex WCF channel to IActEnterprisePublicAPI_Ext. Each method forwards its arguments to
' Channel unchanged and returns the service's reply unchanged, so the meaning of the values comes
' from the service. The InstanceContext given to the constructor is where the service's callbacks
' arrive. Only GetUserPhotoChunk differs, because it goes through request and response message
' objects.
Imports System.ServiceModel

''' <summary>
''' Duplex client of IActEnterprisePublicAPI_Ext with the operations the data manager calls. The endpoint
''' configuration name names a NetTcpBinding built here, as no configuration file is read.
''' </summary>
Public Class ActEnterprisePublicAPI_ExtClient
    Inherits DuplexClientBase(Of IActEnterprisePublicAPI_Ext)

    ''' <summary>
    ''' This is the class's only constructor, so every client must supply a callback
    ''' InstanceContext.
    ''' </summary>
    Public Sub New(callbackInstance As InstanceContext, endpointConfigurationName As String, remoteAddress As EndpointAddress)
        ' Setting MaxReceivedMessageSize to Integer.MaxValue lifts the binding's default
        ' 65,536-byte limit, so large replies such as user lists or photo data are not rejected.
        ' All other binding settings keep their NetTcpBinding defaults.
        MyBase.New(callbackInstance, New NetTcpBinding() With {.Name = endpointConfigurationName, .MaxReceivedMessageSize = Integer.MaxValue}, remoteAddress)
    End Sub

    Public Function EstablishPublicSession(DBName As String, DBPassword As String, logonUserName As String, logonPC As String, clientName As String) As UInteger
        Return Channel.EstablishPublicSession(DBName, DBPassword, logonUserName, logonPC, clientName)
    End Function

    Public Function GetActEnterpriseVersion() As String
        Return Channel.GetActEnterpriseVersion()
    End Function

    Public Function GetDoors(systemIndex As Integer, max As Integer, [next] As Boolean, enabled As Boolean) As DoorValueExt()
        Return Channel.GetDoors(systemIndex, max, [next], enabled)
    End Function

    Public Function GetTimeZone(timezone As Integer, order As Boolean) As TimeZoneValue
        Return Channel.GetTimeZone(timezone, order)
    End Function

    ''' <summary>
    ''' The time is sent as given; this class does no time-zone conversion on any Date argument.
    ''' </summary>
    Public Function ManualLogin(user As Integer, time As Date) As Boolean
        Return Channel.ManualLogin(user, time)
    End Function

    Public Function ManualLogout(user As Integer, time As Date) As Boolean
        Return Channel.ManualLogout(user, time)
    End Function

    Public Sub RegisterForLogEvents(ClientName As String)
        Channel.RegisterForLogEvents(ClientName)
    End Sub

    Public Sub UnRegisterForLogEvents(ClientName As String)
        Channel.UnRegisterForLogEvents(ClientName)
    End Sub

    Public Function GetLogsOfUserTracking(type As UInteger, startWhen As Date, endWhen As Date, doorGroup As Integer, perimeter As Boolean, antipassback As Boolean, userGroup As Integer, monitored As Boolean, enabledUser As Boolean, startUser As Integer, maxCount As Integer, order As Boolean, OptionalUserField As Integer) As UserTrackValueExt()
        Return Channel.GetLogsOfUserTracking(type, startWhen, endWhen, doorGroup, perimeter, antipassback, userGroup, monitored, enabledUser, startUser, maxCount, order, OptionalUserField)
    End Function

    Public Function GetLogsOfGlobalDoor(startWhen As Date, endWhen As Date, GlobalDoor As Integer, start As Integer, maxCount As Integer, order As Boolean) As LogValueExt()
        Return Channel.GetLogsOfGlobalDoor(startWhen, endWhen, GlobalDoor, start, maxCount, order)
    End Function

    Public Function GetUsers(matchers As Dictionary(Of String, String), exactMatchers As Dictionary(Of String, Integer), start As Integer, finish As Integer, maxCount As Integer, order As Boolean, enabled As Boolean, enabledOption As UInteger) As UserValueExt()
        Return Channel.GetUsers(matchers, exactMatchers, start, finish, maxCount, order, enabled, enabledOption)
    End Function

    Public Function GetChunkSize() As Integer
        Return Channel.GetChunkSize()
    End Function

    ' The photo piece numbered chunk; chunk and isLastChunk come back as the service sets them.
    Public Function GetUserPhotoChunk(user As Integer, ByRef chunk As Integer, ByRef isLastChunk As Boolean) As Byte()
        ' The operation takes a single request object, so both ByRef values are copied back from
        ' resp by hand before the photo bytes are returned.
        Dim resp = Channel.GetUserPhotoChunk(New GetUserPhotoChunkRequest(user, chunk, isLastChunk))
        chunk = resp.chunk
        isLastChunk = resp.isLastChunk
        Return resp.GetUserPhotoChunkResult
    End Function

    Public Function GetUserGroups(matchers As Dictionary(Of String, String), start As Integer, maxCount As Integer, order As Boolean) As UserGroupValue()
        Return Channel.GetUserGroups(matchers, start, maxCount, order)
    End Function

    Public Function GetDoorGroups(index As Integer, max As Integer, [next] As Boolean) As DoorGroupValue()
        Return Channel.GetDoorGroups(index, max, [next])
    End Function
End Class
