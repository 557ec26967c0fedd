' Carries the full configuration of one door on top of the BaseValue members: identity and
' addressing, type, timers, actions, reporting and option blocks, plus optional tenancy, camera,
' hardware and usage details. Each setter stores only a changed value and then raises
' PropertyChanged through the base class, so a bound client sees one notification per real change.
' Members marked IsRequired must be present in incoming data. The later members, which have
' OptionalField fields and no IsRequired, may be missing from a message and then keep their
' default values.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization

<DebuggerStepThrough(), _
 GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContractAttribute([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="DoorValueExt"), _
 SerializableAttribute()>
Public Class DoorValueExt
    Inherits BaseValue

    Private GlobalDoorNumberField As Integer

    Private NameField As String

    Private ControllerAddressField As Integer

    Private LocalDoorNumberField As Integer

    ''' <summary>
    ''' DoorType is unsigned, so it spans 0 to 4294967295 and cannot hold a negative value.
    ''' DoorTypeDescriptor is set on its own, and nothing here keeps the two in step.
    ''' </summary>
    Private DoorTypeField As UInteger

    Private DoorTypeDescriptorField As String

    Private EnabledField As Boolean

    Private FloorGroupField As Integer

    Private TimersField As DoorTimers

    Private ActionsField As DoorActions

    Private ReportingField As DoorReportOptions

    Private OptionsField As DoorOptions

    Private AuxOptionsField As DoorAuxOptions

    ''' <summary>
    ''' OptionalField lets formatter data that lacks this field still deserialize, leaving it
    ''' Nothing. Tenancies and AssociatedCameras may therefore be Nothing rather than an empty
    ''' array, so check them before indexing.
    ''' </summary>
    <OptionalFieldAttribute()>
    Private TenanciesField() As Integer

    <OptionalFieldAttribute()>
    Private LastEventIDField As Integer

    <OptionalFieldAttribute()>
    Private AssociatedCamerasField() As Integer

    <OptionalFieldAttribute()>
    Private RFMacAddressField As String

    <OptionalFieldAttribute()>
    Private InstallationDateField As System.DateTime

    <OptionalFieldAttribute()>
    Private ActivationsField As Integer

    <OptionalFieldAttribute()>
    Private HardwareVersionField As String

    <OptionalFieldAttribute()>
    Private FirmwareVersionField As String

    <OptionalFieldAttribute()>
    Private LockdownDoorsField As Integer

    ''' <summary>
    ''' GlobalDoorNumber and Name use the default Order, so they are written first, in alphabetical
    ''' order, before ControllerAddress at Order 2 and after all BaseValue members.
    ''' </summary>
    <DataMemberAttribute(IsRequired:=True)>
    Public Property GlobalDoorNumber() As Integer
        Get
            Return Me.GlobalDoorNumberField
        End Get
        Set(ByVal value As Integer)
            If (Me.GlobalDoorNumberField.Equals(value) <> True) Then
                Me.GlobalDoorNumberField = value
                Me.RaisePropertyChanged("GlobalDoorNumber")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True)>
    Public Property Name() As String
        Get
            Return Me.NameField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ControllerAddress and LocalDoorNumber are stored apart from GlobalDoorNumber, and no setter
    ''' checks that the three agree or are in any range.
    ''' </summary>
    <DataMemberAttribute(IsRequired:=True, Order:=2)>
    Public Property ControllerAddress() As Integer
        Get
            Return Me.ControllerAddressField
        End Get
        Set(ByVal value As Integer)
            If (Me.ControllerAddressField.Equals(value) <> True) Then
                Me.ControllerAddressField = value
                Me.RaisePropertyChanged("ControllerAddress")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=3)>
    Public Property LocalDoorNumber() As Integer
        Get
            Return Me.LocalDoorNumberField
        End Get
        Set(ByVal value As Integer)
            If (Me.LocalDoorNumberField.Equals(value) <> True) Then
                Me.LocalDoorNumberField = value
                Me.RaisePropertyChanged("LocalDoorNumber")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=4)>
    Public Property DoorType() As UInteger
        Get
            Return Me.DoorTypeField
        End Get
        Set(ByVal value As UInteger)
            If (Me.DoorTypeField.Equals(value) <> True) Then
                Me.DoorTypeField = value
                Me.RaisePropertyChanged("DoorType")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=5)>
    Public Property DoorTypeDescriptor() As String
        Get
            Return Me.DoorTypeDescriptorField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.DoorTypeDescriptorField, value) <> True) Then
                Me.DoorTypeDescriptorField = value
                Me.RaisePropertyChanged("DoorTypeDescriptor")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=6)>
    Public Property Enabled() As Boolean
        Get
            Return Me.EnabledField
        End Get
        Set(ByVal value As Boolean)
            If (Me.EnabledField.Equals(value) <> True) Then
                Me.EnabledField = value
                Me.RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=7)>
    Public Property FloorGroup() As Integer
        Get
            Return Me.FloorGroupField
        End Get
        Set(ByVal value As Integer)
            If (Me.FloorGroupField.Equals(value) <> True) Then
                Me.FloorGroupField = value
                Me.RaisePropertyChanged("FloorGroup")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=8)>
    Public Property Timers() As DoorTimers
        Get
            Return Me.TimersField
        End Get
        Set(ByVal value As DoorTimers)
            ' Edits made inside the assigned timers block do not pass through this setter.
            ' PropertyChanged for Timers fires only when the property itself is assigned; the same
            ' holds for Actions, Reporting, Options and AuxOptions.
            If (Object.ReferenceEquals(Me.TimersField, value) <> True) Then
                Me.TimersField = value
                Me.RaisePropertyChanged("Timers")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=9)>
    Public Property Actions() As DoorActions
        Get
            Return Me.ActionsField
        End Get
        Set(ByVal value As DoorActions)
            If (Object.ReferenceEquals(Me.ActionsField, value) <> True) Then
                Me.ActionsField = value
                Me.RaisePropertyChanged("Actions")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=10)>
    Public Property Reporting() As DoorReportOptions
        Get
            Return Me.ReportingField
        End Get
        Set(ByVal value As DoorReportOptions)
            If (Object.ReferenceEquals(Me.ReportingField, value) <> True) Then
                Me.ReportingField = value
                Me.RaisePropertyChanged("Reporting")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=11)>
    Public Property Options() As DoorOptions
        Get
            Return Me.OptionsField
        End Get
        Set(ByVal value As DoorOptions)
            If (Object.ReferenceEquals(Me.OptionsField, value) <> True) Then
                Me.OptionsField = value
                Me.RaisePropertyChanged("Options")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=12)>
    Public Property AuxOptions() As DoorAuxOptions
        Get
            Return Me.AuxOptionsField
        End Get
        Set(ByVal value As DoorAuxOptions)
            If (Object.ReferenceEquals(Me.AuxOptionsField, value) <> True) Then
                Me.AuxOptionsField = value
                Me.RaisePropertyChanged("AuxOptions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' From Order 13 on, members are not IsRequired, so a message may omit them. Each omitted
    ''' member then stays at its default: 0, Nothing or DateTime.MinValue.
    ''' </summary>
    <DataMemberAttribute(Order:=13)>
    Public Property Tenancies() As Integer()
        Get
            Return Me.TenanciesField
        End Get
        Set(ByVal value As Integer())
            ' The array is compared by reference. Changing an element of the current array in
            ' place raises no event, while assigning a new array with identical contents does.
            If (Object.ReferenceEquals(Me.TenanciesField, value) <> True) Then
                Me.TenanciesField = value
                Me.RaisePropertyChanged("Tenancies")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=14)>
    Public Property LastEventID() As Integer
        Get
            Return Me.LastEventIDField
        End Get
        Set(ByVal value As Integer)
            ' Assigning the stored value again is skipped, so setting 42 over 42 stores nothing
            ' and raises no event.
            If (Me.LastEventIDField.Equals(value) <> True) Then
                Me.LastEventIDField = value
                Me.RaisePropertyChanged("LastEventID")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=15)>
    Public Property AssociatedCameras() As Integer()
        Get
            Return Me.AssociatedCamerasField
        End Get
        Set(ByVal value As Integer())
            If (Object.ReferenceEquals(Me.AssociatedCamerasField, value) <> True) Then
                Me.AssociatedCamerasField = value
                Me.RaisePropertyChanged("AssociatedCameras")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=16)>
    Public Property RFMacAddress() As String
        Get
            Return Me.RFMacAddressField
        End Get
        Set(ByVal value As String)
            ' No format check is made, so any string, including Nothing or an empty string, is
            ' stored as given; the same holds for HardwareVersion and FirmwareVersion.
            If (Object.ReferenceEquals(Me.RFMacAddressField, value) <> True) Then
                Me.RFMacAddressField = value
                Me.RaisePropertyChanged("RFMacAddress")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=17)>
    Public Property InstallationDate() As System.DateTime
        Get
            Return Me.InstallationDateField
        End Get
        Set(ByVal value As System.DateTime)
            ' DateTime.Equals compares ticks and ignores Kind. A Utc value with the same ticks as
            ' a stored Local value is treated as equal, so it is neither stored nor announced, and
            ' the stored Kind is kept.
            If (Me.InstallationDateField.Equals(value) <> True) Then
                Me.InstallationDateField = value
                Me.RaisePropertyChanged("InstallationDate")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=18)>
    Public Property Activations() As Integer
        Get
            Return Me.ActivationsField
        End Get
        Set(ByVal value As Integer)
            If (Me.ActivationsField.Equals(value) <> True) Then
                Me.ActivationsField = value
                Me.RaisePropertyChanged("Activations")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=19)>
    Public Property HardwareVersion() As String
        Get
            Return Me.HardwareVersionField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.HardwareVersionField, value) <> True) Then
                Me.HardwareVersionField = value
                Me.RaisePropertyChanged("HardwareVersion")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=20)>
    Public Property FirmwareVersion() As String
        Get
            Return Me.FirmwareVersionField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.FirmwareVersionField, value) <> True) Then
                Me.FirmwareVersionField = value
                Me.RaisePropertyChanged("FirmwareVersion")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=21)>
    Public Property LockdownDoors() As Integer
        Get
            Return Me.LockdownDoorsField
        End Get
        Set(ByVal value As Integer)
            ' LockdownDoors is stored with no range check. At Order 21 it is the last element
            ' written for a door.
            If (Me.LockdownDoorsField.Equals(value) <> True) Then
                Me.LockdownDoorsField = value
                Me.RaisePropertyChanged("LockdownDoors")
            End If
        End Set
    End Property
End Class
