' Client proxy that lets the plugin call a remote service contract over the framework's service
' model (WCF). Each method hands its arguments unchanged to the base class's Channel and returns
' whatever the channel returns, so the class adds no logic and no state of its own. Its Boolean
' results, error codes and error XML all come from the remote side. Some calls chain through
' string handles. PrepareEventReport yields strReportHandle, ExecuteEventReport takes that handle
' and yields strResultHandle, and GetEventReportData reads from that result. The caller must keep
' these handles, because nothing here stores them.
Option Strict On
Option Explicit On



''' <summary>
''' The DebuggerStepThrough attribute makes the debugger step over these forwarding methods, so a
''' breakpoint must sit in the caller or the service. Transport failures, timeouts and service
''' faults are not caught here. They surface to the caller as the framework's communication, timeout
''' or fault exceptions. Once the underlying channel is faulted, this instance is not usable again,
''' and a new client has to be built.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
Public Class Service1Client
    Inherits System.ServiceModel.ClientBase(Of ProtegeDataManagerPlugin.IService1)
    Implements ProtegeDataManagerPlugin.IService1
    
    ''' <summary>
    ''' Uses the endpoint in the application configuration that matches the contract. The base class
    ''' throws if the configuration has no such endpoint, or has more than one without a name.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' Selects a named endpoint element from configuration when several exist for the same
    ''' contract.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' Takes the binding and behaviours from the named configuration element but replaces its
    ''' address with this string, so one configuration can serve several servers.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Builds the client entirely in code, with no configuration file. The caller supplies both
    ''' binding and address.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' Creates a record under a table and site. The new record's key comes back in nNewID, and
    ''' failure details come back in nErrorCode and strErrorXML. The first call through Channel
    ''' opens the channel if it is not already open.
    ''' </summary>
    Public Function AddRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nSiteID As Long, ByVal strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.AddRecord
        Return MyBase.Channel.AddRecord(LD, nTableID, nSiteID, strXML, nNewID, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' Same as AddRecord but with an extra nControllerID placed between nSiteID and strXML.
    ''' Positional callers switching between the two must shift their arguments.
    ''' </summary>
    Public Function AddRecordSC(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal strXML As String, ByRef nNewID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.AddRecordSC
        Return MyBase.Channel.AddRecordSC(LD, nTableID, nSiteID, nControllerID, strXML, nNewID, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' The record is identified by table, parent and record ID, and its new contents are passed as
    ''' XML. Unlike AddRecord, no ID is returned.
    ''' </summary>
    Public Function UpdateRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByVal strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.UpdateRecord
        Return MyBase.Channel.UpdateRecord(LD, nTableID, nParentID, nRecordID, strXML, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' strXML is ByRef and receives the record's XML on return. Any value the caller put in it
    ''' beforehand is overwritten.
    ''' </summary>
    Public Function GetRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetRecord
        Return MyBase.Channel.GetRecord(LD, nTableID, nParentID, nRecordID, strXML, nErrorCode, strErrorXML)
    End Function
    
    Public Function DeleteRecord(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nRecordID As Long, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.DeleteRecord
        Return MyBase.Channel.DeleteRecord(LD, nTableID, nParentID, nRecordID, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' Pages through a table. The caller picks a window with nStart and nNumberOfRows, and the
    ''' reply sets bAtStart and bAtEnd plus the rows in RData. A caller walking the whole table
    ''' advances nStart itself, since the proxy keeps no position.
    ''' </summary>
    Public Function ListRecords(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParentID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nRecordGroup As Long, ByVal nReserved As Long, ByRef bAtStart As Boolean, ByRef bAtEnd As Boolean, ByRef RData As ProtegeDataManagerPlugin.GXWCF2.DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.ListRecords
        Return MyBase.Channel.ListRecords(LD, nTableID, nParentID, nStart, nNumberOfRows, nRecordGroup, nReserved, bAtStart, bAtEnd, RData, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' Unlike most methods here, nSiteID, nRecordGroup, nLanguage and nErrorCode are Integer rather
    ''' than Long. Each date filter is only meant to apply when its paired bUse flag is set.
    ''' </summary>
    Public Function EventReportByRecordGroup(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Integer, ByVal nRecordGroup As Integer, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef Names As ProtegeDataManagerPlugin.GXWCF2.ReportDataCollection, ByRef nErrorCode As Integer, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.EventReportByRecordGroup
        Return MyBase.Channel.EventReportByRecordGroup(LD, nSiteID, nRecordGroup, nStart, nNumberOfRows, nLanguage, strStartDate, bUseStartDate, strEndDate, bUseEndDate, Names, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' Mirrors EventReportByRecordGroup, with nUserID in place of nRecordGroup and the same Integer
    ''' and Long mix. Results land in Data.
    ''' </summary>
    Public Function EventReportByUser(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Integer, ByVal nUserID As Integer, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef Data As ProtegeDataManagerPlugin.GXWCF2.ReportDataCollection, ByRef nErrorCode As Integer, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.EventReportByUser
        Return MyBase.Channel.EventReportByUser(LD, nSiteID, nUserID, nStart, nNumberOfRows, nLanguage, strStartDate, bUseStartDate, strEndDate, bUseEndDate, Data, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' Takes no logon argument, unlike most methods here, and returns a plain string from the
    ''' service.
    ''' </summary>
    Public Function GetCurrentLogon() As String Implements ProtegeDataManagerPlugin.IService1.GetCurrentLogon
        Return MyBase.Channel.GetCurrentLogon
    End Function
    
    ''' <summary>
    ''' The only Sub in the class, so the caller gets no Boolean back. Here LD is the GXSV.LogonData
    ''' type, passed ByRef, while L is the GXWCF2.Logon type that the other methods call LD or L.
    ''' </summary>
    Public Sub SetLogon(ByRef LD As ProtegeDataManagerPlugin.GXSV.LogonData, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon) Implements ProtegeDataManagerPlugin.IService1.SetLogon
        MyBase.Channel.SetLogon(LD, L)
    End Sub
    
    ''' <summary>
    ''' Needs no logon. The Boolean and strError come straight from the service's own connection
    ''' test.
    ''' </summary>
    Public Function TestMainDatabaseConnection(ByRef strError As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.TestMainDatabaseConnection
        Return MyBase.Channel.TestMainDatabaseConnection(strError)
    End Function
    
    ''' <summary>
    ''' Same shape as TestMainDatabaseConnection but aimed at the service's second database
    ''' operation. strError is filled by the reply.
    ''' </summary>
    Public Function TestEventDatabaseConnection(ByRef strError As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.TestEventDatabaseConnection
        Return MyBase.Channel.TestEventDatabaseConnection(strError)
    End Function
    
    ''' <summary>
    ''' Device status comes back as three separate Long outputs plus nErrorCode. The call takes no
    ''' error XML, unlike the record methods.
    ''' </summary>
    Public Function GetDeviceStatus(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nControllerID As Long, ByVal nType As Long, ByVal nAddress As Long, ByVal nAddress2 As Long, ByRef nStatus1 As Long, ByRef nStatus2 As Long, ByRef nStatus3 As Long, ByRef nErrorCode As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetDeviceStatus
        Return MyBase.Channel.GetDeviceStatus(LD, nControllerID, nType, nAddress, nAddress2, nStatus1, nStatus2, nStatus3, nErrorCode)
    End Function
    
    ''' <summary>
    ''' All the Control* methods share a leading pattern of logon, site and controller, followed by
    ''' a device index and an enum action. This one adds an elevator car and a duration, nTime.
    ''' </summary>
    Public Function ControlFloor(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nElevatorCar As Long, ByVal nFloorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_FLOOR_CONTROL, ByVal nTime As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlFloor
        Return MyBase.Channel.ControlFloor(LD, nSiteID, nControllerID, nElevatorCar, nFloorIndex, Control, nTime)
    End Function
    
    ''' <summary>
    ''' Like ControlFloor but without the elevator car. nTime is forwarded unchanged.
    ''' </summary>
    Public Function ControlPGM(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nPGMIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_PGM_CONTROL, ByVal nTime As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlPGM
        Return MyBase.Channel.ControlPGM(LD, nSiteID, nControllerID, nPGMIndex, Control, nTime)
    End Function
    
    ''' <summary>
    ''' Takes no time argument and returns no error code, so the Boolean is the caller's only
    ''' feedback.
    ''' </summary>
    Public Function ControlArea(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nAreaIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_AREA_CONTROL) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlArea
        Return MyBase.Channel.ControlArea(LD, nSiteID, nControllerID, nAreaIndex, Control)
    End Function
    
    Public Function ControlProgFunc(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nDoorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_PROGFUNC_CONTROL) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlProgFunc
        Return MyBase.Channel.ControlProgFunc(LD, nSiteID, nControllerID, nDoorIndex, Control)
    End Function
    
    Public Function ControlDoor(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nDoorIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_DOOR_CONTROL) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlDoor
        Return MyBase.Channel.ControlDoor(LD, nSiteID, nControllerID, nDoorIndex, Control)
    End Function
    
    ''' <summary>
    ''' Needs both the action and a zone type enum, which are sent together in the same message.
    ''' </summary>
    Public Function ControlZone(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nZoneIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_ZONE_CONTROL, ByVal ZoneType As ProtegeDataManagerPlugin.GXWCF2.MC_ZONE_TYPE) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlZone
        Return MyBase.Channel.ControlZone(LD, nSiteID, nControllerID, nZoneIndex, Control, ZoneType)
    End Function
    
    ''' <summary>
    ''' Unlike the Control* methods, this one targets a module by nModuleAddress rather than by
    ''' index, and needs both a command and a command type.
    ''' </summary>
    Public Function ModuleCommand(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal Command As ProtegeDataManagerPlugin.GXWCF2.MC_MODULE_COMMAND, ByVal Type As ProtegeDataManagerPlugin.GXWCF2.MC_MODULE_COMMAND_TYPE, ByVal nModuleAddress As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.ModuleCommand
        Return MyBase.Channel.ModuleCommand(LD, nSiteID, nControllerID, Command, Type, nModuleAddress)
    End Function
    
    ''' <summary>
    ''' nServiceType and nIndex together select the target and are forwarded as plain Longs.
    ''' </summary>
    Public Function ControlService(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nServiceType As Long, ByVal nIndex As Long, ByVal Control As ProtegeDataManagerPlugin.GXWCF2.MC_SERVICE_CONTROL) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlService
        Return MyBase.Channel.ControlService(LD, nSiteID, nControllerID, nServiceType, nIndex, Control)
    End Function
    
    ''' <summary>
    ''' Local time and UTC time are sent as two separate values, so the caller must derive both.
    ''' pCookie is ByRef and is returned by the service.
    ''' </summary>
    Public Function SetDateTime(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal dtTime As Date, ByVal dtUTCTime As Date, ByRef pCookie As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.SetDateTime
        Return MyBase.Channel.SetDateTime(LD, nSiteID, nControllerID, dtTime, dtUTCTime, pCookie)
    End Function
    
    ''' <summary>
    ''' The two string IDs are inputs, while sKabaKeyID, sErrorCode and sDescription are filled by
    ''' the reply. Errors here are strings, not the Long codes used elsewhere.
    ''' </summary>
    Public Function InitialiseKabaKey(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nUserID As Long, ByVal sKabaKeyBoxID As String, ByVal sFromCaller As String, ByRef sKabaKeyID As String, ByRef sErrorCode As String, ByRef sDescription As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.InitialiseKabaKey
        Return MyBase.Channel.InitialiseKabaKey(LD, nSiteID, nUserID, sKabaKeyBoxID, sFromCaller, sKabaKeyID, sErrorCode, sDescription)
    End Function
    
    ''' <summary>
    ''' The list array follows the ByRef nErrorCode in the argument order and is forwarded as given.
    ''' A Nothing array is sent as such.
    ''' </summary>
    Public Function ControlDevice(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nControllerID As Long, ByVal nControlType As Long, ByVal nControlIndex As Long, ByVal nControlOperation As Long, ByRef nErrorCode As Long, ByVal list() As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.ControlDevice
        Return MyBase.Channel.ControlDevice(LD, nSiteID, nControllerID, nControlType, nControlIndex, nControlOperation, nErrorCode, list)
    End Function
    
    ''' <summary>
    ''' Two Booleans come back: the function result and bResult. Callers have to check both.
    ''' </summary>
    Public Function ResetPassword(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nOperatorID As Long, ByVal strNew As String, ByRef bResult As Boolean) As Boolean Implements ProtegeDataManagerPlugin.IService1.ResetPassword
        Return MyBase.Channel.ResetPassword(LD, nOperatorID, strNew, bResult)
    End Function
    
    ''' <summary>
    ''' bChangesOnly and dtCompareRefDate ask for a comparison against an earlier reference. The
    ''' reply supplies a fresh dtRef in the same call, which the caller can keep for its next
    ''' request.
    ''' </summary>
    Public Function GetStatusListStatus(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal bChangesOnly As Boolean, ByVal dtCompareRefDate As Date, ByVal nSiteID As Long, ByVal nStatusListID As Long, ByRef dtRef As Date, ByRef strXML As String, ByRef nErrorCode As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetStatusListStatus
        Return MyBase.Channel.GetStatusListStatus(LD, bChangesOnly, dtCompareRefDate, nSiteID, nStatusListID, dtRef, strXML, nErrorCode)
    End Function
    
    ''' <summary>
    ''' Two ID pairs flow through this call. nLastID and nLastAckID go in, and nNewLastID and
    ''' nNewAckLastID come back. Because the proxy keeps nothing between calls, a repeating caller
    ''' must store the returned values itself. The three report strings come back as serialized
    ''' text, not typed collections.
    ''' </summary>
    Public Function GetLatestEvents(ByVal LD As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strWorkStation As String, ByVal nSiteID As Long, ByVal nReportID As Long, ByVal nMostRecentCount As Long, ByVal nLastID As Long, ByVal nLastAckID As Long, ByRef strEventReportSettings As String, ByRef strEventReportDataCollection As String, ByRef strAckReportDataCollection As String, ByRef nRecordSetID As Long, ByRef nNewLastID As Long, ByRef nNewAckLastID As Long, ByRef nErrorCode As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetLatestEvents
        Return MyBase.Channel.GetLatestEvents(LD, strWorkStation, nSiteID, nReportID, nMostRecentCount, nLastID, nLastAckID, strEventReportSettings, strEventReportDataCollection, strAckReportDataCollection, nRecordSetID, nNewLastID, nNewAckLastID, nErrorCode)
    End Function
    
    ''' <summary>
    ''' Takes the same values as RunReport but in a different order: ControllerID, nLanguage and
    ''' nRecordGroup sit at the end here. Positional calls cannot be switched between the two
    ''' without reordering.
    ''' </summary>
    Public Function RunReportDefaults(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nReportType As Integer, ByVal nTableID As Long, ByVal nID As Long, ByVal nSiteID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String, ByVal deviceReportDetails As Integer, ByVal ControllerID As Long, ByVal nLanguage As Integer, ByVal nRecordGroup As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.RunReportDefaults
        Return MyBase.Channel.RunReportDefaults(L, nReportType, nTableID, nID, nSiteID, nStart, nNumberOfRows, strStartDate, bUseStartDate, strEndDate, bUseEndDate, strXML, nErrorCode, strErrorXML, deviceReportDetails, ControllerID, nLanguage, nRecordGroup)
    End Function
    
    Public Function RunReport(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nReportType As Integer, ByVal nTableID As Long, ByVal nID As Long, ByVal nSiteID As Long, ByVal ControllerID As Long, ByVal nStart As Long, ByVal nNumberOfRows As Long, ByVal nLanguage As Integer, ByVal nRecordGroup As Long, ByVal strStartDate As String, ByVal bUseStartDate As Boolean, ByVal strEndDate As String, ByVal bUseEndDate As Boolean, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String, ByVal deviceReportDetails As Integer) As Boolean Implements ProtegeDataManagerPlugin.IService1.RunReport
        Return MyBase.Channel.RunReport(L, nReportType, nTableID, nID, nSiteID, ControllerID, nStart, nNumberOfRows, nLanguage, nRecordGroup, strStartDate, bUseStartDate, strEndDate, bUseEndDate, strXML, nErrorCode, strErrorXML, deviceReportDetails)
    End Function
    
    ''' <summary>
    ''' Paged search that uses nPage rather than a start row, and sets bNoMoreRows on the last page.
    ''' The text match uses strFieldName, strSearchString and bContain. The range, date and list
    ''' arguments travel in the same request.
    ''' </summary>
    Public Function FindRecords(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long, ByVal nParent As Long, ByVal nPage As Long, ByVal nSortField As Long, ByVal bSortDirection As Boolean, ByVal strFieldName As String, ByVal bContain As Boolean, ByVal strSearchString As String, ByVal nMinValue As Long, ByVal nMaxValue As Long, ByVal startDate As Date, ByVal endDate As Date, ByVal list() As Long, ByRef bNoMoreRows As Boolean, ByRef RData As ProtegeDataManagerPlugin.GXWCF2.DeviceNames, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.FindRecords
        Return MyBase.Channel.FindRecords(L, nTableID, nParent, nPage, nSortField, bSortDirection, strFieldName, bContain, strSearchString, nMinValue, nMaxValue, startDate, endDate, list, bNoMoreRows, RData, nErrorCode, strErrorXML)
    End Function
    
    Public Function GetImageData(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nImageID As Long, ByRef Data As ProtegeDataManagerPlugin.GXSV.CImageData, ByRef nErrorCode As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetImageData
        Return MyBase.Channel.GetImageData(L, nSiteID, nImageID, Data, nErrorCode)
    End Function
    
    Public Function GetVersion(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef version As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetVersion
        Return MyBase.Channel.GetVersion(L, version, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' The OutAttribute parameters come first and are only received. nControllerID is Nullable, so
    ''' passing Nothing sends no controller value at all, rather than a zero.
    ''' </summary>
    Public Function PrepareEventReport(<System.Runtime.InteropServices.OutAttribute()> ByRef strReportHandle As String, <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSiteID As Long, ByVal nID As Long, ByVal strStartDate As String, ByVal strEndDate As String, ByVal nControllerID As System.Nullable(Of Long)) As Boolean Implements ProtegeDataManagerPlugin.IService1.PrepareEventReport
        Return MyBase.Channel.PrepareEventReport(strReportHandle, nErrorCode, strErrorXML, L, nSiteID, nID, strStartDate, strEndDate, nControllerID)
    End Function
    
    ''' <summary>
    ''' Takes the strReportHandle returned by PrepareEventReport and gives back strResultHandle for
    ''' GetEventReportData. nStartID may be Nothing.
    ''' </summary>
    Public Function ExecuteEventReport(<System.Runtime.InteropServices.OutAttribute()> ByRef strResultHandle As String, <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strReportHandle As String, ByVal nStartID As System.Nullable(Of Long)) As Boolean Implements ProtegeDataManagerPlugin.IService1.ExecuteEventReport
        Return MyBase.Channel.ExecuteEventReport(strResultHandle, nErrorCode, strErrorXML, L, strReportHandle, nStartID)
    End Function
    
    ''' <summary>
    ''' Reads results for strResultHandle. nNumberOfResults may be Nothing. The reply sets two
    ''' separate end flags, bEndOfData and bEndOfEvents, plus WindowInfo, so a caller looping over
    ''' batches decides when to stop from those flags.
    ''' </summary>
    Public Function GetEventReportData(<System.Runtime.InteropServices.OutAttribute()> ByRef DataXML As String, <System.Runtime.InteropServices.OutAttribute()> ByRef WindowInfo As ProtegeDataManagerPlugin.GXSV.EventWindowInformation, <System.Runtime.InteropServices.OutAttribute()> ByRef bEndOfData As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef bEndOfEvents As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal strResultHandle As String, ByVal nNumberOfResults As System.Nullable(Of Long)) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetEventReportData
        Return MyBase.Channel.GetEventReportData(DataXML, WindowInfo, bEndOfData, bEndOfEvents, nErrorCode, strErrorXML, L, strResultHandle, nNumberOfResults)
    End Function
    
    Public Function GetMostRecentEventID(<System.Runtime.InteropServices.OutAttribute()> ByRef nMostRecentEventID As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetMostRecentEventID
        Return MyBase.Channel.GetMostRecentEventID(nMostRecentEventID, nErrorCode, strErrorXML, L)
    End Function
    
    Public Function GetTableSchema(<System.Runtime.InteropServices.OutAttribute()> ByRef strXML As String, <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nTableID As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetTableSchema
        Return MyBase.Channel.GetTableSchema(strXML, nErrorCode, strErrorXML, L, nTableID)
    End Function
    
    ''' <summary>
    ''' tableIDMapping is ByRef without OutAttribute, unlike the two error outputs. For service
    ''' contracts, such a parameter is in/out, so the dictionary's current contents are serialized
    ''' into the request as well as replaced by the reply.
    ''' </summary>
    Public Function GetTableIDNameMapping(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef tableIDMapping As System.Collections.Generic.Dictionary(Of Long, String), <System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetTableIDNameMapping
        Return MyBase.Channel.GetTableIDNameMapping(L, tableIDMapping, nErrorCode, strErrorXML)
    End Function
    
    Public Function WhoAmI(ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByRef strXML As String, ByRef nErrorCode As Long, ByRef strErrorXML As String) As Boolean Implements ProtegeDataManagerPlugin.IService1.WhoAmI
        Return MyBase.Channel.WhoAmI(L, strXML, nErrorCode, strErrorXML)
    End Function
    
    ''' <summary>
    ''' The outputs come first in the argument order and the inputs last, matching the other methods
    ''' that carry OutAttribute.
    ''' </summary>
    Public Function GetLicense(<System.Runtime.InteropServices.OutAttribute()> ByRef nErrorCode As Long, <System.Runtime.InteropServices.OutAttribute()> ByRef strErrorXML As String, <System.Runtime.InteropServices.OutAttribute()> ByRef Data As ProtegeDataManagerPlugin.GXSV.CLicenseData, ByVal L As ProtegeDataManagerPlugin.GXWCF2.Logon, ByVal nSite As Long, ByVal nID As Long) As Boolean Implements ProtegeDataManagerPlugin.IService1.GetLicense
        Return MyBase.Channel.GetLicense(nErrorCode, strErrorXML, Data, L, nSite, nID)
    End Function
End Class
