' Carries a short door listing record (global number, name and enabled flag) on top of the
' BaseValue members, using the same change-only setters that notify through RaisePropertyChanged.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization

<DebuggerStepThrough(), _
 GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContractAttribute([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="DoorListingValue"), _
 SerializableAttribute()>
Public Class DoorListingValue
    Inherits BaseValue

    Private GlobalDoorNumberField As Integer

    Private NameField As String

    Private EnabledField As Boolean

    ''' <summary>
    ''' GlobalDoorNumber and Name both use the default Order, so they are written first, in
    ''' alphabetical order, then Enabled at Order 2, all after the BaseValue members.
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
            ' Name is compared by reference, so equal text held in a new String instance still
            ' raises PropertyChanged.
            If (Object.ReferenceEquals(Me.NameField, value) <> True) Then
                Me.NameField = value
                Me.RaisePropertyChanged("Name")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=2)>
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
End Class
