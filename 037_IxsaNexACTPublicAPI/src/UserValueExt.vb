' Defines a serializable record of one person's access settings: names, a group, PIN flags, card
' numbers, validity and working dates, and a tail of optional descriptive values. Each public
' property wraps a private backing field. Its setter writes the field and calls
' RaisePropertyChanged with the property's own name only when the incoming value differs, so
' listeners get one notification per actual change. Value-typed properties test for a difference
' with Equals, while strings and arrays test reference identity. The DataMember Order values fix
' the element sequence for DataContractSerializer. IsRequired splits members into those every
' payload must carry and those that may be absent and then keep their default.
Option Strict On
Option Explicit On



<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="UserValueExt")>  _
Partial Public Class UserValueExt
    Inherits BaseValue
    
    ''' <summary>
    ''' The private fields are what the Serializable path reads and writes, matched by field name.
    ''' Renaming one breaks that stream format, while the data contract, which is keyed on property
    ''' names, is unaffected.
    ''' </summary>
    Private UserNumberField As Integer
    
    ''' <summary>
    ''' String fields start as Nothing until assigned or deserialized. The getters return that
    ''' Nothing unchanged, so callers reading names or descriptors must allow for it.
    ''' </summary>
    Private ForenameField As String
    
    Private SurnameField As String
    
    ''' <summary>
    ''' Group and GroupName are held in separate fields. Setting either one leaves the other
    ''' untouched, and each raises only its own notification.
    ''' </summary>
    Private GroupField As Integer
    
    Private GroupNameField As String
    
    Private LastEventIDField As Integer
    
    ''' <summary>
    ''' Held as an Integer, so leading zeros are not kept: an entry of 0123 is stored and compared
    ''' as 123.
    ''' </summary>
    Private PinField As Integer
    
    Private PinIndividualField As Boolean
    
    Private PinIndividualSettableField As Boolean
    
    Private PinGroupField As Boolean
    
    Private ActivateOP2Field As Boolean
    
    Private ActivateOP3Field As Boolean
    
    Private ToggleRelayField As Boolean
    
    Private ExtendedRelayField As Boolean
    
    Private ArmField As Boolean
    
    Private MonitorField As Boolean
    
    Private VerifyVisuallyField As Boolean
    
    Private EnabledField As Boolean
    
    ''' <summary>
    ''' Arrays are held by reference and the getter hands out the same instance. A caller that edits
    ''' its elements changes this object's state without going through the setter, so no
    ''' notification is raised.
    ''' </summary>
    Private UserFieldsField() As String
    
    ''' <summary>
    ''' The UInteger fields cannot hold a negative number. Under Option Strict, an Integer source
    ''' has to be converted explicitly before it can be assigned to them.
    ''' </summary>
    Private CardTypeField As UInteger
    
    Private LearnedCardField As UInteger
    
    Private BatchCardsField() As UInteger
    
    Private SiteCodedCardField As UInteger
    
    Private OneToOneCardField As UInteger
    
    ''' <summary>
    ''' Nothing in this class ties the length of this array to the Boolean array that follows. Each
    ''' is replaced and notified on its own.
    ''' </summary>
    Private CardsField() As UInteger
    
    Private CardEditableField() As Boolean
    
    ''' <summary>
    ''' A Date field that is never set holds Date.MinValue, midnight on 1 January of year 1, and
    ''' that is the value any range logic elsewhere would see.
    ''' </summary>
    Private StartValidField As Date
    
    Private EndValidField As Date
    
    Private VisitorField As Boolean
    
    Private ExternallyModifiedField As UInteger
    
    Private WSIDField As Integer
    
    Private AutoClockingField As Boolean
    
    Private WorkFromField As Date
    
    Private WorkToField As Date
    
    Private HasSignatureField As Boolean
    
    Private HasPhotographField As Boolean
    
    ''' <summary>
    ''' OptionalField lets field-based deserialization accept a stream that lacks this field,
    ''' leaving it at its default (0 here) instead of failing. Every field marked this way gets the
    ''' same tolerance.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ACTontimeSettingField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ACTontimeSettingDescriptorField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private CardTypeDescriptorField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ExternallyModifiedDescriptorField As String
    
    ''' <summary>
    ''' Unlike its neighbours, this field has no OptionalField mark, and its property is a required
    ''' data member. Both serialization paths therefore expect it to be present in every input.
    ''' </summary>
    Private TenanciesField() As Integer
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ACTontimeStateField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ACTontimeIdentifierField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ACTontimeDoorGroupField As Integer
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private NotesField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private MobileNumberField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EmailField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private RecordCreatedField As Date
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private RecordCreatorField As String
    
    ''' <summary>
    ''' The first-use and last-use values are strings, not Dates. Any date text they carry is
    ''' neither parsed nor checked by this class.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private FirstUseOfRecordField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LastUseOfRecordField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private KoneAccessSetField As Integer
    
    ''' <summary>
    ''' Held as a Long rather than a Date. This class gives the number no unit and does no
    ''' conversion on it.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LastPhotoUpdateField As Long
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private HasBiometricsField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private VehicleRegistrationField As String
    
    ''' <summary>
    ''' UserNumber has no Order. DataContractSerializer writes unordered members before ordered
    ''' ones, so UserNumber comes first among this class's elements, ahead of Forename at Order 1.
    ''' Because it is required, a payload without it throws during deserialization.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserNumber() As Integer
        Get
            Return Me.UserNumberField
        End Get
        Set
            ' Integer.Equals compares values, so assigning 42 over a stored 42 skips both the
            ' write and the notification.
            If (Me.UserNumberField.Equals(value) <> true) Then
                Me.UserNumberField = value
                ' The literal must match the property name exactly. If the property is renamed and
                ' this string is not, listeners are told about a name that binds to nothing.
                Me.RaisePropertyChanged("UserNumber")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Public Property Forename() As String
        Get
            Return Me.ForenameField
        End Get
        Set
            ' ReferenceEquals checks identity, not text. A run-time-built "abc" assigned over a
            ' different stored "abc" instance counts as a change and raises Forename. Nothing over
            ' Nothing is no change, and Nothing over any string raises the event.
            If (Object.ReferenceEquals(Me.ForenameField, value) <> true) Then
                Me.ForenameField = value
                Me.RaisePropertyChanged("Forename")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Public Property Surname() As String
        Get
            Return Me.SurnameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.SurnameField, value) <> true) Then
                Me.SurnameField = value
                Me.RaisePropertyChanged("Surname")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property Group() As Integer
        Get
            Return Me.GroupField
        End Get
        Set
            ' Group is compared by value, just like UserNumber. Reassigning the current group
            ' number leaves GroupName and listeners alone.
            If (Me.GroupField.Equals(value) <> true) Then
                Me.GroupField = value
                Me.RaisePropertyChanged("Group")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property GroupName() As String
        Get
            Return Me.GroupNameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.GroupNameField, value) <> true) Then
                Me.GroupNameField = value
                Me.RaisePropertyChanged("GroupName")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property LastEventID() As Integer
        Get
            Return Me.LastEventIDField
        End Get
        Set
            If (Me.LastEventIDField.Equals(value) <> true) Then
                Me.LastEventIDField = value
                Me.RaisePropertyChanged("LastEventID")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property Pin() As Integer
        Get
            Return Me.PinField
        End Get
        Set
            If (Me.PinField.Equals(value) <> true) Then
                Me.PinField = value
                Me.RaisePropertyChanged("Pin")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' PinIndividual, PinIndividualSettable and PinGroup are independent flags. No setter here
    ''' enforces any combination of them, so callers can set all three True or all False.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property PinIndividual() As Boolean
        Get
            Return Me.PinIndividualField
        End Get
        Set
            ' Equals gives True when the values match, and the <> True test turns that around. The
            ' body therefore runs only on a real switch between False and True.
            If (Me.PinIndividualField.Equals(value) <> true) Then
                Me.PinIndividualField = value
                Me.RaisePropertyChanged("PinIndividual")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property PinIndividualSettable() As Boolean
        Get
            Return Me.PinIndividualSettableField
        End Get
        Set
            If (Me.PinIndividualSettableField.Equals(value) <> true) Then
                Me.PinIndividualSettableField = value
                Me.RaisePropertyChanged("PinIndividualSettable")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property PinGroup() As Boolean
        Get
            Return Me.PinGroupField
        End Get
        Set
            If (Me.PinGroupField.Equals(value) <> true) Then
                Me.PinGroupField = value
                Me.RaisePropertyChanged("PinGroup")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Each required Boolean is always written, whether True or False. On input, a missing element
    ''' makes the whole object fail to deserialize; it is not quietly treated as False.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
    Public Property ActivateOP2() As Boolean
        Get
            Return Me.ActivateOP2Field
        End Get
        Set
            If (Me.ActivateOP2Field.Equals(value) <> true) Then
                Me.ActivateOP2Field = value
                Me.RaisePropertyChanged("ActivateOP2")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property ActivateOP3() As Boolean
        Get
            Return Me.ActivateOP3Field
        End Get
        Set
            If (Me.ActivateOP3Field.Equals(value) <> true) Then
                Me.ActivateOP3Field = value
                Me.RaisePropertyChanged("ActivateOP3")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
    Public Property ToggleRelay() As Boolean
        Get
            Return Me.ToggleRelayField
        End Get
        Set
            If (Me.ToggleRelayField.Equals(value) <> true) Then
                Me.ToggleRelayField = value
                Me.RaisePropertyChanged("ToggleRelay")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=13)>  _
    Public Property ExtendedRelay() As Boolean
        Get
            Return Me.ExtendedRelayField
        End Get
        Set
            If (Me.ExtendedRelayField.Equals(value) <> true) Then
                Me.ExtendedRelayField = value
                Me.RaisePropertyChanged("ExtendedRelay")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=14)>  _
    Public Property Arm() As Boolean
        Get
            Return Me.ArmField
        End Get
        Set
            If (Me.ArmField.Equals(value) <> true) Then
                Me.ArmField = value
                Me.RaisePropertyChanged("Arm")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=15)>  _
    Public Property Monitor() As Boolean
        Get
            Return Me.MonitorField
        End Get
        Set
            If (Me.MonitorField.Equals(value) <> true) Then
                Me.MonitorField = value
                Me.RaisePropertyChanged("Monitor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=16)>  _
    Public Property VerifyVisually() As Boolean
        Get
            Return Me.VerifyVisuallyField
        End Get
        Set
            If (Me.VerifyVisuallyField.Equals(value) <> true) Then
                Me.VerifyVisuallyField = value
                Me.RaisePropertyChanged("VerifyVisually")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Enabled is stored like any other flag. Setting it to False changes no other field, so card
    ''' and date values stay as they were.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=17)>  _
    Public Property Enabled() As Boolean
        Get
            Return Me.EnabledField
        End Get
        Set
            If (Me.EnabledField.Equals(value) <> true) Then
                Me.EnabledField = value
                Me.RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Assigning a new array raises UserFields even when every element matches the old one. Writing
    ''' element 2 of the current array raises nothing, because the setter never runs.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=18)>  _
    Public Property UserFields() As String()
        Get
            Return Me.UserFieldsField
        End Get
        Set
            If (Object.ReferenceEquals(Me.UserFieldsField, value) <> true) Then
                Me.UserFieldsField = value
                Me.RaisePropertyChanged("UserFields")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=19)>  _
    Public Property CardType() As UInteger
        Get
            Return Me.CardTypeField
        End Get
        Set
            If (Me.CardTypeField.Equals(value) <> true) Then
                Me.CardTypeField = value
                Me.RaisePropertyChanged("CardType")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=20)>  _
    Public Property LearnedCard() As UInteger
        Get
            Return Me.LearnedCardField
        End Get
        Set
            If (Me.LearnedCardField.Equals(value) <> true) Then
                Me.LearnedCardField = value
                Me.RaisePropertyChanged("LearnedCard")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Nothing and a zero-length array are different references. Switching from Nothing to an empty
    ''' array therefore raises BatchCards even though neither holds a card.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=21)>  _
    Public Property BatchCards() As UInteger()
        Get
            Return Me.BatchCardsField
        End Get
        Set
            If (Object.ReferenceEquals(Me.BatchCardsField, value) <> true) Then
                Me.BatchCardsField = value
                Me.RaisePropertyChanged("BatchCards")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=22)>  _
    Public Property SiteCodedCard() As UInteger
        Get
            Return Me.SiteCodedCardField
        End Get
        Set
            If (Me.SiteCodedCardField.Equals(value) <> true) Then
                Me.SiteCodedCardField = value
                Me.RaisePropertyChanged("SiteCodedCard")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=23)>  _
    Public Property OneToOneCard() As UInteger
        Get
            Return Me.OneToOneCardField
        End Get
        Set
            If (Me.OneToOneCardField.Equals(value) <> true) Then
                Me.OneToOneCardField = value
                Me.RaisePropertyChanged("OneToOneCard")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=24)>  _
    Public Property Cards() As UInteger()
        Get
            Return Me.CardsField
        End Get
        Set
            ' Reassigning the very same array instance after editing it is seen as no change, so
            ' listeners miss the edit. Supplying a fresh array is what triggers the Cards
            ' notification.
            If (Object.ReferenceEquals(Me.CardsField, value) <> true) Then
                Me.CardsField = value
                Me.RaisePropertyChanged("Cards")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=25)>  _
    Public Property CardEditable() As Boolean()
        Get
            Return Me.CardEditableField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CardEditableField, value) <> true) Then
                Me.CardEditableField = value
                Me.RaisePropertyChanged("CardEditable")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' DateTime.Equals compares ticks and ignores Kind. Assigning a Utc value over a Local value
    ''' with identical ticks is treated as no change: the stored Kind stays Local and no event
    ''' fires.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=26)>  _
    Public Property StartValid() As Date
        Get
            Return Me.StartValidField
        End Get
        Set
            If (Me.StartValidField.Equals(value) <> true) Then
                Me.StartValidField = value
                Me.RaisePropertyChanged("StartValid")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' No check here keeps EndValid on or after StartValid. Each date is stored independently, so
    ''' an end earlier than the start is accepted.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=27)>  _
    Public Property EndValid() As Date
        Get
            Return Me.EndValidField
        End Get
        Set
            If (Me.EndValidField.Equals(value) <> true) Then
                Me.EndValidField = value
                Me.RaisePropertyChanged("EndValid")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=28)>  _
    Public Property Visitor() As Boolean
        Get
            Return Me.VisitorField
        End Get
        Set
            If (Me.VisitorField.Equals(value) <> true) Then
                Me.VisitorField = value
                Me.RaisePropertyChanged("Visitor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This number and ExternallyModifiedDescriptor are separate members. Setting the number does
    ''' not refresh the descriptor text, and the descriptor may be absent on input while the number
    ''' is required.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=29)>  _
    Public Property ExternallyModified() As UInteger
        Get
            Return Me.ExternallyModifiedField
        End Get
        Set
            If (Me.ExternallyModifiedField.Equals(value) <> true) Then
                Me.ExternallyModifiedField = value
                Me.RaisePropertyChanged("ExternallyModified")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=30)>  _
    Public Property WSID() As Integer
        Get
            Return Me.WSIDField
        End Get
        Set
            If (Me.WSIDField.Equals(value) <> true) Then
                Me.WSIDField = value
                Me.RaisePropertyChanged("WSID")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=31)>  _
    Public Property AutoClocking() As Boolean
        Get
            Return Me.AutoClockingField
        End Get
        Set
            If (Me.AutoClockingField.Equals(value) <> true) Then
                Me.AutoClockingField = value
                Me.RaisePropertyChanged("AutoClocking")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' WorkFrom and WorkTo follow the same tick-only comparison as the validity dates. No ordering
    ''' between the two is enforced.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=32)>  _
    Public Property WorkFrom() As Date
        Get
            Return Me.WorkFromField
        End Get
        Set
            If (Me.WorkFromField.Equals(value) <> true) Then
                Me.WorkFromField = value
                Me.RaisePropertyChanged("WorkFrom")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=33)>  _
    Public Property WorkTo() As Date
        Get
            Return Me.WorkToField
        End Get
        Set
            If (Me.WorkToField.Equals(value) <> true) Then
                Me.WorkToField = value
                Me.RaisePropertyChanged("WorkTo")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=34)>  _
    Public Property HasSignature() As Boolean
        Get
            Return Me.HasSignatureField
        End Get
        Set
            If (Me.HasSignatureField.Equals(value) <> true) Then
                Me.HasSignatureField = value
                Me.RaisePropertyChanged("HasSignature")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=35)>  _
    Public Property HasPhotograph() As Boolean
        Get
            Return Me.HasPhotographField
        End Get
        Set
            If (Me.HasPhotographField.Equals(value) <> true) Then
                Me.HasPhotographField = value
                Me.RaisePropertyChanged("HasPhotograph")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' From Order 36 on, most members drop IsRequired. DataContractSerializer then accepts input
    ''' without them and leaves the field at its default: 0 for numbers, Nothing for strings, False
    ''' for flags.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=36)>  _
    Public Property ACTontimeSetting() As UInteger
        Get
            Return Me.ACTontimeSettingField
        End Get
        Set
            If (Me.ACTontimeSettingField.Equals(value) <> true) Then
                Me.ACTontimeSettingField = value
                Me.RaisePropertyChanged("ACTontimeSetting")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=37)>  _
    Public Property ACTontimeSettingDescriptor() As String
        Get
            Return Me.ACTontimeSettingDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ACTontimeSettingDescriptorField, value) <> true) Then
                Me.ACTontimeSettingDescriptorField = value
                Me.RaisePropertyChanged("ACTontimeSettingDescriptor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' A descriptor string sits beside a numeric member but is filled independently. This class
    ''' never derives one from the other.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=38)>  _
    Public Property CardTypeDescriptor() As String
        Get
            Return Me.CardTypeDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.CardTypeDescriptorField, value) <> true) Then
                Me.CardTypeDescriptorField = value
                Me.RaisePropertyChanged("CardTypeDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=39)>  _
    Public Property ExternallyModifiedDescriptor() As String
        Get
            Return Me.ExternallyModifiedDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ExternallyModifiedDescriptorField, value) <> true) Then
                Me.ExternallyModifiedDescriptorField = value
                Me.RaisePropertyChanged("ExternallyModifiedDescriptor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This member is required even though it sits among optional ones. A payload lacking it fails
    ''' to deserialize, while its neighbours at Orders 39 and 41 may be absent without error.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=40)>  _
    Public Property Tenancies() As Integer()
        Get
            Return Me.TenanciesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TenanciesField, value) <> true) Then
                Me.TenanciesField = value
                Me.RaisePropertyChanged("Tenancies")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Optional flag. When the element is absent on input it reads False, which cannot be told
    ''' apart from an explicit False.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=41)>  _
    Public Property ACTontimeState() As Boolean
        Get
            Return Me.ACTontimeStateField
        End Get
        Set
            If (Me.ACTontimeStateField.Equals(value) <> true) Then
                Me.ACTontimeStateField = value
                Me.RaisePropertyChanged("ACTontimeState")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=42)>  _
    Public Property ACTontimeIdentifier() As String
        Get
            Return Me.ACTontimeIdentifierField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ACTontimeIdentifierField, value) <> true) Then
                Me.ACTontimeIdentifierField = value
                Me.RaisePropertyChanged("ACTontimeIdentifier")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Optional Integer. When the element is absent it reads 0, so 0 cannot signal that a value was
    ''' supplied.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=43)>  _
    Public Property ACTontimeDoorGroup() As Integer
        Get
            Return Me.ACTontimeDoorGroupField
        End Get
        Set
            If (Me.ACTontimeDoorGroupField.Equals(value) <> true) Then
                Me.ACTontimeDoorGroupField = value
                Me.RaisePropertyChanged("ACTontimeDoorGroup")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=44)>  _
    Public Property Notes() As String
        Get
            Return Me.NotesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NotesField, value) <> true) Then
                Me.NotesField = value
                Me.RaisePropertyChanged("Notes")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=45)>  _
    Public Property MobileNumber() As String
        Get
            Return Me.MobileNumberField
        End Get
        Set
            If (Object.ReferenceEquals(Me.MobileNumberField, value) <> true) Then
                Me.MobileNumberField = value
                Me.RaisePropertyChanged("MobileNumber")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=46)>  _
    Public Property Email() As String
        Get
            Return Me.EmailField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EmailField, value) <> true) Then
                Me.EmailField = value
                Me.RaisePropertyChanged("Email")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' When absent on input, this stays at Date.MinValue. Date.Equals on ticks decides whether a
    ''' later assignment raises RecordCreated.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=47)>  _
    Public Property RecordCreated() As Date
        Get
            Return Me.RecordCreatedField
        End Get
        Set
            If (Me.RecordCreatedField.Equals(value) <> true) Then
                Me.RecordCreatedField = value
                Me.RaisePropertyChanged("RecordCreated")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=48)>  _
    Public Property RecordCreator() As String
        Get
            Return Me.RecordCreatorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.RecordCreatorField, value) <> true) Then
                Me.RecordCreatorField = value
                Me.RaisePropertyChanged("RecordCreator")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=49)>  _
    Public Property FirstUseOfRecord() As String
        Get
            Return Me.FirstUseOfRecordField
        End Get
        Set
            If (Object.ReferenceEquals(Me.FirstUseOfRecordField, value) <> true) Then
                Me.FirstUseOfRecordField = value
                Me.RaisePropertyChanged("FirstUseOfRecord")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=50)>  _
    Public Property LastUseOfRecord() As String
        Get
            Return Me.LastUseOfRecordField
        End Get
        Set
            If (Object.ReferenceEquals(Me.LastUseOfRecordField, value) <> true) Then
                Me.LastUseOfRecordField = value
                Me.RaisePropertyChanged("LastUseOfRecord")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=51)>  _
    Public Property KoneAccessSet() As Integer
        Get
            Return Me.KoneAccessSetField
        End Get
        Set
            If (Me.KoneAccessSetField.Equals(value) <> true) Then
                Me.KoneAccessSetField = value
                Me.RaisePropertyChanged("KoneAccessSet")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Long.Equals compares values, so writing the same number again raises nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=52)>  _
    Public Property LastPhotoUpdate() As Long
        Get
            Return Me.LastPhotoUpdateField
        End Get
        Set
            If (Me.LastPhotoUpdateField.Equals(value) <> true) Then
                Me.LastPhotoUpdateField = value
                Me.RaisePropertyChanged("LastPhotoUpdate")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=53)>  _
    Public Property HasBiometrics() As Boolean
        Get
            Return Me.HasBiometricsField
        End Get
        Set
            If (Me.HasBiometricsField.Equals(value) <> true) Then
                Me.HasBiometricsField = value
                Me.RaisePropertyChanged("HasBiometrics")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This member has the highest Order and is written last. Any member added after it needs Order
    ''' 55 or more to keep the positions of existing elements unchanged.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=54)>  _
    Public Property VehicleRegistration() As String
        Get
            Return Me.VehicleRegistrationField
        End Get
        Set
            If (Object.ReferenceEquals(Me.VehicleRegistrationField, value) <> true) Then
                Me.VehicleRegistrationField = value
                Me.RaisePropertyChanged("VehicleRegistration")
            End If
        End Set
    End Property
End Class
