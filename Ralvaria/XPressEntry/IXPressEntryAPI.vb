' Declares the WCF contracts through which clients, the host's own web services and in-process
' code talk to the XPressEntry service host. IXPressEntryAPI is the root contract: it inherits the
' common, muster and v2 contracts, requires sessions, and names IXPressEntryAPICallbacks as the
' duplex channel for pushing notifications back. Only members marked OperationContract become
' operations. Members without it are reachable only by code holding the implementing object
' directly, including those that take DbConnection, DbTransaction, Type or CancellationTokenProxy
' arguments, those that return Task, and all events. Many notifications share a name and parameter
' list across a service operation, a one-way callback and an event.
Imports System.ServiceModel
Imports System.Data.Common
Imports Ralvaria.Cancellation
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Namespace Global.XPressEntry

    ' Contracts the callback contract carries for event and RFID clients. Their operations are declared on
    ' IXPressEntryAPICallbacks itself: Mono's WCF dispatches no operation of an inherited callback interface,
    ' and hosts no service whose callback contract has no ServiceContract among its bases.
    <ServiceContract>
    Public Interface IXPressEntryEventsCallbacks
    End Interface

    <ServiceContract>
    Public Interface IRalvariaRFIDCallbacks
    End Interface

    ''' <summary>
    ''' Inherited by IXPressEntryCommonAPI, so its operations also end up in IXPressEntryAPI's
    ''' contract and share its single operation-name space.
    ''' </summary>
    <ServiceContract>
    Public Interface IXPressEntryHealthCheck
        ''' <summary>
        ''' A ByRef parameter in a WCF operation travels in both the request and the reply, so sErr
        ''' comes back to a remote caller alongside the DataTable.
        ''' </summary>
        <OperationContract> Function GetActivityFormFields(bRetrieveDeletedAtForms As Boolean, ByRef sErr As String) As DataTable
        ''' <summary>
        ''' VB optional defaults are compile-time only. The -1 and False values reach the service
        ''' only from VB callers bound to this interface; a message that omits a parameter
        ''' deserializes it as the type default, 0 or False, not -1. Note that dtTo comes before
        ''' dtFrom, so positional callers must pass the end date first.
        ''' </summary>
        <OperationContract> Function GetHealthCheckHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As Date, dtFrom As Date, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable
    End Interface

    ''' <summary>
    ''' Inherited by IXPressEntryAPI, so these operations are exposed through the root contract's
    ''' endpoint.
    ''' </summary>
    <ServiceContract>
    Public Interface IXPressEntryMusterAPI
        <OperationContract> Function GetMusterActivities(iMusterSiteID As Integer, dMoreRecentThan As Date, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData)
        <OperationContract> Function GetMusters(ByRef sErr As String) As List(Of MusterData)
    End Interface

    ''' <summary>
    ''' Inherited only by IXPressEntryAPI, not by IXPressEntryCommonAPI, so callers typed as the
    ''' common contract cannot reach these two operations.
    ''' </summary>
    <ServiceContract>
    Public Interface IXPressEntryAPICommonAPIv2
        ''' <summary>
        ''' mvd is ByRef, so the caller's reference is replaced by the copy returned in the reply;
        ''' over the wire that is a new instance, not the one passed in. The Boolean reports success
        ''' and sErr carries the reason.
        ''' </summary>
        <OperationContract> Function GetMapViewSummary(ByRef mvd As MapViewSummaryData, ByRef sErr As String) As Boolean
        <OperationContract> Function GetMapViewSummaries(iMapViewID As Integer, ByRef sErr As String) As List(Of MapViewSummaryData)
    End Interface

    ' The callback contract of IXPressEntryAPI; the service host implements it too, to hear its own notifications in-process.
    Public Interface IXPressEntryAPICallbacks
        Inherits IXPressEntryEventsCallbacks, IRalvariaRFIDCallbacks
        ''' <summary>
        ''' One-way operations must be Subs with no ByRef parameters, since no reply message exists
        ''' to carry them back. The service does not wait for the client to process the call, and a
        ''' client-side failure is not reported back to it.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub EventModified(iEventID As Integer)
        <OperationContract(IsOneWay:=True)> Sub UpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer)
        <OperationContract(IsOneWay:=True)> Sub UpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
        <OperationContract(IsOneWay:=True)> Sub UpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentINdex As Integer)
        <OperationContract(IsOneWay:=True)> Sub ActivityCreatedCallback(lst As List(Of ActivityData))
        ''' <summary>
        ''' The list is declared as BaseData, so each element's runtime subtype must be known to the
        ''' data contract serializer, or that callback fails to serialize.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub DataObjectsChangedCallBack(lst As List(Of BaseData))
        <OperationContract(IsOneWay:=True)> Sub DataObjectsDeletedCallBack(lst As List(Of BaseData))
        <OperationContract(IsOneWay:=True)> Sub ClearHTTPServiceCache()
        <OperationContract(IsOneWay:=True)> Sub DumpHTTPServiceCache(sTable As String)
        <OperationContract(IsOneWay:=True)> Sub SetDebugHTTPCacheForTable(sTable As String, iLevel As Integer, bEnabled As Boolean)
        <OperationContract(IsOneWay:=True)> Sub DataObjectsUpdated(lst As List(Of BaseData))
        <OperationContract(IsOneWay:=True)> Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData))
        <OperationContract(IsOneWay:=True)> Sub OnUserHistoryClicked(filterString As String)
        <OperationContract(IsOneWay:=True)> Sub OnShowErrorMessage(smsg As String)
        <OperationContract(IsOneWay:=True)> Sub AlarmUpdatedCallback(lst As List(Of AlarmActivityData))
        ''' <summary>
        ''' No OperationContract and live DbConnection and DbTransaction arguments, so this runs
        ''' only when the object is called in-process. It differs in parameters from
        ''' IXPressEntryCommonAPI.SaveReaderGPSLocation, so an implementer of both needs two
        ''' members.
        ''' </summary>
        Function SaveReaderGPSLocation(iReaderID As Integer, sLocationLatLng As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        <OperationContract(IsOneWay:=True)> Sub ReaderLocationUpdatedCallback(readerLocationData As ReaderLocationData)
        ''' <summary>
        ''' In-process only, like SaveReaderGPSLocation above. The caller supplies an open
        ''' connection and, optionally, a transaction, so the write joins the caller's unit of work.
        ''' </summary>
        Function SaveUserAccessCount(iUserID As Integer, iPolyTable As Integer, iPolyID As Integer, iCount As Integer, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        <OperationContract(IsOneWay:=True)> Sub AlarmCreatedCallback(alarmData As AlarmActivityData)
        <OperationContract(IsOneWay:=True)> Sub UserZoneChanged(lstULZ As List(Of UserLastZoneData))
        <OperationContract(IsOneWay:=True)> Sub MessageToClients(smsg As String)
        ''' <summary>
        ''' Has the same parameters as DataManagerLoggedEvent below and as the service-side
        ''' DataManagerLoggedEvent2 and OnDataManagerLoggedEvent event. The LOG_TYPE enum value
        ''' crosses the wire as part of the message.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub LoggedEventCallbackToClients(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)
        <OperationContract(IsOneWay:=True)> Sub DataManagerLoggedEvent(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)
        <OperationContract(IsOneWay:=True)> Sub LetsEncryptCallbackToClients(sEvent As String, lvl As LOG_TYPE)
        <OperationContract(IsOneWay:=True)> Sub LetsEncryptLoggedEvent(sEvent As String, lvl As LOG_TYPE)
        <OperationContract(IsOneWay:=True)> Sub ZoneOccupanciesChanged()
        <OperationContract(IsOneWay:=True)> Sub ServerLogActivity(lstLM As List(Of LogEntry))
        <OperationContract(IsOneWay:=True)> Sub ReaderStreamConnected(rData As ReaderData)
        ''' <summary>
        ''' One-way here, whereas the same-named operation on IXPressEntryAPI is request-reply, so a
        ''' client that calls the service waits while the service's own push to clients does not.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub ReaderStreamDisconnected(rData As ReaderData)
        <OperationContract(IsOneWay:=True)> Sub ReaderDoorChanged(r As ReaderData)
        <OperationContract(IsOneWay:=True)> Sub ReaderChanged(r As ReaderData)
        <OperationContract(IsOneWay:=True)> Sub ReaderSetupOccurred(rdr As ReaderData)
        <OperationContract(IsOneWay:=True)> Sub HandheldSetupNumberDevicesChanged(iCount As Integer)
        <OperationContract(IsOneWay:=True)> Sub SyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bupdatedone As Boolean)
        ''' <summary>
        ''' A Hashtable is serialized with Object keys and values, so every runtime type stored in
        ''' it must also be resolvable by the serializer.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable)
        <OperationContract(IsOneWay:=True)> Sub SettingsSaved(settings As cSettingsVariables)
        <OperationContract(IsOneWay:=True)> Sub UDFsUpdated(lUDFs As List(Of UDFData))
        <OperationContract(IsOneWay:=True)> Sub AlertEvents(lstAlerts As List(Of AlertData), iQueueCount As Integer)
        <OperationContract(IsOneWay:=True)> Sub ReaderStatusChanged(lst As List(Of ReaderStatusData))
        <OperationContract(IsOneWay:=True)> Sub NewHealthCheckActivity()
        ''' <summary>
        ''' Events are not operations and never cross the wire. They reach only handlers attached to
        ''' the implementing object in-process; ActivityCreated through AlarmUpdated pair with the
        ''' callbacks ActivityCreatedCallback through AlarmUpdatedCallback above.
        ''' </summary>
        Event ActivityCreated(lst As List(Of ActivityData))
        Event DataObjectsChanged(lst As List(Of BaseData))
        Event DataObjectsDeleted(lst As List(Of BaseData))
        Event ReaderLocationUpdated(readerLocationData As ReaderLocationData)
        Event AlarmCreated(alarmData As AlarmActivityData)
        Event AlarmUpdated(lst As List(Of AlarmActivityData))
    End Interface

    ' The calls the service host offers to its own HTTP/web services and to in-process callers. It does not
    ' inherit the callback contract: a service contract that does cannot be hosted under Mono.
    <ServiceContract>
    Public Interface IXPressEntryCommonAPI
        Inherits IXPressEntryHealthCheck, IDisposable
        ''' <summary>
        ''' No OperationContract and it takes a cDb instance, so it is callable only in-process.
        ''' </summary>
        Sub EnableOrUpdateAlertQueueManager(db As cDb)
        <OperationContract> Sub DataManagerActualSendActivitiesIfAvailable()
        ''' <summary>
        ''' Takes the same filter arguments as GetBadgeActivityDataTable below. One yields typed
        ''' ActivityData objects, the other a DataTable. Both have differently named overloads on
        ''' IXPressEntryAPI.
        ''' </summary>
        <OperationContract> Function GetBadgeActivity(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As List(Of ActivityData)
        <OperationContract> Function GetBadgeActivityDataTable(filterType As ApplicationDataTypes, lstFilterIDS As List(Of Integer), sFilterText As String, dMoreRecentThan As Date, iLimit As Integer, iOffset As Integer, ByRef sErr As String) As DataTable
        <OperationContract> Function GetTempBadges(ByRef sErr As String) As DataTable
        <OperationContract> Function SetTempBadgeToUser(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function GetNextBadge() As String
        <OperationContract> Function GetDataObject(t As ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData
        <OperationContract> Function GetDataObjectByExternalID(t As ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As BaseData
        ''' <summary>
        ''' o is ByRef, so after the call the caller's variable holds the object returned in the
        ''' reply. A remote caller must re-read values from o rather than from the instance it sent.
        ''' </summary>
        <OperationContract> Function UpdateOrCreateDataObject(ByRef o As BaseData, ByRef sErr As String) As Boolean
        <OperationContract> Function GetCompanies(ByRef sErr As String) As List(Of CompanyData)
        <OperationContract> Function GetGroups(ByRef sErr As String) As List(Of GroupData)
        <OperationContract> Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData)
        <OperationContract> Function GetUsersForGroups(lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData)
        <OperationContract> Function GetZones(ByRef sErr As String) As List(Of ZoneData)
        <OperationContract> Function ListEventActivities(iEventID As Integer, ByRef sErr As String) As DataTable
        <OperationContract> Function ListSpecificEventActivities(lst As List(Of Integer), ByRef sErr As String) As DataTable
        <OperationContract> Function GetQuestionnaireHistory(lstActFormID As List(Of Integer), ByRef sErr As String, dtTo As Date, dtFrom As Date, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable
        <OperationContract> Sub NewQuestionnaireActivity()
        ''' <summary>
        ''' Type cannot be carried by the data contract, and the optional connection is a live
        ''' object, so this is an in-process helper only.
        ''' </summary>
        Function GetCount(t1 As Type, fieldName As String, sWhere As String, ByRef sErr As String, Optional conn As DbConnection = Nothing) As Integer
        <OperationContract> Function GetPictures(lstUserIds As List(Of Integer), lstPictureIds As List(Of Integer), bPicture As Boolean, bThumbnail As Boolean, bTiny As Boolean, ByRef sErr As String) As List(Of PictureData)
        Function SaveReaderGPSLocation(iReaderID As Integer, sLocationLatLng As String, dtTimestamp As Date, conn As DbConnection, trans As DbTransaction, ByRef locationOut As ReaderLocationData, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' Not an operation, so the CancellationTokenProxy never crosses the wire. It widens to a
        ''' CancellationToken, and passing Nothing yields CancellationToken.None, which never
        ''' cancels.
        ''' </summary>
        Function AsyncGetDataObject(XPEType As ApplicationDataTypes, iXPressEntryID As Integer, cancellationToken As CancellationTokenProxy) As Task(Of BaseData)
        <OperationContract> Function GetIDScanLicenseCount(ByRef sErr As String) As Integer
        <OperationContract> Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData)
        <OperationContract> Function GetReadersForTreeview(ByRef sErr As String) As List(Of ReaderData)
        <OperationContract> Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData)
        <OperationContract> Function GetAllDoors(ByRef sErr As String) As List(Of DoorData)
        <OperationContract> Function UpdateAlarms(bAcknowledge As Boolean, lstAlarmIDs As List(Of Integer)) As Boolean
        <OperationContract> Function GetLoggedInRole() As LoggedInUserRoleData
        <OperationContract> Function GetSettingsData() As SettingsData
        ''' <summary>
        ''' Returns an Integer, while sReaderName is ByRef and also comes back in the reply, so the
        ''' caller gets two results from one call.
        ''' </summary>
        <OperationContract> Function FindOrCreateClientReader(sComputerName As String, sGuid As String, ByRef sReaderName As String) As Integer
        <OperationContract> Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean
        <OperationContract> Function GetBadgePrintingDatatable(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As DataTable
        <OperationContract> Sub SilentPing()
        <OperationContract> Function StartServerAndClasses(ByRef sErr As String) As Boolean
        ''' <summary>
        ''' sFullData comes after ByRef sErr in the parameter order, so positional callers must pass
        ''' the error variable before the full-data string.
        ''' </summary>
        <OperationContract> Function EnterExitUser(iUserID As Integer, sUserName As String, iBadgeID As Integer, sBadgeNo As String, bAccessGranted As Boolean, iReaderID As Integer, iDoorID As Integer, dtTimestamp As Date, bEntryDirection As Boolean, ByRef actRet As BadgeActivityData, sMessage As String, iOccupants As Integer, sDestination As String, sCompany As String, ByRef sErr As String, sFullData As String) As Boolean
        ''' <summary>
        ''' sErr is Optional ByRef here. A VB caller that omits it passes a temporary, so the error
        ''' text is discarded. Over WCF the reply still carries it.
        ''' </summary>
        <OperationContract> Function GetAlerts(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of AlertData)
        <OperationContract> Function GetAlarms(searchFilter As SearchFilterData, Optional ByRef sErr As String = "") As List(Of AlarmActivityData)
        <OperationContract> Function GetAlarmsCount(bTotal As Boolean, searchFilter As SearchFilterData, Optional ByRef sErr As String = "") As Integer
        ''' <summary>
        ''' iBadgeId is an optional ByRef that defaults to -1 for VB callers. A remote reply still
        ''' returns whatever value the service assigns.
        ''' </summary>
        <OperationContract> Function SaveOrUpdateBadge(badgeData As BadgeData, Optional ByRef sErr As String = "", Optional bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean
        <OperationContract> Function UpdateAlerts(Optional bAcknowledge As Boolean = True, Optional iID As Integer = -1) As Boolean
        ''' <summary>
        ''' Returns a Stream and has no OperationContract, so only in-process callers can use it.
        ''' </summary>
        Function HTTPServerSSLPostOrGet(sURL As String) As System.IO.Stream
        ''' <summary>
        ''' A Byte() result is carried in the message as base64 text, which makes it roughly a third
        ''' larger on the wire.
        ''' </summary>
        <OperationContract> Function GetBody() As Byte()
        ''' <summary>
        ''' Takes a live connection and transaction, so it is in-process only. sErr is optional, so
        ''' VB callers may omit it and lose the error text.
        ''' </summary>
        Function SaveUserOccupancy(ulz As UserLastZoneData, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Function SaveVerifyActivity(sBadgeNo As String, iUserID As Integer, bAccessGranted As Boolean, iReaderID As Integer, sUnixTimeStamp As String, iZoneID As Integer, sNotes As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "", Optional sFullData As String = "") As Boolean
        <OperationContract> Sub UpdateSplashStatus(sMsg As String)
        <OperationContract> Sub UpdateCachedVersionsResponse()
        <OperationContract> Sub RunStartupImportIfRequired()
        ''' <summary>
        ''' This name also exists as a Sub on IXPressEntryAPI, which renames that one to
        ''' CancelMuster1. WCF requires operation names to be unique across a contract and all the
        ''' contracts it inherits, and hosting fails otherwise.
        ''' </summary>
        <OperationContract> Function CancelMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' The FinishMuster overload on IXPressEntryAPI has no OperationContract, so it needs no
        ''' distinct operation name. Only this one is exposed remotely.
        ''' </summary>
        <OperationContract> Function FinishMuster(iMusterSiteID As Integer, iExistingMusterID As Integer, sMusterName As String, sMusterDescription As String, bExisting As Boolean, ByRef sErr As String) As Boolean
        <OperationContract> Sub MusterFinishedByHTTPServer(iMusterID As Integer)
        <OperationContract> Function ResetMuster(iMusterSiteID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function MusterUsers(lMusterActivities As List(Of MusterActivityData), ByRef sErr As String) As Boolean
        <OperationContract> Function ExitUser(iUserID As Integer, iReaderID As Integer, sReason As String, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' Many parameters are ByRef, so callers must pass variables rather than literals for
        ''' iDoorID through alarmAct. This in-process method can hand back resolved values, such as
        ''' the door and user, along with alarmAct.
        ''' </summary>
        Function SaveAlarmActivity(iAlarmType As AlarmType, iAlarmSourceType As AlarmSourceType, sSource As String, iReaderID As Integer, ByRef iDoorID As Integer, ByRef iUserID As Integer, ByRef iEnterExit As Integer, sTimestamp As String, ByRef sDescription As String, ByRef sGpsLocation As String, ByRef sFullData As String, ByRef alarmAct As AlarmActivityData, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, Optional ByRef iInsertedActivityID As Integer = -1) As Boolean
        <OperationContract> Sub SettingsUpdated(proSettings As cSettingsVariables)
        <OperationContract> Sub DataManagerLoggedEvent2(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)
        <OperationContract> Sub LetsEncryptLoggedEventService(sEvent As String, lvl As LOG_TYPE)
        ''' <summary>
        ''' In-process only: the list type belongs to the SMS library and is not part of the data
        ''' contract.
        ''' </summary>
        Sub TwilioXPressEntryMessageHandler(lst As List(Of Twilio.SMSMessage))
    End Interface

    ''' <summary>
    ''' SessionMode.Required forces a session-capable binding, which duplex callbacks need anyway.
    ''' Each client's callback channel belongs to its session, so SubscribeClient and
    ''' UnsubscribeClient take no callback argument.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IXPressEntryAPICallbacks), SessionMode:=SessionMode.Required)>
    Public Interface IXPressEntryAPI
        Inherits IXPressEntryCommonAPI, IXPressEntryMusterAPI, IXPressEntryAPICommonAPIv2
        <OperationContract> Function GetMissingMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData)
        <OperationContract> Function GetMusterActivity(dMoreRecentThan As Date, iMusterSite As Integer, Optional sWhere As String = "", Optional iRecordLimit As Integer = 200, Optional bShowImages As Boolean = False) As DataTable
        <OperationContract> Function GetScannedMusterUsers(iMusterSiteID As Integer, sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of MusterActivityData)
        ''' <summary>
        ''' Not an operation. The optional connection and transaction let in-process callers run it
        ''' inside their own unit of work, and iExistingMusterID is ByRef so the method can hand an
        ''' ID back.
        ''' </summary>
        Overloads Sub FinishMuster(iMusterSiteID As Integer, sName As String, sDesc As String, bExisting As Boolean, ByRef iExistingMusterID As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)
        ''' <summary>
        ''' Renamed to CancelMuster1 so that it does not clash with the inherited Function
        ''' CancelMuster operation. A client proxy sees it under that name.
        ''' </summary>
        <OperationContract(Name:="CancelMuster1")> Overloads Sub CancelMuster(iMusterSiteID As Integer)
        <OperationContract> Function GetScannedCount(iMusterSiteID As Integer) As Integer
        <OperationContract> Function GetUnscannedCount(iMusterSiteID As Integer) As Integer
        <OperationContract> Function GetMusterCounts(iMusterSiteID As Integer, ByRef iScannedCount As Integer, ByRef iMissingCount As Integer, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' An in-process helper with a long positional list. The optional ByRef iBadgeID and
        ''' iAlternateBadgeID default to -1 and can carry back the badge IDs.
        ''' </summary>
        Function CreateOrUpdateGuestUser(bNewRecord As Boolean, ByRef iUserID As Integer, sFirst As String, sLast As String, sMiddle As String, sRoleID As String, sGroupID As String, sCompanyID As String, sBadgeNo As String, sAlternateBadgeNo As String, sEmployeeNo As String, sB64Pic As String, sIDImage As String, ByRef sErr As String, salutation As String, gender As String, title As String, email As String, address1 As String, address2 As String, city As String, state As String, zip As String, telephone1 As String, telephone2 As String, badge_type As String, company_name As String, raw_scan As String, TemplateType As String, FP1Template As String, FP2Template As String, FP1Image As String, FP2Image As String, is_visitor As Boolean, host_id As Integer, sStartDate As String, sEndDate As String, nda_signed As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef iBadgeID As Integer = -1, Optional ByRef iAlternateBadgeID As Integer = -1) As Boolean
        <OperationContract> Function AddVisitorToUser(iUserID As Integer, sFirstName As String, sLastName As String, iBadgeID As Integer, ByRef v As VisitorData, ByRef sErr As String) As Boolean
        <OperationContract> Function DeleteVisitor(iVisitorID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function BuildReaderSetupData(iReaderID As Integer, Optional ByRef sQRDecoded As String = "") As String
        <OperationContract> Function CreateReader(rdr As ReaderData, bCreateDoor As Boolean, ByRef iReaderID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function FindOrCreateDoor(sName As String, sErr As String) As DoorData
        <OperationContract> Function FindDataObjects(tName As ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String) As List(Of BaseData)
        <OperationContract> Function RestoreDataObject(XPEType As ApplicationDataTypes, bd As BaseData, ByRef sErr As String) As Boolean
        <OperationContract> Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData)
        <OperationContract> Sub DownloadSMSDataNow()
        <OperationContract> Function DeleteEvent(iEventID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function DeleteEventActivities(lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean
        <OperationContract> Function ListEvents(sSearchVal As String, bIncludeArchived As Boolean, bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData)
        <OperationContract> Function LoadEvent(iEventID As Integer, ByRef sErr As String) As EventData
        <OperationContract> Function SaveEvent(ByRef ev As EventData, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' Returns a Task and is not an operation, so it can only be awaited by code holding the
        ''' implementation directly.
        ''' </summary>
        Function CheckAndRenewLetsEncryptCertificate() As Task(Of Boolean)
        <OperationContract> Function DeleteDataObjectByExternal(tName As ApplicationDataTypes, sExternalID As String, ByRef sErr As String) As Boolean
        <OperationContract> Function DeleteDataObject(tName As ApplicationDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function GetDataObjectAndDepedencies(XPEType As ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, ByRef dataObj As BaseData, ByRef sErr As String) As Boolean
        ''' <summary>
        ''' These Async members mirror the operations FindDataObjects, GetDataObjectCount and
        ''' GetDataObjectAndDepedencies but have no sErr, so errors can reach the caller only
        ''' through the returned Task. Cancellation goes through CancellationTokenProxy's
        ''' conversion.
        ''' </summary>
        Function AsyncFindDataObjects(tName As ApplicationDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, cancellationToken As CancellationTokenProxy) As Task(Of List(Of BaseData))
        Function AsyncGetDataObjectCount(tName As ApplicationDataTypes, sField As String, sFilters As String, cancellationToken As CancellationTokenProxy) As Task(Of Integer)
        Function AsyncGetDataObjectAndDepedencies(XPEType As ApplicationDataTypes, bGetDeleted As Boolean, bGetDeletedDependencies As Boolean, iRecordID As Integer, cancellationToken As CancellationTokenProxy) As Task(Of BaseData)
        <OperationContract> Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData)
        <OperationContract> Function GetBadges(iLimit As Integer, iOffset As Integer, iID As Integer, Optional ByRef sErr As String = "") As List(Of BadgeData)
        <OperationContract> Function GetZoneOccupantCount(iZoneID As Integer) As Integer
        <OperationContract> Function GetZoneOccupants(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserData)
        <OperationContract> Function GetZoneOccupantsAsUserLastZoneData(lstZoneIDs As List(Of Integer), sFilter As String, iLimit As Integer, ByRef sErr As String) As List(Of UserLastZoneData)
        <OperationContract> Function GetZoneLastChanged() As String
        ''' <summary>
        ''' Several parameters are optional, including the ByRef sErr and iTotalAvailable. A VB
        ''' caller that omits iTotalAvailable gets no total back, even though the reply carries one.
        ''' </summary>
        <OperationContract> Function GetUsers(iLimit As Integer, iOffset As Integer, Optional iID As Integer = -1, Optional ByRef sErr As String = "", Optional sFilter As String = "", Optional ByRef iTotalAvailable As Integer = -1, Optional bLoadUDFs As Boolean = False) As List(Of UserData)
        <OperationContract> Function GetUsersWithIncrement(iUserID As Integer, iLImit As Integer, ByRef iPage As Integer, sFilter As String, ByRef iTotalAvailable As Integer, Optional ByRef sErr As String = "") As List(Of UserData)
        ''' <summary>
        ''' Overloads the inherited GetBadgeActivityDataTable with a different parameter list. The
        ''' Name attribute gives it a distinct operation name, which is what a client proxy sees.
        ''' </summary>
        <OperationContract(Name:="GetBadgeActivityDataTable4")> Overloads Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "", Optional lUDFs As List(Of UDFData) = Nothing) As DataTable
        ''' <summary>
        ''' Same reason as the line above: the suffix keeps this overload from clashing with the
        ''' inherited GetBadgeActivity operation name.
        ''' </summary>
        <OperationContract(Name:="GetBadgeActivity3")> Overloads Function GetBadgeActivity(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of ActivityData)
        <OperationContract> Sub RFIDMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
        <OperationContract> Sub AddToActivityQueue(lsEvents As List(Of String), sClient As String)
        ''' <summary>
        ''' A request-reply operation, so the client learns that the subscribe call reached the
        ''' service. Callbacks then flow over this session's channel.
        ''' </summary>
        <OperationContract> Sub SubscribeClient(sName As String)
        <OperationContract> Sub UnsubscribeClient()
        <OperationContract> Sub XPESettingsUpdated(proSettings As cSettingsVariables)
        <OperationContract> Sub ServerActivityData(lActivityData As List(Of ActivityData))
        <OperationContract> Sub XPEUDFsUpdated(lUDFs As List(Of UDFData))
        <OperationContract> Sub UsersHistoryClicked(sfilter As String)
        <OperationContract> Sub ShowErrorMessage(smsg As String)
        ''' <summary>
        ''' Shadows hides the inherited UpdateCachedVersionsResponse for references typed as
        ''' IXPressEntryAPI. Both members still exist, so an implementer must implement each, and
        ''' the 0 suffix keeps their operation names distinct.
        ''' </summary>
        <OperationContract(Name:="UpdateCachedVersionsResponse0")> Shadows Sub UpdateCachedVersionsResponse()
        ''' <summary>
        ''' Same pattern as the line above. Calls through an IXPressEntryAPI reference bind to this
        ''' member, and calls through IXPressEntryCommonAPI bind to the inherited one.
        ''' </summary>
        <OperationContract(Name:="RunStartupImportIfRequired0")> Shadows Sub RunStartupImportIfRequired()
        <OperationContract> Function GetConnectedReaderStreams() As List(Of ReaderData)
        ''' <summary>
        ''' ReaderStreamDisconnected through AlertEvents mirror the one-way callbacks of the same
        ''' names, but here they are request-reply, so the calling client blocks until the service
        ''' returns.
        ''' </summary>
        <OperationContract> Sub ReaderStreamDisconnected(rData As ReaderData)
        <OperationContract> Sub ReaderDoorChanged(r As ReaderData)
        <OperationContract> Sub ReaderChanged(r As ReaderData)
        <OperationContract> Sub ReaderSetupOccurred(rdr As ReaderData)
        <OperationContract> Sub HandheldSetupNumberDevicesChanged(iCount As Integer)
        <OperationContract> Sub SyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bupdatedone As Boolean)
        <OperationContract> Sub DataUpdatedFromDataManagerOrImport(ht As Hashtable)
        <OperationContract> Sub SettingsSaved(settings As cSettingsVariables)
        <OperationContract> Sub UDFsUpdated(lUDFs As List(Of UDFData))
        <OperationContract> Sub AlertEvents(lstAlerts As List(Of AlertData), iQueueCount As Integer)
        ''' <summary>
        ''' Handles a single user with full badge and reader detail, whereas MusterUsers on the
        ''' common contract takes a list of MusterActivityData.
        ''' </summary>
        <OperationContract> Function MusterUser(iMusterSiteID As Integer, iStartZoneID As Integer, iMusterZoneID As Integer, dtTime As Date, iUserID As Integer, sUsername As String, iBadgeID As Integer, sBadgeNo As String, iReaderID As Integer, ByRef sErr As String) As Boolean
        <OperationContract> Function GetDataObjectCount(tName As ApplicationDataTypes, sField As String, sFilters As String, ByRef sErr As String) As Integer
        ''' <summary>
        ''' The state comes back as the Integer result, and the reader's IP comes back through ByRef
        ''' sIP in the same reply.
        ''' </summary>
        <OperationContract> Function RFID_GetReaderState(iReaderID As Integer, ByRef sIP As String) As Integer
        <OperationContract> Sub RFID_NotifyReadersDisconnect(iReaderID As Integer)
        <OperationContract> Sub RFID_NotifyReadersRemoval(iReaderID As Integer)
        ''' <summary>
        ''' Both lists default to Nothing only for VB callers. A remote message that omits them also
        ''' deserializes to Nothing, so the service has to handle absent lists either way.
        ''' </summary>
        <OperationContract> Sub RFID_NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)
        <OperationContract> Sub RFID_NotifyReadersToDeleteActivities(iReaderId As Integer)
        ''' <summary>
        ''' A VB caller that omits the argument sends -1. A message without the parameter
        ''' deserializes it as 0 instead.
        ''' </summary>
        <OperationContract> Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1)
        <OperationContract> Sub RFID_NotifyReaderActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaId As Integer, iSeconds As Integer)
        <OperationContract> Sub RFID_NotifyReaderToRestoreFactoryDefaults(iReaderID As Integer)
        <OperationContract> Sub DataManagerRestartAll()
        <OperationContract> Sub RunActivityAndLogPurge(Optional iAge As Integer = -1, Optional iSize As Integer = -1)
        <OperationContract> Sub DataManagerSettingsUpdated(DMGuid As Guid, htSettings As Hashtable)
        <OperationContract> Sub DataManagerTableStateChanged(DMGuid As Guid, sKey As String, sValue As String)
        <OperationContract> Sub DataManagerRunSync(DMGuid As Guid, st As SyncType)
        ''' <summary>
        ''' The Sub form DataManagerRunSync returns nothing to the caller, whereas this Function
        ''' form returns a Boolean in its reply.
        ''' </summary>
        <OperationContract> Function DataManagerRunSyncNow(DMGuid As Guid, st As SyncType) As Boolean
        <OperationContract> Function IsBadgeNumberInUse(sBadge As String, sUserID As String, ByRef sErr As String) As Boolean
        <OperationContract> Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean
        <OperationContract> Function GetAllReaders(ByRef sErr As String) As List(Of ReaderData)
        <OperationContract> Function GetIDScanReaderCount(ByRef sErr As String, Optional iReaderID As Integer = -1) As Integer
        <OperationContract> Function GetIDScanLicense(ByRef sErr As String) As String
        <OperationContract> Function GetIDScanMRZLicense(ByRef sErr As String) As String
        ''' <summary>
        ''' These one-way operations share their names and parameters with one-way callbacks. A
        ''' client's call returns without waiting for the service to finish.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub ClearHTTPServiceCache()
        <OperationContract(IsOneWay:=True)> Sub DumpHTTPServiceCache(sTable As String)
        <OperationContract(IsOneWay:=True)> Sub SetDebugHTTPCacheForTable(sTable As String, iLevel As Integer, bEnabled As Boolean)
        <OperationContract(IsOneWay:=True)> Sub DataObjectsUpdated(lst As List(Of BaseData))
        <OperationContract(IsOneWay:=True)> Sub UserLastZoneHasChanged(lst As List(Of UserLastZoneData))
        ''' <summary>
        ''' Events are not operations. They reach only in-process handlers attached to the
        ''' implementing object, and most pair with a same-named service operation or callback.
        ''' </summary>
        Event OnSyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bupdatedone As Boolean)
        Event OnAlertEvents(lstAlerts As List(Of AlertData), iQueueCount As Integer)
        Event OnDataManagerLoggedEvent(DMGuid As Guid, sEvent As String, lvl As LOG_TYPE)
        Event OnLetsEncryptLoggedEvent(sEvent As String, lvl As LOG_TYPE)
        Event OnZoneOccupanciesChanged()
        Event OnUserZoneChanged(lstULZ As List(Of UserLastZoneData))
        Event OnDataUpdatedFromDataManagerOrImport(ht As Hashtable)
        Event OnMessageToClients(smsg As String)
        Event OnReaderChanged(r As ReaderData)
        Event OnReaderStatusChanged(lst As List(Of ReaderStatusData))
        Event OnReaderSetupOccurred(rdr As ReaderData)
        Event OnHandheldSetupNumberDevicesChanged(iCount As Integer)
        Event OnReaderDoorChanged(r As ReaderData)
        Event OnReaderStreamConnected(rData As ReaderData)
        Event OnReaderStreamDisconnected(rData As ReaderData)
        Event OnServerLogActivity(lstLM As List(Of LogEntry))
        ''' <summary>
        ''' Has no matching callback operation, so this status is visible only to in-process
        ''' subscribers.
        ''' </summary>
        Event OnServiceStatusChanged(bConnected As Boolean, iConnectedStatus As CONNECTION_STATUS, sMsg As String)
        Event OnUpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
        Event OnUpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentIndex As Integer)
        Event OnUpdateUIFromRFIDReaderChanges(iConnectionStatus As Integer, localId As Integer)
        Event OnEventModified(iEventID As Integer)
        Event OnRFIDMessage(lvl As LOG_TYPE, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
        Event OnSettingsSaved(settings As cSettingsVariables)
        Event OnUDFsUpdated(lUDFs As List(Of UDFData))
        Event OnUserHistoryClicked(sfilter As String)
        Event OnShowErrorMessage(smsg As String)
        ''' <summary>
        ''' Shadows hides the inherited Sub NewQuestionnaireActivity by name, so on an
        ''' IXPressEntryAPI reference that name means this event. To call the operation, the caller
        ''' must use an IXPressEntryCommonAPI reference.
        ''' </summary>
        Shadows Event NewQuestionnaireActivity()
    End Interface

End Namespace
