' Pairs a user number with an array of DoorPlan entries as a data contract in which both members
' are required. Both setters notify through the inherited RaisePropertyChanged only on a change,
' comparing the number by value and the array by reference.
Imports System.Runtime.Serialization

<Serializable(), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"), _
 DataContract(Name:="DoorPlanValue", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Class DoorPlanValue
    Inherits BaseValue

    Private UserNumberField As Integer

    Private PlansField() As DoorPlan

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
    Public Property Plans As DoorPlan()
        Get
            Return Me.PlansField
        End Get
        Set
            ' Replacing elements inside the current array raises no notification, because the
            ' reference stays the same.
            If (Object.ReferenceEquals(Me.PlansField, value) <> true) Then
                Me.PlansField = value
                Me.RaisePropertyChanged("Plans")
            End If
        End Set
    End Property
End Class
