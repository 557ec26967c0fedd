' Declares data contracts that each extend PwStatus with one result payload: flags, a string ID, a
' count, a byte array, a single record, or arrays of records such as cards, badges, areas, panels
' or time zones. DataContractSerializer matches each class by the explicit Name in its
' DataContractAttribute and the shared StatusContracts namespace, and matches each property by its
' own name, because no DataMemberAttribute sets a Name. Every property keeps its value in a
' private backing field. When the value changes, the setter passes the property's name to
' RaisePropertyChanged, inherited from PwStatus. Value-typed properties detect a change with
' Equals, and reference-typed ones with ReferenceEquals. PwStatusCard is the only type here that
' another type here uses, as the element type of PwStatusAddBadge.CardStatus.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' PwStatusCard holds three independent Boolean flags and a card number, and it also serves as
    ''' the element type of PwStatusAddBadge.CardStatus. The contract Name is fixed in the
    ''' attribute, so renaming the class keeps the wire name "PwStatusCard". Changing the Namespace
    ''' string changes the XML namespace that the serializer writes and expects, for this type and
    ''' any array that nests it. Because of DebuggerStepThrough, a debugger steps over these
    ''' property bodies instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusCard", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusCard
        Inherits PwStatus
        
        ''' <summary>
        ''' OptionalField matters only to field-based serializers that honour SerializableAttribute,
        ''' such as BinaryFormatter. If the stream lacks this field, they accept it and leave the
        ''' field at False. DataContractSerializer ignores it and works through the DataMember
        ''' properties instead.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardAddedField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardDownloadedField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardUpdatedField As Boolean
        
        ''' <summary>
        ''' No Name or IsRequired is given, so the element is called "CardAdded" and may be absent.
        ''' An absent element leaves the backing field at False, and renaming the property silently
        ''' renames the wire element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardAdded() As Boolean
            Get
                Return Me.CardAddedField
            End Get
            Set
                ' Boolean Equals compares by value, so assigning the current value does nothing.
                ' With the field False, setting False returns at once, while setting True stores
                ' True and makes one RaisePropertyChanged("CardAdded") call.
                If (Me.CardAddedField.Equals(value) = false) Then
                    Me.CardAddedField = value
                    ' Nothing checks this literal against the property, so a rename that misses it
                    ' keeps passing the old name.
                    Me.RaisePropertyChanged("CardAdded")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardDownloaded() As Boolean
            Get
                Return Me.CardDownloadedField
            End Get
            Set
                ' Because of the value guard, two consecutive sets to True produce one
                ' notification, not two.
                If (Me.CardDownloadedField.Equals(value) = false) Then
                    Me.CardDownloadedField = value
                    Me.RaisePropertyChanged("CardDownloaded")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A missing "CardNo" element leaves this property as Nothing, so callers that read it need
        ''' a Nothing check before using string members.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardNo() As String
            Get
                Return Me.CardNoField
            End Get
            Set
                ' ReferenceEquals compares object identity, not text. A separate String instance
                ' with the same characters as the stored one is still stored and reported.
                ' Reassigning the same instance, or Nothing over Nothing, returns without a call.
                If (Object.ReferenceEquals(Me.CardNoField, value) = false) Then
                    Me.CardNoField = value
                    Me.RaisePropertyChanged("CardNo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardUpdated() As Boolean
            Get
                Return Me.CardUpdatedField
            End Get
            Set
                ' Nothing in this class ties CardAdded, CardUpdated and CardDownloaded together,
                ' so any combination of the three can be set and serialized.
                If (Me.CardUpdatedField.Equals(value) = false) Then
                    Me.CardUpdatedField = value
                    Me.RaisePropertyChanged("CardUpdated")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusAddResource adds a single ResourceID string to what PwStatus carries, under the
    ''' contract name "PwStatusAddResource".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusAddResource", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusAddResource
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResourceIDField As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResourceID() As String
            Get
                Return Me.ResourceIDField
            End Get
            Set
                ' Setting Nothing over a stored ID counts as a change and is reported, and setting
                ' Nothing a second time is not.
                If (Object.ReferenceEquals(Me.ResourceIDField, value) = false) Then
                    Me.ResourceIDField = value
                    Me.RaisePropertyChanged("ResourceID")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusAddBadge bundles a badge ID with two arrays, one of PwStatusAutoInc and one of
    ''' PwStatusCard. The serializer writes each array element as a nested contract inside this one,
    ''' so the shape of those element types is part of this contract's wire format.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusAddBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusAddBadge
        Inherits PwStatus
        
        ''' <summary>
        ''' When the member is missing on input, an array field stays Nothing rather than becoming
        ''' an empty array. A For Each or a Length read on it would then throw
        ''' NullReferenceException, so readers must test for Nothing first.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AutoIncValuesField() As PwStatusAutoInc
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        ''' <summary>
        ''' Because the element type is PwStatusCard from this same file, changing that class's
        ''' members or contract name also changes how this nested array is read and written.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardStatusField() As PwStatusCard
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AutoIncValues() As PwStatusAutoInc()
            Get
                ' The getter returns the stored array itself, not a copy. Changing an element
                ' through it alters this object without going through the setter and without any
                ' RaisePropertyChanged call.
                Return Me.AutoIncValuesField
            End Get
            Set
                ' Only replacing the array reference counts as a change. Assigning a new array
                ' with identical contents is reported, while reassigning the same array after
                ' editing it in place is not.
                If (Object.ReferenceEquals(Me.AutoIncValuesField, value) = false) Then
                    Me.AutoIncValuesField = value
                    Me.RaisePropertyChanged("AutoIncValues")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                ' The badge ID is compared by reference like CardNo above, so equal text in a new
                ' String instance still triggers a store and a "BadgeID" notification.
                If (Object.ReferenceEquals(Me.BadgeIDField, value) = false) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardStatus() As PwStatusCard()
            Get
                Return Me.CardStatusField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardStatusField, value) = false) Then
                    Me.CardStatusField = value
                    Me.RaisePropertyChanged("CardStatus")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetAreaOcc pairs an Integer count with an array of PwAreaOccupant, each kept in its
    ''' own field with its own setter.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetAreaOcc", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetAreaOcc
        Inherits PwStatus
        
        ''' <summary>
        ''' OccupancyCount is never computed from Occupants. A count of 5 can sit beside an
        ''' Occupants array of length 2, or beside Nothing, so code needing both must not assume
        ''' they agree.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OccupancyCountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OccupantsField() As PwAreaOccupant
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OccupancyCount() As Integer
            Get
                Return Me.OccupancyCountField
            End Get
            Set
                ' Integer Equals is by value. From 0, setting 0 does nothing, while setting 12
                ' stores 12 and reports "OccupancyCount" once.
                If (Me.OccupancyCountField.Equals(value) = false) Then
                    Me.OccupancyCountField = value
                    Me.RaisePropertyChanged("OccupancyCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Occupants() As PwAreaOccupant()
            Get
                Return Me.OccupantsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.OccupantsField, value) = false) Then
                    Me.OccupantsField = value
                    Me.RaisePropertyChanged("Occupants")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetAreas carries only an array of PwArea. A missing element leaves Areas as Nothing,
    ''' which callers must tell apart from a real zero-length array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetAreas", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetAreas
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AreasField() As PwArea
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Areas() As PwArea()
            Get
                Return Me.AreasField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AreasField, value) = false) Then
                    Me.AreasField = value
                    Me.RaisePropertyChanged("Areas")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetAssets carries one array of PwAsset, with the same reference-based change check
    ''' as the other array properties.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetAssets", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetAssets
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetsField() As PwAsset
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Assets() As PwAsset()
            Get
                Return Me.AssetsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AssetsField, value) = false) Then
                    Me.AssetsField = value
                    Me.RaisePropertyChanged("Assets")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadge combines a BadgeCount Integer with a BadgeResults array of PwBadge, both
    ''' optional on the wire.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadge
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeCountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeResultsField() As PwBadge
        
        ''' <summary>
        ''' BadgeCount is stored as given and is not derived from BadgeResults.Length. A count of 40
        ''' beside 10 results is accepted as is, so paging or totals logic must read the count
        ''' rather than the array size.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeCount() As Integer
            Get
                Return Me.BadgeCountField
            End Get
            Set
                If (Me.BadgeCountField.Equals(value) = false) Then
                    Me.BadgeCountField = value
                    Me.RaisePropertyChanged("BadgeCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeResults() As PwBadge()
            Get
                Return Me.BadgeResultsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeResultsField, value) = false) Then
                    Me.BadgeResultsField = value
                    Me.RaisePropertyChanged("BadgeResults")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeAssets carries an array of PwBadgeAsset under the member name "BadgeAssets".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeAssets", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeAssets
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeAssetsField() As PwBadgeAsset
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeAssets() As PwBadgeAsset()
            Get
                Return Me.BadgeAssetsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeAssetsField, value) = false) Then
                    Me.BadgeAssetsField = value
                    Me.RaisePropertyChanged("BadgeAssets")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBlob carries raw bytes. DataContractSerializer writes a Byte array as base64 text
    ''' in one element, not as one element per byte.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBlob", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBlob
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobValueField() As Byte
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobValue() As Byte()
            Get
                Return Me.BlobValueField
            End Get
            Set
                ' Two arrays holding the same bytes are different references, so loading identical
                ' content into a fresh array still counts as a change and is reported.
                If (Object.ReferenceEquals(Me.BlobValueField, value) = false) Then
                    Me.BlobValueField = value
                    Me.RaisePropertyChanged("BlobValue")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeCerts carries an array of PwBadgeCert under the member "BadgeCerts".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeCerts", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeCerts
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeCertsField() As PwBadgeCert
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeCerts() As PwBadgeCert()
            Get
                Return Me.BadgeCertsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeCertsField, value) = false) Then
                    Me.BadgeCertsField = value
                    Me.RaisePropertyChanged("BadgeCerts")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeBlobs carries an array whose element type is PwBadgeBlobs, a different type
    ''' from the Byte array in PwStatusGetBlob.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeBlobs", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeBlobs
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeBlobsField() As PwBadgeBlobs
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeBlobs() As PwBadgeBlobs()
            Get
                Return Me.BadgeBlobsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeBlobsField, value) = false) Then
                    Me.BadgeBlobsField = value
                    Me.RaisePropertyChanged("BadgeBlobs")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeSchema carries an array of PwBadgeField under the member name "BadgeSchema".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeSchema", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeSchema
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeSchemaField() As PwBadgeField
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeSchema() As PwBadgeField()
            Get
                Return Me.BadgeSchemaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeSchemaField, value) = false) Then
                    Me.BadgeSchemaField = value
                    Me.RaisePropertyChanged("BadgeSchema")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeSchemaDD holds a String array of drop-down values next to a columnName
    ''' string, with nothing linking the two beyond sharing this object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeSchemaDD", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeSchemaDD
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DropDownValuesField() As String
        
        ''' <summary>
        ''' The lower-case field and property names are deliberate parts of the contract.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private columnNameField As String
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DropDownValues() As String()
            Get
                Return Me.DropDownValuesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DropDownValuesField, value) = false) Then
                    Me.DropDownValuesField = value
                    Me.RaisePropertyChanged("DropDownValues")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' XML element names are case-sensitive, so this member is matched only as "columnName".
        ''' Changing the property to ColumnName would change the wire name, and incoming
        ''' "columnName" elements would no longer fill it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property columnName() As String
            Get
                Return Me.columnNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.columnNameField, value) = false) Then
                    Me.columnNameField = value
                    Me.RaisePropertyChanged("columnName")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeStatuses carries an array of PwBadgeStatus, and it is Nothing when the
    ''' element is absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeStatuses", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeStatuses
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeStatusesField() As PwBadgeStatus
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeStatuses() As PwBadgeStatus()
            Get
                Return Me.BadgeStatusesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeStatusesField, value) = false) Then
                    Me.BadgeStatusesField = value
                    Me.RaisePropertyChanged("BadgeStatuses")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetBadgeTypes carries an array of PwBadgeType, and it follows the same getter, guard
    ''' and notification pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetBadgeTypes", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetBadgeTypes
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeTypesField() As PwBadgeType
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeTypes() As PwBadgeType()
            Get
                Return Me.BadgeTypesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeTypesField, value) = false) Then
                    Me.BadgeTypesField = value
                    Me.RaisePropertyChanged("BadgeTypes")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetCard holds one PwCard rather than an array, so an absent element yields Nothing
    ''' rather than an empty collection.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCard", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCard
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardField As PwCard
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Card() As PwCard
            Get
                Return Me.CardField
            End Get
            Set
                ' Replacing Card with a different PwCard instance is reported even if its contents
                ' match, while changing fields inside the current PwCard is not seen here.
                If (Object.ReferenceEquals(Me.CardField, value) = false) Then
                    Me.CardField = value
                    Me.RaisePropertyChanged("Card")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetCards pairs a CardCount Integer with a Cards array of PwCard, and the two are set
    ''' independently.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCards", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCards
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardCountField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardsField() As PwCard
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardCount() As Integer
            Get
                Return Me.CardCountField
            End Get
            Set
                ' A missing "CardCount" element leaves CardCount at 0 even if Cards holds
                ' elements, so a zero count alone does not show the array is empty.
                If (Me.CardCountField.Equals(value) = false) Then
                    Me.CardCountField = value
                    Me.RaisePropertyChanged("CardCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cards() As PwCard()
            Get
                Return Me.CardsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardsField, value) = false) Then
                    Me.CardsField = value
                    Me.RaisePropertyChanged("Cards")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetCertifications carries an array of PwCertification under the member
    ''' "Certifications".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCertifications", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCertifications
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertificationsField() As PwCertification
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Certifications() As PwCertification()
            Get
                Return Me.CertificationsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CertificationsField, value) = false) Then
                    Me.CertificationsField = value
                    Me.RaisePropertyChanged("Certifications")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetChannels carries an array of PwChannel under the member "Channels".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetChannels", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetChannels
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ChannelsField() As PwChannel
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Channels() As PwChannel()
            Get
                Return Me.ChannelsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ChannelsField, value) = false) Then
                    Me.ChannelsField = value
                    Me.RaisePropertyChanged("Channels")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetClearCodes carries an array of PwClearCode under the member "ClearCodes".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetClearCodes", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetClearCodes
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodesField() As PwClearCode
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClearCodes() As PwClearCode()
            Get
                Return Me.ClearCodesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClearCodesField, value) = false) Then
                    Me.ClearCodesField = value
                    Me.RaisePropertyChanged("ClearCodes")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetClearCodesLD names its member LogDevices, the same member name that
    ''' PwStatusGetLogDevices uses. Here the elements are PwClearCodeLD, not PwLogDev, so the two
    ''' result types are not interchangeable despite the shared name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetClearCodesLD", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetClearCodesLD
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevicesField() As PwClearCodeLD
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevices() As PwClearCodeLD()
            Get
                Return Me.LogDevicesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevicesField, value) = false) Then
                    Me.LogDevicesField = value
                    Me.RaisePropertyChanged("LogDevices")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetCompanies can carry both an array of PwCompany and a single PwCompany. Each is
    ''' set and reported on its own, and either may be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCompanies", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCompanies
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompaniesField() As PwCompany
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyField As PwCompany
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Companies() As PwCompany()
            Get
                Return Me.CompaniesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompaniesField, value) = false) Then
                    Me.CompaniesField = value
                    Me.RaisePropertyChanged("Companies")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Company() As PwCompany
            Get
                Return Me.CompanyField
            End Get
            Set
                ' Setting Company does not touch Companies, and setting Companies does not touch
                ' Company, so nothing keeps the single value among the array's elements.
                If (Object.ReferenceEquals(Me.CompanyField, value) = false) Then
                    Me.CompanyField = value
                    Me.RaisePropertyChanged("Company")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCoContacts", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCoContacts
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ContactsField() As PwCompanyContact
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Contacts() As PwCompanyContact()
            Get
                Return Me.ContactsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ContactsField, value) = false) Then
                    Me.ContactsField = value
                    Me.RaisePropertyChanged("Contacts")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Here Company is an array of PwCompanyMSP, unlike the single PwCompany with the same member
    ''' name in PwStatusGetCompanies. Code handling both must not treat the two Company members
    ''' alike.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetCompanyMSP", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetCompanyMSP
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyField() As PwCompanyMSP
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Company() As PwCompanyMSP()
            Get
                Return Me.CompanyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyField, value) = false) Then
                    Me.CompanyField = value
                    Me.RaisePropertyChanged("Company")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetLogDevices carries an array of PwLogDev under the member "LogDevices".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetLogDevices", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetLogDevices
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevicesField() As PwLogDev
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevices() As PwLogDev()
            Get
                Return Me.LogDevicesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevicesField, value) = false) Then
                    Me.LogDevicesField = value
                    Me.RaisePropertyChanged("LogDevices")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetLogDeviceHardware carries an array of PwLogDevHardware under the member
    ''' "LogDevHardware".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetLogDeviceHardware", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetLogDeviceHardware
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevHardwareField() As PwLogDevHardware
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevHardware() As PwLogDevHardware()
            Get
                Return Me.LogDevHardwareField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevHardwareField, value) = false) Then
                    Me.LogDevHardwareField = value
                    Me.RaisePropertyChanged("LogDevHardware")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetPanels carries an array of PwPanel under the member "Panels".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetPanels", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetPanels
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PanelsField() As PwPanel
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Panels() As PwPanel()
            Get
                Return Me.PanelsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PanelsField, value) = false) Then
                    Me.PanelsField = value
                    Me.RaisePropertyChanged("Panels")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetTimeZones carries an array of PwTimeZone under the member "TimeZones".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetTimeZones", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetTimeZones
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZonesField() As PwTimeZone
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeZones() As PwTimeZone()
            Get
                Return Me.TimeZonesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZonesField, value) = false) Then
                    Me.TimeZonesField = value
                    Me.RaisePropertyChanged("TimeZones")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetPartitions carries an array of PwPartition under the member "Partitions".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetPartitions", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetPartitions
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PartitionsField() As PwPartition
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Partitions() As PwPartition()
            Get
                Return Me.PartitionsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PartitionsField, value) = false) Then
                    Me.PartitionsField = value
                    Me.RaisePropertyChanged("Partitions")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' PwStatusGetPrograms holds one PwPrograms object rather than an array, so any collection
    ''' lives inside PwPrograms itself.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusGetPrograms", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusGetPrograms
        Inherits PwStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProgramsField As PwPrograms
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Programs() As PwPrograms
            Get
                Return Me.ProgramsField
            End Get
            Set
                ' As with the other reference-typed members, only a new object reference passes
                ' this guard. Edits made inside the current PwPrograms raise nothing from here.
                If (Object.ReferenceEquals(Me.ProgramsField, value) = false) Then
                    Me.ProgramsField = value
                    Me.RaisePropertyChanged("Programs")
                End If
            End Set
        End Property
    End Class
End Namespace
