' Holds the data-contract classes for clear-code records and badge-asset records, which travel
' through data-contract serialization. PwClearCode is the root record; its arrays hold
' PwClearCodeLD, PwClearCodeEO and PwClearCodeCertificateInfo entries. PwBadgeAsset stands on its
' own. Each class keeps its state in private backing fields and exposes it through DataMember
' properties, which the serializer reads and writes. A setter raises PropertyChanged only when the
' value actually changes. Elements the contract does not know are kept in ExtensionData, so they
' survive a read-modify-write round trip, and the properties can be set in any order.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' The DataContract name and namespace must match the service's contract exactly; changing
    ''' either makes the serializer stop matching incoming elements to this type. Serializable
    ''' together with the OptionalField marks on the fields also allows binary serialization of the
    ''' backing fields, separate from the property-based data-contract path.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwClearCode", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwClearCode
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension data out of binary serialization, so any unknown
        ''' elements captured from XML are lost if the object goes through that path instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field and
        ''' leave it at its default instead of failing; the same applies to every field marked this
        ''' way below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Description2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Description3Field As String
        
        ''' <summary>
        ''' A new instance starts with this at Regular, because enum fields default to zero and
        ''' Regular is 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodeTypeField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode.pwClearCodeType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
        
        ''' <summary>
        ''' An unset Date field holds Date.MinValue; combined with EmitDefaultValue false on
        ''' ValidFrom, an unset value is not written at all.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValidFromField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValidToField As Date
        
        ''' <summary>
        ''' Defaults to TimeSpan.Zero, which is the value the serializer treats as default for
        ''' MaxDurationAllowed and therefore omits.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MaxDurationAllowedField As System.TimeSpan
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UseInElevatorsField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UseInAirportsField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EnrollReaderIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EnrollReaderDescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeEnrollReaderIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeEnrollReaderDescriptionField As String
        
        ''' <summary>
        ''' The three arrays start as Nothing, not as empty arrays; callers that loop over them
        ''' after deserialization must allow for Nothing when the element was absent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevsField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeLD
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ElevatorOutputsField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeEO
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertificatesField() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeCertificateInfo
        '''<summary>
        '''Gets or sets the extension data.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Unlike the data properties, setting ExtensionData raises no PropertyChanged, so
                ' listeners are not told when the serializer fills it.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Members with no Order are written first, in alphabetical order, followed by those with
        ''' an Order in ascending order. The element sequence for this class is therefore
        ''' ClearCodeID, Description, Description2, Description3, then ClearCodeType (4) through
        ''' Certificates (17).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClearCodeID() As String
            Get
                Return Me.ClearCodeIDField
            End Get
            Set
                ' For strings this compares references, not content. Assigning the same instance
                ' raises nothing, but assigning a different string with equal text still stores it
                ' and raises PropertyChanged. Assigning Nothing over Nothing raises nothing.
                If (Object.ReferenceEquals(Me.ClearCodeIDField, value) <> true) Then
                    Me.ClearCodeIDField = value
                    Me.RaisePropertyChanged("ClearCodeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) <> true) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description2() As String
            Get
                Return Me.Description2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Description2Field, value) <> true) Then
                    Me.Description2Field = value
                    Me.RaisePropertyChanged("Description2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description3() As String
            Get
                Return Me.Description3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Description3Field, value) <> true) Then
                    Me.Description3Field = value
                    Me.RaisePropertyChanged("Description3")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Without EmitDefaultValue false, ClearCodeType is always written, including when it is
        ''' Regular.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property ClearCodeType() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCode.pwClearCodeType
            Get
                Return Me.ClearCodeTypeField
            End Get
            Set
                ' For value-typed properties the comparison uses Equals, so setting ClearCodeType
                ' to Timed twice raises PropertyChanged only the first time.
                If (Me.ClearCodeTypeField.Equals(value) <> true) Then
                    Me.ClearCodeTypeField = value
                    Me.RaisePropertyChanged("ClearCodeType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue false leaves the element out when TimeZone is Nothing, rather than
        ''' writing a nil element; the reader then sees Nothing either way.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property TimeZone() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
            Get
                Return Me.TimeZoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZoneField, value) <> true) Then
                    Me.TimeZoneField = value
                    Me.RaisePropertyChanged("TimeZone")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' If ValidFrom is never assigned, it holds Date.MinValue and is left out of the output; a
        ''' reader of that output also ends up with Date.MinValue, so unset and MinValue cannot be
        ''' told apart.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property ValidFrom() As Date
            Get
                Return Me.ValidFromField
            End Get
            Set
                ' Date.Equals compares ticks only, so two dates with the same ticks but different
                ' Kind count as equal, and assigning one over the other neither stores it nor
                ' raises an event.
                If (Me.ValidFromField.Equals(value) <> true) Then
                    Me.ValidFromField = value
                    Me.RaisePropertyChanged("ValidFrom")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=7)>  _
        Public Property ValidTo() As Date
            Get
                Return Me.ValidToField
            End Get
            Set
                If (Me.ValidToField.Equals(value) <> true) Then
                    Me.ValidToField = value
                    Me.RaisePropertyChanged("ValidTo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=8)>  _
        Public Property MaxDurationAllowed() As System.TimeSpan
            Get
                Return Me.MaxDurationAllowedField
            End Get
            Set
                ' A maximum duration of TimeSpan.Zero is the default, so it is omitted on the wire
                ' and comes back as zero when read.
                If (Me.MaxDurationAllowedField.Equals(value) <> true) Then
                    Me.MaxDurationAllowedField = value
                    Me.RaisePropertyChanged("MaxDurationAllowed")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue false a False value is not written; only True appears in the
        ''' output, and an absent element deserializes as False. UseInAirports follows the same
        ''' rule.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=9)>  _
        Public Property UseInElevators() As Boolean
            Get
                Return Me.UseInElevatorsField
            End Get
            Set
                If (Me.UseInElevatorsField.Equals(value) <> true) Then
                    Me.UseInElevatorsField = value
                    Me.RaisePropertyChanged("UseInElevators")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=10)>  _
        Public Property UseInAirports() As Boolean
            Get
                Return Me.UseInAirportsField
            End Get
            Set
                If (Me.UseInAirportsField.Equals(value) <> true) Then
                    Me.UseInAirportsField = value
                    Me.RaisePropertyChanged("UseInAirports")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The four reader string properties are omitted when Nothing but written when they hold an
        ''' empty string, because only Nothing is the default for String.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=11)>  _
        Public Property EnrollReaderID() As String
            Get
                Return Me.EnrollReaderIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EnrollReaderIDField, value) <> true) Then
                    Me.EnrollReaderIDField = value
                    Me.RaisePropertyChanged("EnrollReaderID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=12)>  _
        Public Property EnrollReaderDescription() As String
            Get
                Return Me.EnrollReaderDescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EnrollReaderDescriptionField, value) <> true) Then
                    Me.EnrollReaderDescriptionField = value
                    Me.RaisePropertyChanged("EnrollReaderDescription")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=13)>  _
        Public Property DeEnrollReaderID() As String
            Get
                Return Me.DeEnrollReaderIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DeEnrollReaderIDField, value) <> true) Then
                    Me.DeEnrollReaderIDField = value
                    Me.RaisePropertyChanged("DeEnrollReaderID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=14)>  _
        Public Property DeEnrollReaderDescription() As String
            Get
                Return Me.DeEnrollReaderDescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DeEnrollReaderDescriptionField, value) <> true) Then
                    Me.DeEnrollReaderDescriptionField = value
                    Me.RaisePropertyChanged("DeEnrollReaderDescription")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The array is written only when it is not Nothing; an empty array is still written, as an
        ''' empty element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=15)>  _
        Public Property LogDevs() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeLD()
            Get
                Return Me.LogDevsField
            End Get
            Set
                ' Only the array reference is compared, so replacing elements inside the existing
                ' array raises no PropertyChanged; a new array must be assigned for listeners to
                ' be notified.
                If (Object.ReferenceEquals(Me.LogDevsField, value) <> true) Then
                    Me.LogDevsField = value
                    Me.RaisePropertyChanged("LogDevs")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=16)>  _
        Public Property ElevatorOutputs() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeEO()
            Get
                Return Me.ElevatorOutputsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ElevatorOutputsField, value) <> true) Then
                    Me.ElevatorOutputsField = value
                    Me.RaisePropertyChanged("ElevatorOutputs")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=17)>  _
        Public Property Certificates() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwClearCodeCertificateInfo()
            Get
                Return Me.CertificatesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CertificatesField, value) <> true) Then
                    Me.CertificatesField = value
                    Me.RaisePropertyChanged("Certificates")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers receive the property name as a string, matching the property it came from;
        ''' renaming a property without updating its RaisePropertyChanged literal would break
        ''' listeners that filter by name.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter calls this after the field is updated, so handlers that read the property
        ''' see the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so setters work on objects
            ' nobody listens to, including during deserialization.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
        
        ''' <summary>
        ''' The contract name includes the outer type name with a dot, and it must keep matching the
        ''' service's name for this enum. EnumMember without a Value sends the member name, for
        ''' example "Timed", rather than the number 2.
        ''' </summary>
        <System.Runtime.Serialization.DataContractAttribute(Name:="PwClearCode.pwClearCodeType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
         System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
        Public Enum pwClearCodeType
            
            ''' <summary>
            ''' Because Regular is 0, it is the value of any unassigned pwClearCodeType field. Any
            ''' number outside 0 to 3 has no member name and cannot be serialized.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Regular = 0
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Temporary = 1
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Timed = 2
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Scheduled = 3
        End Enum
    End Class
    
    ''' <summary>
    ''' Each entry of PwClearCode.LogDevs is one of these, carrying its own ClearCodeID alongside a
    ''' PwLogDev and two time zones.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwClearCodeLD", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwClearCodeLD
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDev
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AltTimeZoneField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
        '''<summary>
        '''Gets or sets the extension data.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element order here is ClearCodeID, LogDev and TimeZone (no Order, alphabetical),
        ''' then AltTimeZone (Order 3).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClearCodeID() As String
            Get
                Return Me.ClearCodeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClearCodeIDField, value) <> true) Then
                    Me.ClearCodeIDField = value
                    Me.RaisePropertyChanged("ClearCodeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDev() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDev
            Get
                Return Me.LogDevField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevField, value) <> true) Then
                    Me.LogDevField = value
                    Me.RaisePropertyChanged("LogDev")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' TimeZone has EmitDefaultValue false but no Order, so it is omitted when Nothing yet
        ''' still sorts among the unordered members.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property TimeZone() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
            Get
                Return Me.TimeZoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZoneField, value) <> true) Then
                    Me.TimeZoneField = value
                    Me.RaisePropertyChanged("TimeZone")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' AltTimeZone is also omitted when Nothing; when present it is always the last element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property AltTimeZone() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
            Get
                Return Me.AltTimeZoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AltTimeZoneField, value) <> true) Then
                    Me.AltTimeZoneField = value
                    Me.RaisePropertyChanged("AltTimeZone")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Each entry of PwClearCode.ElevatorOutputs is one of these, pairing a ClearCodeID with a
    ''' PwLogDevHardware and a time zone.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwClearCodeEO", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwClearCodeEO
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ElevatorOutputField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDevHardware
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
        '''<summary>
        '''Gets or sets the extension data.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' All three members lack an Order, so they are written alphabetically: ClearCodeID,
        ''' ElevatorOutput, TimeZone.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClearCodeID() As String
            Get
                Return Me.ClearCodeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClearCodeIDField, value) <> true) Then
                    Me.ClearCodeIDField = value
                    Me.RaisePropertyChanged("ClearCodeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ElevatorOutput() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwLogDevHardware
            Get
                Return Me.ElevatorOutputField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ElevatorOutputField, value) <> true) Then
                    Me.ElevatorOutputField = value
                    Me.RaisePropertyChanged("ElevatorOutput")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Without EmitDefaultValue false, a TimeZone of Nothing is written as a nil element
        ''' instead of being left out.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeZone() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwTimeZone
            Get
                Return Me.TimeZoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TimeZoneField, value) <> true) Then
                    Me.TimeZoneField = value
                    Me.RaisePropertyChanged("TimeZone")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Each entry of PwClearCode.Certificates is one of these; its two members are written
    ''' alphabetically as ID, then RemoveOnExpiry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwClearCodeCertificateInfo", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwClearCodeCertificateInfo
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RemoveOnExpiryField As Boolean
        '''<summary>
        '''Gets or sets the extension data.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ID() As String
            Get
                Return Me.IDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IDField, value) <> true) Then
                    Me.IDField = value
                    Me.RaisePropertyChanged("ID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' RemoveOnExpiry is always written, including False, because EmitDefaultValue is left at
        ''' its default of true.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RemoveOnExpiry() As Boolean
            Get
                Return Me.RemoveOnExpiryField
            End Get
            Set
                If (Me.RemoveOnExpiryField.Equals(value) <> true) Then
                    Me.RemoveOnExpiryField = value
                    Me.RaisePropertyChanged("RemoveOnExpiry")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Stands apart from the clear-code types and links a badge ID to a PwAsset, with nullable
    ''' issue, due and return dates, a status and a note.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeAsset", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeAsset
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetField As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetNoField As String
        
        ''' <summary>
        ''' The three date fields are Nullable, so "not set" is Nothing rather than Date.MinValue as
        ''' in PwClearCode.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateIssuedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateDueField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateReturnedField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetStatusField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AssetNoteField As String
        '''<summary>
        '''Gets or sets the extension data.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' BadgeID has no Order, so it comes first, followed by Asset (1) through AssetNote (7).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeIDField, value) <> true) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property Asset() As ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwAsset
            Get
                Return Me.AssetField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AssetField, value) <> true) Then
                    Me.AssetField = value
                    Me.RaisePropertyChanged("Asset")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property AssetNo() As String
            Get
                Return Me.AssetNoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AssetNoField, value) <> true) Then
                    Me.AssetNoField = value
                    Me.RaisePropertyChanged("AssetNo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' None of these members sets EmitDefaultValue false, so a date of Nothing is written as a
        ''' nil element and read back as Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property DateIssued() As System.Nullable(Of Date)
            Get
                Return Me.DateIssuedField
            End Get
            Set
                ' Nullable Equals treats two Nothing values as equal and Nothing versus any date
                ' as unequal. Setting DateIssued from Nothing to a date raises PropertyChanged,
                ' and setting it back to Nothing raises it again.
                If (Me.DateIssuedField.Equals(value) <> true) Then
                    Me.DateIssuedField = value
                    Me.RaisePropertyChanged("DateIssued")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property DateDue() As System.Nullable(Of Date)
            Get
                Return Me.DateDueField
            End Get
            Set
                If (Me.DateDueField.Equals(value) <> true) Then
                    Me.DateDueField = value
                    Me.RaisePropertyChanged("DateDue")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Public Property DateReturned() As System.Nullable(Of Date)
            Get
                Return Me.DateReturnedField
            End Get
            Set
                If (Me.DateReturnedField.Equals(value) <> true) Then
                    Me.DateReturnedField = value
                    Me.RaisePropertyChanged("DateReturned")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Public Property AssetStatus() As String
            Get
                Return Me.AssetStatusField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AssetStatusField, value) <> true) Then
                    Me.AssetStatusField = value
                    Me.RaisePropertyChanged("AssetStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property AssetNote() As String
            Get
                Return Me.AssetNoteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AssetNoteField, value) <> true) Then
                    Me.AssetNoteField = value
                    Me.RaisePropertyChanged("AssetNote")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' This behaves the same as the other classes' RaisePropertyChanged; it is Protected, so
        ''' derived classes can raise notifications for properties they add.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
