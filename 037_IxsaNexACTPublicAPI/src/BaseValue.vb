' Defines the shared base for data-contract records: a read time, a validity flag with error text,
' two integer keys and optional paging values. DataContractSerializer writes these base members
' before any members a subclass adds. Each setter stores a value only when it differs from the
' current one and then calls RaisePropertyChanged, so bound listeners get one notification per
' real change. ExtensionData keeps incoming elements the contract does not know, so they are
' written back unchanged.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization


''' <summary>
''' The KnownType list lets DataContractSerializer read and write the listed subclasses wherever a
''' member or parameter is declared as BaseValue. A subclass left off this list fails to serialize
''' through a BaseValue-typed slot.
''' </summary>
<DebuggerStepThrough(), _
 GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 DataContractAttribute([Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise", Name:="BaseValue"), _
 SerializableAttribute(), _
 KnownTypeAttribute(GetType(DoorValueExt)), _
 KnownTypeAttribute(GetType(DoorListingValue)), _
 KnownTypeAttribute(GetType(TimeZoneValue)), _
 KnownTypeAttribute(GetType(LogValueExt)), _
 KnownTypeAttribute(GetType(UserTrackValueExt)), _
 KnownTypeAttribute(GetType(UserValueExt)), _
 KnownTypeAttribute(GetType(UserGroupValue)), _
 KnownTypeAttribute(GetType(IOModuleValue)), _
 KnownTypeAttribute(GetType(InputValue)), _
 KnownTypeAttribute(GetType(OutputValue)), _
 KnownTypeAttribute(GetType(DoorPlanValue)), _
 KnownTypeAttribute(GetType(ExtraRightsValue)), _
 KnownTypeAttribute(GetType(DoorGroupValue)), _
 KnownTypeAttribute(GetType(StatusValueExt)), _
 KnownTypeAttribute(GetType(EnumDescriptorValue))>
Public Class BaseValue
    Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' NonSerialized keeps extension data out of formatter serialization of this Serializable type.
    ''' DataContractSerializer fills it through ExtensionData instead.
    ''' </summary>
    <NonSerializedAttribute()>
    Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

    Private ReadTimeField As Long

    Private IsValidField As Boolean

    Private ErrorField As String

    Private PrimaryKeyField As Integer

    Private SecondaryKeyField As Integer

    <OptionalFieldAttribute()>
    Private RowCountField As Integer

    <OptionalFieldAttribute()>
    Private PositionField As Integer

    Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As System.Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' ReadTime has no Order, so it takes the default and is written first, ahead of IsValid at
    ''' Order 1. IsRequired makes deserialization fail when the element is absent.
    ''' </summary>
    <DataMemberAttribute(IsRequired:=True)>
    Public Property ReadTime() As Long
        Get
            Return Me.ReadTimeField
        End Get
        Set(ByVal value As Long)
            ' Long.Equals compares values, so assigning 5 over a stored 5 skips both the store and
            ' the event.
            If (Me.ReadTimeField.Equals(value) <> True) Then
                Me.ReadTimeField = value
                Me.RaisePropertyChanged("ReadTime")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=1)>
    Public Property IsValid() As Boolean
        Get
            Return Me.IsValidField
        End Get
        Set(ByVal value As Boolean)
            If (Me.IsValidField.Equals(value) <> True) Then
                Me.IsValidField = value
                Me.RaisePropertyChanged("IsValid")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=2)>
    Public Property [Error]() As String
        Get
            Return Me.ErrorField
        End Get
        Set(ByVal value As String)
            ' Strings are compared by reference, not by content. A different String instance
            ' holding the same text still raises PropertyChanged, while Nothing assigned over
            ' Nothing does not.
            If (Object.ReferenceEquals(Me.ErrorField, value) <> True) Then
                Me.ErrorField = value
                Me.RaisePropertyChanged("Error")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=3)>
    Public Property PrimaryKey() As Integer
        Get
            Return Me.PrimaryKeyField
        End Get
        Set(ByVal value As Integer)
            If (Me.PrimaryKeyField.Equals(value) <> True) Then
                Me.PrimaryKeyField = value
                Me.RaisePropertyChanged("PrimaryKey")
            End If
        End Set
    End Property

    <DataMemberAttribute(IsRequired:=True, Order:=4)>
    Public Property SecondaryKey() As Integer
        Get
            Return Me.SecondaryKeyField
        End Get
        Set(ByVal value As Integer)
            If (Me.SecondaryKeyField.Equals(value) <> True) Then
                Me.SecondaryKeyField = value
                Me.RaisePropertyChanged("SecondaryKey")
            End If
        End Set
    End Property

    ''' <summary>
    ''' RowCount and Position are not IsRequired, so a message without them still deserializes and
    ''' leaves them at 0.
    ''' </summary>
    <DataMemberAttribute(Order:=5)>
    Public Property RowCount() As Integer
        Get
            Return Me.RowCountField
        End Get
        Set(ByVal value As Integer)
            If (Me.RowCountField.Equals(value) <> True) Then
                Me.RowCountField = value
                Me.RaisePropertyChanged("RowCount")
            End If
        End Set
    End Property

    <DataMemberAttribute(Order:=6)>
    Public Property Position() As Integer
        Get
            Return Me.PositionField
        End Get
        Set(ByVal value As Integer)
            If (Me.PositionField.Equals(value) <> True) Then
                Me.PositionField = value
                Me.RaisePropertyChanged("Position")
            End If
        End Set
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is Protected so subclasses can signal their own properties. The sender is this
    ''' instance, and RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
