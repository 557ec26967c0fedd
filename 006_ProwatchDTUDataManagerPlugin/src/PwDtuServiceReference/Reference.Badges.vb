' Defines the badge records exchanged with the DTU service as data contracts: a PwBadge holding
' names, validity dates, contact details, cards, partitions and custom fields, plus three small
' types it embeds for type, status and an attached note. PwBadge holds its PwBadgeType,
' PwBadgeStatus and PwBadgeNote by reference, so the serializer writes each nested object inside
' the badge element. Every class follows one pattern: a private backing field, and a DataMember
' property whose setter stores a new value and raises PropertyChanged only when the value differs.
' Each class also has ExtensionData, which keeps XML elements it does not recognise so they
' survive a read-modify-write round trip. No call order is needed; instances are plain state
' holders with no shared or static state.
Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' The DataContract Name and Namespace, not the VB class name, decide the XML element names and
    ''' namespace the serializer matches. Renaming the class does not change the wire format, but
    ''' editing Name or Namespace stops it matching what the service sends and expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadge
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds members read from the wire that this class has no field for. NonSerialized keeps
        ''' it out of the formatter-based serialization that SerializableAttribute enables, so only
        ''' the data-contract path carries it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets formatter-based deserialization accept older streams that lack this
        ''' field instead of failing. The same applies to every backing field that follows.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LastNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FirstNameField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MiddleNameField As String
        
        ''' <summary>
        ''' Date is a value type and can never be Nothing. If the element is absent, the field keeps
        ''' Date's default value, which callers cannot tell apart from a date that was really sent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IssueDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpireDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeTypeField As PwDtuServiceReference.PwBadgeType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeStatusField As PwDtuServiceReference.PwBadgeStatus
        
        ''' <summary>
        ''' The array fields below keep whatever array reference the caller assigns. Nothing and an
        ''' empty array are distinct states.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomBadgeFieldsField() As PwDtuServiceReference.PwCustomBadgeField
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CellPhoneField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RowVersionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardsField() As PwDtuServiceReference.PwCard
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PartitionsField() As PwDtuServiceReference.PwPartition
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoteField As PwDtuServiceReference.PwBadgeNote
        
        ''' <summary>
        ''' The setter raises no PropertyChanged, unlike every other setter. Browsable(false) hides
        ''' the property from designer property grids.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Members without an Order are serialized first, in alphabetical order. So BadgeID, then
        ''' LastName, precede FirstName at Order 2 on the wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                ' ReferenceEquals compares string identity, not text. Assigning a different
                ' instance with the same characters still raises PropertyChanged, while assigning
                ' the same instance, or Nothing over Nothing, does not.
                If (Object.ReferenceEquals(Me.BadgeIDField, value) <> true) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LastName() As String
            Get
                Return Me.LastNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LastNameField, value) <> true) Then
                    Me.LastNameField = value
                    Me.RaisePropertyChanged("LastName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Orders 2 through 14 fix the element sequence after the unordered members. A new member
        ''' needs an Order that places it where the other side expects it.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property FirstName() As String
            Get
                Return Me.FirstNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FirstNameField, value) <> true) Then
                    Me.FirstNameField = value
                    Me.RaisePropertyChanged("FirstName")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With EmitDefaultValue false, a Nothing MiddleName is left out of the XML entirely. By
        ''' contrast, LastName and FirstName are still written as nil elements when Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property MiddleName() As String
            Get
                Return Me.MiddleNameField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MiddleNameField, value) <> true) Then
                    Me.MiddleNameField = value
                    Me.RaisePropertyChanged("MiddleName")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property IssueDate() As Date
            Get
                Return Me.IssueDateField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning the same instant with a different
                ' Kind therefore raises no event and leaves the old Kind in place.
                If (Me.IssueDateField.Equals(value) <> true) Then
                    Me.IssueDateField = value
                    Me.RaisePropertyChanged("IssueDate")
                End If
            End Set
        End Property
        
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>  _
        Public Property BadgeType() As PwDtuServiceReference.PwBadgeType
            Get
                Return Me.BadgeTypeField
            End Get
            Set
                ' ReferenceEquals treats a new PwBadgeType object as a change even when its
                ' BadgeTypeID matches. Editing properties of the object already held raises events
                ' on that object, not on the badge.
                If (Object.ReferenceEquals(Me.BadgeTypeField, value) <> true) Then
                    Me.BadgeTypeField = value
                    Me.RaisePropertyChanged("BadgeType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property BadgeStatus() As PwDtuServiceReference.PwBadgeStatus
            Get
                Return Me.BadgeStatusField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BadgeStatusField, value) <> true) Then
                    Me.BadgeStatusField = value
                    Me.RaisePropertyChanged("BadgeStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Public Property CustomBadgeFields() As PwDtuServiceReference.PwCustomBadgeField()
            Get
                Return Me.CustomBadgeFieldsField
            End Get
            Set
                ' Only replacing the whole array raises PropertyChanged. Assigning or changing
                ' elements inside the existing array goes unnoticed by listeners.
                If (Object.ReferenceEquals(Me.CustomBadgeFieldsField, value) <> true) Then
                    Me.CustomBadgeFieldsField = value
                    Me.RaisePropertyChanged("CustomBadgeFields")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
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
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Public Property CellPhone() As String
            Get
                Return Me.CellPhoneField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CellPhoneField, value) <> true) Then
                    Me.CellPhoneField = value
                    Me.RaisePropertyChanged("CellPhone")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Unlike Cards, Partitions and Note, RowVersion has no EmitDefaultValue setting, so a
        ''' Nothing value is still written as a nil element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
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
        ''' A Nothing Cards array is omitted from the XML. An empty array is not the default value,
        ''' so it is written as an empty element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=12)>  _
        Public Property Cards() As PwDtuServiceReference.PwCard()
            Get
                Return Me.CardsField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CardsField, value) <> true) Then
                    Me.CardsField = value
                    Me.RaisePropertyChanged("Cards")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=13)>  _
        Public Property Partitions() As PwDtuServiceReference.PwPartition()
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
        
        ''' <summary>
        ''' When no note is attached, the whole Note element is omitted rather than sent as nil.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=14)>  _
        Public Property Note() As PwDtuServiceReference.PwBadgeNote
            Get
                Return Me.NoteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NoteField, value) <> true) Then
                    Me.NoteField = value
                    Me.RaisePropertyChanged("Note")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners receive only the property name. They must read the property back to learn the
        ''' new value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so derived classes can raise the event too. RaiseEvent does nothing when no
        ''' handler is attached. Handlers run synchronously inside the setter, after the field is
        ''' updated, so they already see the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A two-field lookup nested in PwBadge. Neither member has an Order, so BadgeTypeID is
    ''' serialized before Description by alphabetical order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Carries unknown elements of a nested type-lookup object separately from the badge's own
        ''' ExtensionData.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeTypeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeTypeID() As String
            Get
                Return Me.BadgeTypeIDField
            End Get
            Set
                ' Same identity comparison as the PwBadge string setters: equal text in a new
                ' string instance still counts as a change.
                If (Object.ReferenceEquals(Me.BadgeTypeIDField, value) <> true) Then
                    Me.BadgeTypeIDField = value
                    Me.RaisePropertyChanged("BadgeTypeID")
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Same shape as PwBadgeType: an identifier plus a description. Both are written
    ''' alphabetically, BadgeStatusID first, and both are emitted as nil when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeStatus", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeStatus
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeStatusIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeStatusID() As String
            Get
                Return Me.BadgeStatusIDField
            End Get
            Set
                ' Changing the ID here does not update Description; the two fields are independent
                ' and nothing keeps them consistent.
                If (Object.ReferenceEquals(Me.BadgeStatusIDField, value) <> true) Then
                    Me.BadgeStatusIDField = value
                    Me.RaisePropertyChanged("BadgeStatusID")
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A note attached to a badge through PwBadge.Note. Its own BadgeID is a separate field, and no
    ''' code here keeps it equal to the owning badge's BadgeID.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeNote", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Public Class PwBadgeNote
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' On the wire this is written first, by alphabetical order among the unordered members,
        ''' ahead of NoteText.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoteTextField As String
        
        ''' <summary>
        ''' Boolean fields cannot be Nothing. If the element is absent they stay False, and because
        ''' EmitDefaultValue is left at true, False is always written out.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AlarmField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CriticalField As Boolean
        
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoteText() As String
            Get
                Return Me.NoteTextField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NoteTextField, value) <> true) Then
                    Me.NoteTextField = value
                    Me.RaisePropertyChanged("NoteText")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Alarm at Order 2 and Critical at Order 3 follow BadgeID and NoteText. The full note
        ''' sequence is BadgeID, NoteText, Alarm, Critical.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property Alarm() As Boolean
            Get
                Return Me.AlarmField
            End Get
            Set
                ' Boolean.Equals is a value comparison. Setting Alarm to the value it already
                ' holds raises no event.
                If (Me.AlarmField.Equals(value) <> true) Then
                    Me.AlarmField = value
                    Me.RaisePropertyChanged("Alarm")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property Critical() As Boolean
            Get
                Return Me.CriticalField
            End Get
            Set
                ' Critical is independent of Alarm. Any combination of the two flags can be stored
                ' and sent.
                If (Me.CriticalField.Equals(value) <> true) Then
                    Me.CriticalField = value
                    Me.RaisePropertyChanged("Critical")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same mechanism as the other classes: no-op without handlers, and synchronous after the
        ''' field changes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
