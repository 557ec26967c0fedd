''' <summary>
''' Option for Devices which the user can specify to queue in the SCP
''' </summary>
''' <remarks></remarks>
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")>
<System.Runtime.Serialization.DataContractAttribute(Name:="DeviceCommands", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")>
Public Enum DeviceCommands As Byte
    ''' <summary>
    ''' Members are written by name in data-contract messages, so renaming one breaks agreement with
    ''' the server. Unnumbered members count on from the one above, here 0 to 6. Inserting a member
    ''' mid-block shifts every later number up to the next explicit value. The type is Byte, so no
    ''' value may exceed 255.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> NormalizeDoors 'All Doors
    <System.Runtime.Serialization.EnumMember()> ActivateDoorRelays 'All Doors
    <System.Runtime.Serialization.EnumMember()> LockDoors 'All Doors
    <System.Runtime.Serialization.EnumMember()> UnlockDoors 'All Doors
    <System.Runtime.Serialization.EnumMember()> OutputsOn 'All IOMs
    <System.Runtime.Serialization.EnumMember()> OutputsOff 'All IOMs
    <System.Runtime.Serialization.EnumMember()> ActivateOutputs 'All IOMs force all Ios to activate state
    ''' <summary>
    ''' Explicit numbers start new groups: 32 to 36 here, then 48 to 54, 61 to 73, 80 to 86 and 90
    ''' to 96.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> ClearAntipassback = 32  'Governs all Devices
    <System.Runtime.Serialization.EnumMember()> ClearMuster 'Governs all Devices
    <System.Runtime.Serialization.EnumMember()> SetTracking 'Governs all Devices
    <System.Runtime.Serialization.EnumMember()> Lockdown 'Governs Door devices
    <System.Runtime.Serialization.EnumMember()> ClearLockdown 'Governs Door devices
    <System.Runtime.Serialization.EnumMember()> CaptureCard = 48 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> GetSignature 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> GetCardData 'DS200, DS100
    ''' <summary>
    ''' FlashSRecordData is 52 and EndFlashUpdate 53 here, the reverse of DoorCommands, so the same
    ''' name does not carry the same number in both lists.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> StartFlashUpdate 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> FlashSRecordData 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> EndFlashUpdate 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> FlashRawData 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> FindDoorNumber = 61 'DS200, DS100
    <System.Runtime.Serialization.EnumMember()> ProgramDoorNumbers 'DS200, DS100 - Note* If DoorType is Not ACT-4000, this command will cycle through the number of devices and
    'Exclude the ACT-4000 doors
    <System.Runtime.Serialization.EnumMember()> SetCurrentAreaCount 'DeviceType.ACT1500 Only
    <System.Runtime.Serialization.EnumMember()> GetCurrentAreaCount 'DeviceType.ACT1500 Only
    <System.Runtime.Serialization.EnumMember()> StartRemoteDiscovery 'Determines type of devices connected to Door Module
    <System.Runtime.Serialization.EnumMember()> GetDoorDiscovery 'Gets Discovered Type Returns same results as "StartRemoteDiscovery"
    <System.Runtime.Serialization.EnumMember()> GetIOMDiscovery 'Gets the IOMDiscovery Type Returns "IOModule" if disocvered
    <System.Runtime.Serialization.EnumMember()> StartCoughMode 'Send Start Cough Mode request to ACT-1000 or ACT-2000 series DoorModule
    <System.Runtime.Serialization.EnumMember()> EndCoughMode 'Send End Cough Mode request to ACT-1000 or ACT-2000 series DoorModule
    <System.Runtime.Serialization.EnumMember()> CoughNow 'Sends a Cough Now Request to a particular ACT-2000 series device. This also triggers PAS
    <System.Runtime.Serialization.EnumMember()> GetDoorDiscovery1732 'Gets Cached Results from Door Discovery for ACT-1500 and/or IOM devices
    <System.Runtime.Serialization.EnumMember()> DeviceOutputOff 'Governs all digital Devices
    <System.Runtime.Serialization.EnumMember()> DeviceOutputOn 'Governs all digital Devices
    <System.Runtime.Serialization.EnumMember()> SetControllerAddress = 80 'Send new address SCP to Device
    <System.Runtime.Serialization.EnumMember()> SetFixedIPAddress 'Send new IP address to Device
    <System.Runtime.Serialization.EnumMember()> DHCP 'Send DHCP Command Device
    ''' <summary>
    ''' The _DEPRECATED members still hold their numbers, and removing one would renumber every
    ''' implicit member after it.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()>
    StartLockDiscovery_DEPRECATED 'Begin a Lock Discovery over a distributed Door Module
    <System.Runtime.Serialization.EnumMember()>
    EndLockDiscovery_DEPRECATED 'End a Lock Discovery over a distributed Door Module
    <System.Runtime.Serialization.EnumMember()> StartRFMacTest
    <System.Runtime.Serialization.EnumMember()>
    ClearRFTestResults_DEPRECATED
    ''' <summary>
    ''' Fixed at 90, leaving 87 to 89 unused after ClearRFTestResults_DEPRECATED (86).
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> RemoveRFPersistentConnection = 90 'Terminate persistent connection even though session hasn't expired. This command works even when a test is running
    <System.Runtime.Serialization.EnumMember()>
    PrepareRFTestResults_DEPRECATED
    <System.Runtime.Serialization.EnumMember()> EndRFMacTest
    <System.Runtime.Serialization.EnumMember()> OSDPReaderDiscovery
    <System.Runtime.Serialization.EnumMember()> AperioHubDiscovery
    <System.Runtime.Serialization.EnumMember()> AperioLockDiscovery
    ''' <summary>
    ''' Last member, 96. A new command goes after it and takes 97.
    ''' </summary>
    <System.Runtime.Serialization.EnumMember()> OSDPAddressChange
    'add new commands underneath the latest
End Enum
