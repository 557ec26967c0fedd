' Defines two data contracts that a WCF service client sends and receives: the parameters for
' copying one card to a new card number, and an issued card event. The data contract serializer
' reads and writes each public data member through its property. Every setter stores a new value
' only when it differs from the current one, then raises PropertyChanged so that bound listeners
' see the update. Members the local contract does not know are kept in ExtensionData, so an
' instance can be sent back without losing them.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' The Name argument fixes the wire name, so renaming the class does not change the message.
    ''' Because no member sets Order, the serializer writes the members alphabetically:
    ''' CopyCardNumber, DisableCopyCard, ExpireDate, IssueDate, NewCardNumber.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwCopyCardParameters"),  _
     System.SerializableAttribute()>  _
    Public Class PwCopyCardParameters
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Marked NonSerialized so binary formatting skips it. The data contract serializer instead
        ''' fills and reads it through the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets older binary streams without this field still deserialize, leaving
        ''' the default value. No DataMember sets IsRequired either, so a member missing from a
        ''' message stays Nothing, False or Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CopyCardNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DisableCopyCardField As Boolean
        
        ''' <summary>
        ''' If the sender omits this member, it stays at the Date default of midnight, 1 January of
        ''' year 1, rather than Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExpireDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IssueDateField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NewCardNumberField As String
        
        ''' <summary>
        ''' Holds members that the serializer found in an incoming message but could not map to a
        ''' property. It writes them out again on the next serialization.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CopyCardNumber() As String
            Get
                Return Me.CopyCardNumberField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning an equal but
                ' separate string instance still stores it and raises the event, while assigning
                ' Nothing over Nothing does neither.
                If (Object.ReferenceEquals(Me.CopyCardNumberField, value) <> true) Then
                    Me.CopyCardNumberField = value
                    Me.RaisePropertyChanged("CopyCardNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DisableCopyCard() As Boolean
            Get
                Return Me.DisableCopyCardField
            End Get
            Set
                ' Booleans compare by value, so setting the same flag again raises no event.
                If (Me.DisableCopyCardField.Equals(value) <> true) Then
                    Me.DisableCopyCardField = value
                    Me.RaisePropertyChanged("DisableCopyCard")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ExpireDate() As Date
            Get
                Return Me.ExpireDateField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. A value with the same ticks
                ' but a different Kind counts as equal, is not stored, and raises no event.
                If (Me.ExpireDateField.Equals(value) <> true) Then
                    Me.ExpireDateField = value
                    Me.RaisePropertyChanged("ExpireDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IssueDate() As Date
            Get
                Return Me.IssueDateField
            End Get
            Set
                If (Me.IssueDateField.Equals(value) <> true) Then
                    Me.IssueDateField = value
                    Me.RaisePropertyChanged("IssueDate")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Follows the same reference-equality rule as CopyCardNumber.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NewCardNumber() As String
            Get
                Return Me.NewCardNumberField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NewCardNumberField, value) <> true) Then
                    Me.NewCardNumberField = value
                    Me.RaisePropertyChanged("NewCardNumber")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Raised after the backing field is assigned, so a handler that reads the property sees
        ''' the new value.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Wraps the name in new event arguments on each call. With no handlers attached,
        ''' RaiseEvent does nothing. It is Protected, so subclasses can notify for members they add.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same structure and rules as the copy-card contract, under its own wire name. Its
    ''' members serialize in the order CardNumber, EventDate, EventType, HardwareID, Message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts", Name:="PwIssueEvent"),  _
     System.SerializableAttribute()>  _
    Public Class PwIssueEvent
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from binary formatting. Unknown incoming members still round-trip through
        ''' ExtensionData.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CardNumberField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventDateField As Date
        
        ''' <summary>
        ''' Stays at the default value of pwEventMessageType when the message omits it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EventTypeField As pwEventMessageType
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HardwareIDField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MessageField As String
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CardNumber() As String
            Get
                Return Me.CardNumberField
            End Get
            Set
                ' A reference comparison again, so a distinct string with the same card number
                ' still counts as a change and raises the event.
                If (Object.ReferenceEquals(Me.CardNumberField, value) <> true) Then
                    Me.CardNumberField = value
                    Me.RaisePropertyChanged("CardNumber")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventDate() As Date
            Get
                Return Me.EventDateField
            End Get
            Set
                ' Compares ticks only, as with ExpireDate, so a change in Kind alone is dropped.
                If (Me.EventDateField.Equals(value) <> true) Then
                    Me.EventDateField = value
                    Me.RaisePropertyChanged("EventDate")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EventType() As pwEventMessageType
            Get
                Return Me.EventTypeField
            End Get
            Set
                ' Change detection rests on the Equals that pwEventMessageType provides.
                If (Me.EventTypeField.Equals(value) <> true) Then
                    Me.EventTypeField = value
                    Me.RaisePropertyChanged("EventType")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property HardwareID() As String
            Get
                Return Me.HardwareIDField
            End Get
            Set
                ' A reference comparison, so equal text in a new string instance still triggers a
                ' notification.
                If (Object.ReferenceEquals(Me.HardwareIDField, value) <> true) Then
                    Me.HardwareIDField = value
                    Me.RaisePropertyChanged("HardwareID")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Message() As String
            Get
                Return Me.MessageField
            End Get
            Set
                ' Follows the same reference-equality rule as the other string members, so a new
                ' message string always raises the event.
                If (Object.ReferenceEquals(Me.MessageField, value) <> true) Then
                    Me.MessageField = value
                    Me.RaisePropertyChanged("Message")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same as the copy-card class: creates new event arguments per call and does nothing when
        ''' no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
