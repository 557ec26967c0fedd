' Carries one door group as a data contract in the ActEnterprise namespace: a group number, a
' name, an array of member door numbers, a dictionary of UShort values keyed by Integer, and an
' array of tenancy numbers. Every setter stores a new value only when it differs from the old one,
' and then calls the inherited RaisePropertyChanged with the property's name. The integer is
' compared with Equals, while the string, the arrays and the dictionary are compared by reference.
Imports System.Runtime.Serialization

<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="DoorGroupValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class DoorGroupValue
    Inherits BaseValue

    Private DoorGroupNumberField As Integer

    Private NameField As String

    Private MemberDoorsField() As Integer

    Private DoorMasksField As Dictionary(Of Integer, UShort)

    ''' <summary>
    ''' OptionalField lets a binary stream that lacks this field still deserialize, leaving it
    ''' Nothing. The matching data member is also not required.
    ''' </summary>
    <OptionalField()> _
    Private TenanciesField() As Integer

    ''' <summary>
    ''' DoorGroupNumber and Name have no Order, so the serializer writes them first and sorts them
    ''' alphabetically. MemberDoors (2), DoorMasks (3) and Tenancies (4) follow.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property DoorGroupNumber As Integer
        Get
            Return Me.DoorGroupNumberField
        End Get
        Set
            If (Me.DoorGroupNumberField.Equals(value) <> true) Then
                Me.DoorGroupNumberField = value
                Me.RaisePropertyChanged("DoorGroupNumber")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true)> _
    Public Property Name As String
        Get
            Return Me.NameField
        End Get
        Set
            If (Object.ReferenceEquals(Me.NameField, value) <> true) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=2)> _
    Public Property MemberDoors As Integer()
        Get
            Return Me.MemberDoorsField
        End Get
        Set
            ' This is a reference comparison. Assigning a new array with the same contents still
            ' raises a notification, but changing elements of the stored array in place raises
            ' none.
            If (Object.ReferenceEquals(Me.MemberDoorsField, value) <> true) Then
                Me.MemberDoorsField = value
                Me.RaisePropertyChanged("MemberDoors")
            End If
        End Set
    End Property

    <DataMember(IsRequired:=true, Order:=3)> _
    Public Property DoorMasks As Dictionary(Of Integer, UShort)
        Get
            Return Me.DoorMasksField
        End Get
        Set
            ' Adding or removing entries in the stored dictionary raises no notification. Only
            ' assigning a different dictionary instance does.
            If (Object.ReferenceEquals(Me.DoorMasksField, value) <> true) Then
                Me.DoorMasksField = value
                Me.RaisePropertyChanged("DoorMasks")
            End If
        End Set
    End Property

    <DataMember(Order:=4)> _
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
