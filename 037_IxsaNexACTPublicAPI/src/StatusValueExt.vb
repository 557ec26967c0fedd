' Reports one controller's status as a data contract: its number, whether it is connected, a
' DeviceStatus, a timestamp, an array of per-door status entries, a door count and tenancy
' numbers. Every member must be present when deserializing, in the order Controller, Connected,
' ControllerStatus, When, DoorStatuses, NumOfDoors, Tenancies. Setters store and notify through
' the inherited RaisePropertyChanged only on a change, comparing value members with Equals and
' arrays by reference.
Imports System.Runtime.Serialization

<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="StatusValueExt", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class StatusValueExt
    Inherits BaseValue

    Private ControllerField As Integer

    Private ConnectedField As Boolean

    Private ControllerStatusField As DeviceStatus

    Private WhenField As Date

    ''' <summary>
    ''' NumOfDoors is stored separately from this array, and no code here keeps it equal to
    ''' DoorStatuses.Length.
    ''' </summary>
    Private DoorStatusesField() As DoorStatusValueExt

    Private NumOfDoorsField As Integer

    ''' <summary>
    ''' Here Tenancies is neither OptionalField nor optional in the contract, unlike in
    ''' DoorGroupValue. Data without it fails to deserialize.
    ''' </summary>
    Private TenanciesField() As Integer

    <DataMember(IsRequired:=true)> _
    Public Property Controller As Integer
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

    <DataMember(IsRequired:=true, Order:=1)> _
    Public Property Connected As Boolean
        Get
            Return Me.ConnectedField
        End Get
        Set
            If (Me.ConnectedField.Equals(value) <> true) Then
                Me.ConnectedField = value
                Me.RaisePropertyChanged("Connected")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=2)> _
    Public Property ControllerStatus As DeviceStatus
        Get
            Return Me.ControllerStatusField
        End Get
        Set
            ' The comparison uses DeviceStatus's own Equals, so whether a change is detected
            ' depends on how that type defines equality.
            If (Me.ControllerStatusField.Equals(value) <> true) Then
                Me.ControllerStatusField = value
                Me.RaisePropertyChanged("ControllerStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The brackets escape the When keyword. The notification still passes the plain name "When".
    ''' </summary>
    <DataMember(IsRequired:=true, Order:=3)> _
    Public Property [When] As Date
        Get
            Return Me.WhenField
        End Get
        Set
            ' Date.Equals compares ticks only. A value that differs just in Kind, for example Utc
            ' instead of Local with the same ticks, is not stored and raises no notification.
            If (Me.WhenField.Equals(value) <> true) Then
                Me.WhenField = value
                Me.RaisePropertyChanged("When")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=4)> _
    Public Property DoorStatuses As DoorStatusValueExt()
        Get
            Return Me.DoorStatusesField
        End Get
        Set
            If (Object.ReferenceEquals(Me.DoorStatusesField, value) <> true) Then
                Me.DoorStatusesField = value
                Me.RaisePropertyChanged("DoorStatuses")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=5)> _
    Public Property NumOfDoors As Integer
        Get
            Return Me.NumOfDoorsField
        End Get
        Set
            If (Me.NumOfDoorsField.Equals(value) <> true) Then
                Me.NumOfDoorsField = value
                Me.RaisePropertyChanged("NumOfDoors")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=6)> _
    Public Property Tenancies As Integer()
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
End Class
