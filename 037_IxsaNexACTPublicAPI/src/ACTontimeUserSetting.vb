''' <summary>
''' Three-way user setting: UserGroupDefault is 0, so an unassigned field holds it, while Enabled
''' and Disabled take 1 and 2.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="ACTontimeUserSetting", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum ACTontimeUserSetting As Integer
    <System.Runtime.Serialization.EnumMember()> UserGroupDefault
    <System.Runtime.Serialization.EnumMember()> Enabled
    <System.Runtime.Serialization.EnumMember()> Disabled
End Enum
