' Define the data contracts that carry a badge's certification records and its stored binary items
' between this plugin and the service, serialized with the namespace and element names given in
' each DataContract attribute. PwBadgeCert pairs a badge ID with one PwCertification plus attempt
' details, while PwBadgeBlobs pairs a badge ID with an array of PwBlob, each of which holds raw
' bytes and a PwBlobType describing them. Every class keeps unknown incoming XML in ExtensionData
' and raises PropertyChanged only when a setter actually changes its backing field. No class
' validates input; null strings, null arrays and unset nullable values are all stored and sent as
' given.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeCert", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Partial Public Class PwBadgeCert
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds XML elements the serializer received but this contract does not declare, so that
        ''' re-sending the object returns them unchanged; NonSerialized keeps it out of the binary
        ''' formatter path that SerializableAttribute enables.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets the binary formatter accept an older stream that lacks this field,
        ''' leaving it Nothing instead of failing; the same applies to every field below.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        ''' <summary>
        ''' Reference to a separate PwCertification instance, so edits made through that object
        ''' raise its own PropertyChanged, not this class's.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertificationField As PwCertification
        
        ''' <summary>
        ''' Nullable so that "no date" can be told apart from Date.MinValue; an unset value is
        ''' written as a nil element because EmitDefaultValue is left at its default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertDateField As Global.System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpDateField As Global.System.Nullable(Of Date)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AttemptField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ScoreField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ResultField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TranslatedField As Global.System.Nullable(Of Boolean)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProctorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertTakenField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoteField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RowIDField As String
        
        ''' <summary>
        ''' The parameterless constructor leaves every field Nothing or unset; the serializer fills
        ''' the fields afterwards from whichever elements are present.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The setter assigns without raising PropertyChanged, since the serializer sets this value
        ''' and it is not a bindable data value.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' No Order is given, so BadgeID and Certification are written before all the ordered
        ''' members and sorted by name between themselves: BadgeID, then Certification, then
        ''' CertDate (Order 2) through RowID (Order 11).
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BadgeID() As String
            Get
                Return Me.BadgeIDField
            End Get
            Set
                ' Identity comparison rather than string equality: assigning a different String
                ' instance with the same characters still stores it and raises the event, while
                ' assigning the very same instance, including Nothing over Nothing, does neither.
                If (Object.ReferenceEquals(Me.BadgeIDField, value) = false) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Only replacing the whole PwCertification reference counts as a change here; altering a
        ''' property on the current instance leaves this setter untouched.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Certification() As PwCertification
            Get
                Return Me.CertificationField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CertificationField, value) = false) Then
                    Me.CertificationField = value
                    Me.RaisePropertyChanged("Certification")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 2 places this element directly after the two unordered members; reordering or
        ''' renumbering would change the element sequence the other side expects.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property CertDate() As Global.System.Nullable(Of Date)
            Get
                Return Me.CertDateField
            End Get
            Set
                ' Nullable.Equals compares by value: two unset values are equal, an unset value
                ' never equals a set one, and two set dates are equal when Date.Equals says so.
                ' Setting the same date twice therefore raises the event once.
                If (Me.CertDateField.Equals(value) = false) Then
                    Me.CertDateField = value
                    Me.RaisePropertyChanged("CertDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property ExpDate() As Global.System.Nullable(Of Date)
            Get
                Return Me.ExpDateField
            End Get
            Set
                If (Me.ExpDateField.Equals(value) = false) Then
                    Me.ExpDateField = value
                    Me.RaisePropertyChanged("ExpDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>  _
        Public Property Attempt() As String
            Get
                Return Me.AttemptField
            End Get
            Set
                If (Object.ReferenceEquals(Me.AttemptField, value) = false) Then
                    Me.AttemptField = value
                    Me.RaisePropertyChanged("Attempt")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>  _
        Public Property Score() As String
            Get
                Return Me.ScoreField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ScoreField, value) = false) Then
                    Me.ScoreField = value
                    Me.RaisePropertyChanged("Score")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue False means a Nothing Result is left out of the XML entirely instead of
        ''' being sent as nil; the reader then keeps Nothing because the member is not required.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property Result() As String
            Get
                Return Me.ResultField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ResultField, value) = false) Then
                    Me.ResultField = value
                    Me.RaisePropertyChanged("Result")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Three states are kept: Nothing, True and False; a change from Nothing to False counts as
        ''' a change and raises the event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>  _
        Public Property Translated() As Global.System.Nullable(Of Boolean)
            Get
                Return Me.TranslatedField
            End Get
            Set
                ' Same value comparison as CertDate, so resetting an already-unset value to
                ' Nothing raises nothing.
                If (Me.TranslatedField.Equals(value) = false) Then
                    Me.TranslatedField = value
                    Me.RaisePropertyChanged("Translated")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>  _
        Public Property Proctor() As String
            Get
                Return Me.ProctorField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProctorField, value) = false) Then
                    Me.ProctorField = value
                    Me.RaisePropertyChanged("Proctor")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>  _
        Public Property CertTaken() As String
            Get
                Return Me.CertTakenField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CertTakenField, value) = false) Then
                    Me.CertTakenField = value
                    Me.RaisePropertyChanged("CertTaken")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
        Public Property Note() As String
            Get
                Return Me.NoteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NoteField, value) = false) Then
                    Me.NoteField = value
                    Me.RaisePropertyChanged("Note")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 11 makes RowID the last element written for this contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>  _
        Public Property RowID() As String
            Get
                Return Me.RowIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RowIDField, value) = false) Then
                    Me.RowIDField = value
                    Me.RaisePropertyChanged("RowID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The name passed with each notification is the property name as a literal string, so
        ''' renaming a property without updating its string would leave bound listeners watching the
        ''' old name.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called by every data setter only after its field has been assigned, so handlers that
        ''' read the property see the new value; RaiseEvent does nothing when no handler is
        ''' attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCertification", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Partial Public Class PwCertification
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Same round-trip store for unknown elements as in PwBadgeCert, again excluded from binary
        ''' serialization.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertificationIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        ''' <summary>
        ''' A 16-bit nullable count; values outside Short's range cannot be stored here and must be
        ''' rejected or converted before assignment.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValidDaysField As Global.System.Nullable(Of Short)
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CertEnabledField As Global.System.Nullable(Of Boolean)
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CertificationID() As String
            Get
                Return Me.CertificationIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CertificationIDField, value) = false) Then
                    Me.CertificationIDField = value
                    Me.RaisePropertyChanged("CertificationID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) = false) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' ValidDays, CertificationID and Description have no Order, so they are written first,
        ''' sorted by name: CertificationID, Description, ValidDays. An unset ValidDays is omitted
        ''' from the XML because EmitDefaultValue is False.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property ValidDays() As Global.System.Nullable(Of Short)
            Get
                Return Me.ValidDaysField
            End Get
            Set
                If (Me.ValidDaysField.Equals(value) = false) Then
                    Me.ValidDaysField = value
                    Me.RaisePropertyChanged("ValidDays")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 3 puts CertEnabled after the three unordered members; like ValidDays it is dropped
        ''' from the XML while unset.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=3)>  _
        Public Property CertEnabled() As Global.System.Nullable(Of Boolean)
            Get
                Return Me.CertEnabledField
            End Get
            Set
                ' Value comparison through Nullable.Equals, so only a real change between Nothing,
                ' True and False raises the event.
                If (Me.CertEnabledField.Equals(value) = false) Then
                    Me.CertEnabledField = value
                    Me.RaisePropertyChanged("CertEnabled")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBadgeBlobs", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Partial Public Class PwBadgeBlobs
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Round-trip store for unknown elements of the badge-and-items message.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        ''' <summary>
        ''' An array of PwBlob items for one badge; the array may be Nothing or empty, and both are
        ''' kept as given.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobsField() As PwBlob
        
        Public Sub New()
            MyBase.New
        End Sub
        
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
                If (Object.ReferenceEquals(Me.BadgeIDField, value) = false) Then
                    Me.BadgeIDField = value
                    Me.RaisePropertyChanged("BadgeID")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Both members lack Order and are written by name, BadgeID before Blobs.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Blobs() As PwBlob()
            Get
                Return Me.BlobsField
            End Get
            Set
                ' Only assigning a different array instance raises the event; replacing or editing
                ' elements inside the current array raises nothing here, so callers that need
                ' notification must assign a new array.
                If (Object.ReferenceEquals(Me.BlobsField, value) = false) Then
                    Me.BlobsField = value
                    Me.RaisePropertyChanged("Blobs")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBlob", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Partial Public Class PwBlob
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Round-trip store for unknown elements of a single stored item.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobIDField As String
        
        ''' <summary>
        ''' Describes the bytes in BlobValue; the PwBlobType instance is held by reference and may
        ''' be shared between several PwBlob objects.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobTypeField As PwBlobType
        
        ''' <summary>
        ''' Raw content of the item, carried as a byte array and encoded by the serializer for
        ''' transport.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobValueField() As Byte
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobID() As String
            Get
                Return Me.BlobIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BlobIDField, value) = false) Then
                    Me.BlobIDField = value
                    Me.RaisePropertyChanged("BlobID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobType() As PwBlobType
            Get
                Return Me.BlobTypeField
            End Get
            Set
                ' PwBlobType is a class, so identity comparison applies: a new PwBlobType with
                ' identical contents still counts as a change.
                If (Object.ReferenceEquals(Me.BlobTypeField, value) = false) Then
                    Me.BlobTypeField = value
                    Me.RaisePropertyChanged("BlobType")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The three members of PwBlob have no Order, so they are written by name: BlobID,
        ''' BlobType, BlobValue.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobValue() As Byte()
            Get
                Return Me.BlobValueField
            End Get
            Set
                ' Identity comparison on the array: writing new bytes into the current array
                ' raises no event, while assigning a copy with the same bytes does.
                If (Object.ReferenceEquals(Me.BlobValueField, value) = false) Then
                    Me.BlobValueField = value
                    Me.RaisePropertyChanged("BlobValue")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwBlobType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts"),  _
     System.SerializableAttribute()>  _
    Partial Public Class PwBlobType
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Round-trip store for unknown elements of the item-type description.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' A plain Date, not nullable, so an unset value is Date.MinValue and is always written,
        ''' unlike the nullable dates in PwBadgeCert.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobPathField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobTypeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BlobUserField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EDOCTypeField As String
        
        ''' <summary>
        ''' FileFormat and StoreFormat hold BlobFormat and BlobStorage values, types declared
        ''' elsewhere, and their setters compare with Equals rather than by identity.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FileFormatField As BlobFormat
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LabelTagField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StoreFormatField As BlobStorage
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' All nine members of PwBlobType lack Order, so they are written by name: BlobDate,
        ''' BlobPath, BlobTypeID, BlobUser, Description, EDOCType, FileFormat, LabelTag,
        ''' StoreFormat.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobDate() As Date
            Get
                Return Me.BlobDateField
            End Get
            Set
                ' Date.Equals compares the stored value, so setting the same date a second time
                ' raises no event.
                If (Me.BlobDateField.Equals(value) = false) Then
                    Me.BlobDateField = value
                    Me.RaisePropertyChanged("BlobDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobPath() As String
            Get
                Return Me.BlobPathField
            End Get
            Set
                ' Identity comparison as elsewhere for strings: equal text held in a different
                ' instance still raises the event.
                If (Object.ReferenceEquals(Me.BlobPathField, value) = false) Then
                    Me.BlobPathField = value
                    Me.RaisePropertyChanged("BlobPath")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobTypeID() As String
            Get
                Return Me.BlobTypeIDField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BlobTypeIDField, value) = false) Then
                    Me.BlobTypeIDField = value
                    Me.RaisePropertyChanged("BlobTypeID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property BlobUser() As String
            Get
                Return Me.BlobUserField
            End Get
            Set
                If (Object.ReferenceEquals(Me.BlobUserField, value) = false) Then
                    Me.BlobUserField = value
                    Me.RaisePropertyChanged("BlobUser")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescriptionField, value) = false) Then
                    Me.DescriptionField = value
                    Me.RaisePropertyChanged("Description")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EDOCType() As String
            Get
                Return Me.EDOCTypeField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EDOCTypeField, value) = false) Then
                    Me.EDOCTypeField = value
                    Me.RaisePropertyChanged("EDOCType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FileFormat() As BlobFormat
            Get
                Return Me.FileFormatField
            End Get
            Set
                ' Equals compares by value here, so assigning the format already held does
                ' nothing.
                If (Me.FileFormatField.Equals(value) = false) Then
                    Me.FileFormatField = value
                    Me.RaisePropertyChanged("FileFormat")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LabelTag() As String
            Get
                Return Me.LabelTagField
            End Get
            Set
                If (Object.ReferenceEquals(Me.LabelTagField, value) = false) Then
                    Me.LabelTagField = value
                    Me.RaisePropertyChanged("LabelTag")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StoreFormat() As BlobStorage
            Get
                Return Me.StoreFormatField
            End Get
            Set
                ' Value comparison like FileFormat, so only a different storage value raises the
                ' event.
                If (Me.StoreFormatField.Equals(value) = false) Then
                    Me.StoreFormatField = value
                    Me.RaisePropertyChanged("StoreFormat")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The only notification source for this class; the ExtensionData setter never raises it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared by all setters above; Protected, so a derived class can raise notifications under
        ''' its own property names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
