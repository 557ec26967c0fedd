' Defines two serializable data contracts in the ActEnterprise schema namespace. Each one derives
' from BaseValue and holds the values of one event record, with a private field behind every
' public property. Data enters and leaves in two ways: DataContractSerializer reads and writes the
' properties marked DataMember, and the formatters driven by SerializableAttribute read and write
' the private fields directly. Every setter follows one pattern: it compares the incoming value
' with the stored one and, only when they differ, stores it and then passes the property's own
' name to RaisePropertyChanged. Value types are compared with Equals and strings and arrays by
' reference, which decides when a change is announced. No call order is required, and any property
' may be set at any time.
Option Strict On
Option Explicit On



<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="LogValueExt", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Partial Public Class LogValueExt
    Inherits BaseValue
    
    ''' <summary>
    ''' The contract name LogValueExt is given explicitly in DataContract, so renaming the class
    ''' leaves the wire name unchanged. Renaming a property does change the wire name, because
    ''' DataMember takes the element name from the property. Renaming a private field changes only
    ''' what the field-based formatters write.
    ''' </summary>
    Private AcknowledgedAlarmField As Boolean
    
    ''' <summary>
    ''' Arrays are held by reference and the getter returns this same array. A caller that writes
    ''' into its elements therefore changes this object without any RaisePropertyChanged call.
    ''' </summary>
    Private AssociatedCamerasField() As Integer
    
    Private ChallengeField As Boolean
    
    ''' <summary>
    ''' Integer, UInteger and Boolean fields start at 0 or False until a setter or a deserializer
    ''' fills them.
    ''' </summary>
    Private ControllerField As Integer
    
    Private ControllerTenanciesField() As Integer
    
    ''' <summary>
    ''' System.Drawing.Color is a structure, so the value is copied in and out rather than shared
    ''' with the caller.
    ''' </summary>
    Private DisplayColorField As Global.System.Drawing.Color
    
    Private DisplayEventDescriptionField As String
    
    Private DisplayLocationField As String
    
    Private DisplayUserFieldOnChallengeField As String
    
    Private DisplayUserNameField As String
    
    Private DoorField As Integer
    
    Private DoorTenanciesField() As Integer
    
    Private EventField As UInteger
    
    Private EventCategoryField As UInteger
    
    ''' <summary>
    ''' OptionalField lets the field-based formatters accept a stream that lacks this field, leaving
    ''' it Nothing. Its property is also an optional DataMember, so the contract path tolerates its
    ''' absence too.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EventCategoryDescriptorField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EventDescriptorField As String
    
    Private EventIDField As Integer
    
    Private HistoricField As Boolean
    
    Private IOInputOrOutputField As Integer
    
    Private IOModuleField As Integer
    
    Private IOTenanciesField() As Integer
    
    Private InputField As Boolean
    
    ''' <summary>
    ''' When this optional flag is absent from input it stays False, which cannot be told apart from
    ''' an explicit False.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private IsUserVisibleToDBUserField As Boolean
    
    Private LocationField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LocationDescriptorField As String
    
    ''' <summary>
    ''' An absent LockFaultInnerReason leaves 0, the same value an explicit 0 would give, so a
    ''' reader cannot tell "not sent" from "zero".
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LockFaultInnerReasonField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private LockFaultInnerReasonDescriptorField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private MemoryFailureInnerReasonField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private MemoryFailureInnerReasonDescriptorField As String
    
    Private OriginalEventTypeField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private OriginalEventTypeDescriptorField As String
    
    Private OriginalForenameField As String
    
    Private OriginalSurnameField As String
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private RawEventDataField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ResetReasonField As UInteger
    
    Private SequenceNumberField As Integer
    
    Private UserIsMonitoredField As Boolean
    
    Private UserNeedsVisualVerifyField As Boolean
    
    Private UserNumberField As Integer
    
    Private UserTenanciesField() As Integer
    
    ''' <summary>
    ''' Until set, a Date field holds Date.MinValue, that is midnight on 1 January of year 1.
    ''' </summary>
    Private WhenField As Date
    
    ''' <summary>
    ''' IsRequired:=true makes DataContractSerializer reject input that has no AcknowledgedAlarm
    ''' element, throwing a SerializationException instead of leaving False. The same holds for
    ''' every member marked this way.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property AcknowledgedAlarm() As Boolean
        Get
            Return Me.AcknowledgedAlarmField
        End Get
        Set
            ' Equals on a Boolean compares values, so setting True twice stores and raises only
            ' once. The "<> true" test simply negates that result.
            If (Me.AcknowledgedAlarmField.Equals(value) <> true) Then
                Me.AcknowledgedAlarmField = value
                ' The field is written before RaisePropertyChanged, so anything that reads the
                ' property back during that call sees the new value. The name is a literal that
                ' nothing checks against the property, so a rename must update both.
                Me.RaisePropertyChanged("AcknowledgedAlarm")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property AssociatedCameras() As Integer()
        Get
            Return Me.AssociatedCamerasField
        End Get
        Set
            ' A new array with the same contents counts as a change: {1, 2} replacing a different
            ' {1, 2} array is stored and raised. Assigning Nothing when the field is already
            ' Nothing raises nothing, since two Nothing references are equal.
            If (Object.ReferenceEquals(Me.AssociatedCamerasField, value) <> true) Then
                Me.AssociatedCamerasField = value
                Me.RaisePropertyChanged("AssociatedCameras")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Challenge() As Boolean
        Get
            Return Me.ChallengeField
        End Get
        Set
            If (Me.ChallengeField.Equals(value) <> true) Then
                Me.ChallengeField = value
                Me.RaisePropertyChanged("Challenge")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Controller() As Integer
        Get
            Return Me.ControllerField
        End Get
        Set
            ' Integer.Equals compares values, so only a different number, for example 3 replacing
            ' 2, reaches the assignment.
            If (Me.ControllerField.Equals(value) <> true) Then
                Me.ControllerField = value
                Me.RaisePropertyChanged("Controller")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ControllerTenancies() As Integer()
        Get
            Return Me.ControllerTenanciesField
        End Get
        Set
            ' Editing the array from the getter in place and then assigning it back is seen as no
            ' change, because the reference is the same, so nothing is raised.
            If (Object.ReferenceEquals(Me.ControllerTenanciesField, value) <> true) Then
                Me.ControllerTenanciesField = value
                Me.RaisePropertyChanged("ControllerTenancies")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DisplayColor() As Global.System.Drawing.Color
        Get
            Return Me.DisplayColorField
        End Get
        Set
            ' Color.Equals compares more than the ARGB value. Color.Red and Color.FromArgb(255,
            ' 255, 0, 0) are unequal, so swapping one for the other stores it and raises, even
            ' though the displayed color is the same.
            If (Me.DisplayColorField.Equals(value) <> true) Then
                Me.DisplayColorField = value
                Me.RaisePropertyChanged("DisplayColor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DisplayEventDescription() As String
        Get
            Return Me.DisplayEventDescriptionField
        End Get
        Set
            ' Strings are compared by reference, not by text. A newly built "Front" replacing a
            ' separate "Front" instance with the same text is stored and raised, where
            ' String.Equals would have seen no change.
            If (Object.ReferenceEquals(Me.DisplayEventDescriptionField, value) <> true) Then
                Me.DisplayEventDescriptionField = value
                Me.RaisePropertyChanged("DisplayEventDescription")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DisplayLocation() As String
        Get
            Return Me.DisplayLocationField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DisplayLocationField, value) <> true) Then
                Me.DisplayLocationField = value
                Me.RaisePropertyChanged("DisplayLocation")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DisplayUserFieldOnChallenge() As String
        Get
            Return Me.DisplayUserFieldOnChallengeField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DisplayUserFieldOnChallengeField, value) <> true) Then
                Me.DisplayUserFieldOnChallengeField = value
                Me.RaisePropertyChanged("DisplayUserFieldOnChallenge")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DisplayUserName() As String
        Get
            Return Me.DisplayUserNameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DisplayUserNameField, value) <> true) Then
                Me.DisplayUserNameField = value
                Me.RaisePropertyChanged("DisplayUserName")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Door() As Integer
        Get
            Return Me.DoorField
        End Get
        Set
            If (Me.DoorField.Equals(value) <> true) Then
                Me.DoorField = value
                Me.RaisePropertyChanged("Door")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DoorTenancies() As Integer()
        Get
            Return Me.DoorTenanciesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DoorTenanciesField, value) <> true) Then
                Me.DoorTenanciesField = value
                Me.RaisePropertyChanged("DoorTenancies")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The brackets let the Visual Basic keyword Event serve as a property name. With no Name given
    ''' in DataMember, the contract element is still called Event.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property [Event]() As UInteger
        Get
            Return Me.EventField
        End Get
        Set
            If (Me.EventField.Equals(value) <> true) Then
                Me.EventField = value
                Me.RaisePropertyChanged("Event")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property EventCategory() As UInteger
        Get
            Return Me.EventCategoryField
        End Get
        Set
            If (Me.EventCategoryField.Equals(value) <> true) Then
                Me.EventCategoryField = value
                Me.RaisePropertyChanged("EventCategory")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Without IsRequired this member is optional, so input lacking EventCategoryDescriptor leaves
    ''' the field Nothing rather than failing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EventCategoryDescriptor() As String
        Get
            Return Me.EventCategoryDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EventCategoryDescriptorField, value) <> true) Then
                Me.EventCategoryDescriptorField = value
                Me.RaisePropertyChanged("EventCategoryDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property EventDescriptor() As String
        Get
            Return Me.EventDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.EventDescriptorField, value) <> true) Then
                Me.EventDescriptorField = value
                Me.RaisePropertyChanged("EventDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property EventID() As Integer
        Get
            Return Me.EventIDField
        End Get
        Set
            If (Me.EventIDField.Equals(value) <> true) Then
                Me.EventIDField = value
                Me.RaisePropertyChanged("EventID")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Historic() As Boolean
        Get
            Return Me.HistoricField
        End Get
        Set
            If (Me.HistoricField.Equals(value) <> true) Then
                Me.HistoricField = value
                Me.RaisePropertyChanged("Historic")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' With no Order set, DataContractSerializer writes members in ordinal name order. That is why
    ''' IOInputOrOutput, IOModule and IOTenancies come before Input: uppercase O (0x4F) sorts below
    ''' lowercase n (0x6E).
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property IOInputOrOutput() As Integer
        Get
            Return Me.IOInputOrOutputField
        End Get
        Set
            If (Me.IOInputOrOutputField.Equals(value) <> true) Then
                Me.IOInputOrOutputField = value
                Me.RaisePropertyChanged("IOInputOrOutput")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property IOModule() As Integer
        Get
            Return Me.IOModuleField
        End Get
        Set
            If (Me.IOModuleField.Equals(value) <> true) Then
                Me.IOModuleField = value
                Me.RaisePropertyChanged("IOModule")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property IOTenancies() As Integer()
        Get
            Return Me.IOTenanciesField
        End Get
        Set
            ' Like the other tenancy arrays, this one raises only when a different array object,
            ' or Nothing, replaces the current one.
            If (Object.ReferenceEquals(Me.IOTenanciesField, value) <> true) Then
                Me.IOTenanciesField = value
                Me.RaisePropertyChanged("IOTenancies")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Input() As Boolean
        Get
            Return Me.InputField
        End Get
        Set
            If (Me.InputField.Equals(value) <> true) Then
                Me.InputField = value
                Me.RaisePropertyChanged("Input")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This Boolean member is optional, unlike Input just above, so older input without it still
    ''' deserializes and leaves False.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property IsUserVisibleToDBUser() As Boolean
        Get
            Return Me.IsUserVisibleToDBUserField
        End Get
        Set
            If (Me.IsUserVisibleToDBUserField.Equals(value) <> true) Then
                Me.IsUserVisibleToDBUserField = value
                Me.RaisePropertyChanged("IsUserVisibleToDBUser")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Under Option Strict On an Integer cannot be assigned here without an explicit conversion
    ''' such as CUInt(x), and CUInt(-1) throws an OverflowException.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Location() As UInteger
        Get
            Return Me.LocationField
        End Get
        Set
            If (Me.LocationField.Equals(value) <> true) Then
                Me.LocationField = value
                Me.RaisePropertyChanged("Location")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property LocationDescriptor() As String
        Get
            Return Me.LocationDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.LocationDescriptorField, value) <> true) Then
                Me.LocationDescriptorField = value
                Me.RaisePropertyChanged("LocationDescriptor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Optional like its descriptor below, so a record may carry neither, either one, or both.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property LockFaultInnerReason() As UInteger
        Get
            Return Me.LockFaultInnerReasonField
        End Get
        Set
            If (Me.LockFaultInnerReasonField.Equals(value) <> true) Then
                Me.LockFaultInnerReasonField = value
                Me.RaisePropertyChanged("LockFaultInnerReason")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property LockFaultInnerReasonDescriptor() As String
        Get
            Return Me.LockFaultInnerReasonDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.LockFaultInnerReasonDescriptorField, value) <> true) Then
                Me.LockFaultInnerReasonDescriptorField = value
                Me.RaisePropertyChanged("LockFaultInnerReasonDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property MemoryFailureInnerReason() As UInteger
        Get
            Return Me.MemoryFailureInnerReasonField
        End Get
        Set
            If (Me.MemoryFailureInnerReasonField.Equals(value) <> true) Then
                Me.MemoryFailureInnerReasonField = value
                Me.RaisePropertyChanged("MemoryFailureInnerReason")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property MemoryFailureInnerReasonDescriptor() As String
        Get
            Return Me.MemoryFailureInnerReasonDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.MemoryFailureInnerReasonDescriptorField, value) <> true) Then
                Me.MemoryFailureInnerReasonDescriptorField = value
                Me.RaisePropertyChanged("MemoryFailureInnerReasonDescriptor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' OriginalEventType is required while its descriptor below is optional, so the numeric code
    ''' must always be present even when no text accompanies it.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property OriginalEventType() As UInteger
        Get
            Return Me.OriginalEventTypeField
        End Get
        Set
            If (Me.OriginalEventTypeField.Equals(value) <> true) Then
                Me.OriginalEventTypeField = value
                Me.RaisePropertyChanged("OriginalEventType")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property OriginalEventTypeDescriptor() As String
        Get
            Return Me.OriginalEventTypeDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.OriginalEventTypeDescriptorField, value) <> true) Then
                Me.OriginalEventTypeDescriptorField = value
                Me.RaisePropertyChanged("OriginalEventTypeDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property OriginalForename() As String
        Get
            Return Me.OriginalForenameField
        End Get
        Set
            ' Reassigning the very same string instance raises nothing, while any other instance
            ' is stored and raised, even one with identical text.
            If (Object.ReferenceEquals(Me.OriginalForenameField, value) <> true) Then
                Me.OriginalForenameField = value
                Me.RaisePropertyChanged("OriginalForename")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property OriginalSurname() As String
        Get
            Return Me.OriginalSurnameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.OriginalSurnameField, value) <> true) Then
                Me.OriginalSurnameField = value
                Me.RaisePropertyChanged("OriginalSurname")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This optional UInteger is 0 both when RawEventData is absent and when 0 was sent.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property RawEventData() As UInteger
        Get
            Return Me.RawEventDataField
        End Get
        Set
            If (Me.RawEventDataField.Equals(value) <> true) Then
                Me.RawEventDataField = value
                Me.RaisePropertyChanged("RawEventData")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Also optional, so a missing ResetReason leaves 0 rather than failing deserialization.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>  _
    Public Property ResetReason() As UInteger
        Get
            Return Me.ResetReasonField
        End Get
        Set
            If (Me.ResetReasonField.Equals(value) <> true) Then
                Me.ResetReasonField = value
                Me.RaisePropertyChanged("ResetReason")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property SequenceNumber() As Integer
        Get
            Return Me.SequenceNumberField
        End Get
        Set
            If (Me.SequenceNumberField.Equals(value) <> true) Then
                Me.SequenceNumberField = value
                Me.RaisePropertyChanged("SequenceNumber")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserIsMonitored() As Boolean
        Get
            Return Me.UserIsMonitoredField
        End Get
        Set
            If (Me.UserIsMonitoredField.Equals(value) <> true) Then
                Me.UserIsMonitoredField = value
                Me.RaisePropertyChanged("UserIsMonitored")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserNeedsVisualVerify() As Boolean
        Get
            Return Me.UserNeedsVisualVerifyField
        End Get
        Set
            If (Me.UserNeedsVisualVerifyField.Equals(value) <> true) Then
                Me.UserNeedsVisualVerifyField = value
                Me.RaisePropertyChanged("UserNeedsVisualVerify")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserNumber() As Integer
        Get
            Return Me.UserNumberField
        End Get
        Set
            If (Me.UserNumberField.Equals(value) <> true) Then
                Me.UserNumberField = value
                Me.RaisePropertyChanged("UserNumber")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserTenancies() As Integer()
        Get
            Return Me.UserTenanciesField
        End Get
        Set
            ' The last of the tenancy arrays, kept apart from ControllerTenancies, DoorTenancies
            ' and IOTenancies. Each is set and raised independently.
            If (Object.ReferenceEquals(Me.UserTenanciesField, value) <> true) Then
                Me.UserTenanciesField = value
                Me.RaisePropertyChanged("UserTenancies")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' [When] is bracketed because When is a Visual Basic keyword, and the wire element keeps the
    ''' name When.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property [When]() As Date
        Get
            Return Me.WhenField
        End Get
        Set
            ' Date.Equals compares only Ticks and ignores Kind. An instant tagged Utc that
            ' replaces one tagged Local with equal ticks is treated as unchanged: the field keeps
            ' its old Kind and nothing is raised.
            If (Me.WhenField.Equals(value) <> true) Then
                Me.WhenField = value
                Me.RaisePropertyChanged("When")
            End If
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="UserTrackValueExt", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Partial Public Class UserTrackValueExt
    Inherits BaseValue
    
    ''' <summary>
    ''' UserTrackValueExt is a smaller contract in the same namespace. Every one of its members is
    ''' required and none of its fields carries OptionalField, so any missing element fails
    ''' deserialization.
    ''' </summary>
    Private ControllerField As Integer
    
    Private EventField As UInteger
    
    ''' <summary>
    ''' EventDescriptor is required here but optional in LogValueExt, so the two contracts accept
    ''' different input for a member of the same name.
    ''' </summary>
    Private EventDescriptorField As String
    
    Private EventIDField As Integer
    
    ''' <summary>
    ''' GlobalDoor and LocalDoor are separate integers with separate setters, so setting one never
    ''' updates or raises for the other.
    ''' </summary>
    Private GlobalDoorField As Integer
    
    Private LocalDoorField As Integer
    
    Private UserFieldValueField As String
    
    Private UserGroupField As Integer
    
    Private UserNameField As String
    
    Private UserNumberField As Integer
    
    Private WhenField As Date
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Controller() As Integer
        Get
            Return Me.ControllerField
        End Get
        Set
            If (Me.ControllerField.Equals(value) <> true) Then
                Me.ControllerField = value
                Me.RaisePropertyChanged("Controller")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property [Event]() As UInteger
        Get
            Return Me.EventField
        End Get
        Set
            If (Me.EventField.Equals(value) <> true) Then
                Me.EventField = value
                Me.RaisePropertyChanged("Event")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property EventDescriptor() As String
        Get
            Return Me.EventDescriptorField
        End Get
        Set
            ' Compared by reference, as in LogValueExt, so equal text in a new string instance
            ' still counts as a change.
            If (Object.ReferenceEquals(Me.EventDescriptorField, value) <> true) Then
                Me.EventDescriptorField = value
                Me.RaisePropertyChanged("EventDescriptor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property EventID() As Integer
        Get
            Return Me.EventIDField
        End Get
        Set
            If (Me.EventIDField.Equals(value) <> true) Then
                Me.EventIDField = value
                Me.RaisePropertyChanged("EventID")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property GlobalDoor() As Integer
        Get
            Return Me.GlobalDoorField
        End Get
        Set
            If (Me.GlobalDoorField.Equals(value) <> true) Then
                Me.GlobalDoorField = value
                Me.RaisePropertyChanged("GlobalDoor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property LocalDoor() As Integer
        Get
            Return Me.LocalDoorField
        End Get
        Set
            If (Me.LocalDoorField.Equals(value) <> true) Then
                Me.LocalDoorField = value
                Me.RaisePropertyChanged("LocalDoor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserFieldValue() As String
        Get
            Return Me.UserFieldValueField
        End Get
        Set
            ' UserFieldValue is a string compared by reference, so it follows the same raise rules
            ' as UserName.
            If (Object.ReferenceEquals(Me.UserFieldValueField, value) <> true) Then
                Me.UserFieldValueField = value
                Me.RaisePropertyChanged("UserFieldValue")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserGroup() As Integer
        Get
            Return Me.UserGroupField
        End Get
        Set
            ' UserGroup is an Integer compared by value, so assigning the current group number
            ' again is ignored.
            If (Me.UserGroupField.Equals(value) <> true) Then
                Me.UserGroupField = value
                Me.RaisePropertyChanged("UserGroup")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserName() As String
        Get
            Return Me.UserNameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.UserNameField, value) <> true) Then
                Me.UserNameField = value
                Me.RaisePropertyChanged("UserName")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UserNumber() As Integer
        Get
            Return Me.UserNumberField
        End Get
        Set
            If (Me.UserNumberField.Equals(value) <> true) Then
                Me.UserNumberField = value
                Me.RaisePropertyChanged("UserNumber")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The brackets again escape the When keyword without changing the element name.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property [When]() As Date
        Get
            Return Me.WhenField
        End Get
        Set
            ' As with LogValueExt.When, only Ticks decide equality, so a change of Kind alone is
            ' neither stored nor raised.
            If (Me.WhenField.Equals(value) <> true) Then
                Me.WhenField = value
                Me.RaisePropertyChanged("When")
            End If
        End Set
    End Property
End Class
