
''' <summary>
''' Declares the client-side WCF service contract through which the plugin calls a remote service
''' for record editing, device control, reporting and event retrieval, together with the
''' enumerations it sends as control codes. Each operation is bound to an Action and ReplyAction
''' string, so those strings, the parameter names, their order and their types must match the
''' service exactly or messages fail at dispatch or deserialization. Most operations take a Logon,
''' return a Boolean and hand results back through ByRef parameters. ByRef parameters travel in both
''' the request and the reply, while those marked Out travel only in the reply. ConfigurationName
''' ties the interface to the endpoint configuration whose contract attribute reads IService1, from
''' which a channel or client proxy is built.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IService1")>  _
Public Interface IService1
    
    ''' <summary>
    ''' Creates a record in table nTableID for site nSiteID from strXML, returning the new key in
    ''' nNewID and any failure in nErrorCode and strErrorXML. Because these outputs are ByRef rather
    ''' than Out, their incoming values are also written into the request.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/AddRecord", ReplyAction:="http://tempuri.org/IService1/AddRecordResponse")>  _
    Function AddRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nSiteID As Long, ByVal strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Same as AddRecord with nControllerID inserted before strXML. Message parts follow parameter
    ''' order, so this is a separate operation with its own Action, not an overload.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/AddRecordSC", ReplyAction:="http://tempuri.org/IService1/AddRecordSCResponse")>  _
    Function AddRecordSC(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Addresses the record by table, parent and record ID rather than by site, and returns no new
    ''' ID, only the Boolean plus error code and error XML.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/UpdateRecord", ReplyAction:="http://tempuri.org/IService1/UpdateRecordResponse")>  _
    Function UpdateRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByVal strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' The record comes back as XML in the ByRef strXML. Whatever text the caller leaves in strXML
    ''' is sent with the request too, so a large leftover string enlarges the outgoing message.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetRecord", ReplyAction:="http://tempuri.org/IService1/GetRecordResponse")>  _
    Function GetRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Identifies the record the same way as GetRecord and UpdateRecord, by table, parent and
    ''' record ID, and carries no XML in either direction.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/DeleteRecord", ReplyAction:="http://tempuri.org/IService1/DeleteRecordResponse")>  _
    Function DeleteRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Reads a window of rows chosen by nStart and nNumberOfRows. The rows arrive in RData, and the
    ''' bAtStart and bAtEnd flags come back with them. For a page size of 50, successive windows
    ''' start at 0, 50 and 100.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ListRecords", ReplyAction:="http://tempuri.org/IService1/ListRecordsResponse")>  _
    Function ListRecords(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nRecordGroup As Long, ByVal nReserved As Long, ByRef bAtStart As Boolean, ByRef bAtEnd As Boolean, ByRef RData As ProtegeDataManagerPlugin.GXWCF2.DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Unlike most operations here, site, record group, language and error code are Integer, which
    ''' the serializer maps to a 32-bit schema type. Widening them to Long to match the rest would
    ''' change the contract the service expects.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/EventReportByRecordGroup", ReplyAction:="http://tempuri.org/IService1/EventReportByRecordGroupResponse")>  _
    Function EventReportByRecordGroup(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Integer, ByVal nRecordGroup As Integer, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef Names As ProtegeDataManagerPlugin.GXWCF2.ReportDataCollection, ByRef nErrorCode As Integer, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Mirrors EventReportByRecordGroup with nUserID in place of the record group. The result
    ''' parameter is named Data here and Names there. Parameter names become element names in the
    ''' message, so each must stay as the service defines it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/EventReportByUser", ReplyAction:="http://tempuri.org/IService1/EventReportByUserResponse")>  _
    Function EventReportByUser(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Integer, ByVal nUserID As Integer, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef Data As ProtegeDataManagerPlugin.GXWCF2.ReportDataCollection, ByRef nErrorCode As Integer, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' The only operation with no parameters at all. It returns a plain String instead of following
    ''' the Boolean-plus-outputs pattern.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetCurrentLogon", ReplyAction:="http://tempuri.org/IService1/GetCurrentLogonResponse")>  _
    Function GetCurrentLogon() As String
    
    ''' <summary>
    ''' The only operation declared as a Sub. It is not one-way, so the call still waits for the
    ''' reply, and the service's copy of the ByRef LogonData is written back into LD. It takes a
    ''' GXSV LogonData together with a GXWCF2 Logon, so the serializer needs both data contracts.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetLogon", ReplyAction:="http://tempuri.org/IService1/SetLogonResponse")>  _
    Sub SetLogon(ByRef LD As ProtegeDataManagerPlugin.GXSV.LogonData, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon)
    
    ''' <summary>
    ''' Carries no logon data in the request. Success is the Boolean result, and any error text
    ''' comes back in strError.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/TestMainDatabaseConnection", ReplyAction:="http://tempuri.org/IService1/TestMainDatabaseConnectionResponse")>  _
    Function TestMainDatabaseConnection(ByRef strError As String) As Boolean
    
    ''' <summary>
    ''' Same shape as TestMainDatabaseConnection: no logon data, with the outcome reported as the
    ''' Boolean and the error text in strError.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/TestEventDatabaseConnection", ReplyAction:="http://tempuri.org/IService1/TestEventDatabaseConnectionResponse")>  _
    Function TestEventDatabaseConnection(ByRef strError As String) As Boolean
    
    ''' <summary>
    ''' The device is selected by controller, type and two address values, and its status returns in
    ''' three ByRef Long slots. Failure is reported only through nErrorCode, with no error XML.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetDeviceStatus", ReplyAction:="http://tempuri.org/IService1/GetDeviceStatusResponse")>  _
    Function GetDeviceStatus(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nControllerID As Long, ByVal nType As Long, ByVal nAddress As Long, ByVal nAddress2 As Long, ByRef nStatus1 As Long, ByRef nStatus2 As Long, ByRef nStatus3 As Long, ByRef nErrorCode As Long) As Boolean
    
    ''' <summary>
    ''' Sends an MC_FLOOR_CONTROL action for one floor index of one elevator car. nTime is part of
    ''' every request whichever action is chosen. Like the other Control operations except
    ''' ControlDevice, it returns only a Boolean, with no error code or error text.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlFloor", ReplyAction:="http://tempuri.org/IService1/ControlFloorResponse")>  _
    Function ControlFloor(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nElevatorCar As Long, ByVal nFloorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_FLOOR_CONTROL, ByVal nTime As Long) As Boolean
    
    ''' <summary>
    ''' The Control value goes over the wire as its member name, for example ICPGM_ActivateTimed
    ''' rather than 2. Only members declared in MC_PGM_CONTROL can be sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlPGM", ReplyAction:="http://tempuri.org/IService1/ControlPGMResponse")>  _
    Function ControlPGM(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nPGMIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_PGM_CONTROL, ByVal nTime As Long) As Boolean
    
    ''' <summary>
    ''' Takes no time value, unlike floor and PGM control. The action must be one of the twelve
    ''' MC_AREA_CONTROL members.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlArea", ReplyAction:="http://tempuri.org/IService1/ControlAreaResponse")>  _
    Function ControlArea(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nAreaIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_AREA_CONTROL) As Boolean
    
    ''' <summary>
    ''' Starts or stops through MC_PROGFUNC_CONTROL. Its index parameter is named nDoorIndex, and
    ''' that name is what appears in the request message.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlProgFunc", ReplyAction:="http://tempuri.org/IService1/ControlProgFuncResponse")>  _
    Function ControlProgFunc(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nDoorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_PROGFUNC_CONTROL) As Boolean
    
    ''' <summary>
    ''' Sends one of the seven MC_DOOR_CONTROL actions for a door index on a controller, returning
    ''' only the Boolean.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlDoor", ReplyAction:="http://tempuri.org/IService1/ControlDoorResponse")>  _
    Function ControlDoor(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nDoorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_DOOR_CONTROL) As Boolean
    
    ''' <summary>
    ''' The request carries both an MC_ZONE_CONTROL action and an MC_ZONE_TYPE alongside the zone
    ''' index, and both are serialized by member name.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlZone", ReplyAction:="http://tempuri.org/IService1/ControlZoneResponse")>  _
    Function ControlZone(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nZoneIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_ZONE_CONTROL, ByVal ZoneType As ProtegeDataManagerPlugin.GXWCF2.MC_ZONE_TYPE) As Boolean
    
    ''' <summary>
    ''' Targets a module by its type and nModuleAddress on one controller. MC_MODULE_COMMAND_TYPE
    ''' starts with ICMODULE_Invalid at 0, so a Type variable left unset is sent as
    ''' ICMODULE_Invalid.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ModuleCommand", ReplyAction:="http://tempuri.org/IService1/ModuleCommandResponse")>  _
    Function ModuleCommand(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal Command As ProtegeDataManagerPlugin.GXWCF2.MC_MODULE_COMMAND, ByVal Type As ProtegeDataManagerPlugin.GXWCF2.MC_MODULE_COMMAND_TYPE, ByVal nModuleAddress As Long) As Boolean
    
    ''' <summary>
    ''' nServiceType and nIndex are raw Long values, so nothing on the client restricts them. Only
    ''' the start or stop action is typed.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlService", ReplyAction:="http://tempuri.org/IService1/ControlServiceResponse")>  _
    Function ControlService(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nServiceType As Long, ByVal nIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_SERVICE_CONTROL) As Boolean
    
    ''' <summary>
    ''' Both a local and a UTC time are sent as separate Date values. Each Date's Kind is carried
    ''' into its serialized form, so a dtUTCTime built with Kind Local is written with a local
    ''' offset rather than as UTC. pCookie is ByRef, so it travels out and back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/SetDateTime", ReplyAction:="http://tempuri.org/IService1/SetDateTimeResponse")>  _
    Function SetDateTime(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal dtTime As Date, ByVal dtUTCTime As Date, ByRef pCookie As Long) As Boolean
    
    ''' <summary>
    ''' Unlike the rest of the contract, the error code returns as a String in sErrorCode, with
    ''' sDescription beside it. The key identifier comes back in sKabaKeyID, and all three are
    ''' ByRef.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/InitialiseKabaKey", ReplyAction:="http://tempuri.org/IService1/InitialiseKabaKeyResponse")>  _
    Function InitialiseKabaKey(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nUserID As Long, ByVal sKabaKeyBoxID As String, ByVal sFromCaller As String, ByRef sKabaKeyID As String, ByRef sErrorCode As String, ByRef sDescription As String) As Boolean
    
    ''' <summary>
    ''' Type, index and operation are raw Long codes rather than enums. list() is sent as an array
    ''' of Long, where Nothing is written as a nil element and an empty array as an empty element.
    ''' nErrorCode sits before list in the parameter order.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ControlDevice", ReplyAction:="http://tempuri.org/IService1/ControlDeviceResponse")>  _
    Function ControlDevice(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nControlType As Long, ByVal nControlIndex As Long, ByVal nControlOperation As Long, ByRef nErrorCode As Long, ByVal list() As Long) As Boolean
    
    ''' <summary>
    ''' Returns two Booleans, the function result and the ByRef bResult. The contract does not tie
    ''' one to the other, so callers check both.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ResetPassword", ReplyAction:="http://tempuri.org/IService1/ResetPasswordResponse")>  _
    Function ResetPassword(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nOperatorID As Long, ByVal strNew As String, ByRef bResult As Boolean) As Boolean
    
    ''' <summary>
    ''' bChangesOnly and dtCompareRefDate go in; dtRef and the status XML come back. The returned
    ''' dtRef can be passed as dtCompareRefDate on a later call.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetStatusListStatus", ReplyAction:="http://tempuri.org/IService1/GetStatusListStatusResponse")>  _
    Function GetStatusListStatus(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal bChangesOnly As Boolean, ByVal dtCompareRefDate As Date, ByVal nSiteID As Long, ByVal nStatusListID As Long, ByRef dtRef As Date, ByRef strXML As String, ByRef nErrorCode As Long) As Boolean
    
    ''' <summary>
    ''' Takes the last event ID and acknowledgement ID the caller holds and returns nNewLastID and
    ''' nNewAckLastID. Polling feeds each returned pair into the next call; a call with nLastID 500
    ''' that returns nNewLastID 520 is followed by one with nLastID 520. The three result
    ''' collections arrive as strings.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetLatestEvents", ReplyAction:="http://tempuri.org/IService1/GetLatestEventsResponse")>  _
    Function GetLatestEvents(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strWorkStation As String, ByVal nSiteID As Long, ByVal nReportID As Long, ByVal nMostRecentCount As Long, ByVal nLastID As Long, ByVal nLastAckID As Long, ByRef strEventReportSettings As String, ByRef strEventReportDataCollection As String, ByRef strAckReportDataCollection As String, ByRef nRecordSetID As Long, ByRef nNewLastID As Long, ByRef nNewAckLastID As Long, ByRef nErrorCode As Long) As Boolean
    
    ''' <summary>
    ''' Carries the same values as RunReport in a different order, with ControllerID, nLanguage and
    ''' nRecordGroup moved after deviceReportDetails at the end. When switching between the two,
    ''' match arguments by name, not by position.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/RunReportDefaults", ReplyAction:="http://tempuri.org/IService1/RunReportDefaultsResponse")>  _
    Function RunReportDefaults(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nReportType As Integer, ByVal nTableID As Long, ByVal nID As Long, ByVal nSiteID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String, ByVal deviceReportDetails As Integer, ByVal ControllerID As Long, ByVal nLanguage As Integer, ByVal nRecordGroup As Long) As Boolean

    ''' <summary>
    ''' Places controller, language and record group before the date filters. The report returns as
    ''' a single XML string in strXML.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/RunReport", ReplyAction:="http://tempuri.org/IService1/RunReportResponse")>
    Function RunReport(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nReportType As Integer, ByVal nTableID As Long, ByVal nID As Long, ByVal nSiteID As Long, ByVal ControllerID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal nRecordGroup As Long, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String, ByVal deviceReportDetails As Integer) As Boolean

    ''' <summary>
    ''' Combines paging (nPage, bNoMoreRows), sorting (nSortField, bSortDirection), a field filter
    ''' with a search string, a Long range, a date range and an ID list. startDate and endDate are
    ''' non-nullable, so an unset Date is sent as Date.MinValue rather than omitted.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/FindRecords", ReplyAction:="http://tempuri.org/IService1/FindRecordsResponse")>
    Function FindRecords(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParent As Long, ByVal nPage As Long, ByVal nSortField As Long, ByVal bSortDirection As Boolean, ByVal strFieldName As String, ByVal bContain As Boolean, ByVal strSearchString As String, ByVal nMinValue As Long, ByVal nMaxValue As Long, ByVal startDate As Date, ByVal endDate As Date, ByVal list() As Long, ByRef bNoMoreRows As Boolean, ByRef RData As ProtegeDataManagerPlugin.GXWCF2.DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean

    ''' <summary>
    ''' Image content returns in a GXSV.CImageData. Because Data is ByRef, the caller's instance is
    ''' serialized into the request as well, and Nothing there is written as nil.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetImageData", ReplyAction:="http://tempuri.org/IService1/GetImageDataResponse")>  _
    Function GetImageData(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nImageID As Long, ByRef Data As ProtegeDataManagerPlugin.GXSV.CImageData, ByRef nErrorCode As Long) As Boolean
    
    ''' <summary>
    ''' Returns the version text through a ByRef string, with the usual error code and error XML.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetVersion", ReplyAction:="http://tempuri.org/IService1/GetVersionResponse")>  _
    Function GetVersion(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef version As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' First of three steps. It returns strReportHandle, which ExecuteEventReport takes and turns
    ''' into strResultHandle for GetEventReportData. Its Out parameters come first and appear only
    ''' in the reply. nControllerID is Nullable, so Nothing may be sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/PrepareEventReport", ReplyAction:="http://tempuri.org/IService1/PrepareEventReportResponse")>  _
    Function PrepareEventReport(<System.Runtime.InteropServices.Out()> ByRef strReportHandle As String, <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nID As Long, ByVal strStartDate As String, ByVal strEndDate As String, ByVal nControllerID As System.Nullable(Of Long)) As Boolean
    
    ''' <summary>
    ''' Needs a report handle from PrepareEventReport. nStartID is Nullable, so the caller may leave
    ''' it as Nothing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/ExecuteEventReport", ReplyAction:="http://tempuri.org/IService1/ExecuteEventReportResponse")>  _
    Function ExecuteEventReport(<System.Runtime.InteropServices.Out()> ByRef strResultHandle As String, <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strReportHandle As String, ByVal nStartID As System.Nullable(Of Long)) As Boolean
    
    ''' <summary>
    ''' Reads results for a handle from ExecuteEventReport, with nNumberOfResults optional through
    ''' Nullable. bEndOfData and bEndOfEvents come back with each batch, so a reader can call again
    ''' with the same handle and check these flags between calls.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetEventReportData", ReplyAction:="http://tempuri.org/IService1/GetEventReportDataResponse")>  _
    Function GetEventReportData(<System.Runtime.InteropServices.Out()> ByRef DataXML As String, <System.Runtime.InteropServices.Out()> ByRef WindowInfo As ProtegeDataManagerPlugin.GXSV.EventWindowInformation, <System.Runtime.InteropServices.Out()> ByRef bEndOfData As Boolean, <System.Runtime.InteropServices.Out()> ByRef bEndOfEvents As Boolean, <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strResultHandle As String, ByVal nNumberOfResults As System.Nullable(Of Long)) As Boolean
    
    ''' <summary>
    ''' Only the Logon goes into the request; every other parameter is Out and appears only in the
    ''' reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetMostRecentEventID", ReplyAction:="http://tempuri.org/IService1/GetMostRecentEventIDResponse")>  _
    Function GetMostRecentEventID(<System.Runtime.InteropServices.Out()> ByRef nMostRecentEventID As Long, <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon) As Boolean
    
    ''' <summary>
    ''' Returns XML for one nTableID. Its outputs are Out-only and placed before the inputs.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetTableSchema", ReplyAction:="http://tempuri.org/IService1/GetTableSchemaResponse")>  _
    Function GetTableSchema(<System.Runtime.InteropServices.Out()> ByRef strXML As String, <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long) As Boolean
    
    ''' <summary>
    ''' The Dictionary(Of Long, String) is ByRef, not Out, so any entries the caller passes are
    ''' serialized as key/value pairs in the request as well as the reply. When the reply is
    ''' rebuilt, each pair is added to the Dictionary, so a duplicate key fails deserialization.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetTableIDNameMapping", ReplyAction:="http://tempuri.org/IService1/GetTableIDNameMappingResponse")>  _
    Function GetTableIDNameMapping(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef tableIDMapping As System.Collections.Generic.Dictionary(Of Long, String), <System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' Returns identity information as XML for the given Logon, using ByRef outputs rather than
    ''' Out.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/WhoAmI", ReplyAction:="http://tempuri.org/IService1/WhoAmIResponse")>  _
    Function WhoAmI(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean
    
    ''' <summary>
    ''' License data returns as GXSV.CLicenseData. That parameter is Out, so nothing the caller
    ''' holds is sent, and nSite and nID select what is read.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/GetLicense", ReplyAction:="http://tempuri.org/IService1/GetLicenseResponse")>  _
    Function GetLicense(<System.Runtime.InteropServices.Out()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.Out()> ByRef strErrorXML As String, <System.Runtime.InteropServices.Out()> ByRef Data As ProtegeDataManagerPlugin.GXSV.CLicenseData, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSite As Long, ByVal nID As Long) As Boolean
End Interface

Namespace GXWCF2
    
    ''' <summary>
    ''' Area actions for ControlArea. Name and Namespace must match the service's contract.
    ''' EnumMember has no Value, so each member travels as its own name: renaming a member changes
    ''' the wire text, while the numbers matter only in process. An integer outside 0 to 11 cast to
    ''' this type cannot be serialized, and the call throws before sending.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_AREA_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_AREA_CONTROL As Integer
        
        ''' <summary>
        ''' Zero is what an uninitialised MC_AREA_CONTROL holds, so a Control argument left unset
        ''' asks for this member.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_DisarmArea = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_Disarm24Hour = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_DisarmAll = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ArmArea = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ForceArmArea = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ArmAreaInstant = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ForceArmAreaInstant = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_WalkTestEnable = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_WalkTestDisable = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_SilenceAlarm = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ArmAreaStay = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICAREA_ArmArea24 = 11
    End Enum
    
    ''' <summary>
    ''' Door actions for ControlDoor, numbered 0 to 6 and serialized by name. An unset variable of
    ''' this type holds ICDOOR_LockDoor.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_DOOR_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_DOOR_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_LockDoor = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_UnlockDoor = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_UnlockDoorLatched = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_DoorLockoutEntry = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_DoorLockoutExit = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_DoorLockoutEntryExit = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICDOOR_DoorLockoutClear = 6
    End Enum
    
    ''' <summary>
    ''' Floor actions for ControlFloor, which sends nTime with whichever member is chosen. An unset
    ''' value is ICFLOOR_Deactivate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_FLOOR_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_FLOOR_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICFLOOR_Deactivate = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICFLOOR_ActivateTimed = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICFLOOR_ActivateLatched = 2
    End Enum
    
    ''' <summary>
    ''' Commands for ModuleCommand, always paired there with an MC_MODULE_COMMAND_TYPE and a module
    ''' address. An unset value is ICMODULE_Update.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_MODULE_COMMAND", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_MODULE_COMMAND As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_Update = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_Secure = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_UnSecure = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_UpdateSingle = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_UpdateOffline = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_UpdateSingleUsers = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_RestartModuleInBiosMode = 6
    End Enum
    
    ''' <summary>
    ''' Module types for ModuleCommand. Its member names differ from MC_MODULE_COMMAND's even though
    ''' both use the ICMODULE_ prefix.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_MODULE_COMMAND_TYPE", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_MODULE_COMMAND_TYPE As Integer
        
        ''' <summary>
        ''' Zero, so it is also the default of any unset MC_MODULE_COMMAND_TYPE variable.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_Invalid = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_ControlPanel = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_LCDKeypad = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_ZoneExpander = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_ReaderExpander = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_PGMExpander = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICMODULE_AnalogExpander = 6
    End Enum
    
    ''' <summary>
    ''' Actions for ControlPGM. An unset value is ICPGM_Deactivate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_PGM_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_PGM_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICPGM_Deactivate = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICPGM_Activate = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICPGM_ActivateTimed = 2
    End Enum
    
    ''' <summary>
    ''' Shares the ICPGM_ prefix with MC_PGM_CONTROL without clashing, because each enum is its own
    ''' data contract and member names are read within it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_PROGFUNC_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_PROGFUNC_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICPGM_Start = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICPGM_Stop = 1
    End Enum
    
    ''' <summary>
    ''' Actions for ControlService. Stop is 0, so an unset value sends ICSERVICE_Stop.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_SERVICE_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_SERVICE_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICSERVICE_Stop = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICSERVICE_Start = 1
    End Enum
    
    ''' <summary>
    ''' Actions for ControlZone. An unset value is ICZONE_RemoveBypass.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_ZONE_CONTROL", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_ZONE_CONTROL As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICZONE_RemoveBypass = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICZONE_BypassUntilNextDisarm = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICZONE_BypassPermanently = 2
    End Enum
    
    ''' <summary>
    ''' Sent to ControlZone beside MC_ZONE_CONTROL. An unset value is ICZONE_Zone.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="MC_ZONE_TYPE", [Namespace]:="http://schemas.datacontract.org/2004/07/GXWCF2")>  _
    Public Enum MC_ZONE_TYPE As Integer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICZONE_Zone = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ICZONE_TroubleZone = 1
    End Enum
    
End Namespace
