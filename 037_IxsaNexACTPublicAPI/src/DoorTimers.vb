' Holds a set of integer timer settings as a data contract that implements change notification and
' extension data itself instead of inheriting them from BaseValue. Each setter compares the new
' value with Equals and, only if it differs, stores it and calls RaisePropertyChanged, which
' raises PropertyChanged with the property's name. The serializer writes Relay first and then the
' ordered members from DoorAjar to ArmDisarmTimeout. Every member except ArmDisarmTimeout must be
' present in incoming data. Elements the contract does not know are kept in ExtensionData, so they
' survive a read-then-write round trip.
Imports System.Runtime.Serialization
Imports System.ComponentModel

<[Serializable](), _
 DebuggerStepThrough(), _
 CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"), _
 Runtime.Serialization.DataContractAttribute(Name:="DoorTimers", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
  Public Class DoorTimers
    Inherits Object
    Implements Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Marked NonSerialized, so binary serialization skips it. Only the data contract serializer
    ''' fills it, through IExtensibleDataObject.
    ''' </summary>
    <[NonSerialized]()> Private extensionDataField As Runtime.Serialization.ExtensionDataObject

    Private RelayField As Integer

    Private DoorAjarField As Integer

    Private AUXoutputField As Integer

    Private OP2Field As Integer

    Private OP3Field As Integer

    Private GPOField As Integer

    Private TrackingDelayField As Integer

    Private RelayDelayField As Integer

    Private ExtendedRelayField As Integer

    ''' <summary>
    ''' OptionalField lets an older binary stream without this field deserialize. The field then
    ''' stays 0, as it also does when the optional data member is absent.
    ''' </summary>
    <OptionalField()> _
    Private ArmDisarmTimeoutField As Integer

    ''' <summary>
    ''' Unlike the data properties, this setter has no change check and raises no notification. The
    ''' data contract serializer assigns it while deserializing.
    ''' </summary>
    Public Property ExtensionData() As Runtime.Serialization.ExtensionDataObject Implements Runtime.Serialization.IExtensibleDataObject.ExtensionData
        Get
            Return Me.extensionDataField
        End Get
        Set(ByVal value As Runtime.Serialization.ExtensionDataObject)
            Me.extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' Relay has no Order, so it sorts ahead of every member given Order 1 to 9.
    ''' </summary>
    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True)> _
    Public Property Relay() As Integer
        Get
            Return Me.RelayField
        End Get
        Set(ByVal value As Integer)
            ' Setting the same number again, for example 5 over 5, returns without raising
            ' PropertyChanged.
            If (Me.RelayField.Equals(value) <> True) Then
                Me.RelayField = value
                Me.RaisePropertyChanged("Relay")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=1)> _
    Public Property DoorAjar() As Integer
        Get
            Return Me.DoorAjarField
        End Get
        Set(ByVal value As Integer)
            If (Me.DoorAjarField.Equals(value) <> True) Then
                Me.DoorAjarField = value
                Me.RaisePropertyChanged("DoorAjar")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=2)> _
    Public Property AUXoutput() As Integer
        Get
            Return Me.AUXoutputField
        End Get
        Set(ByVal value As Integer)
            If (Me.AUXoutputField.Equals(value) <> True) Then
                Me.AUXoutputField = value
                Me.RaisePropertyChanged("AUXoutput")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=3)> _
    Public Property OP2() As Integer
        Get
            Return Me.OP2Field
        End Get
        Set(ByVal value As Integer)
            If (Me.OP2Field.Equals(value) <> True) Then
                Me.OP2Field = value
                Me.RaisePropertyChanged("OP2")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=4)> _
    Public Property OP3() As Integer
        Get
            Return Me.OP3Field
        End Get
        Set(ByVal value As Integer)
            If (Me.OP3Field.Equals(value) <> True) Then
                Me.OP3Field = value
                Me.RaisePropertyChanged("OP3")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=5)> _
    Public Property GPO() As Integer
        Get
            Return Me.GPOField
        End Get
        Set(ByVal value As Integer)
            If (Me.GPOField.Equals(value) <> True) Then
                Me.GPOField = value
                Me.RaisePropertyChanged("GPO")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=6)> _
    Public Property TrackingDelay() As Integer
        Get
            Return Me.TrackingDelayField
        End Get
        Set(ByVal value As Integer)
            If (Me.TrackingDelayField.Equals(value) <> True) Then
                Me.TrackingDelayField = value
                Me.RaisePropertyChanged("TrackingDelay")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=7)> _
    Public Property RelayDelay() As Integer
        Get
            Return Me.RelayDelayField
        End Get
        Set(ByVal value As Integer)
            If (Me.RelayDelayField.Equals(value) <> True) Then
                Me.RelayDelayField = value
                Me.RaisePropertyChanged("RelayDelay")
            End If
        End Set
    End Property

    <Runtime.Serialization.DataMemberAttribute(IsRequired:=True, Order:=8)> _
    Public Property ExtendedRelay() As Integer
        Get
            Return Me.ExtendedRelayField
        End Get
        Set(ByVal value As Integer)
            If (Me.ExtendedRelayField.Equals(value) <> True) Then
                Me.ExtendedRelayField = value
                Me.RaisePropertyChanged("ExtendedRelay")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This member is not IsRequired, so a message without this element deserializes with the value
    ''' 0 instead of failing.
    ''' </summary>
    <Runtime.Serialization.DataMemberAttribute(Order:=9)> _
    Public Property ArmDisarmTimeout() As Integer
        Get
            Return Me.ArmDisarmTimeoutField
        End Get
        Set(ByVal value As Integer)
            If (Me.ArmDisarmTimeoutField.Equals(value) <> True) Then
                Me.ArmDisarmTimeoutField = value
                Me.RaisePropertyChanged("ArmDisarmTimeout")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The event is declared in this class, and Visual Basic lets a derived class raise it only
    ''' through RaisePropertyChanged.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so this can be called before anyone
    ''' subscribes. Callers must pass the exact property name, because listeners match on that
    ''' string.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
End Class
