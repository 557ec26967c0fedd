' Describes one output, addressed by an IO number and an output number, with optional settings
' attached. These are a name, an on timezone, three flags, a timer period, integers for switching
' it on and off by event, area, door, user and group, and integers for following an input, a door
' or a local IO module. Only IONumber and OutputNumber must appear in serialized data. Every other
' member falls back to 0, False or Nothing when missing, and each of their backing fields is
' marked OptionalField for binary streams that lack it. Setters store and notify through the
' inherited RaisePropertyChanged only on a change, comparing with Equals except for Name, which is
' compared by reference.
Imports System.Runtime.Serialization

<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="OutputValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class OutputValue
    Inherits BaseValue

    Private IONumberField As Integer

    Private OutputNumberField As Integer

    ''' <summary>
    ''' From here on every field is OptionalField, so binary deserialization of a stream that lacks
    ''' one leaves its default value instead of failing.
    ''' </summary>
    <OptionalField()> _
    Private NameField As String

    <OptionalField()> _
    Private OnTimezoneField As Integer

    <OptionalField()> _
    Private NormallyOnField As Boolean

    <OptionalField()> _
    Private ElevatorFloorField As Boolean

    <OptionalField()> _
    Private LoggingEnabledField As Boolean

    <OptionalField()> _
    Private TimerPeriodField As Integer

    <OptionalField()> _
    Private OnEventField As Integer

    <OptionalField()> _
    Private OnAreaField As Integer

    <OptionalField()> _
    Private OnDoorField As Integer

    <OptionalField()> _
    Private OnUserField As Integer

    <OptionalField()> _
    Private OnDoorGroupField As Integer

    <OptionalField()> _
    Private OnUserGroupField As Integer

    <OptionalField()> _
    Private FollowInputField As Integer

    <OptionalField()> _
    Private FollowDoorField As Integer

    <OptionalField()> _
    Private OffEventField As Integer

    <OptionalField()> _
    Private OffDoorField As Integer

    <OptionalField()> _
    Private OffUserField As Integer

    <OptionalField()> _
    Private OffDoorGroupField As Integer

    <OptionalField()> _
    Private OffUserGroupField As Integer

    <OptionalField()> _
    Private OffAreaField As Integer

    <OptionalField()> _
    Private FollowLocalIOModuleField As Integer

    ''' <summary>
    ''' IONumber and OutputNumber are the only required members. With no Order they serialize first,
    ''' alphabetically: IONumber, then OutputNumber.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property IONumber As Integer
        Get
            Return Me.IONumberField
        End Get
        Set
            If (Me.IONumberField.Equals(value) <> true) Then
                Me.IONumberField = value
                Me.RaisePropertyChanged("IONumber")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property OutputNumber As Integer
        Get
            Return Me.OutputNumberField
        End Get
        Set
            If (Me.OutputNumberField.Equals(value) <> true) Then
                Me.OutputNumberField = value
                Me.RaisePropertyChanged("OutputNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Order values run from 2 to 22 with no gaps. The data contract serializer expects
    ''' elements in this order, so renumbering a member changes where it appears on the wire.
    ''' </summary>
    <DataMember(Order:=2)> _
    Public Property Name As String
        Get
            Return Me.NameField
        End Get
        Set
            ' This is a reference test. A string built at run time with the same text as the
            ' stored one, for example a second "Lobby" over an existing "Lobby", still raises a
            ' notification.
            If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    <DataMember(Order:=3)> _
    Public Property OnTimezone As Integer
        Get
            Return Me.OnTimezoneField
        End Get
        Set
            ' An absent element leaves 0 here, the same as an explicit 0, so the two cases cannot
            ' be told apart after deserialization. The same holds for every optional integer
            ' below.
            If (Me.OnTimezoneField.Equals(value) <> true) Then
                Me.OnTimezoneField = value
                Me.RaisePropertyChanged("OnTimezone")
            End If
        End Set
    End Property

    <DataMember(Order:=4)> _
    Public Property NormallyOn As Boolean
        Get
            Return Me.NormallyOnField
        End Get
        Set
            ' The flags compare by value. Setting False on a newly created object raises nothing,
            ' because the field already defaults to False.
            If (Me.NormallyOnField.Equals(value) <> true) Then
                Me.NormallyOnField = value
                Me.RaisePropertyChanged("NormallyOn")
            End If
        End Set
    End Property

    <DataMember(Order:=5)> _
    Public Property ElevatorFloor As Boolean
        Get
            Return Me.ElevatorFloorField
        End Get
        Set
            If (Me.ElevatorFloorField.Equals(value) <> true) Then
                Me.ElevatorFloorField = value
                Me.RaisePropertyChanged("ElevatorFloor")
            End If
        End Set
    End Property

    <DataMember(Order:=6)> _
    Public Property LoggingEnabled As Boolean
        Get
            Return Me.LoggingEnabledField
        End Get
        Set
            If (Me.LoggingEnabledField.Equals(value) <> true) Then
                Me.LoggingEnabledField = value
                Me.RaisePropertyChanged("LoggingEnabled")
            End If
        End Set
    End Property

    <DataMember(Order:=7)> _
    Public Property TimerPeriod As Integer
        Get
            Return Me.TimerPeriodField
        End Get
        Set
            ' TimerPeriod is a plain integer with no range check. Any value, including a negative
            ' one, is stored and notified.
            If (Me.TimerPeriodField.Equals(value) <> true) Then
                Me.TimerPeriodField = value
                Me.RaisePropertyChanged("TimerPeriod")
            End If
        End Set
    End Property

    <DataMember(Order:=8)> _
    Public Property OnEvent As Integer
        Get
            Return Me.OnEventField
        End Get
        Set
            ' The On members (Order 8 to 13) and the Off members (Order 16 to 21) are independent
            ' fields. Nothing here ties an On setting to its Off counterpart or checks that they
            ' differ.
            If (Me.OnEventField.Equals(value) <> true) Then
                Me.OnEventField = value
                Me.RaisePropertyChanged("OnEvent")
            End If
        End Set
    End Property

    <DataMember(Order:=9)> _
    Public Property OnArea As Integer
        Get
            Return Me.OnAreaField
        End Get
        Set
            If (Me.OnAreaField.Equals(value) <> true) Then
                Me.OnAreaField = value
                Me.RaisePropertyChanged("OnArea")
            End If
        End Set
    End Property

    <DataMember(Order:=10)> _
    Public Property OnDoor As Integer
        Get
            Return Me.OnDoorField
        End Get
        Set
            If (Me.OnDoorField.Equals(value) <> true) Then
                Me.OnDoorField = value
                Me.RaisePropertyChanged("OnDoor")
            End If
        End Set
    End Property

    <DataMember(Order:=11)> _
    Public Property OnUser As Integer
        Get
            Return Me.OnUserField
        End Get
        Set
            If (Me.OnUserField.Equals(value) <> true) Then
                Me.OnUserField = value
                Me.RaisePropertyChanged("OnUser")
            End If
        End Set
    End Property

    <DataMember(Order:=12)> _
    Public Property OnDoorGroup As Integer
        Get
            Return Me.OnDoorGroupField
        End Get
        Set
            If (Me.OnDoorGroupField.Equals(value) <> true) Then
                Me.OnDoorGroupField = value
                Me.RaisePropertyChanged("OnDoorGroup")
            End If
        End Set
    End Property

    <DataMember(Order:=13)> _
    Public Property OnUserGroup As Integer
        Get
            Return Me.OnUserGroupField
        End Get
        Set
            If (Me.OnUserGroupField.Equals(value) <> true) Then
                Me.OnUserGroupField = value
                Me.RaisePropertyChanged("OnUserGroup")
            End If
        End Set
    End Property

    <DataMember(Order:=14)> _
    Public Property FollowInput As Integer
        Get
            Return Me.FollowInputField
        End Get
        Set
            ' In serialized order, FollowInput and FollowDoor sit between the On group and the Off
            ' group, while FollowLocalIOModule comes last at Order 22.
            If (Me.FollowInputField.Equals(value) <> true) Then
                Me.FollowInputField = value
                Me.RaisePropertyChanged("FollowInput")
            End If
        End Set
    End Property

    <DataMember(Order:=15)> _
    Public Property FollowDoor As Integer
        Get
            Return Me.FollowDoorField
        End Get
        Set
            If (Me.FollowDoorField.Equals(value) <> true) Then
                Me.FollowDoorField = value
                Me.RaisePropertyChanged("FollowDoor")
            End If
        End Set
    End Property

    <DataMember(Order:=16)> _
    Public Property OffEvent As Integer
        Get
            Return Me.OffEventField
        End Get
        Set
            If (Me.OffEventField.Equals(value) <> true) Then
                Me.OffEventField = value
                Me.RaisePropertyChanged("OffEvent")
            End If
        End Set
    End Property

    <DataMember(Order:=17)> _
    Public Property OffDoor As Integer
        Get
            Return Me.OffDoorField
        End Get
        Set
            If (Me.OffDoorField.Equals(value) <> true) Then
                Me.OffDoorField = value
                Me.RaisePropertyChanged("OffDoor")
            End If
        End Set
    End Property

    <DataMember(Order:=18)> _
    Public Property OffUser As Integer
        Get
            Return Me.OffUserField
        End Get
        Set
            If (Me.OffUserField.Equals(value) <> true) Then
                Me.OffUserField = value
                Me.RaisePropertyChanged("OffUser")
            End If
        End Set
    End Property

    <DataMember(Order:=19)> _
    Public Property OffDoorGroup As Integer
        Get
            Return Me.OffDoorGroupField
        End Get
        Set
            If (Me.OffDoorGroupField.Equals(value) <> true) Then
                Me.OffDoorGroupField = value
                Me.RaisePropertyChanged("OffDoorGroup")
            End If
        End Set
    End Property

    <DataMember(Order:=20)> _
    Public Property OffUserGroup As Integer
        Get
            Return Me.OffUserGroupField
        End Get
        Set
            If (Me.OffUserGroupField.Equals(value) <> true) Then
                Me.OffUserGroupField = value
                Me.RaisePropertyChanged("OffUserGroup")
            End If
        End Set
    End Property

    <DataMember(Order:=21)> _
    Public Property OffArea As Integer
        Get
            Return Me.OffAreaField
        End Get
        Set
            If (Me.OffAreaField.Equals(value) <> true) Then
                Me.OffAreaField = value
                Me.RaisePropertyChanged("OffArea")
            End If
        End Set
    End Property

    <DataMember(Order:=22)> _
    Public Property FollowLocalIOModule As Integer
        Get
            Return Me.FollowLocalIOModuleField
        End Get
        Set
            ' Like every setter in this class, this one checks for a change before storing, so
            ' assigning the current value again raises no event.
            If (Me.FollowLocalIOModuleField.Equals(value) <> true) Then
                Me.FollowLocalIOModuleField = value
                Me.RaisePropertyChanged("FollowLocalIOModule")
            End If
        End Set
    End Property
End Class
