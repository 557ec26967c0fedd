' Pairs a user number with an array of ExtraRights entries as a data contract in which both
' members are required. It notifies through the inherited RaisePropertyChanged only when a setter
' changes the stored value.
Imports System.Runtime.Serialization

<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="ExtraRightsValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class ExtraRightsValue
    Inherits BaseValue

    Private UserNumberField As Integer

    Private RightsField() As ExtraRights

    ''' <summary>
    ''' UserNumber has no Order, so it serializes before Rights, which has Order 1.
    ''' </summary>
    <DataMember(IsRequired:=true)> _
    Public Property UserNumber As Integer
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

    <DataMember(IsRequired:=true, Order:=1)> _
    Public Property Rights As ExtraRights()
        Get
            Return Me.RightsField
        End Get
        Set
            ' Rights is compared by reference. A new array with identical entries still raises a
            ' notification, but in-place edits do not.
            If (Object.ReferenceEquals(Me.RightsField, value) <> true) Then
                Me.RightsField = value
                Me.RaisePropertyChanged("Rights")
            End If
        End Set
    End Property
End Class
