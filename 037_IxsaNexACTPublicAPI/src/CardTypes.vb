<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="CardTypes", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
<Flags()>
Public Enum CardTypes As Byte
    ''' <summary>
    ''' A flags value where each kind is one bit, so LearnedCards Or SiteCodedCards1 is 5, and
    ''' Unknown (0) means no bit set. Being a Byte, only 64 and 128 remain free.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> Unknown = 0
    <System.Runtime.Serialization.EnumMember()> LearnedCards = 1
    <System.Runtime.Serialization.EnumMember()> OneToOneCards = 2
    <System.Runtime.Serialization.EnumMember()> SiteCodedCards1 = 4
    <System.Runtime.Serialization.EnumMember()> SiteCodedCards2 = 8
    <System.Runtime.Serialization.EnumMember()> BatchCards = 16

    'the above values are sent to the server when this object is sent, the below values are all derived by recalculation
    'of the underlying SU info, should not actually be stored on the SU or pias and only sent to the clients
    <System.Runtime.Serialization.EnumMember()> ThisUserHasMultipleCards = 32
End Enum
