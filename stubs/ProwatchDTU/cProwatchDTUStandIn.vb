' Stand-in for the access-control server's DTU data-transfer service: SOAP over BasicHttp at
' http://localhost:<port>/ProWatch/DTUService, the part's contract IPwDtuService (006's data contracts, linked here) with
' the operations 006's ProwatchDTUDataManager calls. It answers from its store (companies, badge types, areas with their
' logical devices, logical devices with hardware, clearance codes with their devices, badges with cards, badge blobs,
' area occupants), seeded from a JSON file of those lists, and keeps the reader events it is given. Every call must
' carry the store's Login and Password as HTTP Basic credentials (TransportCredentialOnly); others are refused.
' Its live events (SignalR 2 "PWEventService", 054's cPWEventsHub) are served on the same port under /pwevents/signalr;
' its data changes (cPWDataService, /PWDataService) on a port of their own: a badge given to ChangeBadge replaces the
' one with its BadgeID (or is added) and goes to the subscribers as a change of BADGE.
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports ProwatchDTUDataManagerPlugin.PwDtuServiceReference

Namespace Global.ProwatchDTUStandIn

    Public Class cPwDtuStore
        Public Login, Password As String
        Public Version As New PwStatusGetVersion
        Public Companies As New List(Of PwCompany)
        Public BadgeTypes As New List(Of PwBadgeType)
        Public Areas As New List(Of PwArea)
        Public LogDevices As New List(Of PwLogDev)
        Public ClearCodes As New List(Of PwClearCode)
        Public Badges As New List(Of PwBadge)
        Public Blobs As New List(Of PwBadgeBlobs)
        Public Occupants As New List(Of PwAreaOccupant)
        Public Events As New List(Of PwIssueEvent)
    End Class

    <ServiceContract(Namespace:="http://HoneywellAccess/ProWatch/DTUService", Name:="IPwDtuService")>
    Public Interface IPwDtuService
        <OperationContract> Function GetVersion() As PwStatusGetVersion
        <OperationContract> Function GetCompanies() As PwStatusGetCompanies
        <OperationContract> Function GetBadgeTypes() As PwStatusGetBadgeTypes
        <OperationContract> Function GetAreas(getLogDevData As Boolean) As PwStatusGetAreas
        <OperationContract> Function GetAreaOccupants(areaID As String) As PwStatusGetAreaOcc
        <OperationContract> Function GetLogicalDevicesAll(IncludeLogDevHw As Boolean) As PwStatusGetLogDevices
        <OperationContract> Function GetLogDevsByHWClass(hwClass As String, logicalDevHW As Boolean) As PwStatusGetLogDevices
        <OperationContract> Function GetClearanceCodes() As PwStatusGetClearCodes
        <OperationContract> Function GetClearanceCodesLD(clearCodeID As String) As PwStatusGetClearCodesLD
        <OperationContract> Function QueryBadges(filters As PwFilterBadge(), sorts As PwSortBadge(), getCardData As Boolean) As PwStatusQueryBadges
        <OperationContract> Function QueryBadgesPaging(pageSize As Integer, page As Integer, filters As PwFilterBadge(), sorts As PwSortBadge(), getCardData As Boolean) As PwStatusQueryBadges
        <OperationContract> Function QueryCards(filters As PwFilterCard(), sorts As PwSortCard(), includeCardAccess As Boolean) As PwStatusQueryCards
        <OperationContract> Function GetBadge(badgeID As String, getCardData As Boolean) As PwStatusGetBadge
        <OperationContract> Function GetCard(cardNumber As String) As PwStatusGetCard
        <OperationContract> Function GetBadgePhoto(badgeID As String) As PwStatusGetBlob
        <OperationContract> Function GetBadgesBlobs(pageSize As Integer, page As Integer) As PwStatusGetBadgeBlobs
        <OperationContract> Function IssueReaderEvent(EventMsg As PwIssueEvent) As PwStatus
    End Interface

    Public Class cProwatchDTUStandIn
        Public ReadOnly Store As cPwDtuStore
        Public ReadOnly LiveEvents As New ProwatchDTUDataManagerPlugin.cPWEventsHub
        Public ReadOnly DataChanges As New ProwatchDTUDataManagerPlugin.cPWDataService
        Private m_host As ServiceHost

        Public Sub New(Optional sSeedJson As String = "{}")
            Store = JsonConvert.DeserializeObject(Of cPwDtuStore)(sSeedJson)
        End Sub

        ' iDataChangePort: the data-change service's port (0: not served).
        Public Sub Start(iPort As Integer, Optional iDataChangePort As Integer = 0)
            m_host = New ServiceHost(New cPwDtuService(Store))
            Dim b As New BasicHttpBinding(BasicHttpSecurityMode.TransportCredentialOnly) With {.MaxReceivedMessageSize = Int32.MaxValue}
            b.Security.Transport.ClientCredentialType = HttpClientCredentialType.Basic
            m_host.AddServiceEndpoint(GetType(IPwDtuService), b, "http://localhost:" & iPort & "/ProWatch/DTUService")
            Dim sc As New Description.ServiceCredentials
            sc.UserNameAuthentication.UserNamePasswordValidationMode = ServiceModel.Security.UserNamePasswordValidationMode.Custom
            sc.UserNameAuthentication.CustomUserNamePasswordValidator = New cLoginCheck(Store)
            m_host.Description.Behaviors.Remove(Of Description.ServiceCredentials)()
            m_host.Description.Behaviors.Add(sc)
            m_host.Open()
            LiveEvents.Start("http://*:" & iPort & "/") ' WCF listens on every address of the port
            If iDataChangePort <> 0 Then DataChanges.Start(iDataChangePort)
        End Sub

        Public Sub [Stop]()
            m_host.Abort()
            LiveEvents.Stop()
            DataChanges.Stop()
        End Sub

        ' sBadgeJson: a badge of the store's Badges list, as the seed gives it.
        Public Sub ChangeBadge(sBadgeJson As String)
            Dim b = JsonConvert.DeserializeObject(Of PwBadge)(sBadgeJson)
            Store.Badges.RemoveAll(Function(x) x.BadgeID = b.BadgeID)
            Store.Badges.Add(b)
            DataChanges.Changed("BADGE", b.BadgeID)
        End Sub

        Public Shared Sub Main(args As String())
            Dim host As New cProwatchDTUStandIn(If(args.Length > 1, IO.File.ReadAllText(args(1)), "{}"))
            host.Start(CInt(args(0)), If(args.Length > 2, CInt(args(2)), 0))
            Console.WriteLine("DTU service stand-in on http://localhost:" & args(0) & "/ProWatch/DTUService; Enter stops it.")
            Console.ReadLine()
            host.Stop()
        End Sub
    End Class

    ' Lets a call through only with the store's login as its Basic credentials.
    Public Class cLoginCheck
        Inherits System.IdentityModel.Selectors.UserNamePasswordValidator
        Private ReadOnly m_store As cPwDtuStore

        Public Sub New(store As cPwDtuStore)
            m_store = store
        End Sub

        Public Overrides Sub Validate(sUserName As String, sPassword As String)
            If sUserName <> m_store.Login OrElse sPassword <> m_store.Password Then Throw New FaultException("Invalid login " & sUserName)
        End Sub
    End Class

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
    Public Class cPwDtuService
        Implements IPwDtuService
        Private ReadOnly m_store As cPwDtuStore

        Public Sub New(store As cPwDtuStore)
            m_store = store
        End Sub

        ' A reply with no records fails as the service does: "No records found".
        Private Shared Function Answer(Of T As PwStatus)(st As T, bFound As Boolean) As T
            st.TransStatus = If(bFound, PwStatus.pwTransStatus.Success, PwStatus.pwTransStatus.Fail)
            st.TransStatusText = If(bFound, "", "No records found")
            Return st
        End Function

        Private Shared Function Compare(sValue As String, f As PwFilterBadge) As Boolean
            Return If(f.FilterComparer = pwFilterComparer.StartsWith, If(sValue, "").StartsWith(f.FilterString), sValue = f.FilterString)
        End Function

        Private Function FilteredBadges(filters As PwFilterBadge(), sorts As PwSortBadge()) As List(Of PwBadge)
            Dim lst = m_store.Badges.Where(Function(b) If(filters, {}).All(Function(f) Matches(b, f))).ToList()
            If sorts IsNot Nothing AndAlso sorts.Length > 0 Then lst = lst.OrderBy(Function(b) b.IssueDate).ToList()
            Return lst
        End Function

        Private Shared Function Matches(b As PwBadge, f As PwFilterBadge) As Boolean
            Dim cards = If(b.Cards, {})
            Select Case f.FilterField
                Case pwFilterBadgeField.BadgeLastName : Return Compare(b.LastName, f)
                Case pwFilterBadgeField.BadgeStatusDesc : Return Compare(b.BadgeStatus?.Description, f)
                Case pwFilterBadgeField.CardStatus : Return cards.Any(Function(c) c.CardStatus = f.FilterCardStatus)
                Case pwFilterBadgeField.CardCompanyDesc : Return cards.Any(Function(c) Compare(c.Company?.Description, f))
            End Select
            Return True
        End Function

        Public Function GetVersion() As PwStatusGetVersion Implements IPwDtuService.GetVersion
            ' The version is whatever the seed gave (a new, empty PwStatusGetVersion if the seed
            ' has none), always marked Success, while the real service reports the version of the
            ' server that is running.
            Return Answer(m_store.Version, True)
        End Function

        Public Function GetCompanies() As PwStatusGetCompanies Implements IPwDtuService.GetCompanies
            Return Answer(New PwStatusGetCompanies With {.Companies = m_store.Companies.ToArray()}, True)
        End Function

        Public Function GetBadgeTypes() As PwStatusGetBadgeTypes Implements IPwDtuService.GetBadgeTypes
            Return Answer(New PwStatusGetBadgeTypes With {.BadgeTypes = m_store.BadgeTypes.ToArray()}, True)
        End Function

        Public Function GetAreas(getLogDevData As Boolean) As PwStatusGetAreas Implements IPwDtuService.GetAreas
            Return Answer(New PwStatusGetAreas With {.Areas = m_store.Areas.Select(Function(a) New PwArea With {.AreaID = a.AreaID, .Description = a.Description, .LogDevs = If(getLogDevData, a.LogDevs, Nothing)}).ToArray()}, True)
        End Function

        Public Function GetAreaOccupants(areaID As String) As PwStatusGetAreaOcc Implements IPwDtuService.GetAreaOccupants
            Dim occ = m_store.Occupants.Where(Function(o) o.Area?.AreaID = areaID).ToArray()
            Return Answer(New PwStatusGetAreaOcc With {.Occupants = occ, .OccupancyCount = occ.Length}, True)
        End Function

        Public Function GetLogicalDevicesAll(IncludeLogDevHw As Boolean) As PwStatusGetLogDevices Implements IPwDtuService.GetLogicalDevicesAll
            Return Answer(New PwStatusGetLogDevices With {.LogDevices = m_store.LogDevices.ToArray()}, True)
        End Function

        Public Function GetLogDevsByHWClass(hwClass As String, logicalDevHW As Boolean) As PwStatusGetLogDevices Implements IPwDtuService.GetLogDevsByHWClass
            Return Answer(New PwStatusGetLogDevices With {.LogDevices = m_store.LogDevices.Where(Function(l) l.HWClass?.HWClassID = hwClass OrElse l.HWClass?.Description = hwClass).ToArray()}, True)
        End Function

        Public Function GetClearanceCodes() As PwStatusGetClearCodes Implements IPwDtuService.GetClearanceCodes
            Return Answer(New PwStatusGetClearCodes With {.ClearCodes = m_store.ClearCodes.ToArray()}, True)
        End Function

        Public Function GetClearanceCodesLD(clearCodeID As String) As PwStatusGetClearCodesLD Implements IPwDtuService.GetClearanceCodesLD
            Dim cc = m_store.ClearCodes.FirstOrDefault(Function(c) c.ClearCodeID = clearCodeID)
            Return Answer(New PwStatusGetClearCodesLD With {.LogDevices = If(cc?.LogDevs, {})}, cc IsNot Nothing)
        End Function

        Public Function QueryBadges(filters As PwFilterBadge(), sorts As PwSortBadge(), getCardData As Boolean) As PwStatusQueryBadges Implements IPwDtuService.QueryBadges
            Dim lst = FilteredBadges(filters, sorts)
            Return Answer(New PwStatusQueryBadges With {.Badges = lst.ToArray(), .QueryCount = lst.Count}, True)
        End Function

        Public Function QueryBadgesPaging(pageSize As Integer, page As Integer, filters As PwFilterBadge(), sorts As PwSortBadge(), getCardData As Boolean) As PwStatusQueryBadges Implements IPwDtuService.QueryBadgesPaging
            Dim lst = FilteredBadges(filters, sorts)
            Return Answer(New PwStatusQueryBadges With {.Badges = lst.Skip((page - 1) * pageSize).Take(pageSize).ToArray(), .QueryCount = lst.Count}, True)
        End Function

        Public Function QueryCards(filters As PwFilterCard(), sorts As PwSortCard(), includeCardAccess As Boolean) As PwStatusQueryCards Implements IPwDtuService.QueryCards
            ' The data manager asks for cards changed since a date (CardLastChangeDate >= FilterDate).
            Dim cards = m_store.Badges.SelectMany(Function(b) If(b.Cards, {})).Where(Function(c) If(filters, {}).All(Function(f) f.FilterField <> pwFilterCardField.CardLastChangeDate OrElse c.LastChangeDate >= f.FilterDate)).ToArray()
            Return Answer(New PwStatusQueryCards With {.Cards = cards, .QueryCount = cards.Length}, True)
        End Function

        Public Function GetBadge(badgeID As String, getCardData As Boolean) As PwStatusGetBadge Implements IPwDtuService.GetBadge
            Dim lst = m_store.Badges.Where(Function(b) b.BadgeID = badgeID).ToArray()
            Return Answer(New PwStatusGetBadge With {.BadgeResults = lst, .BadgeCount = lst.Length}, lst.Length > 0)
        End Function

        Public Function GetCard(cardNumber As String) As PwStatusGetCard Implements IPwDtuService.GetCard
            Dim card = m_store.Badges.SelectMany(Function(b) If(b.Cards, {})).FirstOrDefault(Function(c) c.CardNumber = cardNumber)
            Return Answer(New PwStatusGetCard With {.Card = card}, card IsNot Nothing)
        End Function

        Private Function Photo(bb As PwBadgeBlobs) As PwBlob
            Return If(bb?.Blobs, {}).FirstOrDefault(Function(b) b.BlobType?.Description = "Badge Photo")
        End Function

        Public Function GetBadgePhoto(badgeID As String) As PwStatusGetBlob Implements IPwDtuService.GetBadgePhoto
            Dim blob = Photo(m_store.Blobs.FirstOrDefault(Function(bb) bb.BadgeID = badgeID))
            Return Answer(New PwStatusGetBlob With {.BlobValue = blob?.BlobValue}, blob IsNot Nothing)
        End Function

        Public Function GetBadgesBlobs(pageSize As Integer, page As Integer) As PwStatusGetBadgeBlobs Implements IPwDtuService.GetBadgesBlobs
            Dim lst = m_store.Blobs.Skip((page - 1) * pageSize).Take(pageSize).ToArray()
            Return Answer(New PwStatusGetBadgeBlobs With {.BadgeBlobs = lst}, lst.Length > 0)
        End Function

        Public Function IssueReaderEvent(EventMsg As PwIssueEvent) As PwStatus Implements IPwDtuService.IssueReaderEvent
            ' Events for hardware the server does not have are refused.
            Dim bKnown = m_store.LogDevices.Any(Function(l) If(l.LogDevHardware, {}).Any(Function(h) h.HardwareID = EventMsg.HardwareID))
            If bKnown Then m_store.Events.Add(EventMsg)
            Return Answer(New PwStatus, bKnown)
        End Function
    End Class

End Namespace
