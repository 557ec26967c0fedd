' Defines the WCF service contract a client uses to reach an access control service over one
' session. Through it the client can query and edit users, door plans, extra rights, groups,
' doors, time zones and I/O modules, read logs, issue commands, and subscribe to events pushed
' back through the callback contract. EstablishPublicSession is the only operation that can open a
' session, ShutDownSession closes it, and every other operation is marked non-initiating, so it
' runs only on a channel that is already open. Most operations appear twice, as a blocking method
' and as a Task-returning method with the same Action URIs, and WCF merges each pair into one wire
' operation.
Option Strict Off
Option Explicit On

Imports System
Imports System.ServiceModel



''' <summary>
''' SessionMode.Required makes WCF reject any binding that cannot carry a session. CallbackContract
''' makes the contract duplex, so a client must build its channel with an
''' IActEnterprisePublicAPI_ExtCallback instance and a duplex-capable binding. ConfigurationName is
''' the key that the client configuration's endpoint contract attribute must match: renaming the
''' interface leaves that key unchanged, but editing this string breaks the lookup. The Namespace
''' and every Action string must match the service's exactly, or incoming messages will not be
''' dispatched to the intended operation.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.accesscontrol.ie/ActEnterprise", ConfigurationName:="ACTPublicAPI.IActEnterprisePublicAPI_Ext", CallbackContract:=GetType(IActEnterprisePublicAPI_ExtCallback), SessionMode:=System.ServiceModel.SessionMode.Required)>  _
Public Interface IActEnterprisePublicAPI_Ext
    
    ''' <summary>
    ''' This operation does not set IsInitiating to false, so it keeps the default of true and is
    ''' the only way to start a session. A proxy that calls any other operation first is stopped by
    ''' WCF on the client side. The five strings travel as message parts named after the parameters,
    ''' so renaming a parameter changes the wire shape the service expects. The long Action strings
    ''' are only split with the "&amp; _" continuation, and the joined text is the real URI.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/EstablishPubl"& _ 
        "icSession", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/EstablishPubl"& _ 
        "icSessionResponse")>  _
    Function EstablishPublicSession(ByVal DBName As String, ByVal DBPassword As String, ByVal logonUserName As String, ByVal logonPC As String, ByVal clientName As String) As UInteger
    
    ''' <summary>
    ''' This is the Task-based twin of EstablishPublicSession. It carries the same Action and
    ''' ReplyAction, so WCF pairs the two by operation name into one operation, and the service
    ''' cannot tell which one the client used. The attribute values on both methods must stay
    ''' identical for that pairing to load. A fault or a communication failure surfaces as an
    ''' exception when the task is awaited, not when the method is called, so error handling belongs
    ''' around the await.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/EstablishPubl"& _ 
        "icSession", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/EstablishPubl"& _ 
        "icSessionResponse")>  _
    Function EstablishPublicSessionAsync(ByVal DBName As String, ByVal DBPassword As String, ByVal logonUserName As String, ByVal logonPC As String, ByVal clientName As String) As System.Threading.Tasks.Task(Of UInteger)
    
    ''' <summary>
    ''' IsTerminating set to true ends the session once this call's reply arrives. The client
    ''' channel then closes, and any later call on the same proxy fails. Continuing requires a new
    ''' channel and a fresh EstablishPublicSession. IsInitiating set to false means this call cannot
    ''' open a session itself. Callbacks travel over the same duplex session, so log and status
    ''' events registered earlier stop arriving once it closes.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsTerminating:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ShutDownSes"& _ 
        "sion", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ShutDownSes"& _ 
        "sionResponse")>  _
    Sub ShutDownSession()
    
    ''' <summary>
    ''' The non-generic Task completes when the reply comes back, and only then does the
    ''' session-ending close take effect. Exceptions raised while shutting down appear when the task
    ''' is awaited.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsTerminating:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ShutDownSes"& _ 
        "sion", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ShutDownSes"& _ 
        "sionResponse")>  _
    Function ShutDownSessionAsync() As System.Threading.Tasks.Task
    
    ''' <summary>
    ''' Like every operation from here on, this one has IsInitiating set to false and so needs a
    ''' session already opened by EstablishPublicSession. It takes no arguments, so its only input
    ''' is the session itself. The reply is deserialised into a single EnumDescriptorValue, whose
    ''' members must match the service's data contract for the fields to be filled.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnums", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnumsRespon"& _ 
        "se")>  _
    Function GetEnums() As EnumDescriptorValue
    
    ''' <summary>
    ''' This is the asynchronous form of GetEnums and maps to the same operation. A data contract
    ''' mismatch in EnumDescriptorValue does not throw: members the client does not know are
    ''' dropped, and missing ones keep their default values.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnums", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnumsRespon"& _ 
        "se")>  _
    Function GetEnumsAsync() As System.Threading.Tasks.Task(Of EnumDescriptorValue)
    
    ''' <summary>
    ''' The reply is a String array. The data contract serializer tells a nil array apart from an
    ''' empty one, so the result can arrive either as Nothing or as a zero-length array, and code
    ''' that loops over it must handle both cases.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRecogni"& _ 
        "sedCultures", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRecogni"& _ 
        "sedCulturesResponse")>  _
    Function GetRecognisedCultures() As String()
    
    ''' <summary>
    ''' This is the Task form of GetRecognisedCultures. It shares that method's Action, so changing
    ''' the URI on one without the other breaks the pairing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRecogni"& _ 
        "sedCultures", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRecogni"& _ 
        "sedCulturesResponse")>  _
    Function GetRecognisedCulturesAsync() As System.Threading.Tasks.Task(Of String())
    
    ''' <summary>
    ''' The culture argument is an unrestricted string, so nothing in the contract checks it against
    ''' the list that GetRecognisedCultures returns. The Boolean reply is the only result the call
    ''' gives back. Any effect on later calls in the same session is decided by the service, because
    ''' the contract sends only the string.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/SetCultu"& _ 
        "re", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/SetCultu"& _ 
        "reResponse")>  _
    Function SetCulture(ByVal culture As String) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of SetCulture. Until the task completes, the outcome is
    ''' unknown. Other calls started before then can run before the culture change, since the
    ''' contract puts no ordering between overlapping asynchronous calls.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/SetCultu"& _ 
        "re", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/SetCultu"& _ 
        "reResponse")>  _
    Function SetCultureAsync(ByVal culture As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes no parameters and returns a String. A nil element in the reply deserialises as
    ''' Nothing, so callers that format or compare the result should expect that case.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetActEn"& _ 
        "terpriseVersion", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetActEn"& _ 
        "terpriseVersionResponse")>  _
    Function GetActEnterpriseVersion() As String
    
    ''' <summary>
    ''' This is the Task-returning form of GetActEnterpriseVersion, with identical Action and
    ''' ReplyAction so that WCF treats both as one operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetActEn"& _ 
        "terpriseVersion", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetActEn"& _ 
        "terpriseVersionResponse")>  _
    Function GetActEnterpriseVersionAsync() As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' The result is a UInteger, so it can never be negative, and a negative sentinel is
    ''' impossible. In another file compiled with Option Strict On, comparing it with an Integer
    ''' needs an explicit conversion or a UInteger literal such as 0UI.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnterp"& _ 
        "riseDBState", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnterp"& _ 
        "riseDBStateResponse")>  _
    Function GetEnterpriseDBState() As UInteger
    
    ''' <summary>
    ''' This is the asynchronous form of GetEnterpriseDBState. Awaiting it yields the same unsigned
    ''' value, and any fault is rethrown at the await.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnterp"& _ 
        "riseDBState", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetEnterp"& _ 
        "riseDBStateResponse")>  _
    Function GetEnterpriseDBStateAsync() As System.Threading.Tasks.Task(Of UInteger)
    
    ''' <summary>
    ''' Only the filename text and the deleteExisting flag go into the message, and no file content
    ''' is carried. Whatever the name points to is therefore resolved wherever the service handles
    ''' it, not by this contract. The Boolean reply is the only outcome reported to the caller.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Import"& _ 
        "AllUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Import"& _ 
        "AllUsersResponse")>  _
    Function ImportAllUsers(ByVal filename As String, ByVal deleteExisting As Boolean) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of ImportAllUsers. It shares the Action and the two parameter
    ''' names, so both forms put the same XML on the wire.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Import"& _ 
        "AllUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Import"& _ 
        "AllUsersResponse")>  _
    Function ImportAllUsersAsync(ByVal filename As String, ByVal deleteExisting As Boolean) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' As with ImportAllUsers, only the filename string travels in the request, and the reply is a
    ''' bare Boolean.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllUsersResponse")>  _
    Function ExportAllUsers(ByVal filename As String) As Boolean
    
    ''' <summary>
    ''' This is the Task form of ExportAllUsers. A False result and a thrown fault are different
    ''' outcomes, and only the fault appears as an exception at the await.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllUsersResponse")>  _
    Function ExportAllUsersAsync(ByVal filename As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' Unlike its import counterpart, this operation returns a String rather than a Boolean.
    ''' Callers therefore read the outcome from text and must allow for an empty string or Nothing.
    ''' The directoryname argument is sent as plain text only.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllPhotos", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllPhotosResponse")>  _
    Function ExportAllPhotos(ByVal directoryname As String) As String
    
    ''' <summary>
    ''' This is the asynchronous form of ExportAllPhotos, bound to the same Action and ReplyAction.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllPhotos", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Expor"& _ 
        "tAllPhotosResponse")>  _
    Function ExportAllPhotosAsync(ByVal directoryname As String) As System.Threading.Tasks.Task(Of String)
    
    ''' <summary>
    ''' It takes a directory name as text and returns a Boolean. Unlike ExportAllPhotos, it reports
    ''' the result as a flag rather than a string.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Impor"& _ 
        "tAllPhotos", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Impor"& _ 
        "tAllPhotosResponse")>  _
    Function ImportAllPhotos(ByVal directoryname As String) As Boolean
    
    ''' <summary>
    ''' This is the Task form of ImportAllPhotos. The attributes must stay identical to the
    ''' synchronous form for WCF to merge them.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Impor"& _ 
        "tAllPhotos", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Impor"& _ 
        "tAllPhotosResponse")>  _
    Function ImportAllPhotosAsync(ByVal directoryname As String) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' The brackets around next only escape the Visual Basic keyword Next, and the message part is
    ''' still named "next". The same holds wherever [next] appears below. The four arguments are
    ''' positional, three of them are numeric or Boolean, and two are Booleans side by side, so
    ''' swapping [next] and enabled at a call site compiles silently.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "ors", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsResponse")>  _
    Function GetDoors(ByVal systemIndex As Integer, ByVal max As Integer, ByVal [next] As Boolean, ByVal enabled As Boolean) As DoorValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetDoors, returning a DoorValueExt array. The reply may be
    ''' Nothing or zero-length.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "ors", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsResponse")>  _
    Function GetDoorsAsync(ByVal systemIndex As Integer, ByVal max As Integer, ByVal [next] As Boolean, ByVal enabled As Boolean) As System.Threading.Tasks.Task(Of DoorValueExt())
    
    ''' <summary>
    ''' Here enabled is a UInteger, not the Boolean used by GetDoors, so the two door queries cannot
    ''' share a flag variable without a conversion. GetDoorsList returns the same DoorListingValue
    ''' array type, so both results can be handled by one code path.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orListing", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orListingResponse")>  _
    Function GetDoorListing(ByVal start As Integer, ByVal searchDoor As String, ByVal enabled As UInteger, ByVal connected As Boolean) As DoorListingValue()
    
    ''' <summary>
    ''' This is the Task form of GetDoorListing. The element type and parameter list match the
    ''' synchronous form exactly.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orListing", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orListingResponse")>  _
    Function GetDoorListingAsync(ByVal start As Integer, ByVal searchDoor As String, ByVal enabled As UInteger, ByVal connected As Boolean) As System.Threading.Tasks.Task(Of DoorListingValue())
    
    ''' <summary>
    ''' The reply type is DoorPlan, which is a different data contract from the DoorPlanValue used
    ''' by the door plan operations further down. The two are not interchangeable without copying
    ''' fields.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsUserHasAccessTo", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsUserHasAccessToResponse")>  _
    Function GetDoorsUserHasAccessTo(ByVal user As Integer) As DoorPlan()
    
    ''' <summary>
    ''' This is the asynchronous form of GetDoorsUserHasAccessTo, mapped to the same operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsUserHasAccessTo", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDo"& _ 
        "orsUserHasAccessToResponse")>  _
    Function GetDoorsUserHasAccessToAsync(ByVal user As Integer) As System.Threading.Tasks.Task(Of DoorPlan())
    
    ''' <summary>
    ''' It returns a single TimeZoneValue for an Integer identifier. The order flag is sent
    ''' alongside it, so the call is more than a plain lookup by key. GetTimeZones takes the same
    ''' flag for paged results.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZone", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZoneResponse")>  _
    Function GetTimeZone(ByVal timezone As Integer, ByVal order As Boolean) As TimeZoneValue
    
    ''' <summary>
    ''' This is the Task form of GetTimeZone. A missing record can come back as Nothing, so awaiting
    ''' code should test for that before reading fields.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZone", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZoneResponse")>  _
    Function GetTimeZoneAsync(ByVal timezone As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of TimeZoneValue)
    
    ''' <summary>
    ''' It takes one Integer identifier and returns a Boolean. The answer is computed by the service
    ''' when the call runs and is not cached by the contract, so repeated calls can differ.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsTime"& _ 
        "zoneActive", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsTime"& _ 
        "zoneActiveResponse")>  _
    Function IsTimezoneActive(ByVal timezone As Integer) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of IsTimezoneActive. By the time the task completes, the value
    ''' may already be out of date.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsTime"& _ 
        "zoneActive", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsTime"& _ 
        "zoneActiveResponse")>  _
    Function IsTimezoneActiveAsync(ByVal timezone As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' This is a paged read: start and max travel with the order flag, so a caller walks the full
    ''' list by advancing start on each call until a short or empty page comes back. For example,
    ''' with max set to 50, the second page begins from the position the service reached after the
    ''' first.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZones", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesResponse")>  _
    Function GetTimeZones(ByVal start As Integer, ByVal max As Integer, ByVal order As Boolean) As TimeZoneValue()
    
    ''' <summary>
    ''' This is the Task form of GetTimeZones. Overlapping page requests can finish in any order, so
    ''' a caller paging with await should await each page before asking for the next.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZones", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesResponse")>  _
    Function GetTimeZonesAsync(ByVal start As Integer, ByVal max As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of TimeZoneValue())
    
    ''' <summary>
    ''' The ids argument is serialized as an array element. Nothing is sent as nil and an empty
    ''' array as an empty element, and the service sees these as distinct inputs. The reply is a
    ''' TimeZoneValue array rather than a keyed collection, so matching results back to ids is up to
    ''' the caller.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesByID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesByIDResponse")>  _
    Function GetTimeZonesByID(ByVal ids() As Integer) As TimeZoneValue()
    
    ''' <summary>
    ''' This is the asynchronous form of GetTimeZonesByID, sharing its Action and ReplyAction.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesByID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetTim"& _ 
        "eZonesByIDResponse")>  _
    Function GetTimeZonesByIDAsync(ByVal ids() As Integer) As System.Threading.Tasks.Task(Of TimeZoneValue())
    
    ''' <summary>
    ''' It returns a CommandExt, the same type that IssueCommand and IssueCommandOnDoors accept. The
    ''' result is a fresh object deserialised from the reply, so filling it in changes nothing on
    ''' the service until it is sent back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBla"& _ 
        "nkCommand", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBla"& _ 
        "nkCommandResponse")>  _
    Function GetBlankCommand() As CommandExt
    
    ''' <summary>
    ''' This is the Task form of GetBlankCommand. Each await yields a new CommandExt instance, never
    ''' one shared between calls.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBla"& _ 
        "nkCommand", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBla"& _ 
        "nkCommandResponse")>  _
    Function GetBlankCommandAsync() As System.Threading.Tasks.Task(Of CommandExt)
    
    ''' <summary>
    ''' The command is serialized into the request, so any changes the service makes to it are never
    ''' visible in the caller's object. The Boolean reply is the only result.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "Command", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandResponse")>  _
    Function IssueCommand(ByVal command As CommandExt) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of IssueCommand. The CommandExt is serialized when the call
    ''' starts, so editing the object while the task is pending does not alter what is sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "Command", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandResponse")>  _
    Function IssueCommandAsync(ByVal command As CommandExt) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It sends one CommandExt together with an Integer array of door numbers in a single message,
    ''' and returns a single Boolean for the whole call. Per-door outcomes cannot be read from the
    ''' reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandOnDoors", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandOnDoorsResponse")>  _
    Function IssueCommandOnDoors(ByVal command As CommandExt, ByVal globaldoors() As Integer) As Boolean
    
    ''' <summary>
    ''' This is the Task form of IssueCommandOnDoors. Both forms must keep the globaldoors parameter
    ''' name, because it becomes the XML element name.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandOnDoors", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Issue"& _ 
        "CommandOnDoorsResponse")>  _
    Function IssueCommandOnDoorsAsync(ByVal command As CommandExt, ByVal globaldoors() As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes no arguments, so its whole effect depends on the session, and it returns a Boolean.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Muster"& _ 
        "Reset", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Muster"& _ 
        "ResetResponse")>  _
    Function MusterReset() As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of MusterReset, joined to it by the identical Action URI.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Muster"& _ 
        "Reset", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Muster"& _ 
        "ResetResponse")>  _
    Function MusterResetAsync() As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' This is the argument-free counterpart of AntiPassBackReset, which takes a controller number
    ''' instead.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetGlobal", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetGlobalResponse")>  _
    Function AntiPassBackResetGlobal() As Boolean
    
    ''' <summary>
    ''' This is the Task form of AntiPassBackResetGlobal.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetGlobal", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetGlobalResponse")>  _
    Function AntiPassBackResetGlobalAsync() As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes an Integer controller number. The Action differs from the global variant only by
    ''' the missing "Global" suffix, so a typo in either URI would route the call to the other
    ''' operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackReset", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetResponse")>  _
    Function AntiPassBackReset(ByVal controller As Integer) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of AntiPassBackReset, with the same controller parameter.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackReset", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AntiPa"& _ 
        "ssBackResetResponse")>  _
    Function AntiPassBackResetAsync(ByVal controller As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' Three positional Integers are sent: area, count and userGroup. Because all three share a
    ''' type, swapping two at a call site compiles silently, and named arguments such as area:=,
    ''' count:= and userGroup:= prevent that.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ResetA"& _ 
        "reaCount", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ResetA"& _ 
        "reaCountResponse")>  _
    Function ResetAreaCount(ByVal area As Integer, ByVal count As Integer, ByVal userGroup As Integer) As Boolean
    
    ''' <summary>
    ''' This is the Task form of ResetAreaCount. The same warning about positional Integer arguments
    ''' applies.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ResetA"& _ 
        "reaCount", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/ResetA"& _ 
        "reaCountResponse")>  _
    Function ResetAreaCountAsync(ByVal area As Integer, ByVal count As Integer, ByVal userGroup As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' The whole LogValueExt is serialized into the request, so the service receives a copy of
    ''' every field the client holds, not a reference. AcknowledgeAlarmByID takes only an Integer
    ''' for the same purpose.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmResponse")>  _
    Function AcknowledgeAlarm(ByVal alarm As LogValueExt) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of AcknowledgeAlarm. The alarm object is serialized at call
    ''' time.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmResponse")>  _
    Function AcknowledgeAlarmAsync(ByVal alarm As LogValueExt) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' This variant takes only an Integer and uses an Action distinct from AcknowledgeAlarm, so the
    ''' two are separate wire operations even though they share a prefix.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmByID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmByIDResponse")>  _
    Function AcknowledgeAlarmByID(ByVal alarm As Integer) As Boolean
    
    ''' <summary>
    ''' This is the Task form of AcknowledgeAlarmByID.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmByID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Ackno"& _ 
        "wledgeAlarmByIDResponse")>  _
    Function AcknowledgeAlarmByIDAsync(ByVal alarm As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' The time argument is a Date, which is a .NET DateTime. The data contract serializer writes
    ''' it with its Kind: a Utc value ends in Z, a Local value carries an offset, and an Unspecified
    ''' value carries neither. The same wall-clock value can therefore reach the service as
    ''' different instants depending on how the caller built it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogin", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLoginResponse")>  _
    Function ManualLogin(ByVal user As Integer, ByVal time As Date) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of ManualLogin. The same DateTime Kind rule decides how the
    ''' time is sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogin", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLoginResponse")>  _
    Function ManualLoginAsync(ByVal user As Integer, ByVal time As Date) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It has the same parameter shape as ManualLogin, with a user Integer and a Date, and is
    ''' subject to the same DateTime Kind handling on the wire.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogout", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogoutResponse")>  _
    Function ManualLogout(ByVal user As Integer, ByVal time As Date) As Boolean
    
    ''' <summary>
    ''' This is the Task form of ManualLogout.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogout", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "lLogoutResponse")>  _
    Function ManualLogoutAsync(ByVal user As Integer, ByVal time As Date) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' IsOneWay set to true means no reply message exists, which is why no ReplyAction is given.
    ''' The call returns once the message is handed to the transport, and service-side errors are
    ''' never reported back. Any effect shows only through what later arrives on the callback
    ''' contract during the same session.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/RegisterForLogEvents")>  _
    Sub RegisterForLogEvents(ByVal ClientName As String)
    
    ''' <summary>
    ''' For a one-way operation, the Task completes when the message has been sent, not when the
    ''' service has handled it. Awaiting it confirms only delivery to the channel.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/RegisterForLogEvents")>  _
    Function RegisterForLogEventsAsync(ByVal ClientName As String) As System.Threading.Tasks.Task
    
    ''' <summary>
    ''' This is one-way like RegisterForLogEvents and takes the same ClientName string. Because
    ''' there is no reply, calling it twice gives the caller no signal about duplicates.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/RegisterForStatusEvents")>  _
    Sub RegisterForStatusEvents(ByVal ClientName As String)
    
    ''' <summary>
    ''' This is the Task form of RegisterForStatusEvents, and it completes on send.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/RegisterForStatusEvents")>  _
    Function RegisterForStatusEventsAsync(ByVal ClientName As String) As System.Threading.Tasks.Task
    
    ''' <summary>
    ''' This is a one-way call with a separate Action from RegisterForLogEvents. The caller cannot
    ''' confirm the unregistration took effect, and callbacks already in flight can still arrive
    ''' after it returns.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/UnRegisterForLogEvents")>  _
    Sub UnRegisterForLogEvents(ByVal ClientName As String)
    
    ''' <summary>
    ''' This is the asynchronous, one-way form of UnRegisterForLogEvents.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/UnRegisterForLogEvents")>  _
    Function UnRegisterForLogEventsAsync(ByVal ClientName As String) As System.Threading.Tasks.Task
    
    ''' <summary>
    ''' It is one-way and mirrors UnRegisterForStatusEvents' registration counterpart, taking the
    ''' same ClientName string. Closing the session with ShutDownSession also ends the callback
    ''' path, whether or not this is called.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/UnRegisterForStatusEvents")>  _
    Sub UnRegisterForStatusEvents(ByVal ClientName As String)
    
    ''' <summary>
    ''' This is the Task form of UnRegisterForStatusEvents, and it completes once the message is
    ''' sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsOneWay:=true, IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePubli"& _ 
        "cAPI_Ext/UnRegisterForStatusEvents")>  _
    Function UnRegisterForStatusEventsAsync(ByVal ClientName As String) As System.Threading.Tasks.Task
    
    ''' <summary>
    ''' It takes ten positional arguments, five of them Booleans: perimeter, antipassback,
    ''' monitored, enabledUser and order. A misplaced flag still compiles, so named arguments are
    ''' the reliable way to call it. startWhen and endWhen are DateTime values sent with their Kind.
    ''' The result is a LogValueExt array, not a list of user records.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLis"& _ 
        "tOfAbsentUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLis"& _ 
        "tOfAbsentUsersResponse")>  _
    Function GetListOfAbsentUsers(ByVal startWhen As Date, ByVal endWhen As Date, ByVal doorGroup As Integer, ByVal perimeter As Boolean, ByVal antipassback As Boolean, ByVal userGroup As Integer, ByVal monitored As Boolean, ByVal enabledUser As Boolean, ByVal startUser As Integer, ByVal order As Boolean) As LogValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetListOfAbsentUsers. The ten parameters keep the same
    ''' names and order, because both forms describe one message.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLis"& _ 
        "tOfAbsentUsers", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLis"& _ 
        "tOfAbsentUsersResponse")>  _
    Function GetListOfAbsentUsersAsync(ByVal startWhen As Date, ByVal endWhen As Date, ByVal doorGroup As Integer, ByVal perimeter As Boolean, ByVal antipassback As Boolean, ByVal userGroup As Integer, ByVal monitored As Boolean, ByVal enabledUser As Boolean, ByVal startUser As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' It takes thirteen arguments. OptionalUserField is an ordinary required Integer despite its
    ''' name, because it is not declared Optional, so every call must supply it. type is a UInteger
    ''' while doorGroup, userGroup, startUser and maxCount are Integers, and passing a negative
    ''' Integer where type is expected fails the conversion.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserTracking", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserTrackingResponse")>  _
    Function GetLogsOfUserTracking(ByVal type As UInteger, ByVal startWhen As Date, ByVal endWhen As Date, ByVal doorGroup As Integer, ByVal perimeter As Boolean, ByVal antipassback As Boolean, ByVal userGroup As Integer, ByVal monitored As Boolean, ByVal enabledUser As Boolean, ByVal startUser As Integer, ByVal maxCount As Integer, ByVal order As Boolean, ByVal OptionalUserField As Integer) As UserTrackValueExt()
    
    ''' <summary>
    ''' This is the Task form of GetLogsOfUserTracking, returning UserTrackValueExt records rather
    ''' than the LogValueExt used by the other log queries.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserTracking", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserTrackingResponse")>  _
    Function GetLogsOfUserTrackingAsync(ByVal type As UInteger, ByVal startWhen As Date, ByVal endWhen As Date, ByVal doorGroup As Integer, ByVal perimeter As Boolean, ByVal antipassback As Boolean, ByVal userGroup As Integer, ByVal monitored As Boolean, ByVal enabledUser As Boolean, ByVal startUser As Integer, ByVal maxCount As Integer, ByVal order As Boolean, ByVal OptionalUserField As Integer) As System.Threading.Tasks.Task(Of UserTrackValueExt())
    
    ''' <summary>
    ''' This is one of three log queries with the same shape: a date range, one selector, then
    ''' start, maxCount and order for paging. Here the selector is an unsigned event type. Reading a
    ''' long range means repeated calls with start advanced past what was already read.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfEventType", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfEventTypeResponse")>  _
    Function GetLogsOfEventType(ByVal startWhen As Date, ByVal endWhen As Date, ByVal eventType As UInteger, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As LogValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetLogsOfEventType.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfEventType", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfEventTypeResponse")>  _
    Function GetLogsOfEventTypeAsync(ByVal startWhen As Date, ByVal endWhen As Date, ByVal eventType As UInteger, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' It has the same paging shape as GetLogsOfEventType, but the selector is an Integer door
    ''' number named GlobalDoor. Its capitalised parameter name becomes the element name on the
    ''' wire.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfGlobalDoor", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfGlobalDoorResponse")>  _
    Function GetLogsOfGlobalDoor(ByVal startWhen As Date, ByVal endWhen As Date, ByVal GlobalDoor As Integer, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As LogValueExt()
    
    ''' <summary>
    ''' This is the Task form of GetLogsOfGlobalDoor.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfGlobalDoor", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfGlobalDoorResponse")>  _
    Function GetLogsOfGlobalDoorAsync(ByVal startWhen As Date, ByVal endWhen As Date, ByVal GlobalDoor As Integer, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' It has the same paging shape again, with the selector being a user Integer. The three log
    ''' queries differ only in that third parameter and their Action.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserIDResponse")>  _
    Function GetLogsOfUserID(ByVal startWhen As Date, ByVal endWhen As Date, ByVal user As Integer, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As LogValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetLogsOfUserID.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogs"& _ 
        "OfUserIDResponse")>  _
    Function GetLogsOfUserIDAsync(ByVal startWhen As Date, ByVal endWhen As Date, ByVal user As Integer, ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' Although named for users, it returns a LogValueExt array rather than a UserValueExt. Its
    ''' result is log entries for the given user number.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/FindUs"& _ 
        "er", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/FindUs"& _ 
        "erResponse")>  _
    Function FindUser(ByVal user As Integer) As LogValueExt()
    
    ''' <summary>
    ''' This is the Task form of FindUser, with the same LogValueExt array reply.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/FindUs"& _ 
        "er", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/FindUs"& _ 
        "erResponse")>  _
    Function FindUserAsync(ByVal user As Integer) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' It takes one Integer index and returns a single LogValueExt, which may be Nothing when the
    ''' reply carries a nil element.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogE"& _ 
        "vent", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogE"& _ 
        "ventResponse")>  _
    Function GetLogEvent(ByVal index As Integer) As LogValueExt
    
    ''' <summary>
    ''' This is the asynchronous form of GetLogEvent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogE"& _ 
        "vent", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetLogE"& _ 
        "ventResponse")>  _
    Function GetLogEventAsync(ByVal index As Integer) As System.Threading.Tasks.Task(Of LogValueExt)
    
    ''' <summary>
    ''' It takes a count Integer and returns an array. The array length shows how many entries came
    ''' back, which can be fewer than requested.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentLogEvents", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentLogEventsResponse")>  _
    Function GetMostRecentLogEvents(ByVal count As Integer) As LogValueExt()
    
    ''' <summary>
    ''' This is the Task form of GetMostRecentLogEvents.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentLogEvents", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentLogEventsResponse")>  _
    Function GetMostRecentLogEventsAsync(ByVal count As Integer) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' Unlike GetMostRecentLogEvents, this takes a start position rather than a count, so paging
    ''' through alarms means calling again with start advanced.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentAlarmEvents", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentAlarmEventsResponse")>  _
    Function GetMostRecentAlarmEvents(ByVal start As Integer) As LogValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetMostRecentAlarmEvents.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentAlarmEvents", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMost"& _ 
        "RecentAlarmEventsResponse")>  _
    Function GetMostRecentAlarmEventsAsync(ByVal start As Integer) As System.Threading.Tasks.Task(Of LogValueExt())
    
    ''' <summary>
    ''' The lower-case g is part of the operation name and of both Action URIs. Renaming the method
    ''' to GetBlankUserValue would change the operation name, and the URIs are matched exactly, so
    ''' the service would no longer find it. The returned UserValueExt is the type that InsertUser
    ''' and UpdateUser accept.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkUserValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkUserValueResponse")>  _
    Function getBlankUserValue() As UserValueExt
    
    ''' <summary>
    ''' This is the Task form of getBlankUserValue, keeping the same lower-case Action text.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkUserValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkUserValueResponse")>  _
    Function getBlankUserValueAsync() As System.Threading.Tasks.Task(Of UserValueExt)
    
    ''' <summary>
    ''' The UserValueExt is serialized in full. UseMyID is a separate Boolean, so the request
    ''' carries both the record and that flag. The Integer result is whatever the service returns
    ''' and is the only value handed back.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserResponse")>  _
    Function InsertUser(ByVal newValues As UserValueExt, ByVal UseMyID As Boolean) As Integer
    
    ''' <summary>
    ''' This is the asynchronous form of InsertUser. Edits to newValues after the call starts are
    ''' not sent.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserResponse")>  _
    Function InsertUserAsync(ByVal newValues As UserValueExt, ByVal UseMyID As Boolean) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' It takes one Integer index and returns a Boolean. No user record travels with the request.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eUserResponse")>  _
    Function DeleteUser(ByVal index As Integer) As Boolean
    
    ''' <summary>
    ''' This is the Task form of DeleteUser.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eUserResponse")>  _
    Function DeleteUserAsync(ByVal index As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It returns a 64-bit Long, unlike InsertUser's 32-bit Integer, so code that stores both
    ''' results in one variable must use Long to avoid an overflow on conversion.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserResponse")>  _
    Function UpdateUser(ByVal updatedValues As UserValueExt) As Long
    
    ''' <summary>
    ''' This is the asynchronous form of UpdateUser, with the same Long result.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserResponse")>  _
    Function UpdateUserAsync(ByVal updatedValues As UserValueExt) As System.Threading.Tasks.Task(Of Long)
    
    ''' <summary>
    ''' It takes oldUserNumber separately from the record, so the request carries both the previous
    ''' number and the new values in one message. It returns a Long, like UpdateUser.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserWithNewID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserWithNewIDResponse")>  _
    Function UpdateUserWithNewID(ByVal oldUserNumber As Integer, ByVal updatedValues As UserValueExt) As Long
    
    ''' <summary>
    ''' This is the Task form of UpdateUserWithNewID.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserWithNewID", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eUserWithNewIDResponse")>  _
    Function UpdateUserWithNewIDAsync(ByVal oldUserNumber As Integer, ByVal updatedValues As UserValueExt) As System.Threading.Tasks.Task(Of Long)
    
    ''' <summary>
    ''' Each Dictionary is serialized as a list of key/value entries. The key comparer is not sent,
    ''' so a case-insensitive dictionary built on the client arrives with default comparison. Text
    ''' matchers map String to String and exact matchers map String to Integer. The remaining
    ''' arguments (start, finish, maxCount, order, enabled and enabledOption) are positional, and
    ''' enabledOption is a UInteger, unlike the enabled Boolean next to it.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rs", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rsResponse")>  _
    Function GetUsers(ByVal matchers As System.Collections.Generic.Dictionary(Of String, String), ByVal exactMatchers As System.Collections.Generic.Dictionary(Of String, Integer), ByVal start As Integer, ByVal finish As Integer, ByVal maxCount As Integer, ByVal order As Boolean, ByVal enabled As Boolean, ByVal enabledOption As UInteger) As UserValueExt()
    
    ''' <summary>
    ''' This is the asynchronous form of GetUsers. Dictionaries are captured at call time, so
    ''' mutating them while the task runs does not change the request.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rs", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rsResponse")>  _
    Function GetUsersAsync(ByVal matchers As System.Collections.Generic.Dictionary(Of String, String), ByVal exactMatchers As System.Collections.Generic.Dictionary(Of String, Integer), ByVal start As Integer, ByVal finish As Integer, ByVal maxCount As Integer, ByVal order As Boolean, ByVal enabled As Boolean, ByVal enabledOption As UInteger) As System.Threading.Tasks.Task(Of UserValueExt())
    
    ''' <summary>
    ''' It takes four positional arguments in the order index, specific, order, enabled. GetIOModule
    ''' uses the same names in a different order (specific, enabled, order), so copying a call
    ''' between the two silently swaps two Booleans.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "r", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rResponse")>  _
    Function GetUser(ByVal index As Integer, ByVal specific As Boolean, ByVal order As Boolean, ByVal enabled As Boolean) As UserValueExt
    
    ''' <summary>
    ''' This is the Task form of GetUser.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "r", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rResponse")>  _
    Function GetUserAsync(ByVal index As Integer, ByVal specific As Boolean, ByVal order As Boolean, ByVal enabled As Boolean) As System.Threading.Tasks.Task(Of UserValueExt)
    
    ''' <summary>
    ''' The card is a UInteger, so card numbers above 2147483647 fit without going negative. Passing
    ''' an Integer variable holding a negative value fails the conversion.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rWithCard", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rWithCardResponse")>  _
    Function GetUserWithCard(ByVal card As UInteger) As UserValueExt
    
    ''' <summary>
    ''' This is the asynchronous form of GetUserWithCard.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rWithCard", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rWithCardResponse")>  _
    Function GetUserWithCardAsync(ByVal card As UInteger) As System.Threading.Tasks.Task(Of UserValueExt)
    
    ''' <summary>
    ''' It takes no arguments and returns an Integer. It is the only operation here that reports a
    ''' size.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetChu"& _ 
        "nkSize", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetChu"& _ 
        "nkSizeResponse")>  _
    Function GetChunkSize() As Integer
    
    ''' <summary>
    ''' This is the Task form of GetChunkSize.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetChu"& _ 
        "nkSize", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetChu"& _ 
        "nkSizeResponse")>  _
    Function GetChunkSizeAsync() As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' Unlike the other operations, it takes and returns wrapper message types,
    ''' GetUserPhotoChunkRequest and GetUserPhotoChunkResponse. Its inputs and outputs are therefore
    ''' the members of those types, not individual parameters, and changing either type changes the
    ''' message.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rPhotoChunk", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rPhotoChunkResponse")>  _
    Function GetUserPhotoChunk(ByVal request As GetUserPhotoChunkRequest) As GetUserPhotoChunkResponse
    
    ''' <summary>
    ''' This is the asynchronous form of GetUserPhotoChunk, using the same request and response
    ''' types.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rPhotoChunk", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rPhotoChunkResponse")>  _
    Function GetUserPhotoChunkAsync(ByVal request As GetUserPhotoChunkRequest) As System.Threading.Tasks.Task(Of GetUserPhotoChunkResponse)
    
    ''' <summary>
    ''' Each call carries one byte array alongside the user number and a lastChunkOK flag. The whole
    ''' array must fit inside the binding's message size quota, or the call fails before reaching
    ''' the service. A larger photo must be split across several calls.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserPhotoChunk", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserPhotoChunkResponse")>  _
    Function InsertUserPhotoChunk(ByVal user As Integer, ByVal chunk() As Byte, ByVal lastChunkOK As Boolean) As Boolean
    
    ''' <summary>
    ''' This is the Task form of InsertUserPhotoChunk. Starting several chunk uploads without
    ''' awaiting each one lets them complete in any order.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserPhotoChunk", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tUserPhotoChunkResponse")>  _
    Function InsertUserPhotoChunkAsync(ByVal user As Integer, ByVal chunk() As Byte, ByVal lastChunkOK As Boolean) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes no arguments and returns an Integer. The contract does not tie the value to a user.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRan"& _ 
        "domPINForUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRan"& _ 
        "domPINForUserResponse")>  _
    Function GetRandomPINForUser() As Integer
    
    ''' <summary>
    ''' This is the asynchronous form of GetRandomPINForUser.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRan"& _ 
        "domPINForUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetRan"& _ 
        "domPINForUserResponse")>  _
    Function GetRandomPINForUserAsync() As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' The PIN is an Integer, so leading zeros cannot be expressed: a PIN typed as 0123 reaches the
    ''' service as 123. excludingThisUser is a second Integer of the same type, so the two arguments
    ''' must not be swapped.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsPINU"& _ 
        "niqueForUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsPINU"& _ 
        "niqueForUserResponse")>  _
    Function IsPINUniqueForUser(ByVal pin As Integer, ByVal excludingThisUser As Integer) As Boolean
    
    ''' <summary>
    ''' This is the Task form of IsPINUniqueForUser.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsPINU"& _ 
        "niqueForUser", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsPINU"& _ 
        "niqueForUserResponse")>  _
    Function IsPINUniqueForUserAsync(ByVal pin As Integer, ByVal excludingThisUser As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' The card is a UInteger while excludingUser is an Integer, so the two types keep them from
    ''' being passed in the wrong order without a conversion.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsCard"& _ 
        "Unique", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsCard"& _ 
        "UniqueResponse")>  _
    Function IsCardUnique(ByVal card As UInteger, ByVal excludingUser As Integer) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of IsCardUnique.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsCard"& _ 
        "Unique", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/IsCard"& _ 
        "UniqueResponse")>  _
    Function IsCardUniqueAsync(ByVal card As UInteger, ByVal excludingUser As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes an array of UInteger cards and returns a UInteger array, not a Boolean. The caller
    ''' reads the answer from the returned values rather than from a flag.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AreExt"& _ 
        "raCardsUnique", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AreExt"& _ 
        "raCardsUniqueResponse")>  _
    Function AreExtraCardsUnique(ByVal cards() As UInteger) As UInteger()
    
    ''' <summary>
    ''' This is the Task form of AreExtraCardsUnique.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AreExt"& _ 
        "raCardsUnique", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/AreExt"& _ 
        "raCardsUniqueResponse")>  _
    Function AreExtraCardsUniqueAsync(ByVal cards() As UInteger) As System.Threading.Tasks.Task(Of UInteger())
    
    ''' <summary>
    ''' It takes a block Integer and a UInteger type and returns an Integer.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExcl"& _ 
        "usiveBlock", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExcl"& _ 
        "usiveBlockResponse")>  _
    Function GetExclusiveBlock(ByVal block As Integer, ByVal type As UInteger) As Integer
    
    ''' <summary>
    ''' This is the asynchronous form of GetExclusiveBlock.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExcl"& _ 
        "usiveBlock", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExcl"& _ 
        "usiveBlockResponse")>  _
    Function GetExclusiveBlockAsync(ByVal block As Integer, ByVal type As UInteger) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' It takes a first user number and a count, giving a range of the form firstUser to firstUser
    ''' plus count minus one. For example, 100 with count 50 spans 100 to 149. The enabled filter is
    ''' a UInteger, and the Integer reply is the service's answer for that range.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Exist"& _ 
        "ingUsersInBlock", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Exist"& _ 
        "ingUsersInBlockResponse")>  _
    Function ExistingUsersInBlock(ByVal firstUser As Integer, ByVal count As Integer, ByVal enabled As UInteger) As Integer
    
    ''' <summary>
    ''' This is the Task form of ExistingUsersInBlock.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Exist"& _ 
        "ingUsersInBlock", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Exist"& _ 
        "ingUsersInBlockResponse")>  _
    Function ExistingUsersInBlockAsync(ByVal firstUser As Integer, ByVal count As Integer, ByVal enabled As UInteger) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' The matchers dictionary is serialized the same way as in GetUsers, with no comparer carried.
    ''' There is no exact-match dictionary and no enabled filter here, only start, maxCount and
    ''' order.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroups", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroupsResponse")>  _
    Function GetUserGroups(ByVal matchers As System.Collections.Generic.Dictionary(Of String, String), ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As UserGroupValue()
    
    ''' <summary>
    ''' This is the asynchronous form of GetUserGroups.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroups", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroupsResponse")>  _
    Function GetUserGroupsAsync(ByVal matchers As System.Collections.Generic.Dictionary(Of String, String), ByVal start As Integer, ByVal maxCount As Integer, ByVal order As Boolean) As System.Threading.Tasks.Task(Of UserGroupValue())
    
    ''' <summary>
    ''' It takes index, specific and [next], with the escaped keyword sent as "next". This is the
    ''' same trio of lookup arguments used by GetUser but without the enabled flag.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroup", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroupResponse")>  _
    Function GetUserGroup(ByVal index As Integer, ByVal specific As Boolean, ByVal [next] As Boolean) As UserGroupValue
    
    ''' <summary>
    ''' This is the Task form of GetUserGroup.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroup", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetUse"& _ 
        "rGroupResponse")>  _
    Function GetUserGroupAsync(ByVal index As Integer, ByVal specific As Boolean, ByVal [next] As Boolean) As System.Threading.Tasks.Task(Of UserGroupValue)
    
    ''' <summary>
    ''' It has a single start argument and returns the same DoorListingValue array as
    ''' GetDoorListing, which additionally filters by text, enabled and connected.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "sList", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "sListResponse")>  _
    Function GetDoorsList(ByVal start As Integer) As DoorListingValue()
    
    ''' <summary>
    ''' This is the asynchronous form of GetDoorsList.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "sList", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "sListResponse")>  _
    Function GetDoorsListAsync(ByVal start As Integer) As System.Threading.Tasks.Task(Of DoorListingValue())
    
    ''' <summary>
    ''' It takes a door Integer and returns a UInteger rather than a Boolean, so the result is a
    ''' code to inspect, not a plain success flag.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOn"& _ 
        "Alarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOn"& _ 
        "AlarmResponse")>  _
    Function TurnOnAlarm(ByVal door As Integer) As UInteger
    
    ''' <summary>
    ''' This is the Task form of TurnOnAlarm.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOn"& _ 
        "Alarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOn"& _ 
        "AlarmResponse")>  _
    Function TurnOnAlarmAsync(ByVal door As Integer) As System.Threading.Tasks.Task(Of UInteger)
    
    ''' <summary>
    ''' It mirrors TurnOnAlarm with the same door argument and UInteger reply, under its own Action.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOff"& _ 
        "Alarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOff"& _ 
        "AlarmResponse")>  _
    Function TurnOffAlarm(ByVal door As Integer) As UInteger
    
    ''' <summary>
    ''' This is the asynchronous form of TurnOffAlarm.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOff"& _ 
        "Alarm", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/TurnOff"& _ 
        "AlarmResponse")>  _
    Function TurnOffAlarmAsync(ByVal door As Integer) As System.Threading.Tasks.Task(Of UInteger)
    
    ''' <summary>
    ''' The argument order is index, specific, enabled, order, which differs from GetUser, as noted
    ''' there. It returns a single IOModuleValue, which may be Nothing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dule", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleResponse")>  _
    Function GetIOModule(ByVal index As Integer, ByVal specific As Boolean, ByVal enabled As Boolean, ByVal order As Boolean) As IOModuleValue
    
    ''' <summary>
    ''' This is the Task form of GetIOModule.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dule", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleResponse")>  _
    Function GetIOModuleAsync(ByVal index As Integer, ByVal specific As Boolean, ByVal enabled As Boolean, ByVal order As Boolean) As System.Threading.Tasks.Task(Of IOModuleValue)
    
    ''' <summary>
    ''' It returns a plain Integer array of controller numbers. These can feed
    ''' GetIOModulesOnController, GetIOModuleStatus and AntiPassBackReset, which all take a
    ''' controller Integer.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCont"& _ 
        "rollerIDs", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCont"& _ 
        "rollerIDsResponse")>  _
    Function GetControllerIDs(ByVal enabled As Boolean) As Integer()
    
    ''' <summary>
    ''' This is the asynchronous form of GetControllerIDs.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCont"& _ 
        "rollerIDs", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCont"& _ 
        "rollerIDsResponse")>  _
    Function GetControllerIDsAsync(ByVal enabled As Boolean) As System.Threading.Tasks.Task(Of Integer())
    
    ''' <summary>
    ''' It takes a controller number and an enabled Boolean, and returns the IOModuleValue array for
    ''' that controller.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dulesOnController", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dulesOnControllerResponse")>  _
    Function GetIOModulesOnController(ByVal controller As Integer, ByVal enabled As Boolean) As IOModuleValue()
    
    ''' <summary>
    ''' This is the Task form of GetIOModulesOnController.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dulesOnController", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "dulesOnControllerResponse")>  _
    Function GetIOModulesOnControllerAsync(ByVal controller As Integer, ByVal enabled As Boolean) As System.Threading.Tasks.Task(Of IOModuleValue())
    
    ''' <summary>
    ''' It returns an IOMStatusValue array for one controller. GetIOModuleStatusByNumber instead
    ''' returns a single status for one global I/O number.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatus", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusResponse")>  _
    Function GetIOModuleStatus(ByVal controller As Integer) As IOMStatusValue()
    
    ''' <summary>
    ''' This is the asynchronous form of GetIOModuleStatus.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatus", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusResponse")>  _
    Function GetIOModuleStatusAsync(ByVal controller As Integer) As System.Threading.Tasks.Task(Of IOMStatusValue())
    
    ''' <summary>
    ''' It takes a single global I/O number rather than a controller, and returns one IOMStatusValue
    ''' instead of an array.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusByNumber", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusByNumberResponse")>  _
    Function GetIOModuleStatusByNumber(ByVal globalIONum As Integer) As IOMStatusValue
    
    ''' <summary>
    ''' This is the Task form of GetIOModuleStatusByNumber.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusByNumber", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetIOMo"& _ 
        "duleStatusByNumberResponse")>  _
    Function GetIOModuleStatusByNumberAsync(ByVal globalIONum As Integer) As System.Threading.Tasks.Task(Of IOMStatusValue)
    
    ''' <summary>
    ''' It takes user, amount and reenable. The two Integers come first, so swapping user and amount
    ''' compiles silently.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "llyOverrideUsageLimit", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "llyOverrideUsageLimitResponse")>  _
    Function ManuallyOverrideUsageLimit(ByVal user As Integer, ByVal amount As Integer, ByVal reenable As Boolean) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of ManuallyOverrideUsageLimit.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "llyOverrideUsageLimit", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Manua"& _ 
        "llyOverrideUsageLimitResponse")>  _
    Function ManuallyOverrideUsageLimitAsync(ByVal user As Integer, ByVal amount As Integer, ByVal reenable As Boolean) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It takes a user Integer and returns an Integer, which can be compared with the amount passed
    ''' to ManuallyOverrideUsageLimit.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCurr"& _ 
        "entUsage", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCurr"& _ 
        "entUsageResponse")>  _
    Function GetCurrentUsage(ByVal user As Integer) As Integer
    
    ''' <summary>
    ''' This is the Task form of GetCurrentUsage.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCurr"& _ 
        "entUsage", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetCurr"& _ 
        "entUsageResponse")>  _
    Function GetCurrentUsageAsync(ByVal user As Integer) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' It returns a DoorPlanValue, the type accepted by InsertDoorPlan and UpdateDoorPlan and
    ''' returned by GetDoorPlan. It is not the DoorPlan type returned by GetDoorsUserHasAccessTo.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBlan"& _ 
        "kDoorPlanValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBlan"& _ 
        "kDoorPlanValueResponse")>  _
    Function GetBlankDoorPlanValue() As DoorPlanValue
    
    ''' <summary>
    ''' This is the asynchronous form of GetBlankDoorPlanValue.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBlan"& _ 
        "kDoorPlanValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetBlan"& _ 
        "kDoorPlanValueResponse")>  _
    Function GetBlankDoorPlanValueAsync() As System.Threading.Tasks.Task(Of DoorPlanValue)
    
    ''' <summary>
    ''' The DoorPlanValue is sent in full and an Integer comes back, matching the Integer result of
    ''' InsertUser and InsertExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tDoorPlanResponse")>  _
    Function InsertDoorPlan(ByVal newValues As DoorPlanValue) As Integer
    
    ''' <summary>
    ''' This is the Task form of InsertDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tDoorPlanResponse")>  _
    Function InsertDoorPlanAsync(ByVal newValues As DoorPlanValue) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' Door plans are deleted and fetched by a userNumber Integer rather than a separate plan
    ''' identifier, so each call addresses the plan through a user number.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eDoorPlanResponse")>  _
    Function DeleteDoorPlan(ByVal userNumber As Integer) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of DeleteDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eDoorPlanResponse")>  _
    Function DeleteDoorPlanAsync(ByVal userNumber As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It returns a Long, like UpdateUser and UpdateExtraRights, unlike the Integer returned by
    ''' InsertDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eDoorPlanResponse")>  _
    Function UpdateDoorPlan(ByVal updatedValues As DoorPlanValue) As Long
    
    ''' <summary>
    ''' This is the Task form of UpdateDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eDoorPlanResponse")>  _
    Function UpdateDoorPlanAsync(ByVal updatedValues As DoorPlanValue) As System.Threading.Tasks.Task(Of Long)
    
    ''' <summary>
    ''' It takes the same userNumber key as DeleteDoorPlan and returns a single DoorPlanValue, which
    ''' may be Nothing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Plan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "PlanResponse")>  _
    Function GetDoorPlan(ByVal userNumber As Integer) As DoorPlanValue
    
    ''' <summary>
    ''' This is the asynchronous form of GetDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Plan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "PlanResponse")>  _
    Function GetDoorPlanAsync(ByVal userNumber As Integer) As System.Threading.Tasks.Task(Of DoorPlanValue)
    
    ''' <summary>
    ''' It takes no arguments and returns an Integer, the largest door number for door plans, which
    ''' a client can use as the upper bound for door numbers it places in a DoorPlanValue.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMaxD"& _ 
        "oorNumberForDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMaxD"& _ 
        "oorNumberForDoorPlanResponse")>  _
    Function GetMaxDoorNumberForDoorPlan() As Integer
    
    ''' <summary>
    ''' This is the Task form of GetMaxDoorNumberForDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMaxD"& _ 
        "oorNumberForDoorPlan", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetMaxD"& _ 
        "oorNumberForDoorPlanResponse")>  _
    Function GetMaxDoorNumberForDoorPlanAsync() As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' Like getBlankUserValue, the lower-case g is fixed in the operation name and Action, so
    ''' renaming the method would break dispatch. The returned ExtraRightsValue is the type taken by
    ''' InsertExtraRights and UpdateExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkExtraRightsValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkExtraRightsValueResponse")>  _
    Function getBlankExtraRightsValue() As ExtraRightsValue
    
    ''' <summary>
    ''' This is the asynchronous form of getBlankExtraRightsValue.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkExtraRightsValue", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/getBla"& _ 
        "nkExtraRightsValueResponse")>  _
    Function getBlankExtraRightsValueAsync() As System.Threading.Tasks.Task(Of ExtraRightsValue)
    
    ''' <summary>
    ''' It sends a whole ExtraRightsValue and returns an Integer, following the same pattern as
    ''' InsertUser and InsertDoorPlan.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tExtraRightsResponse")>  _
    Function InsertExtraRights(ByVal newValues As ExtraRightsValue) As Integer
    
    ''' <summary>
    ''' This is the Task form of InsertExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Inser"& _ 
        "tExtraRightsResponse")>  _
    Function InsertExtraRightsAsync(ByVal newValues As ExtraRightsValue) As System.Threading.Tasks.Task(Of Integer)
    
    ''' <summary>
    ''' Extra rights are deleted and fetched by a user Integer, in the same way door plans use
    ''' userNumber.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eExtraRightsResponse")>  _
    Function DeleteExtraRights(ByVal user As Integer) As Boolean
    
    ''' <summary>
    ''' This is the asynchronous form of DeleteExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Delet"& _ 
        "eExtraRightsResponse")>  _
    Function DeleteExtraRightsAsync(ByVal user As Integer) As System.Threading.Tasks.Task(Of Boolean)
    
    ''' <summary>
    ''' It returns a Long, matching the other update operations.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eExtraRightsResponse")>  _
    Function UpdateExtraRights(ByVal updatedValues As ExtraRightsValue) As Long
    
    ''' <summary>
    ''' This is the Task form of UpdateExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eExtraRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/Updat"& _ 
        "eExtraRightsResponse")>  _
    Function UpdateExtraRightsAsync(ByVal updatedValues As ExtraRightsValue) As System.Threading.Tasks.Task(Of Long)
    
    ''' <summary>
    ''' It takes a user Integer and returns one ExtraRightsValue, which may be Nothing.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExtr"& _ 
        "aRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExtr"& _ 
        "aRightsResponse")>  _
    Function GetExtraRights(ByVal user As Integer) As ExtraRightsValue
    
    ''' <summary>
    ''' This is the asynchronous form of GetExtraRights.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExtr"& _ 
        "aRights", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetExtr"& _ 
        "aRightsResponse")>  _
    Function GetExtraRightsAsync(ByVal user As Integer) As System.Threading.Tasks.Task(Of ExtraRightsValue)
    
    ''' <summary>
    ''' It takes an index, a max count and [next], and returns a DoorGroupValue array. The next flag
    ''' is sent under the element name "next", as in GetDoors and GetUserGroup.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Groups", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "GroupsResponse")>  _
    Function GetDoorGroups(ByVal index As Integer, ByVal max As Integer, ByVal [next] As Boolean) As DoorGroupValue()
    
    ''' <summary>
    ''' This is the Task form of GetDoorGroups.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Groups", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "GroupsResponse")>  _
    Function GetDoorGroupsAsync(ByVal index As Integer, ByVal max As Integer, ByVal [next] As Boolean) As System.Threading.Tasks.Task(Of DoorGroupValue())
    
    ''' <summary>
    ''' It takes a single index and returns one DoorGroupValue, the single-record counterpart of
    ''' GetDoorGroups.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Group", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "GroupResponse")>  _
    Function GetDoorGroup(ByVal index As Integer) As DoorGroupValue
    
    ''' <summary>
    ''' This is the asynchronous form of GetDoorGroup and the last operation in the contract.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(IsInitiating:=false, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "Group", ReplyAction:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/GetDoor"& _ 
        "GroupResponse")>  _
    Function GetDoorGroupAsync(ByVal index As Integer) As System.Threading.Tasks.Task(Of DoorGroupValue)
End Interface
