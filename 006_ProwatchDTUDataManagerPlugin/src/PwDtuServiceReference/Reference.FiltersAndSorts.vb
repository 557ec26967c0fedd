' Defines the serializable data contracts that describe filter and sort criteria for badge and
' card queries exchanged with a DTU service. Each filter pairs a required field selector and
' comparer with optional typed value slots: string, integer, date, boolean, card status and a
' custom field name. Each sort pairs a required field selector with an optional direction. All
' four classes keep values in private fields behind properties whose setters store a new value and
' raise PropertyChanged only when it differs from the current one. Each class implements
' IExtensibleDataObject, so elements the service sends beyond this contract are kept for the
' return trip.
Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' One filter condition on badges. The contract Name and Namespace, not the VB class name, are
    ''' what the serializer matches against the service's XML, so renaming the class leaves the wire
    ''' format unchanged while editing those attribute values does not. SerializableAttribute also
    ''' lets field-based formatters serialize the private fields below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwFilterBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwFilterBadge
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension bag out of field-based formatter output. The
        ''' data-contract serializer reaches it through the ExtensionData property instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a field-based formatter read a stream that lacks this field, leaving
        ''' it at its default (Nothing here). Each of the six value slots carries it, while
        ''' FilterFieldField and FilterComparerField do not, which mirrors their IsRequired data
        ''' members.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomBadgeFieldField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterBooleanField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterCardStatusField As PwCard.pwCardStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterIntField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterStringField As String
        
        ''' <summary>
        ''' Selects which badge field the condition tests. Without OptionalField, a formatter stream
        ''' must contain it.
        ''' </summary>
        Private FilterFieldField As pwFilterBadgeField
        
        Private FilterComparerField As pwFilterComparer
        
        ''' <summary>
        ''' On read, the data-contract serializer stores any elements it does not recognise here and
        ''' writes them back when this object is serialized again, so data from a newer contract
        ''' survives a round trip. Browsable(false) hides it from property grids, and its setter
        ''' raises no change notification.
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
        ''' With no Order given, the data-contract serializer writes unordered members first in
        ''' alphabetical order: CustomBadgeField, FilterBoolean, FilterCardStatus, FilterDate,
        ''' FilterInt, FilterString. FilterField (Order 6) and FilterComparer (Order 7) follow. A
        ''' missing optional element on read leaves the property at its default.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustomBadgeField() As String
            Get
                Return Me.CustomBadgeFieldField
            End Get
            Set
                ' ReferenceEquals compares identity, not text. Assigning a different String
                ' instance with the same characters still stores it and raises the event, while
                ' assigning Nothing over Nothing raises nothing.
                If (Object.ReferenceEquals(Me.CustomBadgeFieldField, value) <> true) Then
                    Me.CustomBadgeFieldField = value
                    Me.RaisePropertyChanged("CustomBadgeField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterBoolean() As Boolean
            Get
                Return Me.FilterBooleanField
            End Get
            Set
                ' Value-type setters compare with Equals, so only a real change in the Boolean
                ' value raises FilterBoolean.
                If (Me.FilterBooleanField.Equals(value) <> true) Then
                    Me.FilterBooleanField = value
                    Me.RaisePropertyChanged("FilterBoolean")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterCardStatus() As PwCard.pwCardStatus
            Get
                Return Me.FilterCardStatusField
            End Get
            Set
                If (Me.FilterCardStatusField.Equals(value) <> true) Then
                    Me.FilterCardStatusField = value
                    Me.RaisePropertyChanged("FilterCardStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterDate() As Date
            Get
                Return Me.FilterDateField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning a value with the same ticks but a
                ' different Kind raises no event and keeps the old Kind. An unset date stays
                ' Date.MinValue.
                If (Me.FilterDateField.Equals(value) <> true) Then
                    Me.FilterDateField = value
                    Me.RaisePropertyChanged("FilterDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterInt() As Integer
            Get
                Return Me.FilterIntField
            End Get
            Set
                ' Worked example: with FilterInt at 5, assigning 5 does nothing, and assigning 7
                ' stores 7 and raises PropertyChanged with the name FilterInt.
                If (Me.FilterIntField.Equals(value) <> true) Then
                    Me.FilterIntField = value
                    Me.RaisePropertyChanged("FilterInt")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterString() As String
            Get
                Return Me.FilterStringField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FilterStringField, value) <> true) Then
                    Me.FilterStringField = value
                    Me.RaisePropertyChanged("FilterString")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' IsRequired makes deserialization throw a SerializationException when the element is
        ''' absent, and Order 6 places it after the six unordered members. It is always written,
        ''' even if never assigned, carrying the enum's default value.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
        Public Property FilterField() As pwFilterBadgeField
            Get
                Return Me.FilterFieldField
            End Get
            Set
                If (Me.FilterFieldField.Equals(value) <> true) Then
                    Me.FilterFieldField = value
                    Me.RaisePropertyChanged("FilterField")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required like FilterField, and Order 7 makes it the last element of the contract.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
        Public Property FilterComparer() As pwFilterComparer
            Get
                Return Me.FilterComparerField
            End Get
            Set
                ' Uses the <> operator on the enum rather than Equals, with the same effect: an
                ' event only on a different value.
                If (Me.FilterComparerField <> value) Then
                    Me.FilterComparerField = value
                    Me.RaisePropertyChanged("FilterComparer")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' VB backs this event with a hidden PropertyChangedEvent field, which RaisePropertyChanged
        ''' reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate to a local means a handler removed on another thread between
            ' the Nothing test and the call cannot cause a call through Nothing. The name passed
            ' in must match the property name exactly, since listeners filter by it.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One sort key for badge results. DebuggerStepThrough makes the debugger step over this
    ''' class's property code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwSortBadge", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwSortBadge
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Required on the wire, so it carries no OptionalField for formatter streams either.
        ''' </summary>
        Private SortFieldField As pwSortBadgeField
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomBadgeFieldField As String
        
        ''' <summary>
        ''' Optional: a stream without it leaves the enum at its zero default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SortAscDescField As pwSortAscDesc
        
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
        ''' Required with no Order, so it is written first. CustomBadgeField (Order 1) and
        ''' SortAscDesc (Order 2) follow, and changing these Order values changes the element order
        ''' on the wire.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property SortField() As pwSortBadgeField
            Get
                Return Me.SortFieldField
            End Get
            Set
                If (Me.SortFieldField.Equals(value) <> true) Then
                    Me.SortFieldField = value
                    Me.RaisePropertyChanged("SortField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property CustomBadgeField() As String
            Get
                Return Me.CustomBadgeFieldField
            End Get
            Set
                ' Same identity comparison as the filter classes: equal text in a new String
                ' instance still raises CustomBadgeField.
                If (Object.ReferenceEquals(Me.CustomBadgeFieldField, value) <> true) Then
                    Me.CustomBadgeFieldField = value
                    Me.RaisePropertyChanged("CustomBadgeField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property SortAscDesc() As pwSortAscDesc
            Get
                Return Me.SortAscDescField
            End Get
            Set
                If (Me.SortAscDescField.Equals(value) <> true) Then
                    Me.SortAscDescField = value
                    Me.RaisePropertyChanged("SortAscDesc")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Same local-copy pattern as in PwFilterBadge, for the same thread-safety reason.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One filter condition on cards, laid out like PwFilterBadge, including a CustomBadgeField
    ''' slot with the same element name. FilterField is typed pwFilterCardField, so the tested field
    ''' comes from the card field set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwFilterCard", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwFilterCard
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Optional like the other five value slots. A formatter stream without it leaves the field
        ''' Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomBadgeFieldField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterBooleanField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterCardStatusField As PwCard.pwCardStatus
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterIntField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FilterStringField As String
        
        ''' <summary>
        ''' Card field under test. It is required on the wire, so it has no OptionalField.
        ''' </summary>
        Private FilterFieldField As pwFilterCardField
        
        Private FilterComparerField As pwFilterComparer
        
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
        Public Property CustomBadgeField() As String
            Get
                Return Me.CustomBadgeFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CustomBadgeFieldField, value) <> true) Then
                    Me.CustomBadgeFieldField = value
                    Me.RaisePropertyChanged("CustomBadgeField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterBoolean() As Boolean
            Get
                Return Me.FilterBooleanField
            End Get
            Set
                If (Me.FilterBooleanField.Equals(value) <> true) Then
                    Me.FilterBooleanField = value
                    Me.RaisePropertyChanged("FilterBoolean")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterCardStatus() As PwCard.pwCardStatus
            Get
                Return Me.FilterCardStatusField
            End Get
            Set
                If (Me.FilterCardStatusField.Equals(value) <> true) Then
                    Me.FilterCardStatusField = value
                    Me.RaisePropertyChanged("FilterCardStatus")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterDate() As Date
            Get
                Return Me.FilterDateField
            End Get
            Set
                ' Because Date.Equals ignores Kind, a same-tick value with a different Kind is not
                ' stored.
                If (Me.FilterDateField.Equals(value) <> true) Then
                    Me.FilterDateField = value
                    Me.RaisePropertyChanged("FilterDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterInt() As Integer
            Get
                Return Me.FilterIntField
            End Get
            Set
                If (Me.FilterIntField.Equals(value) <> true) Then
                    Me.FilterIntField = value
                    Me.RaisePropertyChanged("FilterInt")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FilterString() As String
            Get
                Return Me.FilterStringField
            End Get
            Set
                If (Object.ReferenceEquals(Me.FilterStringField, value) <> true) Then
                    Me.FilterStringField = value
                    Me.RaisePropertyChanged("FilterString")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Required and at Order 6, placing it after the alphabetically ordered value slots. A
        ''' message without it fails deserialization.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
        Public Property FilterField() As pwFilterCardField
            Get
                Return Me.FilterFieldField
            End Get
            Set
                If (Me.FilterFieldField.Equals(value) <> true) Then
                    Me.FilterFieldField = value
                    Me.RaisePropertyChanged("FilterField")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
        Public Property FilterComparer() As pwFilterComparer
            Get
                Return Me.FilterComparerField
            End Get
            Set
                ' Enum comparison with <>; only a different comparer is stored and announced.
                If (Me.FilterComparerField <> value) Then
                    Me.FilterComparerField = value
                    Me.RaisePropertyChanged("FilterComparer")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Snapshotting the delegate keeps a concurrent handler removal from turning the invoke
            ' into a call on Nothing.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One sort key for card results. Unlike PwSortBadge it has no CustomBadgeField, so SortAscDesc
    ''' takes Order 1 instead of 2.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwSortCard", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwSortCard
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Card field to sort by. It is required on the wire, so it carries no OptionalField.
        ''' </summary>
        Private SortFieldField As pwSortCardField
        
        ''' <summary>
        ''' Optional. When absent from a stream, it keeps the enum's zero default.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SortAscDescField As pwSortAscDesc
        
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
        ''' IsRequired with no Order puts SortField first in the serialized element and makes its
        ''' absence a deserialization error.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
        Public Property SortField() As pwSortCardField
            Get
                Return Me.SortFieldField
            End Get
            Set
                If (Me.SortFieldField.Equals(value) <> true) Then
                    Me.SortFieldField = value
                    Me.RaisePropertyChanged("SortField")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Order 1 places the direction after SortField. Assigning the current value raises no
        ''' event.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>  _
        Public Property SortAscDesc() As pwSortAscDesc
            Get
                Return Me.SortAscDescField
            End Get
            Set
                If (Me.SortAscDescField.Equals(value) <> true) Then
                    Me.SortAscDescField = value
                    Me.RaisePropertyChanged("SortAscDesc")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Reads the event's hidden backing field into a local before testing and invoking it,
            ' as in the other three classes.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
