' Gives the plugin a typed client for the IPwDtuService contract. Each public method hands the
' caller's arguments, unchanged, to the operation of the same name on the inner channel that
' System.ServiceModel.ClientBase builds from the chosen endpoint, and it returns that channel's
' reply object or Task. The constructors only choose how the endpoint is found: from configuration
' by default or by name, or from an explicit binding and address. The channel opens on the first
' call made through Channel if it has not been opened already. Every operation shares that one
' channel, so a fault on any call leaves the whole instance unusable until it is aborted and a new
' client is created.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these one-line forwarders instead of
    ''' stopping inside them. The class both derives from ClientBase(Of IPwDtuService) and
    ''' implements IPwDtuService, so callers can hold it as the interface and swap in any other
    ''' implementation.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class PwDtuServiceClient
        Inherits System.ServiceModel.ClientBase(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService)
        Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService
        
        ''' <summary>
        ''' Uses the IPwDtuService endpoint from the application's client configuration. ClientBase
        ''' throws if that configuration has no matching endpoint, or if it has more than one and no
        ''' name picks between them, so this form only suits a config with exactly one matching
        ''' endpoint.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Loads binding, address and behaviours from the client endpoint element whose name equals
        ''' endpointConfigurationName. A name that is not present in configuration makes the base
        ''' constructor throw before any call is attempted.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Reads the same named configuration entry, but remoteAddress replaces the address stored
        ''' there, so one binding setup can point at different servers. The string must be a valid
        ''' absolute URI, or building the EndpointAddress throws.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Takes an EndpointAddress instead of a string, so the caller can attach an identity or
        ''' headers to the address while the binding still comes from the named configuration entry.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Builds the endpoint entirely in code from binding and remoteAddress, and no
        ''' configuration file is read. Timeouts, security and message size quotas therefore come
        ''' only from the binding object the caller supplies.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Sends the key field and the photo bytes in one request and blocks until the service
        ''' replies or the binding's send timeout expires. The whole array goes into the message, so
        ''' photo size is bounded by the message quotas in force. Unlike SetBadgePhoto, which passes
        ''' a badge ID string, this passes a PwCustomBadgeField as the key.
        ''' </summary>
        Public Function SetBadgePhotoByKeyField(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal photo() As Byte) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgePhotoByKeyField
            Return MyBase.Channel.SetBadgePhotoByKeyField(keyField, photo)
        End Function
        
        ''' <summary>
        ''' Returns the channel's Task without awaiting it, so transport errors and service faults
        ''' may be thrown here or when the caller awaits the Task. Nothing in this class observes
        ''' the result.
        ''' </summary>
        Public Function SetBadgePhotoByKeyFieldAsync(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal photo() As Byte) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgePhotoByKeyFieldAsync
            Return MyBase.Channel.SetBadgePhotoByKeyFieldAsync(keyField, photo)
        End Function
        
        ''' <summary>
        ''' uniqueID is forwarded as given. An empty or Nothing value is not rejected here, so the
        ''' service alone decides the PwStatus that comes back for it.
        ''' </summary>
        Public Function TerminateBadgeCard(ByVal uniqueID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.TerminateBadgeCard
            Return MyBase.Channel.TerminateBadgeCard(uniqueID)
        End Function
        
        ''' <summary>
        ''' The Task form of TerminateBadgeCard. Because the Task is returned unawaited, no
        ''' continuation runs in this class and the caller decides where execution resumes.
        ''' </summary>
        Public Function TerminateBadgeCardAsync(ByVal uniqueID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.TerminateBadgeCardAsync
            Return MyBase.Channel.TerminateBadgeCardAsync(uniqueID)
        End Function
        
        ''' <summary>
        ''' Serializes the whole PwAsset into the request. The proxy keeps no copy, so the service
        ''' receives the object's members exactly as they stand at the moment of the call.
        ''' </summary>
        Public Function UpdateAsset(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateAsset
            Return MyBase.Channel.UpdateAsset(asset)
        End Function
        
        ''' <summary>
        ''' The PwStatus arrives only as the Task's result. A caller that never awaits or inspects
        ''' the Task also never sees a fault raised for this update.
        ''' </summary>
        Public Function UpdateAssetAsync(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateAssetAsync
            Return MyBase.Channel.UpdateAssetAsync(asset)
        End Function
        
        ''' <summary>
        ''' Returns PwStatusUpdateBadge rather than the plain PwStatus used by most write operations
        ''' here, so code reading the result must use that type's members.
        ''' </summary>
        Public Function UpdateBadge(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusUpdateBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadge
            Return MyBase.Channel.UpdateBadge(badge)
        End Function
        
        ''' <summary>
        ''' Yields the same PwStatusUpdateBadge as UpdateBadge, wrapped in a Task. The two forms
        ''' differ only in how the caller waits; both go through the same channel.
        ''' </summary>
        Public Function UpdateBadgeAsync(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusUpdateBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeAsync
            Return MyBase.Channel.UpdateBadgeAsync(badge)
        End Function
        
        ''' <summary>
        ''' Takes one PwBadgeAsset and replies with the generic PwStatus. AddBadgeAsset takes the
        ''' same type, so only the operation chosen distinguishes the two requests.
        ''' </summary>
        Public Function UpdateBadgeAsset(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeAsset) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeAsset
            Return MyBase.Channel.UpdateBadgeAsset(asset)
        End Function
        
        ''' <summary>
        ''' Task form of UpdateBadgeAsset. Both forms share this client's channel, so a fault raised
        ''' by either one breaks later calls made through the other.
        ''' </summary>
        Public Function UpdateBadgeAssetAsync(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeAsset) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeAssetAsync
            Return MyBase.Channel.UpdateBadgeAssetAsync(asset)
        End Function
        
        ''' <summary>
        ''' All three arguments travel in one request. createIfKeyFieldNotFound is only passed
        ''' along, and this class never checks whether the key matched, so the returned
        ''' PwStatusUpdateBadge is the only place to learn what happened.
        ''' </summary>
        Public Function UpdateBadgeByKeyField(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge, ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal createIfKeyFieldNotFound As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusUpdateBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeByKeyField
            Return MyBase.Channel.UpdateBadgeByKeyField(badge, keyField, createIfKeyFieldNotFound)
        End Function
        
        ''' <summary>
        ''' Same three arguments, in the same order, as UpdateBadgeByKeyField. The Boolean is the
        ''' last one, and a literal True or False passed here is easy to misread at the call site.
        ''' </summary>
        Public Function UpdateBadgeByKeyFieldAsync(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge, ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal createIfKeyFieldNotFound As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusUpdateBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeByKeyFieldAsync
            Return MyBase.Channel.UpdateBadgeByKeyFieldAsync(badge, keyField, createIfKeyFieldNotFound)
        End Function
        
        ''' <summary>
        ''' The certification travels as a single PwBadgeCert. DeleteBadgeCert instead takes a badge
        ''' ID and a row ID, so removing an entry needs those two strings rather than this object.
        ''' </summary>
        Public Function UpdateBadgeCert(ByVal certification As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeCert) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeCert
            Return MyBase.Channel.UpdateBadgeCert(certification)
        End Function
        
        ''' <summary>
        ''' Task form of UpdateBadgeCert. The reply is the generic PwStatus, the same type most Add,
        ''' Update and Delete calls in this class return.
        ''' </summary>
        Public Function UpdateBadgeCertAsync(ByVal certification As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeCert) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateBadgeCertAsync
            Return MyBase.Channel.UpdateBadgeCertAsync(certification)
        End Function
        
        ''' <summary>
        ''' The parameter is called updateCard1 because VB treats a function's own name as its
        ''' implicit return variable and names are case-insensitive. A parameter named updateCard
        ''' would therefore clash with UpdateCard.
        ''' </summary>
        Public Function UpdateCard(ByVal updateCard1 As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateCard
            Return MyBase.Channel.UpdateCard(updateCard1)
        End Function
        
        ''' <summary>
        ''' The parameter can be named updateCard here because this function is UpdateCardAsync. Its
        ''' PwStatusCard reply is also the reply type of AddCard and AddCardByKeyField.
        ''' </summary>
        Public Function UpdateCardAsync(ByVal updateCard As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateCardAsync
            Return MyBase.Channel.UpdateCardAsync(updateCard)
        End Function
        
        ''' <summary>
        ''' Takes the same PwCardLogDevEx type as AddCardLogDevEx. Deleting an entry uses
        ''' DeleteCardLogDevEx, which needs a card number and a PwLogDev instead of this object.
        ''' </summary>
        Public Function UpdateCardLogDevEx(ByVal logDevEx As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCardLogDevEx) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateCardLogDevEx
            Return MyBase.Channel.UpdateCardLogDevEx(logDevEx)
        End Function
        
        ''' <summary>
        ''' Task form of UpdateCardLogDevEx. The Task is handed back exactly as the channel produced
        ''' it, with no added error handling.
        ''' </summary>
        Public Function UpdateCardLogDevExAsync(ByVal logDevEx As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCardLogDevEx) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.UpdateCardLogDevExAsync
            Return MyBase.Channel.UpdateCardLogDevExAsync(logDevEx)
        End Function
        
        ''' <summary>
        ''' This pair is the only one in the class that returns PwStatusAddResource. Whatever the
        ''' service reports back about the new asset has to be read from that object.
        ''' </summary>
        Public Function AddAsset(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusAddResource Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddAsset
            Return MyBase.Channel.AddAsset(asset)
        End Function
        
        ''' <summary>
        ''' Task form of AddAsset. Its result type is PwStatusAddResource, not PwStatus, so generic
        ''' status-handling code written for the other writes will not accept it unchanged.
        ''' </summary>
        Public Function AddAssetAsync(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusAddResource) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddAssetAsync
            Return MyBase.Channel.AddAssetAsync(asset)
        End Function
        
        ''' <summary>
        ''' Replies with PwStatusAddBadge, while UpdateBadge replies with PwStatusUpdateBadge for
        ''' the same PwBadge input. Code that switches between adding and updating a badge has to
        ''' handle two reply types.
        ''' </summary>
        Public Function AddBadge(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusAddBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadge
            Return MyBase.Channel.AddBadge(badge)
        End Function
        
        ''' <summary>
        ''' Task form of AddBadge. The PwBadge is serialized when the channel builds the request
        ''' message, not by this class.
        ''' </summary>
        Public Function AddBadgeAsync(ByVal badge As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadge) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusAddBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgeAsync
            Return MyBase.Channel.AddBadgeAsync(badge)
        End Function
        
        ''' <summary>
        ''' Sends one PwBadgeAsset and returns PwStatus. Its input and reply types match
        ''' UpdateBadgeAsset, so a caller picking between add and update only changes the method
        ''' name.
        ''' </summary>
        Public Function AddBadgeAsset(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeAsset) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgeAsset
            Return MyBase.Channel.AddBadgeAsset(asset)
        End Function
        
        ''' <summary>
        ''' Task form of AddBadgeAsset. As with every forwarder in this class, exceptions are not
        ''' caught and reach the caller unchanged.
        ''' </summary>
        Public Function AddBadgeAssetAsync(ByVal asset As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeAsset) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgeAssetAsync
            Return MyBase.Channel.AddBadgeAssetAsync(asset)
        End Function
        
        ''' <summary>
        ''' Sends one PwBadgeCert. The certification object is not checked here, so any missing
        ''' members reach the service as serialized.
        ''' </summary>
        Public Function AddBadgeCert(ByVal certification As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeCert) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgeCert
            Return MyBase.Channel.AddBadgeCert(certification)
        End Function
        
        ''' <summary>
        ''' Task form of AddBadgeCert. It shares the blocking form's channel, timeouts and binding
        ''' settings.
        ''' </summary>
        Public Function AddBadgeCertAsync(ByVal certification As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBadgeCert) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgeCertAsync
            Return MyBase.Channel.AddBadgeCertAsync(certification)
        End Function
        
        ''' <summary>
        ''' Sends the badge ID and the whole partitions array in one request. The proxy neither
        ''' removes duplicates nor replaces Nothing with an empty array, so both cases reach the
        ''' service as given.
        ''' </summary>
        Public Function AddBadgePartition(ByVal badgeID As String, ByVal partitions() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwPartition) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgePartition
            Return MyBase.Channel.AddBadgePartition(badgeID, partitions)
        End Function
        
        ''' <summary>
        ''' Task form of AddBadgePartition. The array is passed by reference to the channel, so it
        ''' must not be changed before the Task completes if the request should match what the
        ''' caller built.
        ''' </summary>
        Public Function AddBadgePartitionAsync(ByVal badgeID As String, ByVal partitions() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwPartition) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddBadgePartitionAsync
            Return MyBase.Channel.AddBadgePartitionAsync(badgeID, partitions)
        End Function
        
        ''' <summary>
        ''' newCard is serialized in full. PwStatusCard is also the reply of UpdateCard and
        ''' AddCardByKeyField, so one handler can read all three results.
        ''' </summary>
        Public Function AddCard(ByVal newCard As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCard
            Return MyBase.Channel.AddCard(newCard)
        End Function
        
        ''' <summary>
        ''' Task form of AddCard, returning the channel's Task of PwStatusCard directly.
        ''' </summary>
        Public Function AddCardAsync(ByVal newCard As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardAsync
            Return MyBase.Channel.AddCardAsync(newCard)
        End Function
        
        ''' <summary>
        ''' Passes both the card and a PwCustomBadgeField as key, in that order. The reply type
        ''' matches AddCard, so the two can share result handling.
        ''' </summary>
        Public Function AddCardByKeyField(ByVal newCard As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard, ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardByKeyField
            Return MyBase.Channel.AddCardByKeyField(newCard, keyField)
        End Function
        
        ''' <summary>
        ''' Task form of AddCardByKeyField. Neither argument is checked for Nothing here, so the
        ''' channel and service decide what happens when one is missing.
        ''' </summary>
        Public Function AddCardByKeyFieldAsync(ByVal newCard As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCard, ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusCard) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardByKeyFieldAsync
            Return MyBase.Channel.AddCardByKeyFieldAsync(newCard, keyField)
        End Function
        
        ''' <summary>
        ''' Pairs one card number with an array of PwClearCode. DeleteCardClearCode takes the same
        ''' two arguments, while DeleteCardClearCodes drops the array and passes only the card
        ''' number.
        ''' </summary>
        Public Function AddCardClearCode(ByVal cardNumber As String, ByVal newClearCodes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardClearCode
            Return MyBase.Channel.AddCardClearCode(cardNumber, newClearCodes)
        End Function
        
        ''' <summary>
        ''' Task form of AddCardClearCode. An empty newClearCodes array is still sent; the proxy
        ''' does not skip the call.
        ''' </summary>
        Public Function AddCardClearCodeAsync(ByVal cardNumber As String, ByVal newClearCodes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardClearCodeAsync
            Return MyBase.Channel.AddCardClearCodeAsync(cardNumber, newClearCodes)
        End Function
        
        ''' <summary>
        ''' Same PwCardLogDevEx input as UpdateCardLogDevEx. The delete counterpart takes different
        ''' arguments: a card number and a PwLogDev.
        ''' </summary>
        Public Function AddCardLogDevEx(ByVal logDevEx As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCardLogDevEx) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardLogDevEx
            Return MyBase.Channel.AddCardLogDevEx(logDevEx)
        End Function
        
        ''' <summary>
        ''' Task form of AddCardLogDevEx, returning PwStatus through the channel's Task.
        ''' </summary>
        Public Function AddCardLogDevExAsync(ByVal logDevEx As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCardLogDevEx) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.AddCardLogDevExAsync
            Return MyBase.Channel.AddCardLogDevExAsync(logDevEx)
        End Function
        
        ''' <summary>
        ''' CurrDateTime is a String, not a Date, so this class does no parsing or formatting. The
        ''' text is sent exactly as given, and its format must be one the service accepts. The
        ''' answer comes back only inside a PwStatus.
        ''' </summary>
        Public Function CanCardAccessArea(ByVal AreaID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CanCardAccessArea
            Return MyBase.Channel.CanCardAccessArea(AreaID, CardNo, CurrDateTime)
        End Function
        
        ''' <summary>
        ''' Task form of CanCardAccessArea, taking the same three strings in the same order.
        ''' </summary>
        Public Function CanCardAccessAreaAsync(ByVal AreaID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CanCardAccessAreaAsync
            Return MyBase.Channel.CanCardAccessAreaAsync(AreaID, CardNo, CurrDateTime)
        End Function
        
        ''' <summary>
        ''' Same three-string shape as CanCardAccessArea, with LogDevID in place of the area ID. The
        ''' order is ID, card number, then time; swapping the first two still compiles, because all
        ''' three are strings.
        ''' </summary>
        Public Function CanCardAccessLogDev(ByVal LogDevID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CanCardAccessLogDev
            Return MyBase.Channel.CanCardAccessLogDev(LogDevID, CardNo, CurrDateTime)
        End Function
        
        ''' <summary>
        ''' Task form of CanCardAccessLogDev. No Date-to-string conversion happens on this path
        ''' either.
        ''' </summary>
        Public Function CanCardAccessLogDevAsync(ByVal LogDevID As String, ByVal CardNo As String, ByVal CurrDateTime As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CanCardAccessLogDevAsync
            Return MyBase.Channel.CanCardAccessLogDevAsync(LogDevID, CardNo, CurrDateTime)
        End Function
        
        ''' <summary>
        ''' Every input travels inside one PwCopyCardParameters object, so adding an input means
        ''' changing that type rather than this signature.
        ''' </summary>
        Public Function CopyCard(ByVal copyCardParams As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCopyCardParameters) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CopyCard
            Return MyBase.Channel.CopyCard(copyCardParams)
        End Function
        
        ''' <summary>
        ''' Task form of CopyCard, forwarding the single parameter object unchanged.
        ''' </summary>
        Public Function CopyCardAsync(ByVal copyCardParams As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCopyCardParameters) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.CopyCardAsync
            Return MyBase.Channel.CopyCardAsync(copyCardParams)
        End Function
        
        ''' <summary>
        ''' Sends only the asset ID string. Deleting an ID that does not exist is not detected here;
        ''' the PwStatus reply carries whatever the service reports.
        ''' </summary>
        Public Function DeleteAsset(ByVal assetID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteAsset
            Return MyBase.Channel.DeleteAsset(assetID)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteAsset.
        ''' </summary>
        Public Function DeleteAssetAsync(ByVal assetID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteAssetAsync
            Return MyBase.Channel.DeleteAssetAsync(assetID)
        End Function
        
        ''' <summary>
        ''' Sends only badgeID. The proxy makes no follow-up calls, so nothing on the client side
        ''' removes cards, assets or certifications tied to the badge.
        ''' </summary>
        Public Function DeleteBadge(ByVal badgeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadge
            Return MyBase.Channel.DeleteBadge(badgeID)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteBadge, sharing the blocking form's channel.
        ''' </summary>
        Public Function DeleteBadgeAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgeAsync
            Return MyBase.Channel.DeleteBadgeAsync(badgeID)
        End Function
        
        ''' <summary>
        ''' Takes three strings: badgeID, assetID and assetNo, in that order. A transposed argument
        ''' compiles, and this class has no way to detect it.
        ''' </summary>
        Public Function DeleteBadgeAsset(ByVal badgeID As String, ByVal assetID As String, ByVal assetNo As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgeAsset
            Return MyBase.Channel.DeleteBadgeAsset(badgeID, assetID, assetNo)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteBadgeAsset, with the same argument order.
        ''' </summary>
        Public Function DeleteBadgeAssetAsync(ByVal badgeID As String, ByVal assetID As String, ByVal assetNo As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgeAssetAsync
            Return MyBase.Channel.DeleteBadgeAssetAsync(badgeID, assetID, assetNo)
        End Function
        
        ''' <summary>
        ''' Removes by a single partitionID string, whereas AddBadgePartition sends an array of
        ''' PwPartition. Removing several partitions therefore takes one call each.
        ''' </summary>
        Public Function DeleteBadgePartition(ByVal badgeID As String, ByVal partitionID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgePartition
            Return MyBase.Channel.DeleteBadgePartition(badgeID, partitionID)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteBadgePartition. Issuing several of these at once means several
        ''' requests on the same channel.
        ''' </summary>
        Public Function DeleteBadgePartitionAsync(ByVal badgeID As String, ByVal partitionID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgePartitionAsync
            Return MyBase.Channel.DeleteBadgePartitionAsync(badgeID, partitionID)
        End Function
        
        ''' <summary>
        ''' Identifies the certification by badgeID plus rowID, not by the PwBadgeCert object the
        ''' Add and Update calls take.
        ''' </summary>
        Public Function DeleteBadgeCert(ByVal badgeID As String, ByVal rowID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgeCert
            Return MyBase.Channel.DeleteBadgeCert(badgeID, rowID)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteBadgeCert.
        ''' </summary>
        Public Function DeleteBadgeCertAsync(ByVal badgeID As String, ByVal rowID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteBadgeCertAsync
            Return MyBase.Channel.DeleteBadgeCertAsync(badgeID, rowID)
        End Function
        
        ''' <summary>
        ''' Sends only the card number string and returns the generic PwStatus.
        ''' </summary>
        Public Function DeleteCard(ByVal cardNumber As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCard
            Return MyBase.Channel.DeleteCard(cardNumber)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteCard.
        ''' </summary>
        Public Function DeleteCardAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardAsync
            Return MyBase.Channel.DeleteCardAsync(cardNumber)
        End Function
        
        ''' <summary>
        ''' Sends the listed clear codes for one card. DeleteCardClearCodes, which has no array
        ''' argument, is the variant that passes only the card number.
        ''' </summary>
        Public Function DeleteCardClearCode(ByVal cardNumber As String, ByVal deleteClearCodes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardClearCode
            Return MyBase.Channel.DeleteCardClearCode(cardNumber, deleteClearCodes)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteCardClearCode. Nothing versus an empty array is passed through
        ''' exactly as the caller gives it.
        ''' </summary>
        Public Function DeleteCardClearCodeAsync(ByVal cardNumber As String, ByVal deleteClearCodes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardClearCodeAsync
            Return MyBase.Channel.DeleteCardClearCodeAsync(cardNumber, deleteClearCodes)
        End Function
        
        ''' <summary>
        ''' Takes only cardNumber, with no list of codes. This is the signature difference from
        ''' DeleteCardClearCode, one letter away in name.
        ''' </summary>
        Public Function DeleteCardClearCodes(ByVal cardNumber As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardClearCodes
            Return MyBase.Channel.DeleteCardClearCodes(cardNumber)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteCardClearCodes. Picking this one by mistake instead of
        ''' DeleteCardClearCodeAsync compiles only if the array argument is also removed.
        ''' </summary>
        Public Function DeleteCardClearCodesAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardClearCodesAsync
            Return MyBase.Channel.DeleteCardClearCodesAsync(cardNumber)
        End Function
        
        ''' <summary>
        ''' Takes a card number and a PwLogDev, while the matching Add and Update calls take a
        ''' PwCardLogDevEx.
        ''' </summary>
        Public Function DeleteCardLogDevEx(ByVal cardNumber As String, ByVal logDev As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDev) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardLogDevEx
            Return MyBase.Channel.DeleteCardLogDevEx(cardNumber, logDev)
        End Function
        
        ''' <summary>
        ''' Task form of DeleteCardLogDevEx.
        ''' </summary>
        Public Function DeleteCardLogDevExAsync(ByVal cardNumber As String, ByVal logDev As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDev) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.DeleteCardLogDevExAsync
            Return MyBase.Channel.DeleteCardLogDevExAsync(cardNumber, logDev)
        End Function
        
        ''' <summary>
        ''' A read that returns PwStatusGetAreaOcc for one area ID. The blocking form holds the
        ''' calling thread for the whole round trip.
        ''' </summary>
        Public Function GetAreaOccupants(ByVal areaID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAreaOcc Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAreaOccupants
            Return MyBase.Channel.GetAreaOccupants(areaID)
        End Function
        
        ''' <summary>
        ''' Task form of GetAreaOccupants. It lets a UI thread stay responsive while the reply is
        ''' pending.
        ''' </summary>
        Public Function GetAreaOccupantsAsync(ByVal areaID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAreaOcc) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAreaOccupantsAsync
            Return MyBase.Channel.GetAreaOccupantsAsync(areaID)
        End Function
        
        ''' <summary>
        ''' getLogDevData is forwarded as a flag. This class does not trim or expand the reply, so
        ''' whatever the service includes for True or False arrives unchanged in PwStatusGetAreas.
        ''' </summary>
        Public Function GetAreas(ByVal getLogDevData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAreas Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAreas
            Return MyBase.Channel.GetAreas(getLogDevData)
        End Function
        
        ''' <summary>
        ''' Task form of GetAreas.
        ''' </summary>
        Public Function GetAreasAsync(ByVal getLogDevData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAreas) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAreasAsync
            Return MyBase.Channel.GetAreasAsync(getLogDevData)
        End Function
        
        ''' <summary>
        ''' VB lets a parameterless method be called without parentheses, so Channel.GetAssets is a
        ''' call here, not a property read. Nothing is cached, so every invocation is a fresh round
        ''' trip.
        ''' </summary>
        Public Function GetAssets() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAssets Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAssets
            Return MyBase.Channel.GetAssets
        End Function
        
        ''' <summary>
        ''' Task form of GetAssets, again called without parentheses.
        ''' </summary>
        Public Function GetAssetsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetAssets) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetAssetsAsync
            Return MyBase.Channel.GetAssetsAsync
        End Function
        
        ''' <summary>
        ''' getCardData is passed alongside the badge ID. GetBadgeByCard and GetBadgeByKeyField take
        ''' the same flag and share the PwStatusGetBadge reply; they differ only in the first
        ''' argument.
        ''' </summary>
        Public Function GetBadge(ByVal badgeID As String, ByVal getCardData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadge
            Return MyBase.Channel.GetBadge(badgeID, getCardData)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadge.
        ''' </summary>
        Public Function GetBadgeAsync(ByVal badgeID As String, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeAsync
            Return MyBase.Channel.GetBadgeAsync(badgeID, getCardData)
        End Function
        
        ''' <summary>
        ''' Looks up by badgeID and returns PwStatusGetBadgeAssets, a reply type separate from the
        ''' PwStatusGetAssets that GetAssets returns.
        ''' </summary>
        Public Function GetBadgeAssets(ByVal badgeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeAssets Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeAssets
            Return MyBase.Channel.GetBadgeAssets(badgeID)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeAssets.
        ''' </summary>
        Public Function GetBadgeAssetsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeAssets) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeAssetsAsync
            Return MyBase.Channel.GetBadgeAssetsAsync(badgeID)
        End Function
        
        ''' <summary>
        ''' The PwStatusGetBlob reply can carry binary content, so its size is bounded by the client
        ''' binding's maximum received message size. A larger reply fails with a communication
        ''' exception rather than arriving cut short.
        ''' </summary>
        Public Function GetBadgeBlob(ByVal badgeID As String, ByVal blobType As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBlobType) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeBlob
            Return MyBase.Channel.GetBadgeBlob(badgeID, blobType)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeBlob. A message quota failure surfaces through this Task like any
        ''' other fault.
        ''' </summary>
        Public Function GetBadgeBlobAsync(ByVal badgeID As String, ByVal blobType As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBlobType) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeBlobAsync
            Return MyBase.Channel.GetBadgeBlobAsync(badgeID, blobType)
        End Function
        
        ''' <summary>
        ''' Same blobType argument and PwStatusGetBlob reply as GetBadgeBlob, but the badge is given
        ''' by a PwCustomBadgeField instead of an ID string.
        ''' </summary>
        Public Function GetBadgeBlobByKeyField(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal blobType As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBlobType) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeBlobByKeyField
            Return MyBase.Channel.GetBadgeBlobByKeyField(keyField, blobType)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeBlobByKeyField.
        ''' </summary>
        Public Function GetBadgeBlobByKeyFieldAsync(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal blobType As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwBlobType) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeBlobByKeyFieldAsync
            Return MyBase.Channel.GetBadgeBlobByKeyFieldAsync(keyField, blobType)
        End Function
        
        ''' <summary>
        ''' Same reply type and getCardData flag as GetBadge, with a card number string as the first
        ''' argument.
        ''' </summary>
        Public Function GetBadgeByCard(ByVal cardNumber As String, ByVal getCardData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeByCard
            Return MyBase.Channel.GetBadgeByCard(cardNumber, getCardData)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeByCard.
        ''' </summary>
        Public Function GetBadgeByCardAsync(ByVal cardNumber As String, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeByCardAsync
            Return MyBase.Channel.GetBadgeByCardAsync(cardNumber, getCardData)
        End Function
        
        ''' <summary>
        ''' Uses a PwCustomBadgeField as the first argument; the flag and the reply type match
        ''' GetBadge.
        ''' </summary>
        Public Function GetBadgeByKeyField(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal getCardData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeByKeyField
            Return MyBase.Channel.GetBadgeByKeyField(keyField, getCardData)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeByKeyField.
        ''' </summary>
        Public Function GetBadgeByKeyFieldAsync(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeByKeyFieldAsync
            Return MyBase.Channel.GetBadgeByKeyFieldAsync(keyField, getCardData)
        End Function
        
        ''' <summary>
        ''' Returns PwStatusGetBadgeCerts for one badgeID. GetCertifications takes no badge and has
        ''' its own reply type.
        ''' </summary>
        Public Function GetBadgeCerts(ByVal badgeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeCerts Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeCerts
            Return MyBase.Channel.GetBadgeCerts(badgeID)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeCerts.
        ''' </summary>
        Public Function GetBadgeCertsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeCerts) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeCertsAsync
            Return MyBase.Channel.GetBadgeCertsAsync(badgeID)
        End Function
        
        ''' <summary>
        ''' Shares PwStatusGetBlob with GetBadgeBlob, so one routine can unpack either reply. Unlike
        ''' GetBadgeBlob, it takes no blob type argument.
        ''' </summary>
        Public Function GetBadgePhoto(ByVal badgeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgePhoto
            Return MyBase.Channel.GetBadgePhoto(badgeID)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgePhoto. The same receive quota limits apply as for the blocking
        ''' call.
        ''' </summary>
        Public Function GetBadgePhotoAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgePhotoAsync
            Return MyBase.Channel.GetBadgePhotoAsync(badgeID)
        End Function
        
        ''' <summary>
        ''' Key-field counterpart of GetBadgePhoto, with the same PwStatusGetBlob reply.
        ''' </summary>
        Public Function GetBadgePhotoByKeyField(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgePhotoByKeyField
            Return MyBase.Channel.GetBadgePhotoByKeyField(keyField)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgePhotoByKeyField.
        ''' </summary>
        Public Function GetBadgePhotoByKeyFieldAsync(ByVal keyField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwCustomBadgeField) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBlob) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgePhotoByKeyFieldAsync
            Return MyBase.Channel.GetBadgePhotoByKeyFieldAsync(keyField)
        End Function
        
        ''' <summary>
        ''' Takes no paging arguments, so the whole result comes back in one PwStatusGetBadge
        ''' message. A large reply can exceed the binding's quotas; GetBadgesPaging instead takes a
        ''' page size and a page number.
        ''' </summary>
        Public Function GetBadges() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadges
            Return MyBase.Channel.GetBadges
        End Function
        
        ''' <summary>
        ''' Task form of GetBadges. The whole reply is still buffered in one message.
        ''' </summary>
        Public Function GetBadgesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesAsync
            Return MyBase.Channel.GetBadgesAsync
        End Function
        
        ''' <summary>
        ''' pageSize and page are forwarded without checks, so zero, negative or out-of-range values
        ''' reach the service unchanged. The reply type is the same PwStatusGetBadge as the unpaged
        ''' GetBadges.
        ''' </summary>
        Public Function GetBadgesCards(ByVal pageSize As Integer, ByVal page As Integer) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesCards
            Return MyBase.Channel.GetBadgesCards(pageSize, page)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgesCards. The caller must request each page in turn, because this
        ''' class keeps no page position.
        ''' </summary>
        Public Function GetBadgesCardsAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesCardsAsync
            Return MyBase.Channel.GetBadgesCardsAsync(pageSize, page)
        End Function
        
        ''' <summary>
        ''' Takes the same unchecked pageSize and page as GetBadgesCards, but its reply type is
        ''' PwStatusGetBadgeBlobs rather than PwStatusGetBadge.
        ''' </summary>
        Public Function GetBadgesBlobs(ByVal pageSize As Integer, ByVal page As Integer) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeBlobs Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesBlobs
            Return MyBase.Channel.GetBadgesBlobs(pageSize, page)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgesBlobs.
        ''' </summary>
        Public Function GetBadgesBlobsAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeBlobs) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesBlobsAsync
            Return MyBase.Channel.GetBadgesBlobsAsync(pageSize, page)
        End Function
        
        ''' <summary>
        ''' startDate and endDate are sent as Date values with no comparison here, so a reversed
        ''' range reaches the service as is. Any time zone handling depends on how the contract
        ''' serializer writes each Date.
        ''' </summary>
        Public Function GetBadgesModified(ByVal startDate As Date, ByVal endDate As Date) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesModified
            Return MyBase.Channel.GetBadgesModified(startDate, endDate)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgesModified, with the same start-then-end order.
        ''' </summary>
        Public Function GetBadgesModifiedAsync(ByVal startDate As Date, ByVal endDate As Date) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesModifiedAsync
            Return MyBase.Channel.GetBadgesModifiedAsync(startDate, endDate)
        End Function
        
        ''' <summary>
        ''' Forwards pageSize and page unchanged, like GetBadgesCards. Whether pages count from 0 or
        ''' 1 is decided by the service, not by this class.
        ''' </summary>
        Public Function GetBadgesPaging(ByVal pageSize As Integer, ByVal page As Integer) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesPaging
            Return MyBase.Channel.GetBadgesPaging(pageSize, page)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgesPaging.
        ''' </summary>
        Public Function GetBadgesPagingAsync(ByVal pageSize As Integer, ByVal page As Integer) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadge) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgesPagingAsync
            Return MyBase.Channel.GetBadgesPagingAsync(pageSize, page)
        End Function
        
        ''' <summary>
        ''' Takes no arguments and returns PwStatusGetBadgeSchema. It is called without parentheses,
        ''' like the other parameterless operations.
        ''' </summary>
        Public Function GetBadgeSchema() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeSchema Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeSchema
            Return MyBase.Channel.GetBadgeSchema
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeSchema.
        ''' </summary>
        Public Function GetBadgeSchemaAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeSchema) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeSchemaAsync
            Return MyBase.Channel.GetBadgeSchemaAsync
        End Function
        
        ''' <summary>
        ''' columnName is sent as plain text and is not checked against anything GetBadgeSchema
        ''' returned. A misspelled column shows up, if at all, only in the PwStatusGetBadgeSchemaDD
        ''' reply.
        ''' </summary>
        Public Function GetBadgeSchemaDD(ByVal columnName As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeSchemaDD Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeSchemaDD
            Return MyBase.Channel.GetBadgeSchemaDD(columnName)
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeSchemaDD.
        ''' </summary>
        Public Function GetBadgeSchemaDDAsync(ByVal columnName As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeSchemaDD) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeSchemaDDAsync
            Return MyBase.Channel.GetBadgeSchemaDDAsync(columnName)
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetBadgeStatuses. Each call goes to the service,
        ''' because this class holds no cache.
        ''' </summary>
        Public Function GetBadgeStatuses() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeStatuses Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeStatuses
            Return MyBase.Channel.GetBadgeStatuses
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeStatuses.
        ''' </summary>
        Public Function GetBadgeStatusesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeStatuses) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeStatusesAsync
            Return MyBase.Channel.GetBadgeStatusesAsync
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetBadgeTypes.
        ''' </summary>
        Public Function GetBadgeTypes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeTypes Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeTypes
            Return MyBase.Channel.GetBadgeTypes
        End Function
        
        ''' <summary>
        ''' Task form of GetBadgeTypes.
        ''' </summary>
        Public Function GetBadgeTypesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetBadgeTypes) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetBadgeTypesAsync
            Return MyBase.Channel.GetBadgeTypesAsync
        End Function
        
        ''' <summary>
        ''' Looks up by a cardNumber string. GetCards instead takes a badge ID and replies with the
        ''' plural PwStatusGetCards type.
        ''' </summary>
        Public Function GetCard(ByVal cardNumber As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCard Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCard
            Return MyBase.Channel.GetCard(cardNumber)
        End Function
        
        ''' <summary>
        ''' Task form of GetCard.
        ''' </summary>
        Public Function GetCardAsync(ByVal cardNumber As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCard) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCardAsync
            Return MyBase.Channel.GetCardAsync(cardNumber)
        End Function
        
        ''' <summary>
        ''' Takes a badgeID, not a card number, even though the reply holds cards. Passing a card
        ''' number here still compiles, because both arguments are strings.
        ''' </summary>
        Public Function GetCards(ByVal badgeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCards Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCards
            Return MyBase.Channel.GetCards(badgeID)
        End Function
        
        ''' <summary>
        ''' Task form of GetCards.
        ''' </summary>
        Public Function GetCardsAsync(ByVal badgeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCards) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCardsAsync
            Return MyBase.Channel.GetCardsAsync(badgeID)
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetCertifications.
        ''' </summary>
        Public Function GetCertifications() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCertifications Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCertifications
            Return MyBase.Channel.GetCertifications
        End Function
        
        ''' <summary>
        ''' Task form of GetCertifications.
        ''' </summary>
        Public Function GetCertificationsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCertifications) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCertificationsAsync
            Return MyBase.Channel.GetCertificationsAsync
        End Function
        
        ''' <summary>
        ''' The unfiltered form. GetChannelsBySite returns the same PwStatusGetChannels type, so a
        ''' caller can switch between them without changing how the reply is read.
        ''' </summary>
        Public Function GetChannels() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetChannels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetChannels
            Return MyBase.Channel.GetChannels
        End Function
        
        ''' <summary>
        ''' Task form of GetChannels.
        ''' </summary>
        Public Function GetChannelsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetChannels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetChannelsAsync
            Return MyBase.Channel.GetChannelsAsync
        End Function
        
        ''' <summary>
        ''' Adds a siteID string to the GetChannels request; the site ID is not checked here.
        ''' </summary>
        Public Function GetChannelsBySite(ByVal siteID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetChannels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetChannelsBySite
            Return MyBase.Channel.GetChannelsBySite(siteID)
        End Function
        
        ''' <summary>
        ''' Task form of GetChannelsBySite.
        ''' </summary>
        Public Function GetChannelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetChannels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetChannelsBySiteAsync
            Return MyBase.Channel.GetChannelsBySiteAsync(siteID)
        End Function
        
        ''' <summary>
        ''' Returns PwStatusGetClearCodes. GetClearanceCodesLD takes a single clearCodeID string and
        ''' has its own reply type.
        ''' </summary>
        Public Function GetClearanceCodes() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetClearCodes Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetClearanceCodes
            Return MyBase.Channel.GetClearanceCodes
        End Function
        
        ''' <summary>
        ''' Task form of GetClearanceCodes.
        ''' </summary>
        Public Function GetClearanceCodesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetClearCodes) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetClearanceCodesAsync
            Return MyBase.Channel.GetClearanceCodesAsync
        End Function
        
        ''' <summary>
        ''' Forwards one clearCodeID and returns PwStatusGetClearCodesLD.
        ''' </summary>
        Public Function GetClearanceCodesLD(ByVal clearCodeID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetClearCodesLD Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetClearanceCodesLD
            Return MyBase.Channel.GetClearanceCodesLD(clearCodeID)
        End Function
        
        ''' <summary>
        ''' Task form of GetClearanceCodesLD.
        ''' </summary>
        Public Function GetClearanceCodesLDAsync(ByVal clearCodeID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetClearCodesLD) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetClearanceCodesLDAsync
            Return MyBase.Channel.GetClearanceCodesLDAsync(clearCodeID)
        End Function
        
        ''' <summary>
        ''' GetCompany returns the same PwStatusGetCompanies type for one companyID, so its reply is
        ''' read the same way as this one.
        ''' </summary>
        Public Function GetCompanies() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanies Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanies
            Return MyBase.Channel.GetCompanies
        End Function
        
        ''' <summary>
        ''' Task form of GetCompanies.
        ''' </summary>
        Public Function GetCompaniesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanies) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompaniesAsync
            Return MyBase.Channel.GetCompaniesAsync
        End Function
        
        ''' <summary>
        ''' Although it takes a single companyID, the reply type is PwStatusGetCompanies, shared
        ''' with GetCompanies.
        ''' </summary>
        Public Function GetCompany(ByVal companyID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanies Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompany
            Return MyBase.Channel.GetCompany(companyID)
        End Function
        
        ''' <summary>
        ''' Task form of GetCompany.
        ''' </summary>
        Public Function GetCompanyAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanies) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanyAsync
            Return MyBase.Channel.GetCompanyAsync(companyID)
        End Function
        
        ''' <summary>
        ''' Forwards companyID and returns PwStatusGetCoContacts.
        ''' </summary>
        Public Function GetCompanyContacts(ByVal companyID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCoContacts Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanyContacts
            Return MyBase.Channel.GetCompanyContacts(companyID)
        End Function
        
        ''' <summary>
        ''' Task form of GetCompanyContacts.
        ''' </summary>
        Public Function GetCompanyContactsAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCoContacts) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanyContactsAsync
            Return MyBase.Channel.GetCompanyContactsAsync(companyID)
        End Function
        
        ''' <summary>
        ''' Forwards companyID and returns PwStatusGetCompanyMSP.
        ''' </summary>
        Public Function GetCompanyMSP(ByVal companyID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanyMSP Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanyMSP
            Return MyBase.Channel.GetCompanyMSP(companyID)
        End Function
        
        ''' <summary>
        ''' Task form of GetCompanyMSP.
        ''' </summary>
        Public Function GetCompanyMSPAsync(ByVal companyID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetCompanyMSP) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetCompanyMSPAsync
            Return MyBase.Channel.GetCompanyMSPAsync(companyID)
        End Function
        
        ''' <summary>
        ''' Arguments are SiteID then IncludeLogDevHw. GetLogicalDevicesAll drops SiteID and
        ''' GetLogDevsByHWClass takes an hwClass string instead; all three share
        ''' PwStatusGetLogDevices.
        ''' </summary>
        Public Function GetLogicalDevices(ByVal SiteID As String, ByVal IncludeLogDevHw As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDevices
            Return MyBase.Channel.GetLogicalDevices(SiteID, IncludeLogDevHw)
        End Function
        
        ''' <summary>
        ''' Task form of GetLogicalDevices.
        ''' </summary>
        Public Function GetLogicalDevicesAsync(ByVal SiteID As String, ByVal IncludeLogDevHw As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDevicesAsync
            Return MyBase.Channel.GetLogicalDevicesAsync(SiteID, IncludeLogDevHw)
        End Function
        
        ''' <summary>
        ''' Same flag and reply type as GetLogicalDevices, without the site argument.
        ''' </summary>
        Public Function GetLogicalDevicesAll(ByVal IncludeLogDevHw As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDevicesAll
            Return MyBase.Channel.GetLogicalDevicesAll(IncludeLogDevHw)
        End Function
        
        ''' <summary>
        ''' Task form of GetLogicalDevicesAll.
        ''' </summary>
        Public Function GetLogicalDevicesAllAsync(ByVal IncludeLogDevHw As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDevicesAllAsync
            Return MyBase.Channel.GetLogicalDevicesAllAsync(IncludeLogDevHw)
        End Function
        
        ''' <summary>
        ''' Forwards one LogDevID and returns PwStatusGetLogDeviceHardware.
        ''' </summary>
        Public Function GetLogicalDeviceHardware(ByVal LogDevID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDeviceHardware Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDeviceHardware
            Return MyBase.Channel.GetLogicalDeviceHardware(LogDevID)
        End Function
        
        ''' <summary>
        ''' Task form of GetLogicalDeviceHardware.
        ''' </summary>
        Public Function GetLogicalDeviceHardwareAsync(ByVal LogDevID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDeviceHardware) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogicalDeviceHardwareAsync
            Return MyBase.Channel.GetLogicalDeviceHardwareAsync(LogDevID)
        End Function
        
        ''' <summary>
        ''' hwClass is a free string and is not checked here. logicalDevHW is the second argument,
        ''' as IncludeLogDevHw is in GetLogicalDevices.
        ''' </summary>
        Public Function GetLogDevsByHWClass(ByVal hwClass As String, ByVal logicalDevHW As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogDevsByHWClass
            Return MyBase.Channel.GetLogDevsByHWClass(hwClass, logicalDevHW)
        End Function
        
        ''' <summary>
        ''' Task form of GetLogDevsByHWClass.
        ''' </summary>
        Public Function GetLogDevsByHWClassAsync(ByVal hwClass As String, ByVal logicalDevHW As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetLogDevices) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetLogDevsByHWClassAsync
            Return MyBase.Channel.GetLogDevsByHWClassAsync(hwClass, logicalDevHW)
        End Function
        
        ''' <summary>
        ''' The unfiltered form; GetPanelsBySite shares the PwStatusGetPanels reply type.
        ''' </summary>
        Public Function GetPanels() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPanels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanels
            Return MyBase.Channel.GetPanels
        End Function
        
        ''' <summary>
        ''' Task form of GetPanels.
        ''' </summary>
        Public Function GetPanelsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPanels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanelsAsync
            Return MyBase.Channel.GetPanelsAsync
        End Function
        
        ''' <summary>
        ''' Adds a siteID to the GetPanels request and reads back the same reply type.
        ''' </summary>
        Public Function GetPanelsBySite(ByVal siteID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPanels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanelsBySite
            Return MyBase.Channel.GetPanelsBySite(siteID)
        End Function
        
        ''' <summary>
        ''' Task form of GetPanelsBySite.
        ''' </summary>
        Public Function GetPanelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPanels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanelsBySiteAsync
            Return MyBase.Channel.GetPanelsBySiteAsync(siteID)
        End Function
        
        ''' <summary>
        ''' Returns PwStatusGetTimeZones, the same type GetTimeZones returns when no panel ID is
        ''' given.
        ''' </summary>
        Public Function GetPanelTimeZones(ByVal panelID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetTimeZones Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanelTimeZones
            Return MyBase.Channel.GetPanelTimeZones(panelID)
        End Function
        
        ''' <summary>
        ''' Task form of GetPanelTimeZones.
        ''' </summary>
        Public Function GetPanelTimeZonesAsync(ByVal panelID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetTimeZones) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPanelTimeZonesAsync
            Return MyBase.Channel.GetPanelTimeZonesAsync(panelID)
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetPartitions. It is a different type from the
        ''' PwPartition array that AddBadgePartition sends.
        ''' </summary>
        Public Function GetPartitions() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPartitions Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPartitions
            Return MyBase.Channel.GetPartitions
        End Function
        
        ''' <summary>
        ''' Task form of GetPartitions.
        ''' </summary>
        Public Function GetPartitionsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPartitions) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPartitionsAsync
            Return MyBase.Channel.GetPartitionsAsync
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetPrograms.
        ''' </summary>
        Public Function GetPrograms() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPrograms Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetPrograms
            Return MyBase.Channel.GetPrograms
        End Function
        
        ''' <summary>
        ''' Task form of GetPrograms.
        ''' </summary>
        Public Function GetProgramsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetPrograms) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetProgramsAsync
            Return MyBase.Channel.GetProgramsAsync
        End Function
        
        ''' <summary>
        ''' A parameterless read returning PwStatusGetSites. The site IDs taken by the BySite calls
        ''' and by GetLogicalDevices are plain strings, and this class neither supplies nor checks
        ''' them.
        ''' </summary>
        Public Function GetSites() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSites Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSites
            Return MyBase.Channel.GetSites
        End Function
        
        ''' <summary>
        ''' Task form of GetSites.
        ''' </summary>
        Public Function GetSitesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSites) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSitesAsync
            Return MyBase.Channel.GetSitesAsync
        End Function
        
        ''' <summary>
        ''' The unfiltered form; GetSubpanelsBySite returns the same PwStatusGetSubpanels type.
        ''' </summary>
        Public Function GetSubpanels() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSubpanels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSubpanels
            Return MyBase.Channel.GetSubpanels
        End Function
        
        ''' <summary>
        ''' Task form of GetSubpanels.
        ''' </summary>
        Public Function GetSubpanelsAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSubpanels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSubpanelsAsync
            Return MyBase.Channel.GetSubpanelsAsync
        End Function
        
        ''' <summary>
        ''' Adds a siteID to the GetSubpanels request.
        ''' </summary>
        Public Function GetSubpanelsBySite(ByVal siteID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSubpanels Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSubpanelsBySite
            Return MyBase.Channel.GetSubpanelsBySite(siteID)
        End Function
        
        ''' <summary>
        ''' Task form of GetSubpanelsBySite.
        ''' </summary>
        Public Function GetSubpanelsBySiteAsync(ByVal siteID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetSubpanels) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetSubpanelsBySiteAsync
            Return MyBase.Channel.GetSubpanelsBySiteAsync(siteID)
        End Function
        
        ''' <summary>
        ''' The unfiltered counterpart of GetPanelTimeZones, with the same reply type.
        ''' </summary>
        Public Function GetTimeZones() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetTimeZones Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetTimeZones
            Return MyBase.Channel.GetTimeZones
        End Function
        
        ''' <summary>
        ''' Task form of GetTimeZones.
        ''' </summary>
        Public Function GetTimeZonesAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetTimeZones) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetTimeZonesAsync
            Return MyBase.Channel.GetTimeZonesAsync
        End Function
        
        ''' <summary>
        ''' Takes no arguments, which makes it a simple way to confirm the endpoint answers. Like
        ''' any first call on a new client, it also pays the cost of opening the channel.
        ''' </summary>
        Public Function GetVersion() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetVersion Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetVersion
            Return MyBase.Channel.GetVersion
        End Function
        
        ''' <summary>
        ''' Task form of GetVersion.
        ''' </summary>
        Public Function GetVersionAsync() As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusGetVersion) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.GetVersionAsync
            Return MyBase.Channel.GetVersionAsync
        End Function
        
        ''' <summary>
        ''' Each Hardware call sends only a logicalDevID (plus minutes for the timed override) and
        ''' returns a PwStatus. The blocking form returns when the service replies, and this class
        ''' does not check any device state afterwards.
        ''' </summary>
        Public Function HardwareLock(ByVal logicalDevID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareLock
            Return MyBase.Channel.HardwareLock(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Task form of HardwareLock.
        ''' </summary>
        Public Function HardwareLockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareLockAsync
            Return MyBase.Channel.HardwareLockAsync(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Same single-ID shape as HardwareLock. The difference lies only in which service
        ''' operation is invoked.
        ''' </summary>
        Public Function HardwareMomentaryUnlock(ByVal logicalDevID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareMomentaryUnlock
            Return MyBase.Channel.HardwareMomentaryUnlock(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Task form of HardwareMomentaryUnlock.
        ''' </summary>
        Public Function HardwareMomentaryUnlockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareMomentaryUnlockAsync
            Return MyBase.Channel.HardwareMomentaryUnlockAsync(logicalDevID)
        End Function
        
        ''' <summary>
        ''' minutes is an Integer sent unchecked, so 0 or a negative number reaches the service as
        ''' is. For example, 15 is sent as 15, with no conversion to seconds or to a TimeSpan.
        ''' </summary>
        Public Function HardwareTimedOverride(ByVal logicalDevID As String, ByVal minutes As Integer) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareTimedOverride
            Return MyBase.Channel.HardwareTimedOverride(logicalDevID, minutes)
        End Function
        
        ''' <summary>
        ''' Task form of HardwareTimedOverride, with the same ID-then-minutes order.
        ''' </summary>
        Public Function HardwareTimedOverrideAsync(ByVal logicalDevID As String, ByVal minutes As Integer) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareTimedOverrideAsync
            Return MyBase.Channel.HardwareTimedOverrideAsync(logicalDevID, minutes)
        End Function
        
        ''' <summary>
        ''' Single logicalDevID, PwStatus reply, like the other Hardware calls.
        ''' </summary>
        Public Function HardwareReEnable(ByVal logicalDevID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareReEnable
            Return MyBase.Channel.HardwareReEnable(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Task form of HardwareReEnable.
        ''' </summary>
        Public Function HardwareReEnableAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareReEnableAsync
            Return MyBase.Channel.HardwareReEnableAsync(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Same shape as HardwareMomentaryUnlock. Choosing the wrong one of the two still compiles,
        ''' because the signatures are identical.
        ''' </summary>
        Public Function HardwareUnlock(ByVal logicalDevID As String) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareUnlock
            Return MyBase.Channel.HardwareUnlock(logicalDevID)
        End Function
        
        ''' <summary>
        ''' Task form of HardwareUnlock.
        ''' </summary>
        Public Function HardwareUnlockAsync(ByVal logicalDevID As String) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.HardwareUnlockAsync
            Return MyBase.Channel.HardwareUnlockAsync(logicalDevID)
        End Function
        
        ''' <summary>
        ''' All eight blocking Issue methods and their Task forms take the same PwIssueEvent and
        ''' return PwStatus. The operation name alone decides how the service treats the message, so
        ''' sending an event to the wrong one compiles without complaint.
        ''' </summary>
        Public Function IssueAnEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueAnEvent
            Return MyBase.Channel.IssueAnEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueAnEvent.
        ''' </summary>
        Public Function IssueAnEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueAnEventAsync
            Return MyBase.Channel.IssueAnEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueChannelEvent operation; the event object is not
        ''' changed.
        ''' </summary>
        Public Function IssueChannelEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueChannelEvent
            Return MyBase.Channel.IssueChannelEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueChannelEvent.
        ''' </summary>
        Public Function IssueChannelEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueChannelEventAsync
            Return MyBase.Channel.IssueChannelEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueCtrlEvent operation.
        ''' </summary>
        Public Function IssueCtrlEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueCtrlEvent
            Return MyBase.Channel.IssueCtrlEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueCtrlEvent.
        ''' </summary>
        Public Function IssueCtrlEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueCtrlEventAsync
            Return MyBase.Channel.IssueCtrlEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueInputEvent operation.
        ''' </summary>
        Public Function IssueInputEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueInputEvent
            Return MyBase.Channel.IssueInputEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueInputEvent.
        ''' </summary>
        Public Function IssueInputEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueInputEventAsync
            Return MyBase.Channel.IssueInputEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueOutputEvent operation.
        ''' </summary>
        Public Function IssueOutputEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueOutputEvent
            Return MyBase.Channel.IssueOutputEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueOutputEvent.
        ''' </summary>
        Public Function IssueOutputEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueOutputEventAsync
            Return MyBase.Channel.IssueOutputEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssuePanelEvent operation.
        ''' </summary>
        Public Function IssuePanelEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssuePanelEvent
            Return MyBase.Channel.IssuePanelEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssuePanelEvent.
        ''' </summary>
        Public Function IssuePanelEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssuePanelEventAsync
            Return MyBase.Channel.IssuePanelEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueReaderEvent operation.
        ''' </summary>
        Public Function IssueReaderEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueReaderEvent
            Return MyBase.Channel.IssueReaderEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueReaderEvent.
        ''' </summary>
        Public Function IssueReaderEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueReaderEventAsync
            Return MyBase.Channel.IssueReaderEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' Sends the PwIssueEvent through the IssueSubpanelEvent operation.
        ''' </summary>
        Public Function IssueSubpanelEvent(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueSubpanelEvent
            Return MyBase.Channel.IssueSubpanelEvent(EventMsg)
        End Function
        
        ''' <summary>
        ''' Task form of IssueSubpanelEvent, the last of the Issue family.
        ''' </summary>
        Public Function IssueSubpanelEventAsync(ByVal EventMsg As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwIssueEvent) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.IssueSubpanelEventAsync
            Return MyBase.Channel.IssueSubpanelEventAsync(EventMsg)
        End Function
        
        ''' <summary>
        ''' filters and sorts are sent as whole arrays. The proxy does no filtering or ordering
        ''' itself, so the PwStatusQueryBadges reply reflects only what the service did with them.
        ''' </summary>
        Public Function QueryBadges(ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterBadge, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortBadge, ByVal getCardData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryBadges Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryBadges
            Return MyBase.Channel.QueryBadges(filters, sorts, getCardData)
        End Function
        
        ''' <summary>
        ''' Task form of QueryBadges, with the same three arguments.
        ''' </summary>
        Public Function QueryBadgesAsync(ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterBadge, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortBadge, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryBadges) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryBadgesAsync
            Return MyBase.Channel.QueryBadgesAsync(filters, sorts, getCardData)
        End Function
        
        ''' <summary>
        ''' Puts pageSize and page before filters, sorts and getCardData. The paging values are not
        ''' checked here, so out-of-range pages reach the service unchanged.
        ''' </summary>
        Public Function QueryBadgesPaging(ByVal pageSize As Integer, ByVal page As Integer, ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterBadge, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortBadge, ByVal getCardData As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryBadges Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryBadgesPaging
            Return MyBase.Channel.QueryBadgesPaging(pageSize, page, filters, sorts, getCardData)
        End Function
        
        ''' <summary>
        ''' Task form of QueryBadgesPaging, with the same five arguments in the same order.
        ''' </summary>
        Public Function QueryBadgesPagingAsync(ByVal pageSize As Integer, ByVal page As Integer, ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterBadge, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortBadge, ByVal getCardData As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryBadges) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryBadgesPagingAsync
            Return MyBase.Channel.QueryBadgesPagingAsync(pageSize, page, filters, sorts, getCardData)
        End Function
        
        ''' <summary>
        ''' Uses PwFilterCard and PwSortCard rather than the badge filter types, and
        ''' includeCardAccess instead of getCardData. Badge filter arrays will not compile here,
        ''' because the array types differ.
        ''' </summary>
        Public Function QueryCards(ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterCard, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortCard, ByVal includeCardAccess As Boolean) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryCards Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryCards
            Return MyBase.Channel.QueryCards(filters, sorts, includeCardAccess)
        End Function
        
        ''' <summary>
        ''' Task form of QueryCards.
        ''' </summary>
        Public Function QueryCardsAsync(ByVal filters() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwFilterCard, ByVal sorts() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwSortCard, ByVal includeCardAccess As Boolean) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatusQueryCards) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.QueryCardsAsync
            Return MyBase.Channel.QueryCardsAsync(filters, sorts, includeCardAccess)
        End Function
        
        ''' <summary>
        ''' blobTypeID is a String here, while GetBadgeBlob takes a PwBlobType. Writing and reading
        ''' a blob name its type in different ways, and this class does not convert between them.
        ''' </summary>
        Public Function SetBadgeBlob(ByVal badgeID As String, ByVal blobTypeID As String, ByVal blob() As Byte) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgeBlob
            Return MyBase.Channel.SetBadgeBlob(badgeID, blobTypeID, blob)
        End Function
        
        ''' <summary>
        ''' Task form of SetBadgeBlob. The blob array goes into the request whole, subject to the
        ''' same message size limits.
        ''' </summary>
        Public Function SetBadgeBlobAsync(ByVal badgeID As String, ByVal blobTypeID As String, ByVal blob() As Byte) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgeBlobAsync
            Return MyBase.Channel.SetBadgeBlobAsync(badgeID, blobTypeID, blob)
        End Function
        
        ''' <summary>
        ''' Sends the whole photo array in one request under a badge ID string. Its length is
        ''' limited by the message size quotas in force, and an oversize array can fail the call
        ''' rather than being split.
        ''' </summary>
        Public Function SetBadgePhoto(ByVal badgeID As String, ByVal photo() As Byte) As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgePhoto
            Return MyBase.Channel.SetBadgePhoto(badgeID, photo)
        End Function
        
        ''' <summary>
        ''' Task form of SetBadgePhoto. As with every Task form here, the returned Task comes
        ''' straight from the channel, with no wrapping or retry.
        ''' </summary>
        Public Function SetBadgePhotoAsync(ByVal badgeID As String, ByVal photo() As Byte) As System.Threading.Tasks.Task(Of ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus) Implements ProwatchDTUDataManagerPlugin.PwDtuServiceReference.IPwDtuService.SetBadgePhotoAsync
            Return MyBase.Channel.SetBadgePhotoAsync(badgeID, photo)
        End Function
    End Class
End Namespace
