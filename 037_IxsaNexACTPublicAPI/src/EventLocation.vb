''' <summary>
''' Names where an event came from: NoLocation is set explicitly to 0, the default for an unset
''' field, and Door through SPCPanel follow as 1 to 5.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="EventLocation", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum EventLocation As Integer
    <System.Runtime.Serialization.EnumMember()> NoLocation = 0
    <System.Runtime.Serialization.EnumMember()> Door
    <System.Runtime.Serialization.EnumMember()> IOModule
    <System.Runtime.Serialization.EnumMember()> Controller
    <System.Runtime.Serialization.EnumMember()> PC
    <System.Runtime.Serialization.EnumMember()> SPCPanel
End Enum
