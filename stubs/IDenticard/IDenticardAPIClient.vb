' Stand-in for the IDenticard PremiSys API client SDK (IDenticard.APIClient: Query/Data/Transaction services,
' ServiceUrlHelper, the data contracts) that 044_PremiSysDataManagerPlugin calls, with just the called members. The
' "server" is a cIDenticardServer store in this process, started under a host name; each service answers from the
' store of the host its URL names, and a host with no started store is unreachable.
Imports System.Runtime.Serialization
Imports IDenticard.API.Enums
Imports IDenticard.API.Objects
Imports IDenticard.Common.DataContracts
Imports IDenticard.APIClient.TransactionAPI

Namespace IDenticard.API.Enums
    Public Enum AccessObjectType
        none = 0
        access_zone = 1
        access_timezone = 2
    End Enum

    Public Enum UserValidationResult
        Valid = 0
        InvalidUser = 1
    End Enum
End Namespace

Namespace IDenticard.API.Objects
    Public Class Node
        Public NodeId As Short
        Public Name As String
    End Class

    Public Class Door
        Public Node As New Node
        Public ReaderReaderId, AltReaderReaderId, AntiPassbackAreaInId, AntiPassbackAreaToId As Short?
    End Class

    Public Class TimeZoneInterval
        Public StartTime, EndTime As Date?
        Public Days As New List(Of DayOfWeek)
        Public Enable As Boolean = True
    End Class
End Namespace

Namespace IDenticard.Common.DataContracts
    Public Class IDCardHolder
        Public CardHolderID As Integer
        Public FirstName, LastName, MI, EmailAddress, HomePhone, MobilePhone, EmployeeNumber, Address, City, PostalCode As String
        Public StartDate, EndDate As Date?
    End Class

    Public Class IDAccessGroup
        Public AccessGroupID, SiteID As Integer
        Public Name As String
    End Class
End Namespace

Namespace IDenticard.APIClient.TransactionAPI
    <DataContract> Public Class CardholderDetails
        <DataMember> Public CardholderId As Integer
        <DataMember> Public CardNumber As Long
        <DataMember> Public FirstName, LastName As String
    End Class

    <DataContract> Public Class TransactionDetails
        <DataMember> Public Property Cardholder As CardholderDetails
        <DataMember> Public Property SourceID As String
        <DataMember> Public Property SourceName As String
        <DataMember> Public Property Description As String
        <DataMember> Public Property TransactionTime As Date
        <DataMember> Public Property GmtTime As Date
    End Class

    Public Class TransactionCallback
        Public Event TransactionEvent(transaction As TransactionDetails, timestamp As Date)
        Friend Sub Raise(t As TransactionDetails)
            RaiseEvent TransactionEvent(t, Date.Now)
        End Sub
    End Class
End Namespace

Namespace IDenticard.APIClient

    ' What one PremiSys server holds. Cards: Cardholder_Card rows (CardHolderID, Card_Number, IssueDate,
    ' DeactivationDate, IsPrimary); Photos: Cardholders rows (CardHolderID, photo, PhotoShare).
    Public Class cIDenticardServer
        Private Shared ReadOnly s_dicRunning As New Dictionary(Of String, cIDenticardServer)(StringComparer.OrdinalIgnoreCase)
        Public Logins As New Dictionary(Of String, String)
        Public CardHolders As New List(Of IDCardHolder), AccessGroups As New List(Of IDAccessGroup)
        Public CardGroups As New List(Of Tuple(Of Integer, Long, Integer))
        Public Zones As New Dictionary(Of Short, String), TimeZones As New Dictionary(Of Short, String), Readers As New Dictionary(Of Short, String)
        Public Doors As New Dictionary(Of Short, Door), Intervals As New Dictionary(Of Short, TimeZoneInterval), TimeZoneIntervals As New Dictionary(Of Short, List(Of Short))
        Public ReadOnly Full As New DataSet
        Friend ReadOnly Subscribers As New List(Of TransactionCallback)

        Public Sub New()
            Full.Tables.Add("Cardholders").Columns.AddRange({New DataColumn("CardHolderID", GetType(Integer)), New DataColumn("photo", GetType(Byte())), New DataColumn("PhotoShare", GetType(String))})
            Full.Tables.Add("Cardholder_Card").Columns.AddRange({New DataColumn("CardHolderID", GetType(Integer)), New DataColumn("Card_Number", GetType(String)), New DataColumn("IssueDate", GetType(Date)), New DataColumn("DeactivationDate", GetType(Date)), New DataColumn("IsPrimary", GetType(Boolean))})
        End Sub

        Public Sub Start(sHost As String)
            SyncLock s_dicRunning
                s_dicRunning(sHost) = Me
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock s_dicRunning
                For Each k In s_dicRunning.Where(Function(kv) kv.Value Is Me).Select(Function(kv) kv.Key).ToList()
                    s_dicRunning.Remove(k)
                Next
            End SyncLock
        End Sub

        ' A card transaction at a reader, handed to every subscriber.
        Public Sub AddTransaction(t As TransactionDetails)
            For Each cb In Subscribers.ToList()
                cb.Raise(t)
            Next
        End Sub

        Friend Shared Function ForUrl(sUrl As String) As cIDenticardServer
            SyncLock s_dicRunning
                Dim srv As cIDenticardServer = Nothing
                If sUrl Is Nothing OrElse Not s_dicRunning.TryGetValue(New Uri(sUrl).Host, srv) Then Throw New ServiceModel.EndpointNotFoundException("No PremiSys server listening at " & sUrl)
                Return srv
            End SyncLock
        End Function

        Friend Sub Check(sUser As String, sPassword As String)
            Dim sPw As String = Nothing
            If Not Logins.TryGetValue(sUser, sPw) OrElse sPw <> sPassword Then Throw New UnauthorizedAccessException("Invalid user " & sUser)
        End Sub
    End Class

    Public Class ServiceUrlHelper
        Private ReadOnly m_sServer As String
        Public Sub New(sServer As String)
            m_sServer = sServer
        End Sub
        Public Function QueryApiUrl(iPort As Integer) As String
            Return "https://" & m_sServer & ":" & iPort & "/QueryAPI"
        End Function
        Public Function DataApiUrl(iPort As Integer) As String
            Return "https://" & m_sServer & ":" & iPort & "/DataAPI"
        End Function
        Public Function TransactionApiUrl(iPort As Integer) As String
            Return "https://" & m_sServer & ":" & iPort & "/TransactionAPI"
        End Function
    End Class

    Public Class QueryService
        Public Shared ReadOnly Property Instance As New QueryService
        Private m_sUrl As String

        Public Sub InitQueryAPIClient(sEndpointName As String, sUrl As String)
            m_sUrl = sUrl
        End Sub

        Private Function Srv(sUser As String, sPassword As String) As cIDenticardServer
            Srv = cIDenticardServer.ForUrl(m_sUrl)
            Srv.Check(sUser, sPassword)
        End Function

        Public Function ValidateUser(sUser As String, sPassword As String) As UserValidationResult
            Dim sPw As String = Nothing
            Return If(cIDenticardServer.ForUrl(m_sUrl).Logins.TryGetValue(sUser, sPw) AndAlso sPw = sPassword, UserValidationResult.Valid, UserValidationResult.InvalidUser)
        End Function

        Public Function EnumerateTypeObjects(sUser As String, sPassword As String, eType As AccessObjectType) As Dictionary(Of Short, String)
            Dim s = Srv(sUser, sPassword)
            Return New Dictionary(Of Short, String)(If(eType = AccessObjectType.access_zone, s.Zones, If(eType = AccessObjectType.access_timezone, s.TimeZones, New Dictionary(Of Short, String))))
        End Function

        Public Function DoorEnumerate(sUser As String, sPassword As String) As Dictionary(Of Short, String)
            Return Srv(sUser, sPassword).Doors.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.Node.Name)
        End Function

        Public Function DoorRead(sUser As String, sPassword As String, iDoor As Short) As Door
            Return Srv(sUser, sPassword).Doors(iDoor)
        End Function

        Public Function ReaderEnumerate(sUser As String, sPassword As String) As Dictionary(Of Short, String)
            Return New Dictionary(Of Short, String)(Srv(sUser, sPassword).Readers)
        End Function

        Public Function EnumerateIntervalsForTimeZone(sUser As String, sPassword As String, iTimeZone As Short) As Dictionary(Of Short, String)
            Dim s = Srv(sUser, sPassword), lst As List(Of Short) = Nothing
            If Not s.TimeZoneIntervals.TryGetValue(iTimeZone, lst) Then lst = New List(Of Short)
            Return lst.ToDictionary(Function(i) i, Function(i) s.TimeZones(iTimeZone) & " " & i)
        End Function

        Public Function TimeZoneIntervalRead(sUser As String, sPassword As String, iInterval As Short) As TimeZoneInterval
            Return Srv(sUser, sPassword).Intervals(iInterval)
        End Function
    End Class

    Public Class DataService
        Public Shared ReadOnly Property Instance As New DataService
        Private m_sUrl As String

        Public Sub InitDataAPIClient(sEndpointName As String, sUrl As String)
            m_sUrl = sUrl
        End Sub

        Private Function Srv(sUser As String, sPassword As String) As cIDenticardServer
            Srv = cIDenticardServer.ForUrl(m_sUrl)
            Srv.Check(sUser, sPassword)
        End Function

        Public Function EnumerateAccessGroups(sUser As String, sPassword As String) As List(Of IDAccessGroup)
            Return Srv(sUser, sPassword).AccessGroups.ToList()
        End Function

        ' The groups a cardholder's card is in (CardGroups: cardholder, card number, group id).
        Public Function EnumerateAccessGroupsPerCardHolder(sUser As String, sPassword As String, iCardHolder As Integer, iCard As Integer) As List(Of IDAccessGroup)
            Dim s = Srv(sUser, sPassword)
            Return s.AccessGroups.Where(Function(g) s.CardGroups.Contains(Tuple.Create(iCardHolder, CLng(iCard), g.AccessGroupID))).ToList()
        End Function

        ' The list form carries only id and names, as the SDK's enumeration does.
        Public Function EnumerateCardHolders(sUser As String, sPassword As String) As List(Of IDCardHolder)
            Return Srv(sUser, sPassword).CardHolders.Select(Function(c) New IDCardHolder With {.CardHolderID = c.CardHolderID, .FirstName = c.FirstName, .LastName = c.LastName}).ToList()
        End Function

        Public Function RetrieveCardholderByCardHolderID(sUser As String, sPassword As String, iCardHolder As Integer) As IDCardHolder
            Return Srv(sUser, sPassword).CardHolders.FirstOrDefault(Function(c) c.CardHolderID = iCardHolder)
        End Function

        Public Function RetrieveFullCardHolderDataByCardHolderId(sUser As String, sPassword As String, iCardHolder As Integer) As DataSet
            Dim ds = Srv(sUser, sPassword).Full.Clone()
            For Each dt As DataTable In Srv(sUser, sPassword).Full.Tables
                For Each r In dt.Select("CardHolderID = " & iCardHolder)
                    ds.Tables(dt.TableName).ImportRow(r)
                Next
            Next
            Return ds
        End Function
    End Class

    Public Class TransactionService
        Public Shared ReadOnly Property Instance As New TransactionService
        Public Property HostAddress As String
        Public ReadOnly Property Callback As New TransactionCallback

        Public Sub Subscribe(sUser As String, sPassword As String)
            Dim s = cIDenticardServer.ForUrl(HostAddress)
            s.Check(sUser, sPassword)
            If Not s.Subscribers.Contains(Callback) Then s.Subscribers.Add(Callback)
        End Sub

        Public Sub Unsubscribe()
            cIDenticardServer.ForUrl(HostAddress).Subscribers.Remove(Callback)
        End Sub
    End Class
End Namespace
