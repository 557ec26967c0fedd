' Three-way filter on enabled state: All is 0, the value an unset field takes, then EnabledOnly 1
' and DisabledOnly 2.
Imports System.Runtime.Serialization

<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<DataContractAttribute(Name:="EnabledField", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum EnabledField As Integer
    <EnumMember()> All
    <EnumMember()> EnabledOnly
    <EnumMember()> DisabledOnly
End Enum
