''' <summary>
''' Reports the database connection as one of seven states, numbered 0 to 6 in declaration order;
''' NoValidConnectionString is 0, so a field never assigned reads as that state rather than
''' DatabaseNotOpenedYet.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="DatabaseState", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum DatabaseState As Integer
    <System.Runtime.Serialization.EnumMember()> NoValidConnectionString
    <System.Runtime.Serialization.EnumMember()> DatabaseClosed
    <System.Runtime.Serialization.EnumMember()> DatabaseOpenOK
    <System.Runtime.Serialization.EnumMember()> CannotContactDatabase
    <System.Runtime.Serialization.EnumMember()> DatabaseOpenOKButEmpty
    <System.Runtime.Serialization.EnumMember()> DatabaseUpdateFailed
    <System.Runtime.Serialization.EnumMember()> DatabaseNotOpenedYet
End Enum
