' Defines the data contracts exchanged with a remote service through the DataContractSerializer.
' PwBadgeField describes one badge column's schema: its type, resource list, length and blob kind.
' PwCustomBadgeField carries a column value, with one typed slot per kind of value next to a
' FieldType; nothing here ties the slot to the type, so callers choose which slot to fill.
' PwStatus is the shared result header, and its KnownType list lets a reply declared as PwStatus
' arrive as any listed subclass, such as PwStatusUpdateBadge. Each class keeps unrecognized XML in
' ExtensionData so it survives a round trip. Each data member setter raises PropertyChanged only
' when the stored value differs.
Namespace PwDtuServiceReference

    ''' <summary>
    ''' The contract Name and Namespace, not the VB class name, identify this type on the wire, so
    ''' renaming the class is harmless but editing either attribute value breaks matching with the
    ''' service. DebuggerStepThrough makes the debugger step over these trivial accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCustomBadgeField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwCustomBadgeField
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Holds XML elements the deserializer did not recognize, so they are written back out
        ''' unchanged when the object is reserialized. NonSerialized keeps it out of the separate
        ''' binary serialization allowed by SerializableAttribute.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets binary deserialization of older streams succeed when this field is
        ''' absent, leaving it at its default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ColumnNameField As String

        ''' <summary>
        ''' Reuses the enum nested in PwBadgeField, so the value travels under that contract name
        ''' and not under a name of its own.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FieldTypeField As PwBadgeField.pwFieldType

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TextValueField As String

        ''' <summary>
        ''' Numeric slots are Nullable so that "not set" (Nothing) differs from zero; with
        ''' EmitDefaultValue false, Nothing is left out of the message entirely.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IntValueField As Global.System.Nullable(Of Integer)

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ShortValueField As Global.System.Nullable(Of Short)

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobTypeField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MoneyValueField As Global.System.Nullable(Of Decimal)

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AutoIncrementValueField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DropDownValueField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BooleanValueField As Global.System.Nullable(Of Boolean)

        ''' <summary>
        ''' Date is not nullable, so an unset date holds Date.MinValue, which EmitDefaultValue false
        ''' then omits; a real date equal to MinValue would be dropped in the same way.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateValueField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DateTimeValueField As Date

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeValueField As Date

        ''' <summary>
        ''' Reference to a separate PwBadgeFieldResource object; it is shared and not copied, so
        ''' changes made through either reference show in both.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResourceValueField As PwBadgeFieldResource

        ''' <summary>
        ''' The serializer fills this when unknown members are present; callers normally leave it
        ''' alone so the unknown data can be echoed back. The setter raises no change notification.
        ''' </summary>
        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' DataMember sits on the property, so the serializer reads and writes through these
        ''' accessors, and the setters run during deserialization too. ColumnName, FieldType and
        ''' TextValue have no Order, so they are written first in alphabetical order, ahead of the
        ''' members numbered 3 to 13.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ColumnName As String
            Get
                Return Me.ColumnNameField
            End Get
            Set
                ' Strings are compared by reference: assigning an equal string held in a different
                ' instance still counts as a change and raises the event. Assigning the same
                ' instance, or Nothing over Nothing, does not.
                If (Object.ReferenceEquals(Me.ColumnNameField, value) <> true) Then
                    Me.ColumnNameField = value
                    Me.RaisePropertyChanged("ColumnName")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FieldType has no EmitDefaultValue setting, so it is always written, including PWDate,
        ''' which is 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FieldType As PwBadgeField.pwFieldType
            Get
                Return Me.FieldTypeField
            End Get
            Set
                ' Equals on the enum compares values, so only a different member triggers the
                ' notification.
                If (Me.FieldTypeField.Equals(value) <> true) Then
                    Me.FieldTypeField = value
                    Me.RaisePropertyChanged("FieldType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' EmitDefaultValue false means a Nothing TextValue is left out rather than sent as a nil
        ''' element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property TextValue As String
            Get
                Return Me.TextValueField
            End Get
            Set
                ' Same reference test as ColumnName; the event reports the property name, which
                ' listeners match against.
                If (Object.ReferenceEquals(Me.TextValueField, value) <> true) Then
                    Me.TextValueField = value
                    Me.RaisePropertyChanged("TextValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Order values fix the element sequence the deserializer expects. An element that arrives
        ''' out of sequence is not bound to its property and ends up in ExtensionData, so these
        ''' numbers must match the service's contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property IntValue As Global.System.Nullable(Of Integer)
            Get
                Return Me.IntValueField
            End Get
            Set
                ' Nullable.Equals treats Nothing as equal to Nothing and unequal to any value.
                ' Changing Nothing to 0, for example, raises the event.
                If (Me.IntValueField.Equals(value) <> true) Then
                    Me.IntValueField = value
                    Me.RaisePropertyChanged("IntValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=4)>  _
        Public Property ShortValue As Global.System.Nullable(Of Short)
            Get
                Return Me.ShortValueField
            End Get
            Set
                If (Me.ShortValueField.Equals(value) <> true) Then
                    Me.ShortValueField = value
                    Me.RaisePropertyChanged("ShortValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Here BlobType is a String, whereas the schema class PwBadgeField types its BlobType
        ''' member as PwBlobType.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property BlobType As String
            Get
                Return Me.BlobTypeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BlobTypeField, value) <> true) Then
                    Me.BlobTypeField = value
                    Me.RaisePropertyChanged("BlobType")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property MoneyValue As Global.System.Nullable(Of Decimal)
            Get
                Return Me.MoneyValueField
            End Get
            Set
                If (Me.MoneyValueField.Equals(value) <> true) Then
                    Me.MoneyValueField = value
                    Me.RaisePropertyChanged("MoneyValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=7)>  _
        Public Property AutoIncrementValue As String
            Get
                Return Me.AutoIncrementValueField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AutoIncrementValueField, value) <> true) Then
                    Me.AutoIncrementValueField = value
                    Me.RaisePropertyChanged("AutoIncrementValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=8)>  _
        Public Property DropDownValue As String
            Get
                Return Me.DropDownValueField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DropDownValueField, value) <> true) Then
                    Me.DropDownValueField = value
                    Me.RaisePropertyChanged("DropDownValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is the only value slot without EmitDefaultValue false, so a Nothing BooleanValue is
        ''' still written, as a nil element, rather than omitted.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property BooleanValue As Global.System.Nullable(Of Boolean)
            Get
                Return Me.BooleanValueField
            End Get
            Set
                If (Me.BooleanValueField.Equals(value) <> true) Then
                    Me.BooleanValueField = value
                    Me.RaisePropertyChanged("BooleanValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Default is Date.MinValue, and EmitDefaultValue false suppresses exactly that value, so
        ''' an unset DateValue never reaches the wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=10)>  _
        Public Property DateValue As Date
            Get
                Return Me.DateValueField
            End Get
            Set
                ' Date.Equals compares ticks, so two dates at the same instant but with different
                ' Kind values count as equal and raise no event.
                If (Me.DateValueField.Equals(value) <> true) Then
                    Me.DateValueField = value
                    Me.RaisePropertyChanged("DateValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=11)>  _
        Public Property DateTimeValue As Date
            Get
                Return Me.DateTimeValueField
            End Get
            Set
                If (Me.DateTimeValueField.Equals(value) <> true) Then
                    Me.DateTimeValueField = value
                    Me.RaisePropertyChanged("DateTimeValue")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=12)>  _
        Public Property TimeValue As Date
            Get
                Return Me.TimeValueField
            End Get
            Set
                If (Me.TimeValueField.Equals(value) <> true) Then
                    Me.TimeValueField = value
                    Me.RaisePropertyChanged("TimeValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' With EmitDefaultValue false, a Nothing resource is omitted; when it is set, the nested
        ''' object is serialized inline under this member.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=13)>  _
        Public Property ResourceValue As PwBadgeFieldResource
            Get
                Return Me.ResourceValueField
            End Get
            Set
                ' Reference comparison means that editing fields on the current resource object
                ' raises nothing here; only swapping in another instance notifies listeners of
                ' this property.
                If (Object.ReferenceEquals(Me.ResourceValueField, value) <> true) Then
                    Me.ResourceValueField = value
                    Me.RaisePropertyChanged("ResourceValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The event is raised synchronously on whichever thread calls a setter, including the
        ''' deserializer's thread while a message is being read.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so derived contracts can reuse it; RaiseEvent does nothing when no handler is
        ''' attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' A label-and-key pair referenced from PwCustomBadgeField.ResourceValue; both strings are
    ''' always written, even when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeFieldResource", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeFieldResource
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Holds unrecognized elements so they survive a round trip; excluded from binary
        ''' serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResourceIDField As String

        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' No Order, so Description and ResourceID are written alphabetically, with Description
        ''' first.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description As String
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

        ''' <summary>
        ''' Compared by reference like the other string members, so an equal string held in a new
        ''' instance still raises PropertyChanged.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResourceID As String
            Get
                Return Me.ResourceIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ResourceIDField, value) <> true) Then
                    Me.ResourceIDField = value
                    Me.RaisePropertyChanged("ResourceID")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Describes one badge column's schema rather than its value; its nested enums also type the
    ''' FieldType member of PwCustomBadgeField and are sent under the dotted contract names given on
    ''' them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeField
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ColumnNameField As String

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DisplayNameField As String

        ''' <summary>
        ''' Decides which kind of value a column holds; for PWResource columns, ResourceType
        ''' identifies the resource list.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FieldTypeField As PwBadgeField.pwFieldType

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResourceTypeField As PwBadgeField.pwResourceType

        ''' <summary>
        ''' Plain Integer with no Nullable, so an unset length reads as 0, and Order 4 always writes
        ''' it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FieldLengthField As Integer

        ''' <summary>
        ''' PwBlobType is compared by reference in the setter; it is omitted when Nothing because of
        ''' EmitDefaultValue false.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobTypeField As PwBlobType

        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' ColumnName, DisplayName, FieldType and ResourceType carry no Order and are written in
        ''' that alphabetical sequence, ahead of FieldLength and BlobType.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ColumnName As String
            Get
                Return Me.ColumnNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ColumnNameField, value) <> true) Then
                    Me.ColumnNameField = value
                    Me.RaisePropertyChanged("ColumnName")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DisplayName As String
            Get
                Return Me.DisplayNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DisplayNameField, value) <> true) Then
                    Me.DisplayNameField = value
                    Me.RaisePropertyChanged("DisplayName")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FieldType As PwBadgeField.pwFieldType
            Get
                Return Me.FieldTypeField
            End Get
            Set
                If (Me.FieldTypeField.Equals(value) <> true) Then
                    Me.FieldTypeField = value
                    Me.RaisePropertyChanged("FieldType")
                End If
            End Set
        End Property

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ResourceType As PwBadgeField.pwResourceType
            Get
                Return Me.ResourceTypeField
            End Get
            Set
                If (Me.ResourceTypeField.Equals(value) <> true) Then
                    Me.ResourceTypeField = value
                    Me.RaisePropertyChanged("ResourceType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Order 4 places FieldLength after the four unordered members, and BlobType follows at 5.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property FieldLength As Integer
            Get
                Return Me.FieldLengthField
            End Get
            Set
                If (Me.FieldLengthField.Equals(value) <> true) Then
                    Me.FieldLengthField = value
                    Me.RaisePropertyChanged("FieldLength")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike PwCustomBadgeField.BlobType, which is a String, this member carries a PwBlobType
        ''' object.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=5)>  _
        Public Property BlobType As PwBlobType
            Get
                Return Me.BlobTypeField
            End Get
            Set
                ' A new PwBlobType instance raises the event even when its contents match the old
                ' one; changes inside the existing instance raise nothing.
                If (Object.ReferenceEquals(Me.BlobTypeField, value) <> true) Then
                    Me.BlobTypeField = value
                    Me.RaisePropertyChanged("BlobType")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Shared by all of this class's setters; it sends the property name as given, so a
        ''' misspelt name would not match any property a listener checks.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' The data contract serializer writes enum members by name, not by number, so renaming a
        ''' member breaks exchange with the service. Casting a number that has no member to this
        ''' type makes serialization fail.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeField.pwFieldType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
        Public Enum pwFieldType As Integer

            ''' <summary>
            ''' PWDate is 0, the default, so a new PwBadgeField or PwCustomBadgeField reports PWDate
            ''' until FieldType is assigned.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWDate = 0

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWResource = 1

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWText = 2

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWDateTime = 3

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWDropDown = 4

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWBlob = 5

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWBoolean = 6

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWShort = 7

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWTime = 8

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWAutoInc = 9

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWInteger = 10

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWMoney = 11

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            PWForeign = 12
        End Enum

        ''' <summary>
        ''' Values are sparse and have no member for 0. A freshly built PwBadgeField therefore holds
        ''' 0 in ResourceType, which matches no member and cannot be serialized until ResourceType
        ''' is set, for example to None.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeField.pwResourceType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
        Public Enum pwResourceType As Integer

            ''' <summary>
            ''' Only the member names go on the wire; the numbers matter only for in-process
            ''' comparisons and casts.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            TimeZones = 14

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Workstations = 18

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Partitions = 27

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            BadgeTypes = 45

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            BrassKeys = 46

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Users = 59

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            ClearanceCodes = 71

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Companies = 72

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            BadgeStatuses = 85

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            LogicalDevices = 111

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            VehiclePermitValues = 476

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            BrassKeysStatus = 478

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            LD_Exception_GrantedRevoked = 479

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            ClearCodeDurationType = 480

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            EmployersHOU = 482

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            CompanyTypes = 483

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            EmployersSLC = 484

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            CardStatusCodes = 500

            ''' <summary>
            ''' None is -1, which sits outside the positive range of the other members; it serves as
            ''' the explicit "no resource list" choice.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            None = -1
        End Enum
    End Class

    ''' <summary>
    ''' Each KnownType entry lets the serializer accept or emit that subclass where PwStatus is
    ''' declared, marked by an xsi:type attribute. A subclass left off this list fails when it is
    ''' sent or received as PwStatus.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatus", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusUpdateBadge)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusCard)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusAddResource)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusAddBadge)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetAreaOcc)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetAreas)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetAssets)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadge)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeAssets)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBlob)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeCerts)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeBlobs)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeSchema)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeSchemaDD)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeStatuses)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetBadgeTypes)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCard)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCards)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCertifications)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetChannels)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetClearCodes)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetClearCodesLD)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCompanies)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCoContacts)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetCompanyMSP)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetLogDevices)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetLogDeviceHardware)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetPanels)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetTimeZones)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetPartitions)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetPrograms)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetSites)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetSubpanels)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusGetVersion)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusQueryBadges)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(PwStatusQueryCards)),  _
     System.SerializableAttribute()>  _
    Public Class PwStatus
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' Short, so the transaction number ranges from -32768 to 32767; like the other members it
        ''' is always written.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransNumberField As Short

        ''' <summary>
        ''' Defaults to Success (0), so a status that is never assigned reads as Success.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransStatusField As PwStatus.pwTransStatus

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransStatusTextField As String

        Public Property ExtensionData As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' For derived status types, these base members are serialized first, before the subclass
        ''' members, following data contract inheritance order.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransNumber As Short
            Get
                Return Me.TransNumberField
            End Get
            Set
                ' Short.Equals compares numbers, so reassigning the same number raises no event.
                If (Me.TransNumberField.Equals(value) <> true) Then
                    Me.TransNumberField = value
                    Me.RaisePropertyChanged("TransNumber")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The wire carries the member name, Success or Fail, not 0 or 1.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransStatus As PwStatus.pwTransStatus
            Get
                Return Me.TransStatusField
            End Get
            Set
                If (Me.TransStatusField.Equals(value) <> true) Then
                    Me.TransStatusField = value
                    Me.RaisePropertyChanged("TransStatus")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Compared by reference; a Nothing text is still written, as nil, because EmitDefaultValue
        ''' is left at true.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TransStatusText As String
            Get
                Return Me.TransStatusTextField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TransStatusTextField, value) <> true) Then
                    Me.TransStatusTextField = value
                    Me.RaisePropertyChanged("TransStatusText")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Subclasses such as PwStatusUpdateBadge call this to raise the base class's
        ''' PropertyChanged, because a derived class cannot raise an event declared in its base
        ''' class directly.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Only two outcomes exist; any detail comes through TransStatusText.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwStatus.pwTransStatus", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts")>  _
        Public Enum pwTransStatus As Integer

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Success = 0

            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Fail = 1
        End Enum
    End Class

    ''' <summary>
    ''' A PwStatus subclass that also carries the badge identifier, per-card statuses and a creation
    ''' flag. It is listed among PwStatus's known types, so it can arrive where PwStatus is
    ''' declared.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwStatusUpdateBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/StatusContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwStatusUpdateBadge
        Inherits Global.ProwatchDTUDataManagerPlugin.PwDtuServiceReference.PwStatus

        ''' <summary>
        ''' These fields sit beside the inherited ones, and OptionalField lets binary streams that
        ''' lack them still deserialize.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String

        ''' <summary>
        ''' An array of card statuses; the serializer writes it as a repeated PwStatusCard list, and
        ''' Nothing is sent as nil because EmitDefaultValue is true.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardStatusField() As PwStatusCard

        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NewBadgeCreatedField As Boolean

        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID As String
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

        ''' <summary>
        ''' Declared with empty parentheses but takes no arguments; it behaves as an ordinary
        ''' array-valued property.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardStatus() As PwStatusCard()
            Get
                Return Me.CardStatusField
            End Get
            Set
                ' The array is compared by reference, so replacing an element in place
                ' (CardStatus(0) = x) raises no event; only assigning a different array does.
                If (Object.ReferenceEquals(Me.CardStatusField, value) <> true) Then
                    Me.CardStatusField = value
                    Me.RaisePropertyChanged("CardStatus")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No EmitDefaultValue setting, so False is written explicitly rather than omitted.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NewBadgeCreated As Boolean
            Get
                Return Me.NewBadgeCreatedField
            End Get
            Set
                ' Boolean.Equals compares values; uses the inherited RaisePropertyChanged, so
                ' listeners on the base PropertyChanged event receive it.
                If (Me.NewBadgeCreatedField.Equals(value) <> true) Then
                    Me.NewBadgeCreatedField = value
                    Me.RaisePropertyChanged("NewBadgeCreated")
                End If
            End Set
        End Property
    End Class

End Namespace
