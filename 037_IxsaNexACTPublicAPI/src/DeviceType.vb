''' <summary>
''' Indicates the type of control device. Note: The ACT1500 has been separated into three choices as
''' the 8-wiegand board and 4-wiegand board can be mixed/matched within an ACT-1500 device.
''' </summary>
''' <remarks></remarks>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="DeviceType", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum DeviceType As Integer
    ''' <summary>
    ''' Unknown is 0, the default, and 1 to 7 count up from it. DS100 pins 16 to 22 and
    ''' ACTSmartController pins 28 to 31, leaving 8 to 15 and 23 to 27 unused. Adding inside a group
    ''' shifts later members up to the next explicit value.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> Unknown = 0
    <System.Runtime.Serialization.EnumMember()> ACT1000
    <System.Runtime.Serialization.EnumMember()> ACT2000
    <System.Runtime.Serialization.EnumMember()> ACT3000
    <System.Runtime.Serialization.EnumMember()> ACT4000
    <System.Runtime.Serialization.EnumMember()> ACT1500
    <System.Runtime.Serialization.EnumMember()> ACTeLock
    <System.Runtime.Serialization.EnumMember()> ACT1520e
    <System.Runtime.Serialization.EnumMember()> DS100 = 16
    <System.Runtime.Serialization.EnumMember()> DS200
    <System.Runtime.Serialization.EnumMember()> IOModule
    <System.Runtime.Serialization.EnumMember()> Lock125KHz
    <System.Runtime.Serialization.EnumMember()> LockMifare
    <System.Runtime.Serialization.EnumMember()> LockAperio
    <System.Runtime.Serialization.EnumMember()> AperioHub
    <System.Runtime.Serialization.EnumMember()> ACTSmartController = 28
    <System.Runtime.Serialization.EnumMember()> ACTSmartPinandProx
    <System.Runtime.Serialization.EnumMember()> ACTSmartPinOnly
    <System.Runtime.Serialization.EnumMember()> ACTSmartProxOnly
End Enum
