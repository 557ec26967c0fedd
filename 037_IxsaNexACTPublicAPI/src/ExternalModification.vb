''' <summary>
''' Tags the kind of modification applied to an item: DoNothing is 0, followed by Modified 1, New 2
''' and Delete 3.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="ExternalModification", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum ExternalModification As Integer
    <System.Runtime.Serialization.EnumMember()> DoNothing
    <System.Runtime.Serialization.EnumMember()> Modified
    <System.Runtime.Serialization.EnumMember()> [New]
    <System.Runtime.Serialization.EnumMember()> Delete

    ''' <summary>
    ''' Each _BUSY member equals its base member times 100; for example, Delete at 3 maps to 300.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> Modified_BUSY = 100
    <System.Runtime.Serialization.EnumMember()> New_BUSY = 200
    <System.Runtime.Serialization.EnumMember()> Delete_BUSY = 300
End Enum
