' Carries one numbered, named time zone with its list of time periods and optional tenancy numbers
' on top of the BaseValue members, using the same change-only notifying setters as the other value
' classes.
Imports System.CodeDom.Compiler
Imports System.Runtime.Serialization

<DebuggerStepThrough(), _
 GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContractAttribute([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="TimeZoneValue"), _
 SerializableAttribute()>
Public Class TimeZoneValue
    Inherits BaseValue


    Private TimezoneNumberField As Integer

    Private TimezoneNameField As String

    Private TimePeriodsField() As TimePeriod

    ''' <summary>
    ''' Tenancies may be missing from incoming data and then stays Nothing, not an empty array.
    ''' </summary>
    <OptionalFieldAttribute()>
    Private TenanciesField() As Integer
    ''' <summary>
    ''' TimezoneNumber has the default Order, so it is written first, followed by TimezoneName,
    ''' TimePeriods and Tenancies at Orders 1 to 3. The first three must be present in incoming
    ''' data.
    ''' </summary>
    <DataMemberAttribute(IsRequired:=True)>
    Public Property TimezoneNumber() As Integer
        Get
            Return Me.TimezoneNumberField
        End Get
        Set(ByVal value As Integer)
            If (Me.TimezoneNumberField.Equals(value) <> True) Then
                Me.TimezoneNumberField = value
                Me.RaisePropertyChanged("TimezoneNumber")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=1)>
    Public Property TimezoneName() As String
        Get
            Return Me.TimezoneNameField
        End Get
        Set(ByVal value As String)
            If (Object.ReferenceEquals(Me.TimezoneNameField, value) <> True) Then
                Me.TimezoneNameField = value
                Me.RaisePropertyChanged("TimezoneName")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=2)>
    Public Property TimePeriods() As TimePeriod()
        Get
            Return Me.TimePeriodsField
        End Get
        Set(ByVal value() As TimePeriod)
            ' The TimePeriods array is compared by reference. Editing or replacing entries of the
            ' current array raises no event; only assigning another array does, even one holding
            ' the same entries.
            If (Object.ReferenceEquals(Me.TimePeriodsField, value) <> True) Then
                Me.TimePeriodsField = value
                Me.RaisePropertyChanged("TimePeriods")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=3)>
    Public Property Tenancies() As Integer()
        Get
            Return Me.TenanciesField
        End Get
        Set(ByVal value() As Integer)
            If (Object.ReferenceEquals(Me.TenanciesField, value) <> True) Then
                Me.TenanciesField = value
                Me.RaisePropertyChanged("Tenancies")
            End If
        End Set
    End Property
End Class
