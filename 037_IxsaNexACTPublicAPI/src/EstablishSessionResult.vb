''' <summary>
''' Outcome codes for a login attempt. Numbering starts at 1, so 0 matches no member and a field
''' left unset holds a value outside the defined results; each later member counts up by one, ending
''' with MobileAppNotLicenced at 15.
''' </summary>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="EstablishSessionResult", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum EstablishSessionResult As Integer
    <System.Runtime.Serialization.EnumMember()> SuccessfulLogin = 1
    <System.Runtime.Serialization.EnumMember()> OnlyServerClientAllowedAccess
    <System.Runtime.Serialization.EnumMember()> DBNameIsBlank
    <System.Runtime.Serialization.EnumMember()> DBNameDoesNotExist
    <System.Runtime.Serialization.EnumMember()> PasswordInvalid
    <System.Runtime.Serialization.EnumMember()> ServicePreventingAccess
    <System.Runtime.Serialization.EnumMember()> AlreadyEstablishedSession
    <System.Runtime.Serialization.EnumMember()> UnknownError
    <System.Runtime.Serialization.EnumMember()> DeniedAccess
    <System.Runtime.Serialization.EnumMember()> ClientsLicencedExceeded
    <System.Runtime.Serialization.EnumMember()> TrialPeriodEnded
    <System.Runtime.Serialization.EnumMember()> FallbackLicenceDenied
    <System.Runtime.Serialization.EnumMember()> DBUserLockedOut
    ''' <summary>
    ''' Value 14 is a second success outcome alongside SuccessfulLogin at 1, so a success check that
    ''' tests only for 1 misses it.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> SuccessfulLoginForcePwUpdate
    <System.Runtime.Serialization.EnumMember()> MobileAppNotLicenced
End Enum
