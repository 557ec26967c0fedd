' Defines three serializable value types (a user group, an I/O module and an input) that carry
' settings across a data contract and report edits through Me.RaisePropertyChanged. Each property
' wraps a private backing field. Its setter writes and notifies only when the new value differs,
' comparing value types with Equals and strings and arrays with Object.ReferenceEquals.
' IOModuleValue ties the types together by holding arrays of InputValue and OutputValue.
' DataMember Order and IsRequired fix the element sequence and which elements must be present for
' the DataContractSerializer. OptionalField marks fields that formatter-based deserialization may
' find absent.
Option Strict Off
Option Explicit On


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.Runtime.Serialization.DataContractAttribute(Name:="UserGroupValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Partial Public Class UserGroupValue
    Inherits BaseValue

    ''' <summary>
    ''' This field has no OptionalField mark, unlike every field after it, so formatter-based
    ''' deserialization needs it in the stream. That matches the IsRequired flag on UserGroupNumber.
    ''' </summary>
    Private UserGroupNumberField As Integer

    ''' <summary>
    ''' OptionalField lets formatter-based deserialization accept a stream that lacks this field and
    ''' leave it at its default, Nothing for this string. The same applies to each marked field
    ''' below, where an absent Boolean reads as False and an absent Integer as 0.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UserGroupNameField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NumberOfUsersField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ToggleRelayField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateOp2Field As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateOp3Field As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AuxiliaryDoorField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private LockdownField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TrackingBypassField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private EnabledField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private PinField As Integer

    ''' <summary>
    ''' Arrays are held by reference. The setter stores the caller's array and the getter returns
    ''' that same instance, so element edits made through either side change this object without any
    ''' notification.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DoorGroupsField() As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TimeZonesField() As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NormalTAtimezoneField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private OvertimeTAtimezoneField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private MaxTAField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private MaxTAOverField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ElevatorGroupField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private CPTemplateField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private MaxAreaField() As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TenanciesField() As Integer

    ''' <summary>
    ''' UShort limits this field to 0 through 65535, unlike the Integer fields around it.
    ''' </summary>
    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AntipassbackTimeField As UShort

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ACTontimeSettingField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ACTontimeRegisterExistingUsersField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private KoneAccessSetField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private KoneAccessSet2Field As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private KoneAccessSet3Field As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UsageSuppressField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UsageManualOverrideField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UsageGroupAmountEnabledField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private UsageUserGroupResetAmountField As Integer

    ''' <summary>
    ''' IsRequired makes DataContract deserialization throw a SerializationException when this
    ''' element is absent. Because it has no Order, it is written ahead of every member that has
    ''' one, so it leads the sequence.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
    Public Property UserGroupNumber() As Integer
        Get
            Return Me.UserGroupNumberField
        End Get
        Set
            ' Integer Equals compares by value, so assigning the current number again neither
            ' writes nor notifies, while any different number does both.
            If (Me.UserGroupNumberField.Equals(value) <> True) Then
                Me.UserGroupNumberField = value
                ' The string passed here must match the property name exactly for listeners that
                ' filter by name. Renaming a property therefore means editing its string too, and
                ' the same holds for every setter in this document.
                Me.RaisePropertyChanged("UserGroupNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order 1 puts this right after UserGroupNumber, which sorts first because it has no Order.
    ''' The remaining members follow in ascending Order up to 30.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=1)>
    Public Property UserGroupName() As String
        Get
            Return Me.UserGroupNameField
        End Get
        Set
            ' ReferenceEquals compares instances, not text. A different String object with the
            ' same characters still counts as a change and notifies, while the same instance, or
            ' Nothing over Nothing, does not.
            If (Object.ReferenceEquals(Me.UserGroupNameField, value) <> True) Then
                Me.UserGroupNameField = value
                Me.RaisePropertyChanged("UserGroupName")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=2)>
    Public Property NumberOfUsers() As Integer
        Get
            Return Me.NumberOfUsersField
        End Get
        Set
            ' The count is stored as given, with no check against any list of users, so zero and
            ' negative values pass through unchanged.
            If (Me.NumberOfUsersField.Equals(value) <> True) Then
                Me.NumberOfUsersField = value
                Me.RaisePropertyChanged("NumberOfUsers")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=3)>
    Public Property ToggleRelay() As Boolean
        Get
            Return Me.ToggleRelayField
        End Get
        Set
            ' Boolean Equals means only a real flip from False to True or back raises a
            ' notification. The same applies to each Boolean setter that follows.
            If (Me.ToggleRelayField.Equals(value) <> True) Then
                Me.ToggleRelayField = value
                Me.RaisePropertyChanged("ToggleRelay")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=4)>
    Public Property ActivateOp2() As Boolean
        Get
            Return Me.ActivateOp2Field
        End Get
        Set
            If (Me.ActivateOp2Field.Equals(value) <> True) Then
                Me.ActivateOp2Field = value
                Me.RaisePropertyChanged("ActivateOp2")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=5)>
    Public Property ActivateOp3() As Boolean
        Get
            Return Me.ActivateOp3Field
        End Get
        Set
            If (Me.ActivateOp3Field.Equals(value) <> True) Then
                Me.ActivateOp3Field = value
                Me.RaisePropertyChanged("ActivateOp3")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=6)>
    Public Property AuxiliaryDoor() As Boolean
        Get
            Return Me.AuxiliaryDoorField
        End Get
        Set
            If (Me.AuxiliaryDoorField.Equals(value) <> True) Then
                Me.AuxiliaryDoorField = value
                Me.RaisePropertyChanged("AuxiliaryDoor")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=7)>
    Public Property Lockdown() As Boolean
        Get
            Return Me.LockdownField
        End Get
        Set
            If (Me.LockdownField.Equals(value) <> True) Then
                Me.LockdownField = value
                Me.RaisePropertyChanged("Lockdown")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=8)>
    Public Property TrackingBypass() As Boolean
        Get
            Return Me.TrackingBypassField
        End Get
        Set
            If (Me.TrackingBypassField.Equals(value) <> True) Then
                Me.TrackingBypassField = value
                Me.RaisePropertyChanged("TrackingBypass")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=9)>
    Public Property Enabled() As Boolean
        Get
            Return Me.EnabledField
        End Get
        Set
            ' A deserialized stream without this element leaves the flag False, which cannot be
            ' told apart from an explicit False.
            If (Me.EnabledField.Equals(value) <> True) Then
                Me.EnabledField = value
                Me.RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=10)>
    Public Property Pin() As Integer
        Get
            Return Me.PinField
        End Get
        Set
            ' The value is held as a plain Integer with no range or length check here, so any
            ' value, including 0 or a negative, is stored and serialized as given.
            If (Me.PinField.Equals(value) <> True) Then
                Me.PinField = value
                Me.RaisePropertyChanged("Pin")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=11)>
    Public Property DoorGroups() As Integer()
        Get
            Return Me.DoorGroupsField
        End Get
        Set
            ' Only references are compared. A new array with identical contents counts as a change
            ' and notifies, but mutating the current array and assigning it back raises nothing.
            If (Object.ReferenceEquals(Me.DoorGroupsField, value) <> True) Then
                Me.DoorGroupsField = value
                Me.RaisePropertyChanged("DoorGroups")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=12)>
    Public Property TimeZones() As Integer()
        Get
            Return Me.TimeZonesField
        End Get
        Set
            ' Nothing is accepted. Replacing a non-Nothing array with Nothing, or the reverse,
            ' counts as a change and notifies.
            If (Object.ReferenceEquals(Me.TimeZonesField, value) <> True) Then
                Me.TimeZonesField = value
                Me.RaisePropertyChanged("TimeZones")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=13)>
    Public Property NormalTAtimezone() As Integer
        Get
            Return Me.NormalTAtimezoneField
        End Get
        Set
            ' No range check exists here, so any Integer is stored and 0 is also what an absent
            ' element yields.
            If (Me.NormalTAtimezoneField.Equals(value) <> True) Then
                Me.NormalTAtimezoneField = value
                Me.RaisePropertyChanged("NormalTAtimezone")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=14)>
    Public Property OvertimeTAtimezone() As Integer
        Get
            Return Me.OvertimeTAtimezoneField
        End Get
        Set
            If (Me.OvertimeTAtimezoneField.Equals(value) <> True) Then
                Me.OvertimeTAtimezoneField = value
                Me.RaisePropertyChanged("OvertimeTAtimezone")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=15)>
    Public Property MaxTA() As Integer
        Get
            Return Me.MaxTAField
        End Get
        Set
            ' This value and MaxTAOver are independent fields, and neither setter checks one
            ' against the other.
            If (Me.MaxTAField.Equals(value) <> True) Then
                Me.MaxTAField = value
                Me.RaisePropertyChanged("MaxTA")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=16)>
    Public Property MaxTAOver() As Integer
        Get
            Return Me.MaxTAOverField
        End Get
        Set
            If (Me.MaxTAOverField.Equals(value) <> True) Then
                Me.MaxTAOverField = value
                Me.RaisePropertyChanged("MaxTAOver")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=17)>
    Public Property ElevatorGroup() As Integer
        Get
            Return Me.ElevatorGroupField
        End Get
        Set
            If (Me.ElevatorGroupField.Equals(value) <> True) Then
                Me.ElevatorGroupField = value
                Me.RaisePropertyChanged("ElevatorGroup")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=18)>
    Public Property CPTemplate() As String
        Get
            Return Me.CPTemplateField
        End Get
        Set
            ' Comparison is by reference, so a rebuilt string with the same text still raises a
            ' notification.
            If (Object.ReferenceEquals(Me.CPTemplateField, value) <> True) Then
                Me.CPTemplateField = value
                Me.RaisePropertyChanged("CPTemplate")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=19)>
    Public Property MaxArea() As Integer()
        Get
            Return Me.MaxAreaField
        End Get
        Set
            ' The getter hands out the stored array itself, so a caller changing an element alters
            ' this object silently.
            If (Object.ReferenceEquals(Me.MaxAreaField, value) <> True) Then
                Me.MaxAreaField = value
                Me.RaisePropertyChanged("MaxArea")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=20)>
    Public Property Tenancies() As Integer()
        Get
            Return Me.TenanciesField
        End Get
        Set
            ' Here Tenancies is optional, unlike the IOModuleValue member of the same name, which
            ' is required. An absent element leaves Nothing.
            If (Object.ReferenceEquals(Me.TenanciesField, value) <> True) Then
                Me.TenanciesField = value
                Me.RaisePropertyChanged("Tenancies")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=21)>
    Public Property AntipassbackTime() As UShort
        Get
            Return Me.AntipassbackTimeField
        End Get
        Set
            ' With Option Strict Off, an Integer argument converts implicitly at run time. A value
            ' such as 70000 or -1 then throws OverflowException before this setter body runs, so
            ' the field never holds it.
            If (Me.AntipassbackTimeField.Equals(value) <> True) Then
                Me.AntipassbackTimeField = value
                Me.RaisePropertyChanged("AntipassbackTime")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=22)>
    Public Property ACTontimeSetting() As Boolean
        Get
            Return Me.ACTontimeSettingField
        End Get
        Set
            If (Me.ACTontimeSettingField.Equals(value) <> True) Then
                Me.ACTontimeSettingField = value
                Me.RaisePropertyChanged("ACTontimeSetting")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=23)>
    Public Property ACTontimeRegisterExistingUsers() As Boolean
        Get
            Return Me.ACTontimeRegisterExistingUsersField
        End Get
        Set
            ' This flag is stored independently of ACTontimeSetting, and no setter here enforces
            ' any link between the two.
            If (Me.ACTontimeRegisterExistingUsersField.Equals(value) <> True) Then
                Me.ACTontimeRegisterExistingUsersField = value
                Me.RaisePropertyChanged("ACTontimeRegisterExistingUsers")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=24)>
    Public Property KoneAccessSet() As Integer
        Get
            Return Me.KoneAccessSetField
        End Get
        Set
            ' Each of the three Integer members at Orders 24, 25 and 26 is compared and notified
            ' on its own, so setting one never raises a notification for the others.
            If (Me.KoneAccessSetField.Equals(value) <> True) Then
                Me.KoneAccessSetField = value
                Me.RaisePropertyChanged("KoneAccessSet")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=25)>
    Public Property KoneAccessSet2() As Integer
        Get
            Return Me.KoneAccessSet2Field
        End Get
        Set
            If (Me.KoneAccessSet2Field.Equals(value) <> True) Then
                Me.KoneAccessSet2Field = value
                Me.RaisePropertyChanged("KoneAccessSet2")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=26)>
    Public Property KoneAccessSet3() As Integer
        Get
            Return Me.KoneAccessSet3Field
        End Get
        Set
            If (Me.KoneAccessSet3Field.Equals(value) <> True) Then
                Me.KoneAccessSet3Field = value
                Me.RaisePropertyChanged("KoneAccessSet3")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=27)>
    Public Property UsageSuppress() As Boolean
        Get
            Return Me.UsageSuppressField
        End Get
        Set
            ' This flag and the two after it are separate Booleans with no rule tying them
            ' together in this code.
            If (Me.UsageSuppressField.Equals(value) <> True) Then
                Me.UsageSuppressField = value
                Me.RaisePropertyChanged("UsageSuppress")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=28)>
    Public Property UsageManualOverride() As Boolean
        Get
            Return Me.UsageManualOverrideField
        End Get
        Set
            If (Me.UsageManualOverrideField.Equals(value) <> True) Then
                Me.UsageManualOverrideField = value
                Me.RaisePropertyChanged("UsageManualOverride")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute([Order]:=29)>
    Public Property UsageGroupAmountEnabled() As Boolean
        Get
            Return Me.UsageGroupAmountEnabledField
        End Get
        Set
            If (Me.UsageGroupAmountEnabledField.Equals(value) <> True) Then
                Me.UsageGroupAmountEnabledField = value
                Me.RaisePropertyChanged("UsageGroupAmountEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order 30 is the highest in this contract, so this element is written last, and a member
    ''' added with a higher Order would follow it.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute([Order]:=30)>
    Public Property UsageUserGroupResetAmount() As Integer
        Get
            Return Me.UsageUserGroupResetAmountField
        End Get
        Set
            If (Me.UsageUserGroupResetAmountField.Equals(value) <> True) Then
                Me.UsageUserGroupResetAmountField = value
                Me.RaisePropertyChanged("UsageUserGroupResetAmount")
            End If
        End Set
    End Property
End Class


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.Runtime.Serialization.DataContractAttribute(Name:="IOModuleValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Partial Public Class IOModuleValue
    Inherits BaseValue

    ''' <summary>
    ''' None of this type's fields carry OptionalField, so formatter-based deserialization expects
    ''' every one of them in the stream.
    ''' </summary>
    Private IONumberField As Integer

    Private NameField As String

    Private ControllerField As Integer

    Private IOAddressField As Integer

    Private EnabledField As Boolean

    Private MainsFaultReportField As Boolean

    Private CabinetTamperField As Boolean

    Private OfflineField As Boolean

    ''' <summary>
    ''' These elements are separate InputValue objects with their own notifications. A change inside
    ''' one of them notifies on that element, not on this module.
    ''' </summary>
    Private InputsField() As InputValue

    Private OutputsField() As OutputValue

    Private TenanciesField() As Integer

    ''' <summary>
    ''' IONumber and Name have no Order, so they are written first and sorted by name among
    ''' themselves, ahead of Controller at Order 2. No member uses Order 1, but only relative order
    ''' matters, so the gap changes nothing.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
    Public Property IONumber() As Integer
        Get
            Return Me.IONumberField
        End Get
        Set
            If (Me.IONumberField.Equals(value) <> True) Then
                Me.IONumberField = value
                Me.RaisePropertyChanged("IONumber")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
    Public Property Name() As String
        Get
            Return Me.NameField
        End Get
        Set
            ' A different String instance with equal text still counts as a change here.
            If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=2)>
    Public Property Controller() As Integer
        Get
            Return Me.ControllerField
        End Get
        Set
            If (Me.ControllerField.Equals(value) <> True) Then
                Me.ControllerField = value
                Me.RaisePropertyChanged("Controller")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=3)>
    Public Property IOAddress() As Integer
        Get
            Return Me.IOAddressField
        End Get
        Set
            If (Me.IOAddressField.Equals(value) <> True) Then
                Me.IOAddressField = value
                Me.RaisePropertyChanged("IOAddress")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The brackets only escape the identifier, so the member and its contract element are still
    ''' named Enabled, matching the string sent on notification.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=4)>
    Public Property [Enabled]() As Boolean
        Get
            Return Me.EnabledField
        End Get
        Set
            If (Me.EnabledField.Equals(value) <> True) Then
                Me.EnabledField = value
                Me.RaisePropertyChanged("Enabled")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=5)>
    Public Property MainsFaultReport() As Boolean
        Get
            Return Me.MainsFaultReportField
        End Get
        Set
            If (Me.MainsFaultReportField.Equals(value) <> True) Then
                Me.MainsFaultReportField = value
                Me.RaisePropertyChanged("MainsFaultReport")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=6)>
    Public Property CabinetTamper() As Boolean
        Get
            Return Me.CabinetTamperField
        End Get
        Set
            If (Me.CabinetTamperField.Equals(value) <> True) Then
                Me.CabinetTamperField = value
                Me.RaisePropertyChanged("CabinetTamper")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=7)>
    Public Property Offline() As Boolean
        Get
            Return Me.OfflineField
        End Get
        Set
            If (Me.OfflineField.Equals(value) <> True) Then
                Me.OfflineField = value
                Me.RaisePropertyChanged("Offline")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=8)>
    Public Property Inputs() As InputValue()
        Get
            Return Me.InputsField
        End Get
        Set
            ' Assigning the same array again after replacing one of its elements raises nothing,
            ' because the reference is unchanged.
            If (Object.ReferenceEquals(Me.InputsField, value) <> True) Then
                Me.InputsField = value
                Me.RaisePropertyChanged("Inputs")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=9)>
    Public Property Outputs() As OutputValue()
        Get
            Return Me.OutputsField
        End Get
        Set
            If (Object.ReferenceEquals(Me.OutputsField, value) <> True) Then
                Me.OutputsField = value
                Me.RaisePropertyChanged("Outputs")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every member of this contract is IsRequired, so a stream missing Tenancies, or any earlier
    ''' element, fails DataContract deserialization.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=10)>
    Public Property Tenancies() As Integer()
        Get
            Return Me.TenanciesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.TenanciesField, value) <> True) Then
                Me.TenanciesField = value
                Me.RaisePropertyChanged("Tenancies")
            End If
        End Set
    End Property
End Class


<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 System.SerializableAttribute(), _
 System.Diagnostics.DebuggerStepThroughAttribute(), _
 System.Runtime.Serialization.DataContractAttribute(Name:="InputValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Partial Public Class InputValue
    Inherits BaseValue

    ''' <summary>
    ''' IONumber and InputNumber are the only fields here without OptionalField, matching the only
    ''' two IsRequired members of this type.
    ''' </summary>
    Private IONumberField As Integer

    Private InputNumberField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NameField As String

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TimezoneField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private NormallyOpenField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private SupervisedField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private LoggingEnabledField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private AlarmField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private MainsFaultReportField As Boolean

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TimerPeriodField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private EnabledOutputField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateDoorField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateOutputField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateGlobalIOField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private ActivateControllerField As Integer

    <System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DisableTamperReportField As Boolean

    ''' <summary>
    ''' Four members have no Order (IONumber, InputNumber, Name and Timezone). They are written
    ''' first, sorted by name among themselves, and precede NormallyOpen at Order 4.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
    Public Property IONumber() As Integer
        Get
            Return Me.IONumberField
        End Get
        Set
            If (Me.IONumberField.Equals(value) <> True) Then
                Me.IONumberField = value
                Me.RaisePropertyChanged("IONumber")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(IsRequired:=True)>
    Public Property InputNumber() As Integer
        Get
            Return Me.InputNumberField
        End Get
        Set
            If (Me.InputNumberField.Equals(value) <> True) Then
                Me.InputNumberField = value
                Me.RaisePropertyChanged("InputNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name is optional in both serializers, so an absent element leaves Nothing rather than an
    ''' empty string.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Name() As String
        Get
            Return Me.NameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An absent element leaves 0, which cannot be distinguished from an explicit 0 on the
    ''' receiving side.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Timezone() As Integer
        Get
            Return Me.TimezoneField
        End Get
        Set
            If (Me.TimezoneField.Equals(value) <> True) Then
                Me.TimezoneField = value
                Me.RaisePropertyChanged("Timezone")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=4)>
    Public Property NormallyOpen() As Boolean
        Get
            Return Me.NormallyOpenField
        End Get
        Set
            ' A change notifies only on a real flip, so repeated assignment of the same value is
            ' silent.
            If (Me.NormallyOpenField.Equals(value) <> True) Then
                Me.NormallyOpenField = value
                Me.RaisePropertyChanged("NormallyOpen")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=5)>
    Public Property Supervised() As Boolean
        Get
            Return Me.SupervisedField
        End Get
        Set
            If (Me.SupervisedField.Equals(value) <> True) Then
                Me.SupervisedField = value
                Me.RaisePropertyChanged("Supervised")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=6)>
    Public Property LoggingEnabled() As Boolean
        Get
            Return Me.LoggingEnabledField
        End Get
        Set
            If (Me.LoggingEnabledField.Equals(value) <> True) Then
                Me.LoggingEnabledField = value
                Me.RaisePropertyChanged("LoggingEnabled")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=7)>
    Public Property Alarm() As Boolean
        Get
            Return Me.AlarmField
        End Get
        Set
            If (Me.AlarmField.Equals(value) <> True) Then
                Me.AlarmField = value
                Me.RaisePropertyChanged("Alarm")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=8)>
    Public Property MainsFaultReport() As Boolean
        Get
            Return Me.MainsFaultReportField
        End Get
        Set
            If (Me.MainsFaultReportField.Equals(value) <> True) Then
                Me.MainsFaultReportField = value
                Me.RaisePropertyChanged("MainsFaultReport")
            End If
        End Set
    End Property

    ''' <summary>
    ''' No unit or range is enforced here, and any Integer, including 0 or a negative, is stored as
    ''' given.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=9)>
    Public Property TimerPeriod() As Integer
        Get
            Return Me.TimerPeriodField
        End Get
        Set
            If (Me.TimerPeriodField.Equals(value) <> True) Then
                Me.TimerPeriodField = value
                Me.RaisePropertyChanged("TimerPeriod")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=10)>
    Public Property EnabledOutput() As Integer
        Get
            Return Me.EnabledOutputField
        End Get
        Set
            ' This member and the four Activate members after it are plain Integers with no
            ' cross-checks among them. Each defaults to 0 when its element is absent.
            If (Me.EnabledOutputField.Equals(value) <> True) Then
                Me.EnabledOutputField = value
                Me.RaisePropertyChanged("EnabledOutput")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=11)>
    Public Property ActivateDoor() As Integer
        Get
            Return Me.ActivateDoorField
        End Get
        Set
            If (Me.ActivateDoorField.Equals(value) <> True) Then
                Me.ActivateDoorField = value
                Me.RaisePropertyChanged("ActivateDoor")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=12)>
    Public Property ActivateOutput() As Integer
        Get
            Return Me.ActivateOutputField
        End Get
        Set
            If (Me.ActivateOutputField.Equals(value) <> True) Then
                Me.ActivateOutputField = value
                Me.RaisePropertyChanged("ActivateOutput")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=13)>
    Public Property ActivateGlobalIO() As Integer
        Get
            Return Me.ActivateGlobalIOField
        End Get
        Set
            If (Me.ActivateGlobalIOField.Equals(value) <> True) Then
                Me.ActivateGlobalIOField = value
                Me.RaisePropertyChanged("ActivateGlobalIO")
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMemberAttribute(Order:=14)>
    Public Property ActivateController() As Integer
        Get
            Return Me.ActivateControllerField
        End Get
        Set
            If (Me.ActivateControllerField.Equals(value) <> True) Then
                Me.ActivateControllerField = value
                Me.RaisePropertyChanged("ActivateController")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order 15 is the highest in this contract, so this element is written last.
    ''' </summary>
    <System.Runtime.Serialization.DataMemberAttribute(Order:=15)>
    Public Property DisableTamperReport() As Boolean
        Get
            Return Me.DisableTamperReportField
        End Get
        Set
            If (Me.DisableTamperReportField.Equals(value) <> True) Then
                Me.DisableTamperReportField = value
                Me.RaisePropertyChanged("DisableTamperReport")
            End If
        End Set
    End Property
End Class
