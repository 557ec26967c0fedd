' Lists the commands a door can be told to queue, stored in one byte and serialized by member name
' in the shared schema namespace. Values fall in blocks: 0 to 12 for basic door actions, 48 to 54
' and 61 for the DS200/DS100 card and flash commands, 93 to 95 for OSDP discovery, and 97 to 99
' for arm, disarm and clear alarm.
Imports System.Runtime.Serialization

''' <summary>
''' Option for Doors which the user can specify to queue in the SCP
''' </summary>
''' <remarks></remarks>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="DoorCommands", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum DoorCommands As Byte
    ''' <summary>
    ''' Normalize is 0, the value of an unset field; each unvalued member after it adds one, so
    ''' AVISGrant is 12.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> Normalize
    <System.Runtime.Serialization.EnumMember()> ActivateRelay
    <System.Runtime.Serialization.EnumMember()> LockDoor
    <System.Runtime.Serialization.EnumMember()> UnlockDoor
    <System.Runtime.Serialization.EnumMember()> OutputOn
    <System.Runtime.Serialization.EnumMember()> OutputOff
    <System.Runtime.Serialization.EnumMember()> ActivateOutput
    <System.Runtime.Serialization.EnumMember()> TimedActivateRelay
    <System.Runtime.Serialization.EnumMember()> RandomChallengeEntry
    <System.Runtime.Serialization.EnumMember()> RandomChallengeExit
    <System.Runtime.Serialization.EnumMember()> RandomChallengeOff
    <System.Runtime.Serialization.EnumMember()> RequestStartTests
    <System.Runtime.Serialization.EnumMember()> AVISGrant
    ''' <summary>
    ''' The explicit 48 restarts the count, so the next six members take 49 to 54.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> CaptureCard = 48 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> GetSignature 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> GetCardData 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> StartFlashUpdate 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> EndFlashUpdate 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> FlashSRecordData 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> FlashRawData 'DS200, DS100
    ''' <summary>
    ''' Jumps to 61, leaving 55 to 60 unused.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> FindDoorNumber = 61 'DS200, DS100
    ''' <summary>
    ''' Numbering resumes at 93 and runs to 95; 96 is skipped because ArmDoor is set to 97.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> OSDPStartReaderDiscovery = 93
    <System.Runtime.Serialization.EnumMember()> OSDPPollReaderDiscovery
    <System.Runtime.Serialization.EnumMember()> OSDPGetResultsDiscovery
    <System.Runtime.Serialization.EnumMember()> ArmDoor = 97
    <System.Runtime.Serialization.EnumMember()> DisarmDoor
    ''' <summary>
    ''' ClearAlarm takes 99, so a member added after it becomes 100; the Byte base type caps values
    ''' at 255.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> ClearAlarm
    'add new commands underneath the latest
End Enum
