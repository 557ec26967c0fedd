' Defines five data-contract classes that the DataContractSerializer maps to and from service
' messages holding a card's status, last access, clearance code, per-device grant and note
' records. Each class keeps one private backing field per member and exposes it through a
' property. The setter stores a new value only when it differs from the current one, then raises
' PropertyChanged through the class's own RaisePropertyChanged, so bound views get one
' notification per change. Every class also holds an ExtensionDataObject, so elements that arrive
' but are not declared here are kept and written out again on the next send. The classes share no
' state and refer to each other only through member types, such as the enum nested in
' PwCardLogDevEx.
Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' Carries a status code and its description text. Because it is marked Serializable as well as
    ''' DataContract, it can go through both binary formatting and the DataContractSerializer. With
    ''' no Order set, its members are written alphabetically, Description before StatusCode.
    ''' DebuggerStepThrough makes the debugger step over all of its members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCardStatusDesc", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwCardStatusDesc
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized makes binary formatting skip this field. The DataContractSerializer reads
        ''' and fills it only through the ExtensionData property of IExtensibleDataObject.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization accept a stream that lacks this field, leaving
        ''' it Nothing instead of failing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescriptionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StatusCodeField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids. The serializer stores here any incoming
        ''' members that this contract does not declare and emits them again when the object is
        ''' serialized, so a round trip loses nothing. Unlike the other setters, this one raises no
        ''' change notification.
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
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Description() As String
            Get
                Return Me.DescriptionField
            End Get
            Set
                ' The check compares references, not text. Assigning Nothing over Nothing returns
                ' early, but a different string instance with the same characters gets through.
                ' For example, replacing "A" with New String("A"c, 1) stores the new instance and
                ' notifies.
                If Object.ReferenceEquals(Me.DescriptionField, value) Then
                    Return
                End If
                Me.DescriptionField = value
                ' Handlers and bindings look the property up by this string, so it must match the
                ' property name exactly; a mistyped name would announce a property that does not
                ' exist.
                Me.RaisePropertyChanged("Description")
            End Set
        End Property
        
        ''' <summary>
        ''' No format check is applied, so any string, including an empty one, is stored and sent as
        ''' given.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property StatusCode() As String
            Get
                Return Me.StatusCodeField
            End Get
            Set
                If Object.ReferenceEquals(Me.StatusCodeField, value) Then
                    Return
                End If
                Me.StatusCodeField = value
                Me.RaisePropertyChanged("StatusCode")
            End Set
        End Property
        
        ''' <summary>
        ''' Declaring the event creates the hidden PropertyChangedEvent delegate field that
        ''' RaisePropertyChanged reads.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter calls this only after it has updated the field, so a handler that reads the
        ''' property back sees the new value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The delegate is copied to a local first. If another thread removes the last handler
            ' between the test and the call, the code still invokes the copy instead of a Nothing
            ' delegate.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers, the change is simply stored without any notification.
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Records a card's last access: when it happened, plus the ID and description of the device
    ''' involved. Its members are written alphabetically: AccessDate, then LogDevDesc, then
    ''' LogDevID, because "Desc" sorts before "ID" ordinally.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCardLastAccess", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwCardLastAccess
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' An unassigned field holds Date.MinValue, the default of the Date type, and readers see
        ''' that value when the message carries no AccessDate element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AccessDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevDescField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevIDField As String
        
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
        Public Property AccessDate() As Date
            Get
                Return Me.AccessDateField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning the same instant with a different
                ' DateTimeKind therefore counts as no change: the old Kind is kept and no event
                ' fires.
                If (Me.AccessDateField.Equals(value) <> true) Then
                    Me.AccessDateField = value
                    Me.RaisePropertyChanged("AccessDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevDesc() As String
            Get
                Return Me.LogDevDescField
            End Get
            Set
                If Object.ReferenceEquals(Me.LogDevDescField, value) Then
                    Return
                End If
                Me.LogDevDescField = value
                Me.RaisePropertyChanged("LogDevDesc")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDevID() As String
            Get
                Return Me.LogDevIDField
            End Get
            Set
                If Object.ReferenceEquals(Me.LogDevIDField, value) Then
                    Return
                End If
                Me.LogDevIDField = value
                Me.RaisePropertyChanged("LogDevID")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Ties a card, identified by badge ID and card number, to a PwClearCode value and a
    ''' CustomClearance flag. Its members are written alphabetically: BadgeID, CardNumber,
    ''' ClearCode, then CustomClearance, since "Cl" sorts before "Cu".
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCardClearCode", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwCardClearCode
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ClearCodeField As PwClearCode
        
        ''' <summary>
        ''' Boolean defaults to False, so a message without a CustomClearance element leaves this
        ''' reading False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CustomClearanceField As Boolean
        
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
                If Object.ReferenceEquals(Me.BadgeIDField, value) Then
                    Return
                End If
                Me.BadgeIDField = value
                Me.RaisePropertyChanged("BadgeID")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardNumber() As String
            Get
                Return Me.CardNumberField
            End Get
            Set
                If Object.ReferenceEquals(Me.CardNumberField, value) Then
                    Return
                End If
                Me.CardNumberField = value
                Me.RaisePropertyChanged("CardNumber")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ClearCode() As PwClearCode
            Get
                Return Me.ClearCodeField
            End Get
            Set
                If Object.ReferenceEquals(Me.ClearCodeField, value) Then
                    Return
                End If
                Me.ClearCodeField = value
                Me.RaisePropertyChanged("ClearCode")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CustomClearance() As Boolean
            Get
                Return Me.CustomClearanceField
            End Get
            Set
                ' This comparison is by value. Assigning False to a fresh instance, whose field is
                ' already False, stores nothing and raises no event.
                If (Me.CustomClearanceField.Equals(value) <> true) Then
                    Me.CustomClearanceField = value
                    Me.RaisePropertyChanged("CustomClearance")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Links a card, by badge ID and card number, to a PwLogDev with a granted-or-revoked state, up
    ''' to two PwTimeZone values and an optional temporary-access window. The first six members have
    ''' no Order, so they are written alphabetically: BadgeID, CardNumber, GrantedRevoked, LogDev,
    ''' TimeZone, TimeZone2. TempAccess, TempStartDate and TempEndDate follow at Order 6, 7 and 8.
    ''' Renaming any member or changing an Order value changes the element sequence the other side
    ''' expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwCardLogDevEx", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwCardLogDevEx
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BadgeIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNumberField As String
        
        ''' <summary>
        ''' This field is typed by the nested enum. A fresh instance holds 0, which is Granted, so
        ''' an object whose GrantedRevoked was never assigned still reports Granted.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GrantedRevokedField As PwCardLogDevEx.pwLogDevGrantedRevoked
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LogDevField As PwLogDev
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZoneField As PwTimeZone
        
        ''' <summary>
        ''' Works with EmitDefaultValue False on its property: while this field is Nothing, no
        ''' TimeZone2 element is written at all.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TimeZone2Field As PwTimeZone
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TempAccessField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TempStartDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TempEndDateField As Date
        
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
                If Object.ReferenceEquals(Me.BadgeIDField, value) Then
                    Return
                End If
                Me.BadgeIDField = value
                Me.RaisePropertyChanged("BadgeID")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardNumber() As String
            Get
                Return Me.CardNumberField
            End Get
            Set
                If Object.ReferenceEquals(Me.CardNumberField, value) Then
                    Return
                End If
                Me.CardNumberField = value
                Me.RaisePropertyChanged("CardNumber")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GrantedRevoked() As PwCardLogDevEx.pwLogDevGrantedRevoked
            Get
                Return Me.GrantedRevokedField
            End Get
            Set
                ' Enum Equals compares the underlying values, so assigning Revoked over Revoked
                ' raises nothing.
                If (Me.GrantedRevokedField.Equals(value) <> true) Then
                    Me.GrantedRevokedField = value
                    Me.RaisePropertyChanged("GrantedRevoked")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LogDev() As PwLogDev
            Get
                Return Me.LogDevField
            End Get
            Set
                If Object.ReferenceEquals(Me.LogDevField, value) Then
                    Return
                End If
                Me.LogDevField = value
                Me.RaisePropertyChanged("LogDev")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TimeZone() As PwTimeZone
            Get
                Return Me.TimeZoneField
            End Get
            Set
                If Object.ReferenceEquals(Me.TimeZoneField, value) Then
                    Return
                End If
                Me.TimeZoneField = value
                Me.RaisePropertyChanged("TimeZone")
            End Set
        End Property
        
        ''' <summary>
        ''' TimeZone, which keeps the default EmitDefaultValue, is written as a nil element when
        ''' Nothing. This member is left out of the message entirely when Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false)>  _
        Public Property TimeZone2() As PwTimeZone
            Get
                Return Me.TimeZone2Field
            End Get
            Set
                If Object.ReferenceEquals(Me.TimeZone2Field, value) Then
                    Return
                End If
                Me.TimeZone2Field = value
                Me.RaisePropertyChanged("TimeZone2")
            End Set
        End Property
        
        ''' <summary>
        ''' EmitDefaultValue False drops the element when the value is False. A reader then falls
        ''' back to False anyway, so the value on the other side is the same. Order 6 places this
        ''' after all the unordered members.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=6)>  _
        Public Property TempAccess() As Boolean
            Get
                Return Me.TempAccessField
            End Get
            Set
                If (Me.TempAccessField.Equals(value) <> true) Then
                    Me.TempAccessField = value
                    Me.RaisePropertyChanged("TempAccess")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' This element is omitted when the value equals Date.MinValue, so a start date that was
        ''' never assigned produces no element.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=7)>  _
        Public Property TempStartDate() As Date
            Get
                Return Me.TempStartDateField
            End Get
            Set
                If (Me.TempStartDateField.Equals(value) <> true) Then
                    Me.TempStartDateField = value
                    Me.RaisePropertyChanged("TempStartDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same omission rule as TempStartDate. The code does not check that the end
        ''' date follows the start date, so any pair of dates is stored and sent as given.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=false, Order:=8)>  _
        Public Property TempEndDate() As Date
            Get
                Return Me.TempEndDateField
            End Get
            Set
                If (Me.TempEndDateField.Equals(value) <> true) Then
                    Me.TempEndDateField = value
                    Me.RaisePropertyChanged("TempEndDate")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
        
        ''' <summary>
        ''' The enum's contract name includes the outer class name. The serializer therefore matches
        ''' it on the wire only under that qualified name.
        ''' </summary>
        <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
         System.Runtime.Serialization.DataContractAttribute(Name:="PwCardLogDevEx.pwLogDevGrantedRevoked", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
        Public Enum pwLogDevGrantedRevoked As Integer
            
            ''' <summary>
            ''' EnumMember makes the serializer write the member name, Granted, rather than the
            ''' number 0. An integer cast to this enum other than 0 or 1 has no name, and the
            ''' serializer cannot write it.
            ''' </summary>
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Granted = 0
            
            <System.Runtime.Serialization.EnumMemberAttribute()>  _
            Revoked = 1
        End Enum
    End Class
    
    ''' <summary>
    ''' Holds a note with an ID, its text and two flags. NoteID and NoteText have no Order, so they
    ''' come first, alphabetically. Alarm follows at Order 2 and Critical at Order 3. Unlike the
    ''' Temp members of PwCardLogDevEx, both flags are always written, even when False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PwNote", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Class PwNote
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoteIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NoteTextField As String
        
        ''' <summary>
        ''' Alarm and Critical both default to False. Their properties keep the default
        ''' EmitDefaultValue, so a False value still appears as an element in the message.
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
        Public Property NoteID() As String
            Get
                Return Me.NoteIDField
            End Get
            Set
                If Object.ReferenceEquals(Me.NoteIDField, value) Then
                    Return
                End If
                Me.NoteIDField = value
                Me.RaisePropertyChanged("NoteID")
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NoteText() As String
            Get
                Return Me.NoteTextField
            End Get
            Set
                If Object.ReferenceEquals(Me.NoteTextField, value) Then
                    Return
                End If
                Me.NoteTextField = value
                Me.RaisePropertyChanged("NoteText")
            End Set
        End Property
        
        ''' <summary>
        ''' Order 2 puts Alarm after NoteID and NoteText, even though "Alarm" sorts before both
        ''' alphabetically.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=2)>  _
        Public Property Alarm() As Boolean
            Get
                Return Me.AlarmField
            End Get
            Set
                If (Me.AlarmField.Equals(value) <> true) Then
                    Me.AlarmField = value
                    Me.RaisePropertyChanged("Alarm")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Uses the same value comparison as Alarm, so setting Critical to True twice raises the
        ''' event only the first time.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Order:=3)>  _
        Public Property Critical() As Boolean
            Get
                Return Me.CriticalField
            End Get
            Set
                If (Me.CriticalField.Equals(value) <> true) Then
                    Me.CriticalField = value
                    Me.RaisePropertyChanged("Critical")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Each class declares its own copy of this method and its own event. No base class is
        ''' shared, so a change to this notification pattern must be made in all five classes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
