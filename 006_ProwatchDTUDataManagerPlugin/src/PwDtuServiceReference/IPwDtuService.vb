' Declares the WCF service contract that client code uses to call a remote service for badges,
' cards, assets, certifications, clearance codes, logical devices, panels and events. A proxy or
' channel typed as this interface turns each method call into a SOAP request carrying that
' method's Action URI, then reads the reply back into the typed Pw status object shown as the
' return type. Every remote operation appears as a pair: a blocking method and a Task-returning
' method with the Async suffix. The two members of a pair carry identical Action and ReplyAction
' strings, so WCF treats them as one wire operation and the caller only picks how to wait. The
' interface holds no state and imposes no call order. Parameter names, with their exact casing,
' become the request element names, so renaming a parameter changes the messages the service
' receives.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' Namespace sets the XML namespace of every request and reply body and must equal the
    ''' service's namespace. ConfigurationName is the key that a client endpoint's contract setting
    ''' in configuration is matched against. Renaming the interface therefore leaves endpoint lookup
    ''' working, while editing this string breaks it until the configuration changes too.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://HoneywellAccess/ProWatch/DTUService", ConfigurationName:="PwDtuServiceReference.IPwDtuService")>  _
    Public Interface IPwDtuService
        
        ''' <summary>
        ''' Uploads a photo for a badge located through a custom key field rather than a badge ID.
        ''' The whole byte array is base64-encoded inside one message, so the binding's message size
        ''' limits cap the photo size. The ReplyAction literal is split with &amp; only for line
        ''' width; when editing it, change both halves together.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoByKeyFieldRespo"& _ 
            "nse")>  _
        Function SetBadgePhotoByKeyField(ByVal keyField As PwCustomBadgeField, ByVal photo() As Byte) As PwStatus
        
        ''' <summary>
        ''' Task-based twin of SetBadgePhotoByKeyField, with the same Action and ReplyAction. The
        ''' signature has no CancellationToken, so a pending upload can only end through the
        ''' binding's send timeout or through closing the channel.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoByKeyFieldRespo"& _ 
            "nse")>  _
        Function SetBadgePhotoByKeyFieldAsync(ByVal keyField As PwCustomBadgeField, ByVal photo() As Byte) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' The request element is named uniqueID after the parameter. The call returns the same
        ''' PwStatus type that most add, update and delete operations in this contract return.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/TerminateBadgeCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/TerminateBadgeCardResponse")>  _
        Function TerminateBadgeCard(ByVal uniqueID As String) As PwStatus
        
        ''' <summary>
        ''' Awaiting the task gives the same PwStatus as the blocking call; service faults and
        ''' communication errors appear when the task is awaited.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/TerminateBadgeCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/TerminateBadgeCardResponse")>  _
        Function TerminateBadgeCardAsync(ByVal uniqueID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Takes a complete PwAsset and answers with PwStatus. AddAsset further down takes the same
        ''' PwAsset type but returns PwStatusAddResource, so code that switches between adding and
        ''' updating must handle two different reply types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateAssetResponse")>  _
        Function UpdateAsset(ByVal asset As PwAsset) As PwStatus
        
        ''' <summary>
        ''' Async form of UpdateAsset, sharing its Action. WCF rejects a sync/async pair whose
        ''' actions differ, so edit both attributes together.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateAssetResponse")>  _
        Function UpdateAssetAsync(ByVal asset As PwAsset) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Unlike most writes here, the badge update returns its own PwStatusUpdateBadge type
        ''' rather than plain PwStatus. Callers reading the result must use that type's members.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeResponse")>  _
        Function UpdateBadge(ByVal badge As PwBadge) As PwStatusUpdateBadge
        
        ''' <summary>
        ''' The task resolves to PwStatusUpdateBadge, the same reply type as UpdateBadgeByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeResponse")>  _
        Function UpdateBadgeAsync(ByVal badge As PwBadge) As System.Threading.Tasks.Task(Of PwStatusUpdateBadge)
        
        ''' <summary>
        ''' Takes a whole PwBadgeAsset object. The matching delete, DeleteBadgeAsset, instead takes
        ''' three separate strings, so the three operations on badge assets do not share one
        ''' argument shape.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeAssetResponse")>  _
        Function UpdateBadgeAsset(ByVal asset As PwBadgeAsset) As PwStatus
        
        ''' <summary>
        ''' Task-returning form of UpdateBadgeAsset. The same PwBadgeAsset instance is serialized at
        ''' call time, so changing it after the call starts has no defined effect on the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeAssetResponse")>  _
        Function UpdateBadgeAssetAsync(ByVal asset As PwBadgeAsset) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Updates a badge identified through keyField instead of an ID inside the badge. According
        ''' to its name, createIfKeyFieldNotFound asks the service to create the badge when the key
        ''' matches nothing; the contract only sends the Boolean, and the service decides what it
        ''' does. The split ReplyAction joins into one constant.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeByKeyFieldRespo"& _ 
            "nse")>  _
        Function UpdateBadgeByKeyField(ByVal badge As PwBadge, ByVal keyField As PwCustomBadgeField, ByVal createIfKeyFieldNotFound As Boolean) As PwStatusUpdateBadge
        
        ''' <summary>
        ''' Async form of UpdateBadgeByKeyField. All three arguments, including the Boolean, are
        ''' sent as separate named elements, just as in the blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeByKeyFieldRespo"& _ 
            "nse")>  _
        Function UpdateBadgeByKeyFieldAsync(ByVal badge As PwBadge, ByVal keyField As PwCustomBadgeField, ByVal createIfKeyFieldNotFound As Boolean) As System.Threading.Tasks.Task(Of PwStatusUpdateBadge)
        
        ''' <summary>
        ''' Takes a single PwBadgeCert named certification. DeleteBadgeCert below addresses a
        ''' certification by badgeID and rowID strings instead of by this object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeCertResponse")>  _
        Function UpdateBadgeCert(ByVal certification As PwBadgeCert) As PwStatus
        
        ''' <summary>
        ''' Same operation as UpdateBadgeCert, returning a Task of PwStatus.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateBadgeCertResponse")>  _
        Function UpdateBadgeCertAsync(ByVal certification As PwBadgeCert) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' In VB, updateCard and UpdateCard differ only in case and so are the same name, which is
        ''' why the parameter is called updateCard1. MessageParameterAttribute puts the name
        ''' updateCard back on the wire, so the service still receives the element it expects.
        ''' Removing the attribute would send updateCard1 and break the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardResponse")>  _
        Function UpdateCard(<System.ServiceModel.MessageParameterAttribute(Name:="updateCard")> ByVal updateCard1 As PwCard) As PwStatusCard
        
        ''' <summary>
        ''' No attribute is needed here: UpdateCardAsync does not clash with updateCard, and the
        ''' plain parameter name already yields the same updateCard element as the blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardResponse")>  _
        Function UpdateCardAsync(ByVal updateCard As PwCard) As System.Threading.Tasks.Task(Of PwStatusCard)
        
        ''' <summary>
        ''' Sends one PwCardLogDevEx object. The delete counterpart, DeleteCardLogDevEx, instead
        ''' takes a card number plus a PwLogDev, so building a delete request does not need a full
        ''' PwCardLogDevEx.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardLogDevExResponse")>  _
        Function UpdateCardLogDevEx(ByVal logDevEx As PwCardLogDevEx) As PwStatus
        
        ''' <summary>
        ''' Async form of UpdateCardLogDevEx; the action, reply type and serialized argument all
        ''' match the blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/UpdateCardLogDevExResponse")>  _
        Function UpdateCardLogDevExAsync(ByVal logDevEx As PwCardLogDevEx) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Adds an asset and returns PwStatusAddResource, a different type from the PwStatus that
        ''' UpdateAsset returns for the same PwAsset input.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddAssetResponse")>  _
        Function AddAsset(ByVal asset As PwAsset) As PwStatusAddResource
        
        ''' <summary>
        ''' Awaiting this yields PwStatusAddResource. The binding's timeouts apply exactly as they
        ''' do for the blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddAssetResponse")>  _
        Function AddAssetAsync(ByVal asset As PwAsset) As System.Threading.Tasks.Task(Of PwStatusAddResource)
        
        ''' <summary>
        ''' Creates a badge and returns the dedicated PwStatusAddBadge type. UpdateBadge and
        ''' UpdateBadgeByKeyField each return PwStatusUpdateBadge instead.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeResponse")>  _
        Function AddBadge(ByVal badge As PwBadge) As PwStatusAddBadge
        
        ''' <summary>
        ''' Task-based AddBadge. A fault on the service side surfaces when the returned task is
        ''' awaited.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeResponse")>  _
        Function AddBadgeAsync(ByVal badge As PwBadge) As System.Threading.Tasks.Task(Of PwStatusAddBadge)
        
        ''' <summary>
        ''' Takes the same PwBadgeAsset type as UpdateBadgeAsset. Only the Action distinguishes an
        ''' add from an update on the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeAssetResponse")>  _
        Function AddBadgeAsset(ByVal asset As PwBadgeAsset) As PwStatus
        
        ''' <summary>
        ''' Async twin of AddBadgeAsset, with an identical Action string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeAssetResponse")>  _
        Function AddBadgeAssetAsync(ByVal asset As PwBadgeAsset) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Add and update of a badge certification share the argument type PwBadgeCert and the
        ''' reply type PwStatus. Only the operation chosen tells the service which one to perform.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeCertResponse")>  _
        Function AddBadgeCert(ByVal certification As PwBadgeCert) As PwStatus
        
        ''' <summary>
        ''' Task-returning AddBadgeCert.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgeCertResponse")>  _
        Function AddBadgeCertAsync(ByVal certification As PwBadgeCert) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Sends a badge ID plus an array of partitions in a single request. With the default
        ''' DataContractSerializer, an array set to Nothing and an empty array encode differently,
        ''' so the service can tell them apart. The removal operation takes one partitionID at a
        ''' time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgePartition", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgePartitionResponse")>  _
        Function AddBadgePartition(ByVal badgeID As String, ByVal partitions() As PwPartition) As PwStatus
        
        ''' <summary>
        ''' Async form of AddBadgePartition. The partitions array is serialized once when the
        ''' request is sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgePartition", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddBadgePartitionResponse")>  _
        Function AddBadgePartitionAsync(ByVal badgeID As String, ByVal partitions() As PwPartition) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Takes a PwCard named newCard and returns PwStatusCard, the same reply type as UpdateCard
        ''' and AddCardByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardResponse")>  _
        Function AddCard(ByVal newCard As PwCard) As PwStatusCard
        
        ''' <summary>
        ''' Task-based AddCard, resolving to PwStatusCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardResponse")>  _
        Function AddCardAsync(ByVal newCard As PwCard) As System.Threading.Tasks.Task(Of PwStatusCard)
        
        ''' <summary>
        ''' Adds a card to the badge found through a PwCustomBadgeField key, the same key type used
        ''' by the other ByKeyField operations. The reply type is PwStatusCard, as for AddCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardByKeyFieldResponse")>  _
        Function AddCardByKeyField(ByVal newCard As PwCard, ByVal keyField As PwCustomBadgeField) As PwStatusCard
        
        ''' <summary>
        ''' Async form of AddCardByKeyField, sharing its Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardByKeyFieldResponse")>  _
        Function AddCardByKeyFieldAsync(ByVal newCard As PwCard, ByVal keyField As PwCustomBadgeField) As System.Threading.Tasks.Task(Of PwStatusCard)
        
        ''' <summary>
        ''' Cards are addressed here by a cardNumber string, not by a PwCard object, and the new
        ''' clearance codes travel as a PwClearCode array. Nothing and an empty array serialize
        ''' differently.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardClearCode", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardClearCodeResponse")>  _
        Function AddCardClearCode(ByVal cardNumber As String, ByVal newClearCodes() As PwClearCode) As PwStatus
        
        ''' <summary>
        ''' Task-returning AddCardClearCode.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardClearCode", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardClearCodeResponse")>  _
        Function AddCardClearCodeAsync(ByVal cardNumber As String, ByVal newClearCodes() As PwClearCode) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Adds one PwCardLogDevEx record. This is the same argument type as UpdateCardLogDevEx;
        ''' the two calls differ only in Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardLogDevExResponse")>  _
        Function AddCardLogDevEx(ByVal logDevEx As PwCardLogDevEx) As PwStatus
        
        ''' <summary>
        ''' Async form of AddCardLogDevEx.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/AddCardLogDevExResponse")>  _
        Function AddCardLogDevExAsync(ByVal logDevEx As PwCardLogDevEx) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' The capitalised names AreaID, CardNo and CurrDateTime are the wire element names, so
        ''' their casing must stay as it is. CurrDateTime is a String, not a Date, so the caller
        ''' chooses its text format and the contract enforces none.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessArea", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessAreaResponse")>  _
        Function CanCardAccessArea(ByVal AreaID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As PwStatus
        
        ''' <summary>
        ''' Async CanCardAccessArea. The three arguments are all Strings, so swapping two of them at
        ''' the call site still compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessArea", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessAreaResponse")>  _
        Function CanCardAccessAreaAsync(ByVal AreaID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Same shape as CanCardAccessArea, but the first String is a logical device ID sent as
        ''' LogDevID. The answer is a plain PwStatus. The ReplyAction literal is split only for
        ''' width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessLogDev", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessLogDevRespo"& _ 
            "nse")>  _
        Function CanCardAccessLogDev(ByVal LogDevID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As PwStatus
        
        ''' <summary>
        ''' Task-based CanCardAccessLogDev. All three arguments are Strings, so argument order is
        ''' not checked by the compiler.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessLogDev", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CanCardAccessLogDevRespo"& _ 
            "nse")>  _
        Function CanCardAccessLogDevAsync(ByVal LogDevID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' All inputs for copying a card are bundled into one PwCopyCardParameters object, so the
        ''' request body has a single copyCardParams element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CopyCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CopyCardResponse")>  _
        Function CopyCard(ByVal copyCardParams As PwCopyCardParameters) As PwStatus
        
        ''' <summary>
        ''' Async form of CopyCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CopyCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/CopyCardResponse")>  _
        Function CopyCardAsync(ByVal copyCardParams As PwCopyCardParameters) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Deletes by a single assetID string and returns PwStatus. The contract itself does not
        ''' constrain an empty or unknown ID; the service decides how to answer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteAssetResponse")>  _
        Function DeleteAsset(ByVal assetID As String) As PwStatus
        
        ''' <summary>
        ''' Task-returning DeleteAsset.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteAssetResponse")>  _
        Function DeleteAssetAsync(ByVal assetID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Identifies the badge only by badgeID, the same element name used by GetBadge, GetCards
        ''' and the other badge-scoped calls.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeResponse")>  _
        Function DeleteBadge(ByVal badgeID As String) As PwStatus
        
        ''' <summary>
        ''' Async DeleteBadge.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeResponse")>  _
        Function DeleteBadgeAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Takes three Strings: badgeID, assetID and assetNo. They are typed alike, so passing them
        ''' in the wrong order compiles and is sent under the wrong element names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeAssetResponse")>  _
        Function DeleteBadgeAsset(ByVal badgeID As String, ByVal assetID As String, ByVal assetNo As String) As PwStatus
        
        ''' <summary>
        ''' Async form of DeleteBadgeAsset, with the same three String arguments in the same order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeAsset", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeAssetResponse")>  _
        Function DeleteBadgeAssetAsync(ByVal badgeID As String, ByVal assetID As String, ByVal assetNo As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Removes one partition from a badge by its partitionID. AddBadgePartition, by contrast,
        ''' accepts an array, so removing several partitions takes one call each. The ReplyAction is
        ''' split for width only.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgePartition", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgePartitionRespon"& _ 
            "se")>  _
        Function DeleteBadgePartition(ByVal badgeID As String, ByVal partitionID As String) As PwStatus
        
        ''' <summary>
        ''' Task-based DeleteBadgePartition.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgePartition", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgePartitionRespon"& _ 
            "se")>  _
        Function DeleteBadgePartitionAsync(ByVal badgeID As String, ByVal partitionID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' A certification is addressed by badgeID together with rowID, both Strings. Mixing up
        ''' their order is not caught at compile time.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeCertResponse")>  _
        Function DeleteBadgeCert(ByVal badgeID As String, ByVal rowID As String) As PwStatus
        
        ''' <summary>
        ''' Async DeleteBadgeCert.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeCert", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteBadgeCertResponse")>  _
        Function DeleteBadgeCertAsync(ByVal badgeID As String, ByVal rowID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Deletes a card by cardNumber, the same key string used by GetCard and the clear-code
        ''' operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardResponse")>  _
        Function DeleteCard(ByVal cardNumber As String) As PwStatus
        
        ''' <summary>
        ''' Task-returning DeleteCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardResponse")>  _
        Function DeleteCardAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Takes a PwClearCode array of codes to remove from one card. Do not confuse it with
        ''' DeleteCardClearCodes just below, which differs by one letter and takes no list.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCode", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodeResponse")>  _
        Function DeleteCardClearCode(ByVal cardNumber As String, ByVal deleteClearCodes() As PwClearCode) As PwStatus
        
        ''' <summary>
        ''' Async form of DeleteCardClearCode.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCode", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodeResponse")>  _
        Function DeleteCardClearCodeAsync(ByVal cardNumber As String, ByVal deleteClearCodes() As PwClearCode) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Takes only cardNumber and sends no clear-code list, unlike DeleteCardClearCode above.
        ''' The ReplyAction text is split for width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodesResp"& _ 
            "onse")>  _
        Function DeleteCardClearCodes(ByVal cardNumber As String) As PwStatus
        
        ''' <summary>
        ''' Task-based DeleteCardClearCodes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardClearCodesResp"& _ 
            "onse")>  _
        Function DeleteCardClearCodesAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Deletes by cardNumber plus a PwLogDev, not by the PwCardLogDevEx type that the add and
        ''' update operations take.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardLogDevExRespo"& _ 
            "nse")>  _
        Function DeleteCardLogDevEx(ByVal cardNumber As String, ByVal logDev As PwLogDev) As PwStatus
        
        ''' <summary>
        ''' Async DeleteCardLogDevEx.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardLogDevEx", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/DeleteCardLogDevExRespo"& _ 
            "nse")>  _
        Function DeleteCardLogDevExAsync(ByVal cardNumber As String, ByVal logDev As PwLogDev) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Returns PwStatusGetAreaOcc for one areaID. The split ReplyAction forms one constant.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreaOccupants", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreaOccupantsRespon"& _ 
            "se")>  _
        Function GetAreaOccupants(ByVal areaID As String) As PwStatusGetAreaOcc
        
        ''' <summary>
        ''' Task-returning GetAreaOccupants.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreaOccupants", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreaOccupantsRespon"& _ 
            "se")>  _
        Function GetAreaOccupantsAsync(ByVal areaID As String) As System.Threading.Tasks.Task(Of PwStatusGetAreaOcc)
        
        ''' <summary>
        ''' The getLogDevData flag travels with the request. Per its name, it controls whether
        ''' logical-device data accompanies the areas, and the service applies it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreas", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreasResponse")>  _
        Function GetAreas(ByVal getLogDevData As Boolean) As PwStatusGetAreas
        
        ''' <summary>
        ''' Async GetAreas, with the same Boolean argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreas", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAreasResponse")>  _
        Function GetAreasAsync(ByVal getLogDevData As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetAreas)
        
        ''' <summary>
        ''' Takes no arguments and has no paging parameters, so every asset comes back in one reply,
        ''' bounded by the binding's maximum received message size.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAssets", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAssetsResponse")>  _
        Function GetAssets() As PwStatusGetAssets
        
        ''' <summary>
        ''' Task-based GetAssets.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAssets", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetAssetsResponse")>  _
        Function GetAssetsAsync() As System.Threading.Tasks.Task(Of PwStatusGetAssets)
        
        ''' <summary>
        ''' Fetches one badge by badgeID. The getCardData flag is sent as its own element, and the
        ''' reply type PwStatusGetBadge is shared with the other badge reads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeResponse")>  _
        Function GetBadge(ByVal badgeID As String, ByVal getCardData As Boolean) As PwStatusGetBadge
        
        ''' <summary>
        ''' Async GetBadge.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadge", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeResponse")>  _
        Function GetBadgeAsync(ByVal badgeID As String, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Returns the assets linked to one badgeID, as PwStatusGetBadgeAssets.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeAssets", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeAssetsResponse")>  _
        Function GetBadgeAssets(ByVal badgeID As String) As PwStatusGetBadgeAssets
        
        ''' <summary>
        ''' Task-returning GetBadgeAssets.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeAssets", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeAssetsResponse")>  _
        Function GetBadgeAssetsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of PwStatusGetBadgeAssets)
        
        ''' <summary>
        ''' Selects the blob with a PwBlobType value, whereas SetBadgeBlob selects it with a
        ''' blobTypeID String. Reads and writes of blobs therefore take different argument types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlob", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobResponse")>  _
        Function GetBadgeBlob(ByVal badgeID As String, ByVal blobType As PwBlobType) As PwStatusGetBlob
        
        ''' <summary>
        ''' Async GetBadgeBlob.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlob", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobResponse")>  _
        Function GetBadgeBlobAsync(ByVal badgeID As String, ByVal blobType As PwBlobType) As System.Threading.Tasks.Task(Of PwStatusGetBlob)
        
        ''' <summary>
        ''' Blob read keyed by a custom badge field instead of badgeID. It returns PwStatusGetBlob,
        ''' the same type as GetBadgeBlob and the photo reads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobByKeyField"& _ 
            "Response")>  _
        Function GetBadgeBlobByKeyField(ByVal keyField As PwCustomBadgeField, ByVal blobType As PwBlobType) As PwStatusGetBlob
        
        ''' <summary>
        ''' Task-based GetBadgeBlobByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeBlobByKeyField"& _ 
            "Response")>  _
        Function GetBadgeBlobByKeyFieldAsync(ByVal keyField As PwCustomBadgeField, ByVal blobType As PwBlobType) As System.Threading.Tasks.Task(Of PwStatusGetBlob)
        
        ''' <summary>
        ''' Finds a badge from a cardNumber rather than a badgeID. It returns the same
        ''' PwStatusGetBadge type, so the same reply-handling code serves both lookups.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByCardResponse")>  _
        Function GetBadgeByCard(ByVal cardNumber As String, ByVal getCardData As Boolean) As PwStatusGetBadge
        
        ''' <summary>
        ''' Async GetBadgeByCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByCardResponse")>  _
        Function GetBadgeByCardAsync(ByVal cardNumber As String, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Badge lookup through a PwCustomBadgeField key, with the same getCardData flag and reply
        ''' type as GetBadge.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByKeyFieldRespon"& _ 
            "se")>  _
        Function GetBadgeByKeyField(ByVal keyField As PwCustomBadgeField, ByVal getCardData As Boolean) As PwStatusGetBadge
        
        ''' <summary>
        ''' Task-returning GetBadgeByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeByKeyFieldRespon"& _ 
            "se")>  _
        Function GetBadgeByKeyFieldAsync(ByVal keyField As PwCustomBadgeField, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Returns PwStatusGetBadgeCerts for one badgeID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeCerts", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeCertsResponse")>  _
        Function GetBadgeCerts(ByVal badgeID As String) As PwStatusGetBadgeCerts
        
        ''' <summary>
        ''' Async GetBadgeCerts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeCerts", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeCertsResponse")>  _
        Function GetBadgeCertsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of PwStatusGetBadgeCerts)
        
        ''' <summary>
        ''' The photo read returns PwStatusGetBlob, the same wrapper type as the general blob reads,
        ''' so one reader can serve both.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhoto", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoResponse")>  _
        Function GetBadgePhoto(ByVal badgeID As String) As PwStatusGetBlob
        
        ''' <summary>
        ''' Task-based GetBadgePhoto.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhoto", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoResponse")>  _
        Function GetBadgePhotoAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of PwStatusGetBlob)
        
        ''' <summary>
        ''' Photo read keyed by a custom field. The ReplyAction is split across two literals for
        ''' width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoByKeyFie"& _ 
            "ldResponse")>  _
        Function GetBadgePhotoByKeyField(ByVal keyField As PwCustomBadgeField) As PwStatusGetBlob
        
        ''' <summary>
        ''' Async GetBadgePhotoByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoByKeyField", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgePhotoByKeyFie"& _ 
            "ldResponse")>  _
        Function GetBadgePhotoByKeyFieldAsync(ByVal keyField As PwCustomBadgeField) As System.Threading.Tasks.Task(Of PwStatusGetBlob)
        
        ''' <summary>
        ''' Takes no paging arguments, so all badges come back in one PwStatusGetBadge reply.
        ''' GetBadgesPaging covers the same need in pages that fit message size limits.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadges", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesResponse")>  _
        Function GetBadges() As PwStatusGetBadge
        
        ''' <summary>
        ''' Task-returning GetBadges. A large result may exceed the binding's maximum received
        ''' message size.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadges", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesResponse")>  _
        Function GetBadgesAsync() As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Paged by pageSize and page, both Integers. The contract does not fix whether page counts
        ''' from zero or one, or which values are valid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesCardsResponse")>  _
        Function GetBadgesCards(ByVal pageSize As Integer, ByVal page As Integer) As PwStatusGetBadge
        
        ''' <summary>
        ''' Async GetBadgesCards.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesCardsResponse")>  _
        Function GetBadgesCardsAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' A paged blob read that returns PwStatusGetBadgeBlobs. Blob bytes make each page heavy,
        ''' so pageSize directly drives the message size.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesBlobs", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesBlobsResponse")>  _
        Function GetBadgesBlobs(ByVal pageSize As Integer, ByVal page As Integer) As PwStatusGetBadgeBlobs
        
        ''' <summary>
        ''' Task-based GetBadgesBlobs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesBlobs", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesBlobsResponse")>  _
        Function GetBadgesBlobsAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of PwStatusGetBadgeBlobs)
        
        ''' <summary>
        ''' startDate and endDate are Dates sent as xs:dateTime. With the DataContractSerializer, a
        ''' Utc, Local or Unspecified Kind produces different offset text, so set the Kind
        ''' deliberately.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesModified", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesModifiedRespons"& _ 
            "e")>  _
        Function GetBadgesModified(ByVal startDate As Date, ByVal endDate As Date) As PwStatusGetBadge
        
        ''' <summary>
        ''' Async GetBadgesModified. Date Kind handling is the same as for the blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesModified", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesModifiedRespons"& _ 
            "e")>  _
        Function GetBadgesModifiedAsync(ByVal startDate As Date, ByVal endDate As Date) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Same pageSize and page arguments as GetBadgesCards, returning PwStatusGetBadge, the type
        ''' that GetBadges returns unpaged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesPaging", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesPagingResponse")>  _
        Function GetBadgesPaging(ByVal pageSize As Integer, ByVal page As Integer) As PwStatusGetBadge
        
        ''' <summary>
        ''' Task-returning GetBadgesPaging.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesPaging", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgesPagingResponse")>  _
        Function GetBadgesPagingAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of PwStatusGetBadge)
        
        ''' <summary>
        ''' Takes no input and returns PwStatusGetBadgeSchema.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchema", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaResponse")>  _
        Function GetBadgeSchema() As PwStatusGetBadgeSchema
        
        ''' <summary>
        ''' Async GetBadgeSchema.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchema", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaResponse")>  _
        Function GetBadgeSchemaAsync() As System.Threading.Tasks.Task(Of PwStatusGetBadgeSchema)
        
        ''' <summary>
        ''' Takes one columnName String and returns PwStatusGetBadgeSchemaDD. The column name is
        ''' passed through as text without any check in this contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaDD", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaDDResponse")>  _
        Function GetBadgeSchemaDD(ByVal columnName As String) As PwStatusGetBadgeSchemaDD
        
        ''' <summary>
        ''' Task-based GetBadgeSchemaDD.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaDD", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeSchemaDDResponse")>  _
        Function GetBadgeSchemaDDAsync(ByVal columnName As String) As System.Threading.Tasks.Task(Of PwStatusGetBadgeSchemaDD)
        
        ''' <summary>
        ''' Argument-free lookup returning PwStatusGetBadgeStatuses. The ReplyAction is split for
        ''' width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeStatuses", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeStatusesRespon"& _ 
            "se")>  _
        Function GetBadgeStatuses() As PwStatusGetBadgeStatuses
        
        ''' <summary>
        ''' Async GetBadgeStatuses.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeStatuses", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeStatusesRespon"& _ 
            "se")>  _
        Function GetBadgeStatusesAsync() As System.Threading.Tasks.Task(Of PwStatusGetBadgeStatuses)
        
        ''' <summary>
        ''' Argument-free lookup returning PwStatusGetBadgeTypes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeTypes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeTypesResponse")>  _
        Function GetBadgeTypes() As PwStatusGetBadgeTypes
        
        ''' <summary>
        ''' Task-returning GetBadgeTypes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeTypes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetBadgeTypesResponse")>  _
        Function GetBadgeTypesAsync() As System.Threading.Tasks.Task(Of PwStatusGetBadgeTypes)
        
        ''' <summary>
        ''' The singular GetCard looks up by cardNumber and returns PwStatusGetCard. The plural
        ''' GetCards below is keyed by badgeID and returns a different type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCardResponse")>  _
        Function GetCard(ByVal cardNumber As String) As PwStatusGetCard
        
        ''' <summary>
        ''' Async GetCard.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCard", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCardResponse")>  _
        Function GetCardAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of PwStatusGetCard)
        
        ''' <summary>
        ''' Keyed by badgeID, not by card number, and returns PwStatusGetCards.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCardsResponse")>  _
        Function GetCards(ByVal badgeID As String) As PwStatusGetCards
        
        ''' <summary>
        ''' Task-based GetCards.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCardsResponse")>  _
        Function GetCardsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of PwStatusGetCards)
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetCertifications.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCertifications", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCertificationsResp"& _ 
            "onse")>  _
        Function GetCertifications() As PwStatusGetCertifications
        
        ''' <summary>
        ''' Async GetCertifications.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCertifications", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCertificationsResp"& _ 
            "onse")>  _
        Function GetCertificationsAsync() As System.Threading.Tasks.Task(Of PwStatusGetCertifications)
        
        ''' <summary>
        ''' Unfiltered channel list. GetChannelsBySite returns the same PwStatusGetChannels type for
        ''' one siteID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsResponse")>  _
        Function GetChannels() As PwStatusGetChannels
        
        ''' <summary>
        ''' Task-returning GetChannels.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsResponse")>  _
        Function GetChannelsAsync() As System.Threading.Tasks.Task(Of PwStatusGetChannels)
        
        ''' <summary>
        ''' Filters by a siteID String and shares its reply type with GetChannels. The split
        ''' ReplyAction joins into one constant.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsBySiteRespon"& _ 
            "se")>  _
        Function GetChannelsBySite(ByVal siteID As String) As PwStatusGetChannels
        
        ''' <summary>
        ''' Async GetChannelsBySite.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetChannelsBySiteRespon"& _ 
            "se")>  _
        Function GetChannelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of PwStatusGetChannels)
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetClearCodes. The LD variant below takes one
        ''' clearCodeID and returns a different type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesRespon"& _ 
            "se")>  _
        Function GetClearanceCodes() As PwStatusGetClearCodes
        
        ''' <summary>
        ''' Task-based GetClearanceCodes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodes", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesRespon"& _ 
            "se")>  _
        Function GetClearanceCodesAsync() As System.Threading.Tasks.Task(Of PwStatusGetClearCodes)
        
        ''' <summary>
        ''' Takes a single clearCodeID and returns PwStatusGetClearCodesLD.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesLD", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesLDRespo"& _ 
            "nse")>  _
        Function GetClearanceCodesLD(ByVal clearCodeID As String) As PwStatusGetClearCodesLD
        
        ''' <summary>
        ''' Async GetClearanceCodesLD.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesLD", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetClearanceCodesLDRespo"& _ 
            "nse")>  _
        Function GetClearanceCodesLDAsync(ByVal clearCodeID As String) As System.Threading.Tasks.Task(Of PwStatusGetClearCodesLD)
        
        ''' <summary>
        ''' Returns PwStatusGetCompanies for all companies, the same type GetCompany returns for a
        ''' single companyID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanies", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompaniesResponse")>  _
        Function GetCompanies() As PwStatusGetCompanies
        
        ''' <summary>
        ''' Task-returning GetCompanies.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanies", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompaniesResponse")>  _
        Function GetCompaniesAsync() As System.Threading.Tasks.Task(Of PwStatusGetCompanies)
        
        ''' <summary>
        ''' Although it asks for one companyID, the reply type is the plural PwStatusGetCompanies,
        ''' so callers read the company from that collection type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompany", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyResponse")>  _
        Function GetCompany(ByVal companyID As String) As PwStatusGetCompanies
        
        ''' <summary>
        ''' Async GetCompany.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompany", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyResponse")>  _
        Function GetCompanyAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of PwStatusGetCompanies)
        
        ''' <summary>
        ''' Returns PwStatusGetCoContacts for one companyID.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyContacts", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyContactsResp"& _ 
            "onse")>  _
        Function GetCompanyContacts(ByVal companyID As String) As PwStatusGetCoContacts
        
        ''' <summary>
        ''' Task-based GetCompanyContacts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyContacts", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyContactsResp"& _ 
            "onse")>  _
        Function GetCompanyContactsAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of PwStatusGetCoContacts)
        
        ''' <summary>
        ''' Takes a companyID and returns PwStatusGetCompanyMSP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyMSP", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyMSPResponse")>  _
        Function GetCompanyMSP(ByVal companyID As String) As PwStatusGetCompanyMSP
        
        ''' <summary>
        ''' Async GetCompanyMSP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyMSP", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetCompanyMSPResponse")>  _
        Function GetCompanyMSPAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of PwStatusGetCompanyMSP)
        
        ''' <summary>
        ''' The parameter names SiteID and IncludeLogDevHw are Pascal-cased and go on the wire
        ''' exactly as written.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevices", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesRe"& _ 
            "sponse")>  _
        Function GetLogicalDevices(ByVal SiteID As String, ByVal IncludeLogDevHw As Boolean) As PwStatusGetLogDevices
        
        ''' <summary>
        ''' Task-returning GetLogicalDevices.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevices", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesRe"& _ 
            "sponse")>  _
        Function GetLogicalDevicesAsync(ByVal SiteID As String, ByVal IncludeLogDevHw As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetLogDevices)
        
        ''' <summary>
        ''' Same Boolean as GetLogicalDevices but with no site filter, returning the same
        ''' PwStatusGetLogDevices type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesAll", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesAll"& _ 
            "Response")>  _
        Function GetLogicalDevicesAll(ByVal IncludeLogDevHw As Boolean) As PwStatusGetLogDevices
        
        ''' <summary>
        ''' Async GetLogicalDevicesAll.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesAll", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDevicesAll"& _ 
            "Response")>  _
        Function GetLogicalDevicesAllAsync(ByVal IncludeLogDevHw As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetLogDevices)
        
        ''' <summary>
        ''' Hardware for one logical device, sent as LogDevID. The Hardware* control calls below
        ''' name the same kind of ID logicalDevID, and each name is fixed on the wire as written.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDeviceHardware", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDeviceHardwa"& _ 
            "reResponse")>  _
        Function GetLogicalDeviceHardware(ByVal LogDevID As String) As PwStatusGetLogDeviceHardware
        
        ''' <summary>
        ''' Task-based GetLogicalDeviceHardware.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDeviceHardware", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogicalDeviceHardwa"& _ 
            "reResponse")>  _
        Function GetLogicalDeviceHardwareAsync(ByVal LogDevID As String) As System.Threading.Tasks.Task(Of PwStatusGetLogDeviceHardware)
        
        ''' <summary>
        ''' Filters by the hwClass String. The Boolean is named logicalDevHW here, not
        ''' IncludeLogDevHw as in the other device queries, and that name is what the service
        ''' receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogDevsByHWClass", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogDevsByHWClassRe"& _ 
            "sponse")>  _
        Function GetLogDevsByHWClass(ByVal hwClass As String, ByVal logicalDevHW As Boolean) As PwStatusGetLogDevices
        
        ''' <summary>
        ''' Async GetLogDevsByHWClass.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogDevsByHWClass", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetLogDevsByHWClassRe"& _ 
            "sponse")>  _
        Function GetLogDevsByHWClassAsync(ByVal hwClass As String, ByVal logicalDevHW As Boolean) As System.Threading.Tasks.Task(Of PwStatusGetLogDevices)
        
        ''' <summary>
        ''' Unfiltered panel list. GetPanelsBySite returns the same PwStatusGetPanels type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsResponse")>  _
        Function GetPanels() As PwStatusGetPanels
        
        ''' <summary>
        ''' Task-returning GetPanels.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsResponse")>  _
        Function GetPanelsAsync() As System.Threading.Tasks.Task(Of PwStatusGetPanels)
        
        ''' <summary>
        ''' Restricts the panel list to one siteID String. The ReplyAction is split for width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsBySiteRespons"& _ 
            "e")>  _
        Function GetPanelsBySite(ByVal siteID As String) As PwStatusGetPanels
        
        ''' <summary>
        ''' Async GetPanelsBySite.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelsBySiteRespons"& _ 
            "e")>  _
        Function GetPanelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of PwStatusGetPanels)
        
        ''' <summary>
        ''' Per-panel time zones, returning PwStatusGetTimeZones, the same type as the unfiltered
        ''' GetTimeZones.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelTimeZones", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelTimeZonesRespons"& _ 
            "e")>  _
        Function GetPanelTimeZones(ByVal panelID As String) As PwStatusGetTimeZones
        
        ''' <summary>
        ''' Task-based GetPanelTimeZones.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelTimeZones", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPanelTimeZonesRespons"& _ 
            "e")>  _
        Function GetPanelTimeZonesAsync(ByVal panelID As String) As System.Threading.Tasks.Task(Of PwStatusGetTimeZones)
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetPartitions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPartitions", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPartitionsResponse")>  _
        Function GetPartitions() As PwStatusGetPartitions
        
        ''' <summary>
        ''' Async GetPartitions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPartitions", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPartitionsResponse")>  _
        Function GetPartitionsAsync() As System.Threading.Tasks.Task(Of PwStatusGetPartitions)
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetPrograms.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPrograms", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetProgramsResponse")>  _
        Function GetPrograms() As PwStatusGetPrograms
        
        ''' <summary>
        ''' Task-returning GetPrograms.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetPrograms", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetProgramsResponse")>  _
        Function GetProgramsAsync() As System.Threading.Tasks.Task(Of PwStatusGetPrograms)
        
        ''' <summary>
        ''' Returns PwStatusGetSites. The siteID arguments of the BySite operations are plain
        ''' Strings, and nothing in the contract links their type to this reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSites", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSitesResponse")>  _
        Function GetSites() As PwStatusGetSites
        
        ''' <summary>
        ''' Async GetSites.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSites", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSitesResponse")>  _
        Function GetSitesAsync() As System.Threading.Tasks.Task(Of PwStatusGetSites)
        
        ''' <summary>
        ''' Unfiltered subpanel list, returning the same type as GetSubpanelsBySite.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsResponse")>  _
        Function GetSubpanels() As PwStatusGetSubpanels
        
        ''' <summary>
        ''' Task-based GetSubpanels.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanels", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsResponse")>  _
        Function GetSubpanelsAsync() As System.Threading.Tasks.Task(Of PwStatusGetSubpanels)
        
        ''' <summary>
        ''' Filters subpanels by a siteID String. The ReplyAction is split across two literals.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsBySiteResp"& _ 
            "onse")>  _
        Function GetSubpanelsBySite(ByVal siteID As String) As PwStatusGetSubpanels
        
        ''' <summary>
        ''' Async GetSubpanelsBySite.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsBySite", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetSubpanelsBySiteResp"& _ 
            "onse")>  _
        Function GetSubpanelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of PwStatusGetSubpanels)
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetTimeZones, shared with GetPanelTimeZones.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetTimeZones", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetTimeZonesResponse")>  _
        Function GetTimeZones() As PwStatusGetTimeZones
        
        ''' <summary>
        ''' Task-returning GetTimeZones.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetTimeZones", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetTimeZonesResponse")>  _
        Function GetTimeZonesAsync() As System.Threading.Tasks.Task(Of PwStatusGetTimeZones)
        
        ''' <summary>
        ''' Takes no arguments at all, so it sends the smallest request in this contract. It returns
        ''' PwStatusGetVersion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetVersion", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetVersionResponse")>  _
        Function GetVersion() As PwStatusGetVersion
        
        ''' <summary>
        ''' Async GetVersion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetVersion", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/GetVersionResponse")>  _
        Function GetVersionAsync() As System.Threading.Tasks.Task(Of PwStatusGetVersion)
        
        ''' <summary>
        ''' Hardware commands take only logicalDevID and return PwStatus. The element name
        ''' logicalDevID must match the service exactly, casing included.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareLock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareLockResponse")>  _
        Function HardwareLock(ByVal logicalDevID As String) As PwStatus
        
        ''' <summary>
        ''' Task-based HardwareLock. There is no CancellationToken, so a sent command cannot be
        ''' withdrawn through this call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareLock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareLockResponse")>  _
        Function HardwareLockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Same single logicalDevID argument as HardwareLock; only the Action selects the momentary
        ''' unlock. The ReplyAction is split for width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareMomentaryUnlock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareMomentaryUnloc"& _ 
            "kResponse")>  _
        Function HardwareMomentaryUnlock(ByVal logicalDevID As String) As PwStatus
        
        ''' <summary>
        ''' Async HardwareMomentaryUnlock.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareMomentaryUnlock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareMomentaryUnloc"& _ 
            "kResponse")>  _
        Function HardwareMomentaryUnlockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Adds minutes as a plain Integer. The contract sets no range, so zero, negative or very
        ''' large values reach the service unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareTimedOverride", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareTimedOverrideRespo"& _ 
            "nse")>  _
        Function HardwareTimedOverride(ByVal logicalDevID As String, ByVal minutes As Integer) As PwStatus
        
        ''' <summary>
        ''' Task-returning HardwareTimedOverride, with the same unchecked minutes value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareTimedOverride", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareTimedOverrideRespo"& _ 
            "nse")>  _
        Function HardwareTimedOverrideAsync(ByVal logicalDevID As String, ByVal minutes As Integer) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Single logicalDevID argument, like the other hardware commands.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareReEnable", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareReEnableRespons"& _ 
            "e")>  _
        Function HardwareReEnable(ByVal logicalDevID As String) As PwStatus
        
        ''' <summary>
        ''' Async HardwareReEnable.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareReEnable", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareReEnableRespons"& _ 
            "e")>  _
        Function HardwareReEnableAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Same argument and reply shape as HardwareLock; only the Action differs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareUnlock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareUnlockResponse")>  _
        Function HardwareUnlock(ByVal logicalDevID As String) As PwStatus
        
        ''' <summary>
        ''' Task-based HardwareUnlock.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareUnlock", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/HardwareUnlockResponse")>  _
        Function HardwareUnlockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Every Issue*Event operation takes the same PwIssueEvent type, named EventMsg on the
        ''' wire. The service therefore learns which kind of event to issue only from the Action,
        ''' not from the argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueAnEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueAnEventResponse")>  _
        Function IssueAnEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Async IssueAnEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueAnEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueAnEventResponse")>  _
        Function IssueAnEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Channel variant of the event calls. Its request differs from IssueAnEvent only by the
        ''' Action. The ReplyAction literal is split for width.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueChannelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueChannelEventResponse"& _ 
            "")>  _
        Function IssueChannelEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Task-returning IssueChannelEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueChannelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueChannelEventResponse"& _ 
            "")>  _
        Function IssueChannelEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Controller variant, again carrying a PwIssueEvent named EventMsg.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueCtrlEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueCtrlEventResponse")>  _
        Function IssueCtrlEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Async IssueCtrlEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueCtrlEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueCtrlEventResponse")>  _
        Function IssueCtrlEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Input variant. The argument shape is identical to the other event calls, so routing
        ''' depends entirely on calling the right method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueInputEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueInputEventResponse")>  _
        Function IssueInputEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Task-based IssueInputEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueInputEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueInputEventResponse")>  _
        Function IssueInputEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Output variant of the event calls, with the same PwIssueEvent argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueOutputEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueOutputEventResponse"& _ 
            "")>  _
        Function IssueOutputEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Async IssueOutputEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueOutputEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueOutputEventResponse"& _ 
            "")>  _
        Function IssueOutputEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Panel variant. The ReplyAction is split across two literals.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssuePanelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssuePanelEventResponse"& _ 
            "")>  _
        Function IssuePanelEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Task-returning IssuePanelEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssuePanelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssuePanelEventResponse"& _ 
            "")>  _
        Function IssuePanelEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Reader variant. It sends the same EventMsg element as the other event calls.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueReaderEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueReaderEventRespons"& _ 
            "e")>  _
        Function IssueReaderEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Async IssueReaderEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueReaderEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueReaderEventRespons"& _ 
            "e")>  _
        Function IssueReaderEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Subpanel variant, the last of the event operations sharing PwIssueEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueSubpanelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueSubpanelEventResponse"& _ 
            "")>  _
        Function IssueSubpanelEvent(ByVal EventMsg As PwIssueEvent) As PwStatus
        
        ''' <summary>
        ''' Task-based IssueSubpanelEvent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueSubpanelEvent", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/IssueSubpanelEventResponse"& _ 
            "")>  _
        Function IssueSubpanelEventAsync(ByVal EventMsg As PwIssueEvent) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Filters and sorts travel as PwFilterBadge and PwSortBadge arrays. With the default
        ''' serializer, Nothing and an empty array encode differently. The reply type
        ''' PwStatusQueryBadges is distinct from the PwStatusGetBadge that the Get calls return.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadges", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesResponse")>  _
        Function QueryBadges(ByVal filters() As PwFilterBadge, ByVal sorts() As PwSortBadge, ByVal getCardData As Boolean) As PwStatusQueryBadges
        
        ''' <summary>
        ''' Async QueryBadges, with the same arrays and flag.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadges", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesResponse")>  _
        Function QueryBadgesAsync(ByVal filters() As PwFilterBadge, ByVal sorts() As PwSortBadge, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of PwStatusQueryBadges)
        
        ''' <summary>
        ''' QueryBadges with pageSize and page added in front. It returns the same
        ''' PwStatusQueryBadges, and the contract does not define the page base.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesPaging", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesPagingRespo"& _ 
            "nse")>  _
        Function QueryBadgesPaging(ByVal pageSize As Integer, ByVal page As Integer, ByVal filters() As PwFilterBadge, ByVal sorts() As PwSortBadge, ByVal getCardData As Boolean) As PwStatusQueryBadges
        
        ''' <summary>
        ''' Task-returning QueryBadgesPaging. Argument order is pageSize, then page, then the
        ''' arrays.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesPaging", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryBadgesPagingRespo"& _ 
            "nse")>  _
        Function QueryBadgesPagingAsync(ByVal pageSize As Integer, ByVal page As Integer, ByVal filters() As PwFilterBadge, ByVal sorts() As PwSortBadge, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of PwStatusQueryBadges)
        
        ''' <summary>
        ''' Card query with PwFilterCard and PwSortCard arrays. The Boolean is named
        ''' includeCardAccess rather than getCardData, and that name is what goes on the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryCardsResponse")>  _
        Function QueryCards(ByVal filters() As PwFilterCard, ByVal sorts() As PwSortCard, ByVal includeCardAccess As Boolean) As PwStatusQueryCards
        
        ''' <summary>
        ''' Async QueryCards.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryCards", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/QueryCardsResponse")>  _
        Function QueryCardsAsync(ByVal filters() As PwFilterCard, ByVal sorts() As PwSortCard, ByVal includeCardAccess As Boolean) As System.Threading.Tasks.Task(Of PwStatusQueryCards)
        
        ''' <summary>
        ''' The blob type is a blobTypeID String here, but a PwBlobType in GetBadgeBlob. The whole
        ''' blob array goes in one message, limited by the binding's size settings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgeBlob", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgeBlobResponse")>  _
        Function SetBadgeBlob(ByVal badgeID As String, ByVal blobTypeID As String, ByVal blob() As Byte) As PwStatus
        
        ''' <summary>
        ''' Task-based SetBadgeBlob.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgeBlob", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgeBlobResponse")>  _
        Function SetBadgeBlobAsync(ByVal badgeID As String, ByVal blobTypeID As String, ByVal blob() As Byte) As System.Threading.Tasks.Task(Of PwStatus)
        
        ''' <summary>
        ''' Writes a photo by badgeID. The same bytes could be written by keyField through
        ''' SetBadgePhotoByKeyField.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhoto", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoResponse")>  _
        Function SetBadgePhoto(ByVal badgeID As String, ByVal photo() As Byte) As PwStatus
        
        ''' <summary>
        ''' Async SetBadgePhoto. The photo array is serialized once when the request is sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhoto", ReplyAction:="http://HoneywellAccess/ProWatch/DTUService/IPwDtuService/SetBadgePhotoResponse")>  _
        Function SetBadgePhotoAsync(ByVal badgeID As String, ByVal photo() As Byte) As System.Threading.Tasks.Task(Of PwStatus)
        
    End Interface
    
End Namespace
