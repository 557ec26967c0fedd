''' <summary>
''' Bit flags for extra card kinds, one bit each within a byte; AllTypes is 15, the OR of all four
''' bits (1+2+4+8), so members combine freely.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="ExtraCardType", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
<Flags()>
Public Enum ExtraCardType As Byte
    <System.Runtime.Serialization.EnumMember()> Card3 = 1
    <System.Runtime.Serialization.EnumMember()> Card4 = 2
    <System.Runtime.Serialization.EnumMember()> Card5 = 4
    <System.Runtime.Serialization.EnumMember()> OneToOne = 8

    <System.Runtime.Serialization.EnumMember()> AllTypes = 15
End Enum
