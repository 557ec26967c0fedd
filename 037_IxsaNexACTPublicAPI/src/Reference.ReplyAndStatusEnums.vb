' Declares four enumerations that are exchanged with a service as data contracts, so their names
' must match what the service expects. Each member has EnumMemberAttribute without a Value, so the
' serializer writes the member's name rather than its number. Renaming a member therefore changes
' its serialized form, while the numeric values matter only inside the program.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.Serialization


''' <summary>
''' Stored as Byte, so any new value must stay within 0 to 255. Its contract namespace differs from
''' the other three enums, and both name and namespace must match the service's contract for
''' deserialization to succeed.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="ReplyCode", [Namespace]:="http://schemas.datacontract.org/2004/07/ActEnterprise.Common")>  _
Public Enum ReplyCode As Byte
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    OK = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Ack = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Pause = 2
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Retransmit = 3
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Busy = 4
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Abandon = 5
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    GeneralError_Abandon = 6
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Cough = 7
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NoReplyReceived = 8
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    InvalidChecksum = 9
    
    ''' <summary>
    ''' A member added here must also be known to the service, because the data contract serializer
    ''' rejects enum names it does not recognise.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Duplicate = 10
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="SignalQuality", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>  _
Public Enum SignalQuality As Integer
    
    ''' <summary>
    ''' Unknown is the zero value, so a field of this type that was never set reads as Unknown.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Unknown = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Good = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    OK = 2
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Bad = 3
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="MemoryFailure", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>  _
Public Enum MemoryFailure As Integer
    
    ''' <summary>
    ''' NoError is the zero value, so an unset field of this type reads as no failure.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NoError = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NANDFlashFatalError = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    NANDFlashCorrupted = 2
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    MemoryCardFatalError = 3
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    InvalidMemoryCard = 4
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    MemoryCardCorrupted = 5
End Enum

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
 System.Runtime.Serialization.DataContractAttribute(Name:="UserTrackingReportType", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>  _
Public Enum UserTrackingReportType As Integer
    
    ''' <summary>
    ''' Muster is the zero value and so is what an unset field of this type holds.
    ''' </summary>
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    Muster = 0
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    LastEntry = 1
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    LastEntryOrExit = 2
    
    <System.Runtime.Serialization.EnumMemberAttribute()>  _
    LastLocation = 3
End Enum
