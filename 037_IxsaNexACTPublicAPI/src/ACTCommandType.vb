''' <summary>
''' Says which kind of target a command addresses: None is 0, the value an unset field holds, then
''' Device 1, Door 2 and IOModule 3.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="ACTCommandType", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum ACTCommandType As Integer
    <System.Runtime.Serialization.EnumMember()> [None]
    <System.Runtime.Serialization.EnumMember()> Device
    <System.Runtime.Serialization.EnumMember()> Door
    <System.Runtime.Serialization.EnumMember()> IOModule
End Enum
