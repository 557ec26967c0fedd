' Defines three data-contract classes that carry card, partition and company records across a WCF
' service boundary. They can be serialized by DataContractSerializer and, through the Serializable
' attribute, by formatter-based serialization. A card points to its company through Company, and a
' company lists its partitions in Partitions, so serializing one card writes out its company and
' that company's partitions as nested elements. Every data-member setter stores a value only when
' it differs from the current one and then calls the class's own RaisePropertyChanged, so
' listeners get one notification per real change. Each class keeps unrecognised incoming XML in
' ExtensionData, so a record read from a newer contract can be sent back without dropping those
' elements.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.ServiceModel


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' Card record whose wire name and XML namespace come from the DataContract attribute, not from
    ''' the class name. Renaming the class therefore leaves the wire format unchanged, while editing
    ''' Name or Namespace stops the service and this client from matching each other's elements.
    ''' DebuggerStepThrough makes the debugger step over these accessors instead of into them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCard", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.[Serializable]()>  _
    Public Class PwCard
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps this out of formatter-based serialization. Unknown elements captured
        ''' here survive a DataContractSerializer round trip but are dropped when the card goes
        ''' through the Serializable path.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter-based deserialization load an older stream that lacks this
        ''' field, leaving it at its default. Every card field carries the attribute except
        ''' CardNumberField.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        ''' <summary>
        ''' Backs CardNumber, the one card member the contract marks as required.
        ''' </summary>
        Private CardNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardStatusField As System.Nullable(Of PwCard.pwCardStatus)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PINCodeField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IssueDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpireDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyField As PwCompany
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardTypeField As PwBadgeType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TraceCardField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PINExemptField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GuardTourField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ADAField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VIPField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UserLevelField As System.Nullable(Of Short)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AutoDisableDaysField As System.Nullable(Of Short)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private UseCountField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NumberOfAttemptsField As System.Nullable(Of Short)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ParadeTextField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNotesField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ReturnDateField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNumberExtField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastPrintDateField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PrintCountField As Short
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastChangeDateField As System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomCardStatusField As PwCardStatusDesc
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastAccessField As PwCardLastAccess
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearanceCodesField() As PwCardClearCode
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevExceptionsField() As PwCardLogDevEx
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RowVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ApplyCompanyClearanceCodesField As System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreateDateField As System.Nullable(Of Date)
        
        '''<summary>
        '''This field holds helper information for data contract extensibility.
        '''</summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' DataContractSerializer assigns this while reading. No PropertyChanged is raised
                ' here, so listeners never see extension data change.
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Has no Order, so it is written among the unnumbered members. The serializer sorts those
        ''' by name and places them before every numbered member, which here gives BadgeID,
        ''' CardNumber, CardStatus, PINCode and then IssueDate at Order 4.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                ' Compares references, not text. Assigning a different String instance with the
                ' same characters still stores it and raises PropertyChanged, while assigning
                ' Nothing over Nothing raises nothing.
                If (Object.ReferenceEquals(Me.BadgeIDField, value) <> true) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired makes DataContractSerializer reject an incoming card that lacks a CardNumber
        ''' element, throwing a SerializationException instead of leaving the property Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property CardNumber() As String
            Get
                Return Me.CardNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardNumberField, value) <> true) Then
                    Me.CardNumberField = value
                    Me.RaisePropertyChanged("CardNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardStatus() As System.Nullable(Of PwCard.pwCardStatus)
            Get
                Return Me.CardStatusField
            End Get
            Set
                ' Nullable.Equals treats two Nothing values as equal and Nothing as unequal to any
                ' value. For example, moving from Nothing to Active raises PropertyChanged even
                ' though Active is 0, and the default of the underlying number is also 0.
                If (Me.CardStatusField.Equals(value) <> true) Then
                    Me.CardStatusField = value
                    Me.RaisePropertyChanged("CardStatus")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Kept as text, so a code such as 0042 keeps its leading zeros. The same reference check
        ''' as BadgeID decides when a change is raised.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PINCode() As String
            Get
                Return Me.PINCodeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PINCodeField, value) <> true) Then
                    Me.PINCodeField = value
                    Me.RaisePropertyChanged("PINCode")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 4 is the first explicit number. The numbered card members continue one by one up
        ''' to CreateDate at 30, and the wire order follows these numbers, not the declaration
        ''' order.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property IssueDate() As Date
            Get
                Return Me.IssueDateField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning the same instant with a different
                ' DateTimeKind is seen as no change, so the stored Kind stays as it was and no
                ' event is raised.
                If (Me.IssueDateField.Equals(value) <> true) Then
                    Me.IssueDateField = value
                    Me.RaisePropertyChanged("IssueDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Reads Date.MinValue when never set, so a reader cannot tell an unset expiry from that
        ''' date. Check for it before using the value in date arithmetic.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Public Property ExpireDate() As Date
            Get
                Return Me.ExpireDateField
            End Get
            Set
                If (Me.ExpireDateField.Equals(value) <> true) Then
                    Me.ExpireDateField = value
                    Me.RaisePropertyChanged("ExpireDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With default settings the serializer writes the company inline under the card, including
        ''' its clearance codes, note and partitions. A company shared by several cards is therefore
        ''' written once per card.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Public Property Company() As PwCompany
            Get
                Return Me.CompanyField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyField, value) <> true) Then
                    Me.CompanyField = value
                    Me.RaisePropertyChanged("Company")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property CardType() As PwBadgeType
            Get
                Return Me.CardTypeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardTypeField, value) <> true) Then
                    Me.CardTypeField = value
                    Me.RaisePropertyChanged("CardType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing is written as a nil element rather than left out, because EmitDefaultValue keeps
        ''' its default of True here. Among the card members, only ClearanceCodes and
        ''' LogDevExceptions omit empty values.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Public Property TraceCard() As System.Nullable(Of Boolean)
            Get
                Return Me.TraceCardField
            End Get
            Set
                ' For example, assigning True over True raises nothing, while assigning True over
                ' Nothing stores the value and raises PropertyChanged once.
                If (Me.TraceCardField.Equals(value) <> true) Then
                    Me.TraceCardField = value
                    Me.RaisePropertyChanged("TraceCard")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property PINExempt() As System.Nullable(Of Boolean)
            Get
                Return Me.PINExemptField
            End Get
            Set
                If (Me.PINExemptField.Equals(value) <> true) Then
                    Me.PINExemptField = value
                    Me.RaisePropertyChanged("PINExempt")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Public Property GuardTour() As System.Nullable(Of Boolean)
            Get
                Return Me.GuardTourField
            End Get
            Set
                If (Me.GuardTourField.Equals(value) <> true) Then
                    Me.GuardTourField = value
                    Me.RaisePropertyChanged("GuardTour")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Public Property ADA() As System.Nullable(Of Boolean)
            Get
                Return Me.ADAField
            End Get
            Set
                If (Me.ADAField.Equals(value) <> true) Then
                    Me.ADAField = value
                    Me.RaisePropertyChanged("ADA")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
        Public Property VIP() As System.Nullable(Of Boolean)
            Get
                Return Me.VIPField
            End Get
            Set
                If (Me.VIPField.Equals(value) <> true) Then
                    Me.VIPField = value
                    Me.RaisePropertyChanged("VIP")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Public Property UserLevel() As System.Nullable(Of Short)
            Get
                Return Me.UserLevelField
            End Get
            Set
                If (Me.UserLevelField.Equals(value) <> true) Then
                    Me.UserLevelField = value
                    Me.RaisePropertyChanged("UserLevel")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Nullable Short with no range check in the setter. Zero and negative numbers are stored
        ''' and sent exactly as given.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
        Public Property AutoDisableDays() As System.Nullable(Of Short)
            Get
                Return Me.AutoDisableDaysField
            End Get
            Set
                If (Me.AutoDisableDaysField.Equals(value) <> true) Then
                    Me.AutoDisableDaysField = value
                    Me.RaisePropertyChanged("AutoDisableDays")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>  _
        Public Property UseCount() As System.Nullable(Of Boolean)
            Get
                Return Me.UseCountField
            End Get
            Set
                If (Me.UseCountField.Equals(value) <> true) Then
                    Me.UseCountField = value
                    Me.RaisePropertyChanged("UseCount")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Compared with Nullable.Equals like the other numbers, so assigning 3 over 3 raises
        ''' nothing and assigning Nothing over 3 raises one notification.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=16)>  _
        Public Property NumberOfAttempts() As System.Nullable(Of Short)
            Get
                Return Me.NumberOfAttemptsField
            End Get
            Set
                If (Me.NumberOfAttemptsField.Equals(value) <> true) Then
                    Me.NumberOfAttemptsField = value
                    Me.RaisePropertyChanged("NumberOfAttempts")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=17)>  _
        Public Property ParadeText() As String
            Get
                Return Me.ParadeTextField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ParadeTextField, value) <> true) Then
                    Me.ParadeTextField = value
                    Me.RaisePropertyChanged("ParadeText")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=18)>  _
        Public Property CardNotes() As String
            Get
                Return Me.CardNotesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardNotesField, value) <> true) Then
                    Me.CardNotesField = value
                    Me.RaisePropertyChanged("CardNotes")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike IssueDate and ExpireDate, this date and the later ones are nullable. Nothing
        ''' marks an absent date here instead of Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=19)>  _
        Public Property ReturnDate() As System.Nullable(Of Date)
            Get
                Return Me.ReturnDateField
            End Get
            Set
                If (Me.ReturnDateField.Equals(value) <> true) Then
                    Me.ReturnDateField = value
                    Me.RaisePropertyChanged("ReturnDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=20)>  _
        Public Property CardNumberExt() As String
            Get
                Return Me.CardNumberExtField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardNumberExtField, value) <> true) Then
                    Me.CardNumberExtField = value
                    Me.RaisePropertyChanged("CardNumberExt")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=21)>  _
        Public Property LastPrintDate() As System.Nullable(Of Date)
            Get
                Return Me.LastPrintDateField
            End Get
            Set
                If (Me.LastPrintDateField.Equals(value) <> true) Then
                    Me.LastPrintDateField = value
                    Me.RaisePropertyChanged("LastPrintDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Short.Equals compares values. Setting 3 over 3 raises nothing, and setting 3 over the
        ''' default 0 raises PropertyChanged once.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=22)>  _
        Public Property PrintCount() As Short
            Get
                Return Me.PrintCountField
            End Get
            Set
                If (Me.PrintCountField.Equals(value) <> true) Then
                    Me.PrintCountField = value
                    Me.RaisePropertyChanged("PrintCount")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=23)>  _
        Public Property LastChangeDate() As System.Nullable(Of Date)
            Get
                Return Me.LastChangeDateField
            End Get
            Set
                If (Me.LastChangeDateField.Equals(value) <> true) Then
                    Me.LastChangeDateField = value
                    Me.RaisePropertyChanged("LastChangeDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Compared by reference like Company, so changes made inside the referenced object do not
        ''' notify the card's listeners.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=24)>  _
        Public Property CustomCardStatus() As PwCardStatusDesc
            Get
                Return Me.CustomCardStatusField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustomCardStatusField, value) <> true) Then
                    Me.CustomCardStatusField = value
                    Me.RaisePropertyChanged("CustomCardStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=25)>  _
        Public Property LastAccess() As PwCardLastAccess
            Get
                Return Me.LastAccessField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LastAccessField, value) <> true) Then
                    Me.LastAccessField = value
                    Me.RaisePropertyChanged("LastAccess")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue False leaves the element out entirely when the array is Nothing, so a
        ''' reader sees no element instead of a nil one. An empty array is not the default value and
        ''' is still written, as an empty element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=26)>  _
        Public Property ClearanceCodes() As PwCardClearCode()
            Get
                Return Me.ClearanceCodesField
            End Get
            Set
                ' Replacing the array raises PropertyChanged. Changing an element of the current
                ' array does not, because the same instance is compared.
                If (Object.ReferenceEquals(Me.ClearanceCodesField, value) <> true) Then
                    Me.ClearanceCodesField = value
                    Me.RaisePropertyChanged("ClearanceCodes")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=27)>  _
        Public Property LogDevExceptions() As PwCardLogDevEx()
            Get
                Return Me.LogDevExceptionsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LogDevExceptionsField, value) <> true) Then
                    Me.LogDevExceptionsField = value
                    Me.RaisePropertyChanged("LogDevExceptions")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Carried as text and compared by reference like the other strings. Nothing in this class
        ''' reads or alters it; it only travels with the record.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=28)>  _
        Public Property RowVersion() As String
            Get
                Return Me.RowVersionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RowVersionField, value) <> true) Then
                    Me.RowVersionField = value
                    Me.RaisePropertyChanged("RowVersion")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Nullable, so three states travel to the service: Nothing, True and False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=29)>  _
        Public Property ApplyCompanyClearanceCodes() As System.Nullable(Of Boolean)
            Get
                Return Me.ApplyCompanyClearanceCodesField
            End Get
            Set
                If (Me.ApplyCompanyClearanceCodesField.Equals(value) <> true) Then
                    Me.ApplyCompanyClearanceCodesField = value
                    Me.RaisePropertyChanged("ApplyCompanyClearanceCodes")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=30)>  _
        Public Property CreateDate() As System.Nullable(Of Date)
            Get
                Return Me.CreateDateField
            End Get
            Set
                If (Me.CreateDateField.Equals(value) <> true) Then
                    Me.CreateDateField = value
                    Me.RaisePropertyChanged("CreateDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised synchronously on the thread that runs the setter, once per stored change.
        ''' Handlers that touch UI objects must marshal the call themselves.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters work without
        ''' subscribers. Being Protected, it lets a derived class notify changes to its own members
        ''' through the same event.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
        
        ''' <summary>
        ''' Nested enum whose contract name includes the outer class, PwCard.pwCardStatus.
        ''' EnumMember makes the serializer write the member name, for example Lost rather than 2. A
        ''' value cast from an integer outside 0 to 9 has no name, and the serializer cannot write
        ''' it.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwCard.pwCardStatus", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
        Public Enum pwCardStatus As Integer
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Active = 0
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Disabled = 1
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Lost = 2
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Stolen = 3
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Terminated = 4
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Unaccounted = 5
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Void = 6
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Expired = 7
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            AutoDisable = 8
            
            ''' <summary>
            ''' Shares its name with the card's CustomCardStatus property. This enum value and that
            ''' property are separate, and nothing in this class links them.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            CustomCardStatus = 9
        End Enum
    End Class
    
    ''' <summary>
    ''' Partition record using the same change-notification and extension-data pattern as PwCard.
    ''' PartitionID has no Order and is written first, followed by Description, isSelected,
    ''' FieldValue and ResourceType at orders 1 to 4.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwPartition", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.[Serializable]()>  _
    Public Class PwPartition
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Every partition field is marked OptionalField, so formatter-based deserialization
        ''' tolerates any of them being absent from an older stream.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PartitionIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' A plain Boolean, so false and never set are the same value on the wire.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private isSelectedField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FieldValueField As String
        
        ''' <summary>
        ''' A plain Integer that reads 0 when never set. The setter stores any integer value without
        ''' checking it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResourceTypeField As Integer
        
        '''<summary>
        '''This field holds helper information for data contract extensibility.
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
        Public Property PartitionID() As String
            Get
                Return Me.PartitionIDField
            End Get
            Set
                ' Reference comparison again: a new String with equal text still counts as a
                ' change and raises PropertyChanged.
                If (Object.ReferenceEquals(Me.PartitionIDField, value) <> true) Then
                    Me.PartitionIDField = value
                    Me.RaisePropertyChanged("PartitionID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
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
        
        ''' <summary>
        ''' With no Name given, the element name is the property name as written, lower-case i
        ''' included. Renaming the property would change the XML element name.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property isSelected() As Boolean
            Get
                Return Me.isSelectedField
            End Get
            Set
                If (Me.isSelectedField.Equals(value) <> true) Then
                    Me.isSelectedField = value
                    Me.RaisePropertyChanged("isSelected")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property FieldValue() As String
            Get
                Return Me.FieldValueField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FieldValueField, value) <> true) Then
                    Me.FieldValueField = value
                    Me.RaisePropertyChanged("FieldValue")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Integer.Equals compares values, so only a different number is stored and reported.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property ResourceType() As Integer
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Company record using the same pattern as PwCard. A card embeds it through Company, and it in
    ''' turn embeds its clearance codes, an optional note and its partitions.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCompany", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.[Serializable]()>  _
    Public Class PwCompany
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Not written by formatter-based serialization, so unknown company elements survive only a
        ''' DataContractSerializer round trip.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Address1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Address2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CityField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyTypeIDField As String
        
        ''' <summary>
        ''' A plain Short that reads 0 when never set. Nothing here checks it against
        ''' isExpireMethodInMonths.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpireMonthsField As Short
        
        ''' <summary>
        ''' A plain Date, so an unset value is Date.MinValue and is still sent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirmExpireDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StateField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ZipField As String
        
        ''' <summary>
        ''' Carried next to ExpireMonths and FirmExpireDate. This class does not use it to pick
        ''' between them, so a caller must read the flag itself.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private isExpireMethodInMonthsField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' Holds PwClearCode items, a different type from the PwCardClearCode items a card keeps in
        ''' ClearanceCodes.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodesField() As PwClearCode
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CompanyNoteField As PwNote
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PartitionsField() As PwPartition
        
        '''<summary>
        '''This field holds helper information for data contract extensibility.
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
        ''' The unnumbered company members are written first, sorted by name using ordinal
        ''' comparison. Lower-case i sorts after upper-case letters, so isExpireMethodInMonths comes
        ''' after Zip, and the order is Address1 through Zip, then isExpireMethodInMonths.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Address1() As String
            Get
                Return Me.Address1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Address1Field, value) <> true) Then
                    Me.Address1Field = value
                    Me.RaisePropertyChanged("Address1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Address2() As String
            Get
                Return Me.Address2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Address2Field, value) <> true) Then
                    Me.Address2Field = value
                    Me.RaisePropertyChanged("Address2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property City() As String
            Get
                Return Me.CityField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CityField, value) <> true) Then
                    Me.CityField = value
                    Me.RaisePropertyChanged("City")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CompanyTypeID() As String
            Get
                Return Me.CompanyTypeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyTypeIDField, value) <> true) Then
                    Me.CompanyTypeIDField = value
                    Me.RaisePropertyChanged("CompanyTypeID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Short.Equals decides a change, so setting 12 over 12 raises nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExpireMonths() As Short
            Get
                Return Me.ExpireMonthsField
            End Get
            Set
                If (Me.ExpireMonthsField.Equals(value) <> true) Then
                    Me.ExpireMonthsField = value
                    Me.RaisePropertyChanged("ExpireMonths")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Date.Equals compares ticks, so the same instant with a different Kind is not treated as
        ''' a change.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FirmExpireDate() As Date
            Get
                Return Me.FirmExpireDateField
            End Get
            Set
                If (Me.FirmExpireDateField.Equals(value) <> true) Then
                    Me.FirmExpireDateField = value
                    Me.RaisePropertyChanged("FirmExpireDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property State() As String
            Get
                Return Me.StateField
            End Get
            Set
                If (Object.ReferenceEquals(Me.StateField, value) <> true) Then
                    Me.StateField = value
                    Me.RaisePropertyChanged("State")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Zip() As String
            Get
                Return Me.ZipField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ZipField, value) <> true) Then
                    Me.ZipField = value
                    Me.RaisePropertyChanged("Zip")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property isExpireMethodInMonths() As Boolean
            Get
                Return Me.isExpireMethodInMonthsField
            End Get
            Set
                If (Me.isExpireMethodInMonthsField.Equals(value) <> true) Then
                    Me.isExpireMethodInMonthsField = value
                    Me.RaisePropertyChanged("isExpireMethodInMonths")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Numbering starts at 9, after the nine unnumbered members, and runs to Partitions at 13.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property CompanyID() As String
            Get
                Return Me.CompanyIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyIDField, value) <> true) Then
                    Me.CompanyIDField = value
                    Me.RaisePropertyChanged("CompanyID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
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
        
        ''' <summary>
        ''' Unlike CompanyNote, a Nothing array here is written as a nil element, because
        ''' EmitDefaultValue stays at True.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Public Property ClearCodes() As PwClearCode()
            Get
                Return Me.ClearCodesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ClearCodesField, value) <> true) Then
                    Me.ClearCodesField = value
                    Me.RaisePropertyChanged("ClearCodes")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue False omits the element when no note is set, so the service receives no
        ''' CompanyNote element at all.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=12)>  _
        Public Property CompanyNote() As PwNote
            Get
                Return Me.CompanyNoteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CompanyNoteField, value) <> true) Then
                    Me.CompanyNoteField = value
                    Me.RaisePropertyChanged("CompanyNote")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each PwPartition in the array has its own ExtensionData and its own PropertyChanged
        ''' event. Replacing the array notifies the company's listeners, while editing a partition
        ''' notifies only that partition's listeners.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
        Public Property Partitions() As PwPartition()
            Get
                Return Me.PartitionsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PartitionsField, value) <> true) Then
                    Me.PartitionsField = value
                    Me.RaisePropertyChanged("Partitions")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shares its behaviour with the other classes' RaisePropertyChanged: a handler is called
        ''' once for each change a setter stores.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
