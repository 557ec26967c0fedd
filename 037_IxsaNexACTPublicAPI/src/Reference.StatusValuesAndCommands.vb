' Defines three data contracts for a service in the ActEnterprise namespace: a door's status
' flags, a command aimed at a controller, door or IO module, and an IO module's input and output
' state. All three follow the same pattern. Each public property wraps a private backing field and
' raises PropertyChanged only when an assigned value differs from the stored one. DataMember
' attributes fix the element names, which elements must be present and their order on the wire.
' ExtensionData keeps elements this contract does not know, so they survive a read and a rewrite.
' Because each type is a Structure, assignment copies every field, so a change made through one
' copy is not seen in another.
Option Strict On
Option Explicit On



''' <summary>
''' Carries one door's status snapshot as a flat set of flags plus a signal-quality reading; a
''' default instance has every flag False, both signal fields at 0 and Nothing, and door 0. Setters
''' change only the copy the caller holds, so a value taken out of an array or collection must be
''' stored back for the change to stick.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="DoorStatusValueExt", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Public Structure DoorStatusValueExt
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Holds elements the serializer read but could not map to a member; NonSerialized leaves it
    ''' out of field-based binary serialization, which only affects the Serializable path, not the
    ''' data contract path.
    ''' </summary>
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Backs the door property, whose contract element name is the lowercase "door" taken from the
    ''' property name, so renaming the property changes the wire format.
    ''' </summary>
    Private doorField As Integer
    
    Private ChangedField As Boolean
    
    Private LogInformationField As Boolean
    
    Private LockedField As Boolean
    
    Private UnlockedField As Boolean
    
    Private OfflineField As Boolean
    
    Private DoorContactOpenField As Boolean
    
    Private DoorRelayActiveField As Boolean
    
    Private VoidTimerRunningField As Boolean
    
    Private CabinetTamperOpenField As Boolean
    
    Private MainsFaultField As Boolean
    
    Private AUXOutputActiveField As Boolean
    
    Private AUXInputActiveField As Boolean
    
    Private PINCodeBeingEnteredField As Boolean
    
    Private AUX1Field As Boolean
    
    Private AUX2Field As Boolean
    
    Private AUX3Field As Boolean
    
    Private ReaderFuseBlownField As Boolean
    
    Private FuseBlownField As Boolean
    
    Private BatteryLowField As Boolean
    
    Private DoorAjarField As Boolean
    
    Private HandleDownField As Boolean
    
    Private USBConnectedField As Boolean
    
    ''' <summary>
    ''' Unsigned, so it can never hold a negative reading; nothing here bounds its upper value or
    ''' links it to QualityOfSignalDescriptor.
    ''' </summary>
    Private QualityOfSignalField As UInteger
    
    ''' <summary>
    ''' Set on its own; nothing in this structure derives it from QualityOfSignal or checks that the
    ''' two agree.
    ''' </summary>
    Private QualityOfSignalDescriptorField As String
    
    Private AUXDoorActiveField As Boolean
    
    Private VoltageProblemField As Boolean
    
    Private BreakGlassField As Boolean
    
    Private CoughModeField As Boolean
    
    Private ProblemField As Boolean
    
    Private UnknownField As Boolean
    
    Private LockdownField As Boolean
    
    ''' <summary>
    ''' OptionalField tells binary deserialization to accept streams that lack this field, leaving
    ''' it False; the matching DataMember also omits IsRequired, so the data contract path accepts
    ''' its absence as well.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private AlarmField As Boolean
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private DeadboltProblemField As Boolean
    
    ''' <summary>
    ''' No Order is given, so the default applies and this element is written before every member
    ''' with an explicit Order; with IsRequired, a message missing it fails deserialization instead
    ''' of quietly yielding door 0.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property door() As Integer
        Get
            Return Me.doorField
        End Get
        Set
            ' Compares before assigning so PropertyChanged fires only on a real change: with door
            ' at 5, assigning 5 does nothing, while assigning 7 stores 7 and raises "door" once.
            If (Me.doorField.Equals(value) <> true) Then
                Me.doorField = value
                Me.RaisePropertyChanged("door")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The Order values 1 through 33 fix the element sequence after door; inserting a member or
    ''' renumbering changes what peers expect, and a required element that arrives out of sequence
    ''' is reported as missing.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Public Property Changed() As Boolean
        Get
            Return Me.ChangedField
        End Get
        Set
            ' Same change check as in door: assigning True while the flag is False stores it and
            ' raises "Changed", and assigning True again raises nothing. Every Boolean setter
            ' below works this way.
            If (Me.ChangedField.Equals(value) <> true) Then
                Me.ChangedField = value
                Me.RaisePropertyChanged("Changed")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Public Property LogInformation() As Boolean
        Get
            Return Me.LogInformationField
        End Get
        Set
            If (Me.LogInformationField.Equals(value) <> true) Then
                Me.LogInformationField = value
                Me.RaisePropertyChanged("LogInformation")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property Locked() As Boolean
        Get
            Return Me.LockedField
        End Get
        Set
            If (Me.LockedField.Equals(value) <> true) Then
                Me.LockedField = value
                Me.RaisePropertyChanged("Locked")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property Unlocked() As Boolean
        Get
            Return Me.UnlockedField
        End Get
        Set
            If (Me.UnlockedField.Equals(value) <> true) Then
                Me.UnlockedField = value
                Me.RaisePropertyChanged("Unlocked")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property Offline() As Boolean
        Get
            Return Me.OfflineField
        End Get
        Set
            If (Me.OfflineField.Equals(value) <> true) Then
                Me.OfflineField = value
                Me.RaisePropertyChanged("Offline")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property DoorContactOpen() As Boolean
        Get
            Return Me.DoorContactOpenField
        End Get
        Set
            If (Me.DoorContactOpenField.Equals(value) <> true) Then
                Me.DoorContactOpenField = value
                Me.RaisePropertyChanged("DoorContactOpen")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property DoorRelayActive() As Boolean
        Get
            Return Me.DoorRelayActiveField
        End Get
        Set
            If (Me.DoorRelayActiveField.Equals(value) <> true) Then
                Me.DoorRelayActiveField = value
                Me.RaisePropertyChanged("DoorRelayActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property VoidTimerRunning() As Boolean
        Get
            Return Me.VoidTimerRunningField
        End Get
        Set
            If (Me.VoidTimerRunningField.Equals(value) <> true) Then
                Me.VoidTimerRunningField = value
                Me.RaisePropertyChanged("VoidTimerRunning")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property CabinetTamperOpen() As Boolean
        Get
            Return Me.CabinetTamperOpenField
        End Get
        Set
            If (Me.CabinetTamperOpenField.Equals(value) <> true) Then
                Me.CabinetTamperOpenField = value
                Me.RaisePropertyChanged("CabinetTamperOpen")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property AUXOutputActive() As Boolean
        Get
            Return Me.AUXOutputActiveField
        End Get
        Set
            If (Me.AUXOutputActiveField.Equals(value) <> true) Then
                Me.AUXOutputActiveField = value
                Me.RaisePropertyChanged("AUXOutputActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=12)>  _
    Public Property AUXInputActive() As Boolean
        Get
            Return Me.AUXInputActiveField
        End Get
        Set
            If (Me.AUXInputActiveField.Equals(value) <> true) Then
                Me.AUXInputActiveField = value
                Me.RaisePropertyChanged("AUXInputActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=13)>  _
    Public Property PINCodeBeingEntered() As Boolean
        Get
            Return Me.PINCodeBeingEnteredField
        End Get
        Set
            If (Me.PINCodeBeingEnteredField.Equals(value) <> true) Then
                Me.PINCodeBeingEnteredField = value
                Me.RaisePropertyChanged("PINCodeBeingEntered")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=14)>  _
    Public Property AUX1() As Boolean
        Get
            Return Me.AUX1Field
        End Get
        Set
            If (Me.AUX1Field.Equals(value) <> true) Then
                Me.AUX1Field = value
                Me.RaisePropertyChanged("AUX1")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=15)>  _
    Public Property AUX2() As Boolean
        Get
            Return Me.AUX2Field
        End Get
        Set
            If (Me.AUX2Field.Equals(value) <> true) Then
                Me.AUX2Field = value
                Me.RaisePropertyChanged("AUX2")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=16)>  _
    Public Property AUX3() As Boolean
        Get
            Return Me.AUX3Field
        End Get
        Set
            If (Me.AUX3Field.Equals(value) <> true) Then
                Me.AUX3Field = value
                Me.RaisePropertyChanged("AUX3")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=17)>  _
    Public Property ReaderFuseBlown() As Boolean
        Get
            Return Me.ReaderFuseBlownField
        End Get
        Set
            If (Me.ReaderFuseBlownField.Equals(value) <> true) Then
                Me.ReaderFuseBlownField = value
                Me.RaisePropertyChanged("ReaderFuseBlown")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=18)>  _
    Public Property FuseBlown() As Boolean
        Get
            Return Me.FuseBlownField
        End Get
        Set
            If (Me.FuseBlownField.Equals(value) <> true) Then
                Me.FuseBlownField = value
                Me.RaisePropertyChanged("FuseBlown")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=19)>  _
    Public Property BatteryLow() As Boolean
        Get
            Return Me.BatteryLowField
        End Get
        Set
            If (Me.BatteryLowField.Equals(value) <> true) Then
                Me.BatteryLowField = value
                Me.RaisePropertyChanged("BatteryLow")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=20)>  _
    Public Property DoorAjar() As Boolean
        Get
            Return Me.DoorAjarField
        End Get
        Set
            If (Me.DoorAjarField.Equals(value) <> true) Then
                Me.DoorAjarField = value
                Me.RaisePropertyChanged("DoorAjar")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=21)>  _
    Public Property HandleDown() As Boolean
        Get
            Return Me.HandleDownField
        End Get
        Set
            If (Me.HandleDownField.Equals(value) <> true) Then
                Me.HandleDownField = value
                Me.RaisePropertyChanged("HandleDown")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=22)>  _
    Public Property USBConnected() As Boolean
        Get
            Return Me.USBConnectedField
        End Get
        Set
            If (Me.USBConnectedField.Equals(value) <> true) Then
                Me.USBConnectedField = value
                Me.RaisePropertyChanged("USBConnected")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Placed at Order 23 between USBConnected and QualityOfSignalDescriptor; its setter compares
    ''' values with Equals like the Boolean flags.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=23)>  _
    Public Property QualityOfSignal() As UInteger
        Get
            Return Me.QualityOfSignalField
        End Get
        Set
            If (Me.QualityOfSignalField.Equals(value) <> true) Then
                Me.QualityOfSignalField = value
                Me.RaisePropertyChanged("QualityOfSignal")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=24)>  _
    Public Property QualityOfSignalDescriptor() As String
        Get
            Return Me.QualityOfSignalDescriptorField
        End Get
        Set
            ' Strings are compared by reference rather than by content, so assigning a different
            ' String instance with the same text still counts as a change and raises the event,
            ' while assigning the very same instance does not.
            If (Object.ReferenceEquals(Me.QualityOfSignalDescriptorField, value) <> true) Then
                Me.QualityOfSignalDescriptorField = value
                Me.RaisePropertyChanged("QualityOfSignalDescriptor")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=25)>  _
    Public Property AUXDoorActive() As Boolean
        Get
            Return Me.AUXDoorActiveField
        End Get
        Set
            If (Me.AUXDoorActiveField.Equals(value) <> true) Then
                Me.AUXDoorActiveField = value
                Me.RaisePropertyChanged("AUXDoorActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=26)>  _
    Public Property VoltageProblem() As Boolean
        Get
            Return Me.VoltageProblemField
        End Get
        Set
            If (Me.VoltageProblemField.Equals(value) <> true) Then
                Me.VoltageProblemField = value
                Me.RaisePropertyChanged("VoltageProblem")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=27)>  _
    Public Property BreakGlass() As Boolean
        Get
            Return Me.BreakGlassField
        End Get
        Set
            If (Me.BreakGlassField.Equals(value) <> true) Then
                Me.BreakGlassField = value
                Me.RaisePropertyChanged("BreakGlass")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=28)>  _
    Public Property CoughMode() As Boolean
        Get
            Return Me.CoughModeField
        End Get
        Set
            If (Me.CoughModeField.Equals(value) <> true) Then
                Me.CoughModeField = value
                Me.RaisePropertyChanged("CoughMode")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=29)>  _
    Public Property Problem() As Boolean
        Get
            Return Me.ProblemField
        End Get
        Set
            If (Me.ProblemField.Equals(value) <> true) Then
                Me.ProblemField = value
                Me.RaisePropertyChanged("Problem")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=30)>  _
    Public Property Unknown() As Boolean
        Get
            Return Me.UnknownField
        End Get
        Set
            If (Me.UnknownField.Equals(value) <> true) Then
                Me.UnknownField = value
                Me.RaisePropertyChanged("Unknown")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=31)>  _
    Public Property Lockdown() As Boolean
        Get
            Return Me.LockdownField
        End Get
        Set
            If (Me.LockdownField.Equals(value) <> true) Then
                Me.LockdownField = value
                Me.RaisePropertyChanged("Lockdown")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Unlike the members before it, this one and DeadboltProblem are not IsRequired, so a message
    ''' without them deserializes with the flag left False.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=32)>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=33)>  _
    Public Property DeadboltProblem() As Boolean
        Get
            Return Me.DeadboltProblemField
        End Get
        Set
            If (Me.DeadboltProblemField.Equals(value) <> true) Then
                Me.DeadboltProblemField = value
                Me.RaisePropertyChanged("DeadboltProblem")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The event's handler list lives inside the structure, so copying the value copies the current
    ''' subscribers too; handlers added to one copy afterwards are not seen by other copies.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    ''' <summary>
    ''' BrowsableAttribute(False) hides this from property grids; the serializer fills it during
    ''' reading and writes its contents back during writing, which is how unknown elements
    ''' round-trip.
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
    ''' Public and unchecked, so any caller can raise the event with any name, including one that
    ''' matches no property.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        ' Me is boxed to pass it as the Object sender, so a handler receives a separate boxed
        ' copy; changing that copy does not change the structure the setter ran on.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure

''' <summary>
''' Describes one command. Type, three instruction codes each paired with a descriptor string, and
''' the targets Controller, Door and IOModule are all required, while Parameters, Action and
''' ActionDescriptor may be absent. The same change-checked setter and event pattern applies as in
''' DoorStatusValueExt.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="CommandExt", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Public Structure CommandExt
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    ''' <summary>
    ''' Kept out of binary field serialization in the same way as the status structure's extension
    ''' field; only the data contract path fills it.
    ''' </summary>
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Its value is not checked against the three instruction fields here; which instruction field
    ''' a receiver reads is not decided in this structure.
    ''' </summary>
    Private TypeField As UInteger
    
    Private CommandIDField As Integer
    
    Private DeviceCommandInstructionField As UInteger
    
    ''' <summary>
    ''' Each descriptor string travels beside its numeric instruction code, and the two are set
    ''' independently, so keeping them in step is up to the caller.
    ''' </summary>
    Private DeviceCommandInstructionDescriptorField As String
    
    Private DoorCommandInstructionField As UInteger
    
    Private DoorCommandInstructionDescriptorField As String
    
    Private IOModuleCommandInstructionField As UInteger
    
    Private IOModuleCommandInstructionDescriptorField As String
    
    ''' <summary>
    ''' Controller is an Integer while Door and IOModule below are Bytes, so door and module numbers
    ''' are limited to 0 through 255; assigning a larger Integer to them under Option Strict needs
    ''' an explicit conversion, which overflows at run time.
    ''' </summary>
    Private ControllerField As Integer
    
    Private DoorField As Byte
    
    Private IOModuleField As Byte
    
    ''' <summary>
    ''' Required and stored as a plain count, but nothing ties it to the length of Parameters:
    ''' NumberOfParas 3 with a two-element array, or with Parameters Nothing, is accepted as is.
    ''' </summary>
    Private NumberOfParasField As Integer
    
    ''' <summary>
    ''' Each parameter is a UShort, so values run from 0 to 65535; OptionalField lets binary
    ''' deserialization of older data leave the array Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ParametersField() As UShort
    
    ''' <summary>
    ''' Optional on both serialization paths; when absent after deserialization it stays 0 and
    ''' ActionDescriptor stays Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ActionField As UInteger
    
    <System.Runtime.Serialization.OptionalFieldAttribute()>  _
    Private ActionDescriptorField As String
    
    ''' <summary>
    ''' Type has no Order, so it is written first, ahead of CommandID at Order 1.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property Type() As UInteger
        Get
            Return Me.TypeField
        End Get
        Set
            If (Me.TypeField.Equals(value) <> true) Then
                Me.TypeField = value
                Me.RaisePropertyChanged("Type")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=1)>  _
    Public Property CommandID() As Integer
        Get
            Return Me.CommandIDField
        End Get
        Set
            If (Me.CommandIDField.Equals(value) <> true) Then
                Me.CommandIDField = value
                Me.RaisePropertyChanged("CommandID")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=2)>  _
    Public Property DeviceCommandInstruction() As UInteger
        Get
            Return Me.DeviceCommandInstructionField
        End Get
        Set
            If (Me.DeviceCommandInstructionField.Equals(value) <> true) Then
                Me.DeviceCommandInstructionField = value
                Me.RaisePropertyChanged("DeviceCommandInstruction")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property DeviceCommandInstructionDescriptor() As String
        Get
            Return Me.DeviceCommandInstructionDescriptorField
        End Get
        Set
            ' Reference comparison, as for the other String setters: a new String with identical
            ' text still raises "DeviceCommandInstructionDescriptor".
            If (Object.ReferenceEquals(Me.DeviceCommandInstructionDescriptorField, value) <> true) Then
                Me.DeviceCommandInstructionDescriptorField = value
                Me.RaisePropertyChanged("DeviceCommandInstructionDescriptor")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property DoorCommandInstruction() As UInteger
        Get
            Return Me.DoorCommandInstructionField
        End Get
        Set
            If (Me.DoorCommandInstructionField.Equals(value) <> true) Then
                Me.DoorCommandInstructionField = value
                Me.RaisePropertyChanged("DoorCommandInstruction")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
    Public Property DoorCommandInstructionDescriptor() As String
        Get
            Return Me.DoorCommandInstructionDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DoorCommandInstructionDescriptorField, value) <> true) Then
                Me.DoorCommandInstructionDescriptorField = value
                Me.RaisePropertyChanged("DoorCommandInstructionDescriptor")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property IOModuleCommandInstruction() As UInteger
        Get
            Return Me.IOModuleCommandInstructionField
        End Get
        Set
            If (Me.IOModuleCommandInstructionField.Equals(value) <> true) Then
                Me.IOModuleCommandInstructionField = value
                Me.RaisePropertyChanged("IOModuleCommandInstruction")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property IOModuleCommandInstructionDescriptor() As String
        Get
            Return Me.IOModuleCommandInstructionDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.IOModuleCommandInstructionDescriptorField, value) <> true) Then
                Me.IOModuleCommandInstructionDescriptorField = value
                Me.RaisePropertyChanged("IOModuleCommandInstructionDescriptor")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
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
    
    ''' <summary>
    ''' The contract element here is "Door" with a capital D, unlike the lowercase "door" in
    ''' DoorStatusValueExt; the two are separate contracts and each name must match its own peer.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property Door() As Byte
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=10)>  _
    Public Property IOModule() As Byte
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=11)>  _
    Public Property NumberOfParas() As Integer
        Get
            Return Me.NumberOfParasField
        End Get
        Set
            If (Me.NumberOfParasField.Equals(value) <> true) Then
                Me.NumberOfParasField = value
                Me.RaisePropertyChanged("NumberOfParas")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Not IsRequired, so a message may omit it entirely.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=12)>  _
    Public Property Parameters() As UShort()
        Get
            Return Me.ParametersField
        End Get
        Set
            ' Arrays are compared by reference, so changing an element inside the current array
            ' raises no event; only assigning a different array object, even one with identical
            ' contents, does.
            If (Object.ReferenceEquals(Me.ParametersField, value) <> true) Then
                Me.ParametersField = value
                Me.RaisePropertyChanged("Parameters")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=13)>  _
    Public Property Action() As UInteger
        Get
            Return Me.ActionField
        End Get
        Set
            If (Me.ActionField.Equals(value) <> true) Then
                Me.ActionField = value
                Me.RaisePropertyChanged("Action")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(Order:=14)>  _
    Public Property ActionDescriptor() As String
        Get
            Return Me.ActionDescriptorField
        End Get
        Set
            If (Object.ReferenceEquals(Me.ActionDescriptorField, value) <> true) Then
                Me.ActionDescriptorField = value
                Me.RaisePropertyChanged("ActionDescriptor")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Behaves as in DoorStatusValueExt: subscribers are copied along with the structure, and each
    ''' handler gets a boxed copy as the sender.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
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
    ''' Raises the event for whatever name it is given; the setters above pass their own property
    ''' names as literal strings, so renaming a property means updating that literal too.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure

''' <summary>
''' Reports one IO module's state on a controller. It holds three parallel-looking arrays for input
''' enablement, input states and output activity, plus fault, tamper, offline and validity flags.
''' Every member is required.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="IOMStatusValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise"),  _
 System.SerializableAttribute()>  _
Public Structure IOMStatusValue
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
    
    <System.NonSerializedAttribute()>  _
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
    
    ''' <summary>
    ''' Unlike CommandExt, which stores the module number as a Byte, this structure keeps it as an
    ''' Integer, so values read here can exceed 255.
    ''' </summary>
    Private ControllerField As Integer
    
    Private IOModuleField As Integer
    
    ''' <summary>
    ''' The three arrays are set independently; nothing here makes their lengths equal or says which
    ''' index maps to which input or output.
    ''' </summary>
    Private InputsEnabledField() As Boolean
    
    ''' <summary>
    ''' Holds InputState values, a type defined outside this structure; the setter treats the array
    ''' only as a reference and never looks at its elements.
    ''' </summary>
    Private InputStatesField() As InputState
    
    Private OutputsActiveField() As Boolean
    
    Private MainsFaultField As Boolean
    
    Private TamperField As Boolean
    
    Private OfflineField As Boolean
    
    Private VoltageProblemField As Boolean
    
    Private IsValidField As Boolean
    
    ''' <summary>
    ''' Controller, IOModule and InputsEnabled all leave Order at its default. Members sharing an
    ''' order are sorted by name using ordinal comparison, so they go out as Controller, IOModule,
    ''' then InputsEnabled ("IOModule" sorts first because uppercase O precedes lowercase n), ahead
    ''' of InputStates at Order 3.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true)>  _
    Public Property InputsEnabled() As Boolean()
        Get
            Return Me.InputsEnabledField
        End Get
        Set
            ' IsRequired demands that the element be present, not that it hold items; an empty
            ' array, or one the peer marks as nil, still satisfies it.
            If (Object.ReferenceEquals(Me.InputsEnabledField, value) <> true) Then
                Me.InputsEnabledField = value
                Me.RaisePropertyChanged("InputsEnabled")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=3)>  _
    Public Property InputStates() As InputState()
        Get
            Return Me.InputStatesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.InputStatesField, value) <> true) Then
                Me.InputStatesField = value
                Me.RaisePropertyChanged("InputStates")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=4)>  _
    Public Property OutputsActive() As Boolean()
        Get
            Return Me.OutputsActiveField
        End Get
        Set
            ' As with the other arrays, flipping one entry in place, such as OutputsActive(0) =
            ' True, raises no notification; only assigning a new array reference does.
            If (Object.ReferenceEquals(Me.OutputsActiveField, value) <> true) Then
                Me.OutputsActiveField = value
                Me.RaisePropertyChanged("OutputsActive")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=5)>  _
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
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=6)>  _
    Public Property Tamper() As Boolean
        Get
            Return Me.TamperField
        End Get
        Set
            If (Me.TamperField.Equals(value) <> true) Then
                Me.TamperField = value
                Me.RaisePropertyChanged("Tamper")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=7)>  _
    Public Property Offline() As Boolean
        Get
            Return Me.OfflineField
        End Get
        Set
            If (Me.OfflineField.Equals(value) <> true) Then
                Me.OfflineField = value
                Me.RaisePropertyChanged("Offline")
            End If
        End Set
    End Property
    
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=8)>  _
    Public Property VoltageProblem() As Boolean
        Get
            Return Me.VoltageProblemField
        End Get
        Set
            If (Me.VoltageProblemField.Equals(value) <> true) Then
                Me.VoltageProblemField = value
                Me.RaisePropertyChanged("VoltageProblem")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' The last element at Order 9 and required. It is stored exactly as received; nothing here
    ''' computes it from the other fields or prevents the rest being read when it is False.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(IsRequired:=true, Order:=9)>  _
    Public Property IsValid() As Boolean
        Get
            Return Me.IsValidField
        End Get
        Set
            If (Me.IsValidField.Equals(value) <> true) Then
                Me.IsValidField = value
                Me.RaisePropertyChanged("IsValid")
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Copying the structure copies this subscriber list, as in the other two structures.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    
    <Global.System.ComponentModel.BrowsableAttribute(false)>  _
    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set
            ' No change check and no notification here, unlike every other setter, so replacing
            ' the extension data is silent.
            Me.extensionDataField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Sends a boxed copy of the structure as the sender, so a handler that reads other properties
    ''' sees the values as they were when the event fired.
    ''' </summary>
    Public Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Structure
