' Defines two data contracts that carry one door's settings between a client and a service through
' the DataContractSerializer: DoorActions holds integer action settings and DoorReportOptions
' holds boolean reporting switches. Every data property setter compares the incoming value with
' its backing field, stores it only when it differs and then raises PropertyChanged with the
' property's name, so bound views refresh only on real changes. Each class keeps unrecognised XML
' elements in ExtensionData so they survive a read-then-write round trip. The Order and IsRequired
' settings on each member fix the element sequence on the wire and which elements must be present
' when reading.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports System.ServiceModel


''' <summary>
''' The DataContract name and namespace, not the class name, must match the service's schema for
''' messages to bind. Serializable only affects field-based formatters; the DataContractSerializer
''' uses the DataMember properties below. DebuggerStepThrough makes the debugger step over these
''' members.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="DoorActions", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Public Class DoorActions
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Excluded from field-based serialization because it only holds XML elements the
    ''' DataContractSerializer could not map. A field-based formatter therefore drops them.
    ''' </summary>
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Backing fields start at zero until a setter or the deserializer assigns them. The code
    ''' attaches no meaning to particular numbers, so any Integer is accepted.
    ''' </summary>
    Private UnlockDoorField As Integer
    
    Private LockDoorField As Integer
    
    Private PINRequiredField As Integer
    
    Private AnyCardField As Integer
    
    Private OP1ActiveField As Integer
    
    Private OP2ActiveField As Integer
    
    Private OP3ActiveField As Integer
    
    Private AUXActiveField As Integer
    
    Private PINOnlyField As Integer
    
    Private PINorCardField As Integer
    
    Private TwinUsersField As Integer
    
    Private NormaliseDoorsField As Integer
    
    ''' <summary>
    ''' OptionalField lets a field-based formatter read an older stream that lacks this field,
    ''' leaving it at zero instead of failing.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private UnlockOnFirstAccessField As Integer
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DeadboltOnFirstAccessField As Integer
    
    ''' <summary>
    ''' Hidden from property grids by Browsable(false). The DataContractSerializer fills it on read
    ''' and writes its contents back on write, so do not clear it between those steps if unknown
    ''' data must be kept.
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
    ''' No Order is given, so this member sorts before every ordered member and is written first.
    ''' IsRequired makes deserialization throw a SerializationException if its element is missing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property UnlockDoor() As Integer
        Get
            Return Me.UnlockDoorField
        End Get
        Set
            ' Integer equality decides whether anything happens. With the field at 5, assigning 5
            ' leaves it unchanged and raises nothing, while assigning 7 stores 7 and raises one
            ' event.
            If (Me.UnlockDoorField.Equals(value) <> true) Then
                Me.UnlockDoorField = value
                ' The event is raised after the field is stored, so a handler that reads the
                ' property sees the new value. The string must match the property name exactly, or
                ' listeners watching the property will miss the change.
                Me.RaisePropertyChanged("UnlockDoor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Ordered members follow unordered ones in ascending Order. The numbers 1 to 13 here give a
    ''' fixed sequence that the serializer writes and expects when reading.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Public Property LockDoor() As Integer
        Get
            Return Me.LockDoorField
        End Get
        Set
            If (Me.LockDoorField.Equals(value) <> true) Then
                Me.LockDoorField = value
                Me.RaisePropertyChanged("LockDoor")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Public Property PINRequired() As Integer
        Get
            Return Me.PINRequiredField
        End Get
        Set
            If (Me.PINRequiredField.Equals(value) <> true) Then
                Me.PINRequiredField = value
                Me.RaisePropertyChanged("PINRequired")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property AnyCard() As Integer
        Get
            Return Me.AnyCardField
        End Get
        Set
            If (Me.AnyCardField.Equals(value) <> true) Then
                Me.AnyCardField = value
                Me.RaisePropertyChanged("AnyCard")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property OP1Active() As Integer
        Get
            Return Me.OP1ActiveField
        End Get
        Set
            If (Me.OP1ActiveField.Equals(value) <> true) Then
                Me.OP1ActiveField = value
                Me.RaisePropertyChanged("OP1Active")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property OP2Active() As Integer
        Get
            Return Me.OP2ActiveField
        End Get
        Set
            If (Me.OP2ActiveField.Equals(value) <> true) Then
                Me.OP2ActiveField = value
                Me.RaisePropertyChanged("OP2Active")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property OP3Active() As Integer
        Get
            Return Me.OP3ActiveField
        End Get
        Set
            If (Me.OP3ActiveField.Equals(value) <> true) Then
                Me.OP3ActiveField = value
                Me.RaisePropertyChanged("OP3Active")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property AUXActive() As Integer
        Get
            Return Me.AUXActiveField
        End Get
        Set
            If (Me.AUXActiveField.Equals(value) <> true) Then
                Me.AUXActiveField = value
                Me.RaisePropertyChanged("AUXActive")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property PINOnly() As Integer
        Get
            Return Me.PINOnlyField
        End Get
        Set
            If (Me.PINOnlyField.Equals(value) <> true) Then
                Me.PINOnlyField = value
                Me.RaisePropertyChanged("PINOnly")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property PINorCard() As Integer
        Get
            Return Me.PINorCardField
        End Get
        Set
            If (Me.PINorCardField.Equals(value) <> true) Then
                Me.PINorCardField = value
                Me.RaisePropertyChanged("PINorCard")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
    Public Property TwinUsers() As Integer
        Get
            Return Me.TwinUsersField
        End Get
        Set
            If (Me.TwinUsersField.Equals(value) <> true) Then
                Me.TwinUsersField = value
                Me.RaisePropertyChanged("TwinUsers")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property NormaliseDoors() As Integer
        Get
            Return Me.NormaliseDoorsField
        End Get
        Set
            If (Me.NormaliseDoorsField.Equals(value) <> true) Then
                Me.NormaliseDoorsField = value
                Me.RaisePropertyChanged("NormaliseDoors")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Not required, so an incoming message may omit this element. It then keeps its default of
    ''' zero, which lets senders that lack this member still be read. The same holds for
    ''' DeadboltOnFirstAccess.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
    Public Property UnlockOnFirstAccess() As Integer
        Get
            Return Me.UnlockOnFirstAccessField
        End Get
        Set
            If (Me.UnlockOnFirstAccessField.Equals(value) <> true) Then
                Me.UnlockOnFirstAccessField = value
                Me.RaisePropertyChanged("UnlockOnFirstAccess")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
    Public Property DeadboltOnFirstAccess() As Integer
        Get
            Return Me.DeadboltOnFirstAccessField
        End Get
        Set
            If (Me.DeadboltOnFirstAccessField.Equals(value) <> true) Then
                Me.DeadboltOnFirstAccessField = value
                Me.RaisePropertyChanged("DeadboltOnFirstAccess")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' VB stores subscribers in a hidden field named PropertyChangedEvent. That field is Nothing
    ''' while no handler is attached.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' Protected so derived classes can notify with the same name-based convention. Every setter in
    ''' this class calls it only after a real change.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' The delegate is copied to a local first. If another thread removes the last handler
        ' between the check and the call, the invocation still uses the copied list and does not
        ' hit Nothing.
        Dim handler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
        ' With no subscribers the change is stored silently, and nothing is queued or replayed
        ' later.
        If (Not (handler) Is Nothing) Then
            handler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class

''' <summary>
''' Carries reporting switches with the same change-notification and extension-data behaviour as
''' DoorActions, but every data member is Boolean. Unset flags are False.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="DoorReportOptions", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Public Class DoorReportOptions
    Inherits Object
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Marked NonSerialized for the same reason as in DoorActions: it only holds XML elements the
    ''' serializer could not map.
    ''' </summary>
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    Private DoorAjarField As Boolean
    
    Private DoorForcedField As Boolean
    
    Private ReadErrorsField As Boolean
    
    Private ExitButtonUsedField As Boolean
    
    Private DoorOpenedField As Boolean
    
    Private DoorClosedField As Boolean
    
    Private MainsFaultField As Boolean
    
    Private DoorTamperField As Boolean
    
    Private DoorContactField As Boolean
    
    Private HandleHeldDownField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private EnableEgressReportingField As Boolean
    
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
    ''' DoorAjar, DoorForced and ReadErrors have no Order, so the serializer places them first and
    ''' sorts them alphabetically among themselves. The result is DoorAjar, DoorForced, ReadErrors,
    ''' then the members ordered from 3 upward.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DoorAjar() As Boolean
        Get
            Return Me.DoorAjarField
        End Get
        Set
            ' Boolean equality gates the update. Assigning True to a field that is already True
            ' raises no event.
            If (Me.DoorAjarField.Equals(value) <> true) Then
                Me.DoorAjarField = value
                Me.RaisePropertyChanged("DoorAjar")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property DoorForced() As Boolean
        Get
            Return Me.DoorForcedField
        End Get
        Set
            If (Me.DoorForcedField.Equals(value) <> true) Then
                Me.DoorForcedField = value
                Me.RaisePropertyChanged("DoorForced")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property ReadErrors() As Boolean
        Get
            Return Me.ReadErrorsField
        End Get
        Set
            If (Me.ReadErrorsField.Equals(value) <> true) Then
                Me.ReadErrorsField = value
                Me.RaisePropertyChanged("ReadErrors")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The Order values begin at 3 and rise by one through HandleHeldDown at 9. This keeps the
    ''' remaining members after the three unordered ones in a fixed sequence.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property ExitButtonUsed() As Boolean
        Get
            Return Me.ExitButtonUsedField
        End Get
        Set
            If (Me.ExitButtonUsedField.Equals(value) <> true) Then
                Me.ExitButtonUsedField = value
                Me.RaisePropertyChanged("ExitButtonUsed")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property DoorOpened() As Boolean
        Get
            Return Me.DoorOpenedField
        End Get
        Set
            If (Me.DoorOpenedField.Equals(value) <> true) Then
                Me.DoorOpenedField = value
                Me.RaisePropertyChanged("DoorOpened")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property DoorClosed() As Boolean
        Get
            Return Me.DoorClosedField
        End Get
        Set
            If (Me.DoorClosedField.Equals(value) <> true) Then
                Me.DoorClosedField = value
                Me.RaisePropertyChanged("DoorClosed")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property MainsFault() As Boolean
        Get
            Return Me.MainsFaultField
        End Get
        Set
            If (Me.MainsFaultField.Equals(value) <> true) Then
                Me.MainsFaultField = value
                Me.RaisePropertyChanged("MainsFault")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property DoorTamper() As Boolean
        Get
            Return Me.DoorTamperField
        End Get
        Set
            If (Me.DoorTamperField.Equals(value) <> true) Then
                Me.DoorTamperField = value
                Me.RaisePropertyChanged("DoorTamper")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property DoorContact() As Boolean
        Get
            Return Me.DoorContactField
        End Get
        Set
            If (Me.DoorContactField.Equals(value) <> true) Then
                Me.DoorContactField = value
                Me.RaisePropertyChanged("DoorContact")
            End If
        End Set
    End Property
    
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property HandleHeldDown() As Boolean
        Get
            Return Me.HandleHeldDownField
        End Get
        Set
            If (Me.HandleHeldDownField.Equals(value) <> true) Then
                Me.HandleHeldDownField = value
                Me.RaisePropertyChanged("HandleHeldDown")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The only member here that is not required. A message without it deserializes with the value
    ''' False instead of failing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>  _
    Public Property EnableEgressReporting() As Boolean
        Get
            Return Me.EnableEgressReportingField
        End Get
        Set
            If (Me.EnableEgressReportingField.Equals(value) <> true) Then
                Me.EnableEgressReportingField = value
                Me.RaisePropertyChanged("EnableEgressReporting")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' This event holds its own subscriber list, separate from the DoorActions event, so listeners
    ''' must subscribe to each instance they watch.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        ' The handler list is read once into a local for the same thread-safety reason as in
        ' DoorActions.
        Dim handler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
        If (Not (handler) Is Nothing) Then
            ' The sender is this instance, so one handler attached to several objects can tell
            ' which one changed.
            handler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End If
    End Sub
End Class
