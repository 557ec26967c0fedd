' Defines the callback contract a WCF duplex client implements to receive batches of log entries
' and status changes pushed by the service, plus the data-contract enums published under the same
' schema namespace. The service calls OnLogEvents and OnStatusChangeEvents on the client's
' callback object. Both are one-way, so the service does not wait for the client's handler and
' gets no reply or fault from it. Each enum's contract name and namespace are fixed by its
' attribute, and its values travel by member name. Renaming an enum type therefore leaves the wire
' format unchanged, but renaming a member changes it.
Imports System.ServiceModel
Imports System.Runtime.Serialization


''' <summary>
''' An implementing class receives calls arriving on the service's callback channel. Both members
''' are Subs because one-way operations cannot return a value or pass anything back ByRef.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")> _
Public Interface IActEnterprisePublicAPI_ExtCallback
    
    ''' <summary>
    ''' The dispatcher routes incoming messages by this Action URI, so it must equal the service's
    ''' action string character for character. One call delivers an array, so several entries can
    ''' arrive in one message, and nothing here rules out an empty array.
    ''' </summary>
    <OperationContractAttribute(IsOneWay:=true, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/OnLogEvents")> _
    Sub OnLogEvents(ByVal logEvent() As LogValueExt)
    
    ''' <summary>
    ''' The Action is written as two literals joined with &amp;, which the compiler folds into one
    ''' constant. The joined text must still match the service's action exactly, so an edit has to
    ''' keep both halves consistent.
    ''' </summary>
    <OperationContractAttribute(IsOneWay:=true, Action:="http://www.accesscontrol.ie/ActEnterprise/IActEnterprisePublicAPI_Ext/OnStatusChangeEv"& _ 
        "ents")> _
    Sub OnStatusChangeEvents(ByVal statusEvents() As StatusValueExt)
End Interface

'''<summary>
'''LogEventCategory
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<FlagsAttribute()> _
<DataContractAttribute(Name:="LogEventCategory", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Enum LogEventCategory As UInteger
    
    ''' <summary>
    ''' Bit-flag category mask on a UInteger: each single category is its own power of two, so
    ''' categories combine with Or and are tested with And. None is zero, so (mask And None) is
    ''' always zero and HasFlag(None) is always True. Test against a non-zero member instead.
    ''' </summary>
    <EnumMember()> _
    None = 0
    
    <EnumMember()> _
    AccessGranted = 1
    
    <EnumMember()> _
    AccessDenied = 2
    
    <EnumMember()> _
    Alarm = 4
    
    <EnumMember()> _
    Door = 8
    
    <EnumMember()> _
    [Operator] = 16
    
    <EnumMember()> _
    System = 32
    
    <EnumMember()> _
    SpcPanel = 64
    
    ''' <summary>
    ''' No member names bit 128 on its own. The single bits resume at 256, 512 and 1024.
    ''' </summary>
    <EnumMember()> _
    Entry = 256
    
    <EnumMember()> _
    [Exit] = 512
    
    <EnumMember()> _
    Manual = 1024
    
    ''' <summary>
    ''' PC is bit 15. Bits 2048 through 16384 have no single member of their own.
    ''' </summary>
    <EnumMember()> _
    PC = 32768
    
    ''' <summary>
    ''' User is a composite rather than a bit of its own: 3 = 1 Or 2. (mask And User) &lt;&gt; 0
    ''' holds when either AccessGranted or AccessDenied is set.
    ''' </summary>
    <EnumMember()> _
    User = 3
    
    ''' <summary>
    ''' Normal is 15 = 1 Or 2 Or 4 Or 8, meaning AccessGranted, AccessDenied, Alarm and Door
    ''' together. It therefore contains all of User.
    ''' </summary>
    <EnumMember()> _
    Normal = 15
    
    ''' <summary>
    ''' Other is 30960 = 16 + 32 + 64 + 128 + 2048 + 4096 + 8192 + 16384, which is Operator Or
    ''' System Or SpcPanel Or Undefined. It shares no bits with Normal: Normal Or Other = 30975,
    ''' which still leaves out Entry, Exit, Manual and PC (256 + 512 + 1024 + 32768).
    ''' </summary>
    <EnumMember()> _
    Other = 30960
    
    ''' <summary>
    ''' Undefined is 30848 = 128 + 2048 + 4096 + 8192 + 16384. These are exactly the low-16 bits
    ''' that no single member names, and every one of them is also inside Other.
    ''' </summary>
    <EnumMember()> _
    Undefined = 30848
    
    ''' <summary>
    ''' All is 65535, which sets all 16 low bits, so every member above is contained in All. No
    ''' member uses the upper 16 bits of the UInteger.
    ''' </summary>
    <EnumMember()> _
    All = 65535
End Enum

'''<summary>
'''InputState
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<DataContractAttribute(Name:="InputState", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Enum InputState As Integer
    
    ''' <summary>
    ''' Plain enumeration rather than flags, with the four consecutive values 0 to 3, so one value
    ''' is held at a time. Normal is zero, so an unset Integer field of this type reads as Normal.
    ''' </summary>
    <EnumMember()> _
    Normal = 0
    
    <EnumMember()> _
    Active = 1
    
    <EnumMember()> _
    [Short] = 2
    
    <EnumMember()> _
    Disconnected = 3
End Enum

'''<summary>
'''IOModuleCommands
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<DataContractAttribute(Name:="IOModuleCommands", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Enum IOModuleCommands As Byte
    
    ''' <summary>
    ''' Byte-backed, so each command fits in a single byte. The values form two opposite pairs: 0/1
    ''' switch an output relay and 2/3 switch an input.
    ''' </summary>
    <EnumMember()> _
    OutputRelayOff = 0
    
    <EnumMember()> _
    OutputRelayOn = 1
    
    <EnumMember()> _
    InputEnable = 2
    
    <EnumMember()> _
    InputDisable = 3
End Enum

'''<summary>
'''LockFault
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<DataContractAttribute(Name:="LockFault", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Enum LockFault As Integer
    
    ''' <summary>
    ''' NoFault is zero, so a default-initialised field of this type reads as no fault. The fault
    ''' values run consecutively from 1 to 4.
    ''' </summary>
    <EnumMember()> _
    NoFault = 0
    
    <EnumMember()> _
    MBDecryptFail = 1
    
    <EnumMember()> _
    MBCommFail = 2
    
    <EnumMember()> _
    PivotStuckUp = 3
    
    <EnumMember()> _
    PivotStuckDown = 4
End Enum

'''<summary>
'''LogEventType
'''</summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")> _
<DataContractAttribute(Name:="LogEventType", [Namespace]:="http://schemas.accesscontrol.ie/ActEnterprise")> _
Public Enum LogEventType As UShort
    
    ''' <summary>
    ''' UShort-backed code list that is not contiguous. There are no members for 101, 181 to 188,
    ''' 232 to 255, 260 to 499, 531 to 549 or 555 to 569. A code cannot be validated by a range
    ''' check alone; use [Enum].IsDefined or an explicit Select Case. Values travel by member name,
    ''' so a code with no member here cannot be serialized through this contract.
    ''' </summary>
    <EnumMember()> _
    EVT_NOACTION = 0
    
    <EnumMember()> _
    EVT_READ2 = 1
    
    <EnumMember()> _
    EVT_READ1 = 2
    
    <EnumMember()> _
    EVT_READERR = 3
    
    <EnumMember()> _
    EVT_RANGE = 4
    
    <EnumMember()> _
    EVT_PININ = 5
    
    <EnumMember()> _
    EVT_PINOUT = 6
    
    <EnumMember()> _
    EVT_TAMPER = 7
    
    <EnumMember()> _
    EVT_RESET = 8
    
    <EnumMember()> _
    EVT_POWERUP = 9
    
    <EnumMember()> _
    EVT_MAINS = 10
    
    <EnumMember()> _
    EVT_BUTTON = 11
    
    <EnumMember()> _
    EVT_OPEN = 12
    
    <EnumMember()> _
    EVT_CLOSED = 13
    
    <EnumMember()> _
    EVT_AJAR = 14
    
    <EnumMember()> _
    EVT_FORCED = 15
    
    <EnumMember()> _
    EVT_READ = 16
    
    <EnumMember()> _
    EVT_INFO = 17
    
    <EnumMember()> _
    EVT_UNKNOWN = 18
    
    <EnumMember()> _
    EVT_BADISSUE = 19
    
    <EnumMember()> _
    EVT_NOTAMPER = 20
    
    <EnumMember()> _
    EVT_READPWR = 21
    
    <EnumMember()> _
    EVT_MAINS_RESTORE = 22
    
    <EnumMember()> _
    EVT_AUX_CLOSED = 23
    
    <EnumMember()> _
    EVT_AUX_OPEN = 24
    
    <EnumMember()> _
    EVT_FUSEOK = 25
    
    <EnumMember()> _
    EVT_FUSEBLOWN = 26
    
    <EnumMember()> _
    EVT_PINTMO = 27
    
    <EnumMember()> _
    EVT_HISTORIC = 28
    
    <EnumMember()> _
    EVT_NOTPROG = 29
    
    <EnumMember()> _
    EVT_SPARE30 = 30
    
    <EnumMember()> _
    EVT_INTERLOCK = 31
    
    <EnumMember()> _
    EVT_IOM_OP_ON = 32
    
    <EnumMember()> _
    EVT_IOM_OP_OFF = 33
    
    <EnumMember()> _
    EVT_IOM_IP_ACTIVE = 34
    
    <EnumMember()> _
    EVT_IOM_IP_NORM = 35
    
    <EnumMember()> _
    EVT_IOM_IP_SHORT = 36
    
    <EnumMember()> _
    EVT_IOM_IP_DISCON = 37
    
    <EnumMember()> _
    EVT_IOM_IP_ENABLE = 38
    
    <EnumMember()> _
    EVT_IOM_IP_DISABLE = 39
    
    ''' <summary>
    ''' Members with SPARE or DONOTUSE names are still marked EnumMember, so they serialize and
    ''' deserialize like any other code.
    ''' </summary>
    <EnumMember()> _
    EVT_DONOTUSE40 = 40
    
    <EnumMember()> _
    EVT_DONOTUSE41 = 41
    
    <EnumMember()> _
    EVT_IOM_IP_ALARM = 42
    
    <EnumMember()> _
    EVT_BATTLOW = 43
    
    <EnumMember()> _
    EVT_BATTOK = 44
    
    <EnumMember()> _
    EVT_READERFUSEBLOWN = 45
    
    <EnumMember()> _
    EVT_READERFUSEOK = 46
    
    <EnumMember()> _
    EVT_SPARE47 = 47
    
    <EnumMember()> _
    EVT_MENU = 48
    
    <EnumMember()> _
    EVT_SPARE49 = 49
    
    <EnumMember()> _
    EVT_GRANTED1 = 50
    
    <EnumMember()> _
    EVT_DENIED1 = 51
    
    <EnumMember()> _
    EVT_GRANTED2 = 52
    
    <EnumMember()> _
    EVT_DENIED2 = 53
    
    <EnumMember()> _
    EVT_BADSITE = 54
    
    <EnumMember()> _
    EVT_UNRECOG = 55
    
    <EnumMember()> _
    EVT_BADTIME = 56
    
    <EnumMember()> _
    EVT_BADPIN = 57
    
    <EnumMember()> _
    EVT_DURESS = 58
    
    <EnumMember()> _
    EVT_TIMESET = 59
    
    <EnumMember()> _
    EVT_OFFLINE = 60
    
    <EnumMember()> _
    EVT_ONLINE = 61
    
    <EnumMember()> _
    EVT_DEFAULTED = 62
    
    <EnumMember()> _
    EVT_LOGRESET = 63
    
    <EnumMember()> _
    EVT_NORMAL = 64
    
    <EnumMember()> _
    EVT_LOCKED = 65
    
    <EnumMember()> _
    EVT_UNLOCKED = 66
    
    <EnumMember()> _
    EVT_NOTSPARE67 = 67
    
    <EnumMember()> _
    EVT_FIREDOOR = 68
    
    <EnumMember()> _
    EVT_ANTIPASS = 69
    
    <EnumMember()> _
    EVT_LOGIN = 70
    
    <EnumMember()> _
    EVT_LOGOUT = 71
    
    <EnumMember()> _
    EVT_MRESET = 72
    
    <EnumMember()> _
    EVT_APRESET = 73
    
    <EnumMember()> _
    EVT_SPARE74 = 74
    
    <EnumMember()> _
    EVT_SPARE75 = 75
    
    <EnumMember()> _
    EVT_USERLIMIT = 76
    
    <EnumMember()> _
    EVT_NOTVALID = 77
    
    <EnumMember()> _
    EVT_PASS = 78
    
    <EnumMember()> _
    EVT_ANTIPASS_IN = 79
    
    <EnumMember()> _
    EVT_ANTIPASS_OUT = 80
    
    <EnumMember()> _
    EVT_LOGOVERFLOW = 81
    
    <EnumMember()> _
    EVT_DOOR_DISARM = 82
    
    <EnumMember()> _
    EVT_DOOR_ARM = 83
    
    <EnumMember()> _
    EVT_IO_OFFLINE = 84
    
    <EnumMember()> _
    EVT_IO_ONLINE = 85
    
    <EnumMember()> _
    EVT_RANDOMDENIED1 = 86
    
    <EnumMember()> _
    EVT_RANDOMDENIED2 = 87
    
    <EnumMember()> _
    EVT_RANDOMGRANTED = 88
    
    <EnumMember()> _
    EVT_TWINDENIED1 = 89
    
    <EnumMember()> _
    EVT_TWINDENIED2 = 90
    
    <EnumMember()> _
    EVT_CLOCKIN = 91
    
    <EnumMember()> _
    EVT_CLOCKOUT = 92
    
    <EnumMember()> _
    EVT_DENIED_AREA = 93
    
    <EnumMember()> _
    EVT_DENIED_AREAGRP = 94
    
    <EnumMember()> _
    EVT_COUNTAREA_RESET = 95
    
    <EnumMember()> _
    EVT_LREAD = 96
    
    <EnumMember()> _
    EVT_INPUT = 97
    
    <EnumMember()> _
    EVT_BUTTONUP = 98
    
    <EnumMember()> _
    EVT_COMMAND = 99
    
    <EnumMember()> _
    EVT_KEYPAD = 100
    
    ''' <summary>
    ''' The value 101 is skipped between EVT_KEYPAD and this member.
    ''' </summary>
    <EnumMember()> _
    EVT_MINUTE = 102
    
    <EnumMember()> _
    EVT_KEYPAD_IN = 103
    
    <EnumMember()> _
    EVT_KEYPAD_OUT = 104
    
    <EnumMember()> _
    EVT_IOM_COMMAND = 105
    
    <EnumMember()> _
    EVT_CEN_SAT_ESTAB = 106
    
    <EnumMember()> _
    EVT_CEN_SAT_LOST = 107
    
    <EnumMember()> _
    EVT_DENIED1_INTERNAL = 108
    
    <EnumMember()> _
    EVT_DENIED2_INTERNAL = 109
    
    <EnumMember()> _
    EVT_EXT_FLASH_READY = 110
    
    <EnumMember()> _
    EVT_BREAKGLASS = 111
    
    <EnumMember()> _
    EVT_V_SUPPLY_OK = 112
    
    <EnumMember()> _
    EVT_V_SUPPLY_WARN = 113
    
    <EnumMember()> _
    EVT_DR_SUPPLY_V = 114
    
    <EnumMember()> _
    EVT_IOM_SUPPLY_V = 115
    
    <EnumMember()> _
    EVT_MEM_FAIL = 116
    
    <EnumMember()> _
    EVT_DR_CACHE_CHALLENGE = 117
    
    <EnumMember()> _
    EVT_WHITELIST_CHECKSUM = 118
    
    <EnumMember()> _
    EVT_DS_GRANT_WHITE = 119
    
    <EnumMember()> _
    EVT_DS_EXIT_WHITE = 120
    
    ''' <summary>
    ''' 121 to 127 fill every value left before 128, so this part of the list has no gaps.
    ''' </summary>
    <EnumMember()> _
    RFU12 = 121
    
    <EnumMember()> _
    RFU13 = 122
    
    <EnumMember()> _
    RFU14 = 123
    
    <EnumMember()> _
    RFU15 = 124
    
    <EnumMember()> _
    RFU16 = 125
    
    <EnumMember()> _
    RFU17 = 126
    
    <EnumMember()> _
    RFU18 = 127
    
    ''' <summary>
    ''' The PC_ prefix runs unbroken from 128 to 143. Later PC_ codes (159 to 164, 168, 179, 180 and
    ''' 222) are interleaved with codes without the prefix. Neither the prefix nor a test for values
    ''' of 128 or more separates the two groups.
    ''' </summary>
    <EnumMember()> _
    PC_EVT_START = 128
    
    <EnumMember()> _
    PC_EVT_EXIT = 129
    
    <EnumMember()> _
    PC_EVT_OFFLINE = 130
    
    <EnumMember()> _
    PC_EVT_ONLINE = 131
    
    <EnumMember()> _
    PC_EVT_NWFAIL = 132
    
    <EnumMember()> _
    PC_EVT_MRESET = 133
    
    <EnumMember()> _
    PC_EVT_APRESET = 134
    
    <EnumMember()> _
    PC_EVT_DOWNLOADED = 135
    
    <EnumMember()> _
    PC_EVT_DLDFAIL = 136
    
    <EnumMember()> _
    PC_EVT_ACKNOWLEDGE = 137
    
    <EnumMember()> _
    PC_EVT_NEWDB_CREATED = 138
    
    <EnumMember()> _
    PC_EVT_FW_UPDT_SUCCD = 139
    
    <EnumMember()> _
    PC_EVT_FW_UPDT_FAILD = 140
    
    <EnumMember()> _
    PC_EVT_UPLOADFAIL = 141
    
    <EnumMember()> _
    PC_EVT_UPLOADED = 142
    
    <EnumMember()> _
    PC_EVT_COMMS_TIMEOUT = 143
    
    ''' <summary>
    ''' Despite its name, this member sits mid-list, and members up to 582 follow it. Comparing a
    ''' code against it does not give the enum's largest value.
    ''' </summary>
    <EnumMember()> _
    LAST_EVENT_NUMBER = 144
    
    <EnumMember()> _
    EVT_BATTERY_INSERT = 145
    
    <EnumMember()> _
    EVT_RFCOMMS_FAIL = 146
    
    <EnumMember()> _
    EVT_LOCK_FAULT = 147
    
    <EnumMember()> _
    EVT_LOCK_FAULT_CLEAR = 148
    
    <EnumMember()> _
    EVT_HANDLE_HELD = 149
    
    <EnumMember()> _
    EVT_CLONED_CARD = 150
    
    <EnumMember()> _
    EVT_USB_CONNECT = 151
    
    <EnumMember()> _
    EVT_USB_DISCONNECT = 152
    
    <EnumMember()> _
    EVT_GRANT_WHITE = 153
    
    <EnumMember()> _
    EVT_GRANT_UNKN_WHITE = 154
    
    <EnumMember()> _
    EVT_GRANT_UNKN_CARD = 155
    
    <EnumMember()> _
    EVT_RFCOMMS_RESTORE = 156
    
    <EnumMember()> _
    EVT_BATTERY_CRITICAL = 157
    
    <EnumMember()> _
    EVT_BATTERY_FAIL = 158
    
    <EnumMember()> _
    PC_EVT_ACTONTIME_SERVICE_DOWN = 159
    
    <EnumMember()> _
    PC_EVT_ACTONTIME_SERVICE_UP = 160
    
    <EnumMember()> _
    PC_EVT_DBUSER_LOCK = 161
    
    <EnumMember()> _
    PC_EVT_DBUSER_UNLOCK = 162
    
    <EnumMember()> _
    PC_EVT_DBUSER_PASS = 163
    
    <EnumMember()> _
    PC_EVT_DBUSER_NORMALISE = 164
    
    <EnumMember()> _
    EVT_UNLOCK_ON_EXIT = 165
    
    <EnumMember()> _
    EVT_UNLOCK_ON_EXIT_NORMALIZED = 166
    
    <EnumMember()> _
    EVT_ELOCK_EGRESS = 167
    
    <EnumMember()> _
    PC_EVT_ACTONTIME_PUNCH_SKIPPED = 168
    
    <EnumMember()> _
    EVT_VISITOR_GRANTED = 169
    
    <EnumMember()> _
    EVT_VISITOR_EXIT_GRANTED = 170
    
    <EnumMember()> _
    EVT_PIN_ENTRY = 171
    
    <EnumMember()> _
    EVT_RENTAL_EXPIRED = 172
    
    <EnumMember()> _
    EVT_RENTAL_CANCELLED = 173
    
    <EnumMember()> _
    EVT_RENTAL_USED = 174
    
    <EnumMember()> _
    EVT_ANPR_IN = 175
    
    <EnumMember()> _
    EVT_ANPR_OUT = 176
    
    <EnumMember()> _
    EVT_RENTAL_INVALIDATED = 177
    
    <EnumMember()> _
    EVT_RENTAL_ISSUED = 178
    
    <EnumMember()> _
    PC_EVT_ACTONTIME_ERROR = 179
    
    <EnumMember()> _
    PC_EVT_ACTONTIME_INFO = 180
    
    ''' <summary>
    ''' Values jump from 180 to 189 here. 181 to 188 have no members.
    ''' </summary>
    <EnumMember()> _
    EVT_DENIED_LOCKDOWN = 189
    
    <EnumMember()> _
    EVT_LOCKDOWN = 190
    
    <EnumMember()> _
    EVT_CLEAR_LOCKDOWN = 191
    
    <EnumMember()> _
    EVT_OSDP_READER_TAMPER_ACTIVE = 192
    
    <EnumMember()> _
    EVT_OSDP_READER_TAMPER_CLEARED = 193
    
    <EnumMember()> _
    EVT_OSDP_READER_OFFLINE = 194
    
    <EnumMember()> _
    EVT_OSDP_READER_ONLINE = 195
    
    <EnumMember()> _
    EVT_OSDP_READER_ADDRESS_CONFLICT = 196
    
    <EnumMember()> _
    EVT_OSDP_NEW_READER_DETECTED = 197
    
    <EnumMember()> _
    EVT_OSDP_READER_TOO_MANY = 198
    
    <EnumMember()> _
    EVT_APERIO_HUB_OFFLINE = 199
    
    <EnumMember()> _
    EVT_APERIO_HUB_ONLINE = 200
    
    <EnumMember()> _
    EVT_OSDP_READER_ENCRYPTION_FAILURE = 201
    
    <EnumMember()> _
    EVT_EXIT_WHITE = 202
    
    <EnumMember()> _
    EVT_EXIT_UNKN_WHITE = 203
    
    <EnumMember()> _
    EVT_COMMAND_FAILED = 204
    
    <EnumMember()> _
    EVT_DENIED_USER_SUSPENDED = 205
    
    <EnumMember()> _
    EVT_OSDP_READER_ENC_NOT_SUPPORTED = 206
    
    <EnumMember()> _
    EVT_OSDP_READER_ENC_REQUIRED = 207
    
    <EnumMember()> _
    EVT_OSDP_READER_ENCRYPTED = 208
    
    <EnumMember()> _
    EVT_DENY_ACCESS_WHITE = 209
    
    <EnumMember()> _
    EVT_DENY_EXIT_WHITE = 210
    
    <EnumMember()> _
    EVT_DENY_GRANT_UNKN_WHITE = 211
    
    <EnumMember()> _
    EVT_DENY_EXIT_UNKN_WHITE = 212
    
    <EnumMember()> _
    EVT_DEADBOLT_SECURED = 213
    
    <EnumMember()> _
    EVT_DEADBOLT_WITHDRAWN = 214
    
    <EnumMember()> _
    EVT_DEADBOLT_NOT_WITHDRAWN = 215
    
    <EnumMember()> _
    EVT_DEADBOLT_NOT_SECURED = 216
    
    <EnumMember()> _
    EVT_OSDP_ADDR_CHANGE_FAIL = 217
    
    <EnumMember()> _
    EVT_DOOR_REQUEST_TO_ARM = 218
    
    <EnumMember()> _
    EVT_DOOR_REQUEST_TO_DISARM = 219
    
    <EnumMember()> _
    EVT_DOOR_ARM_DISARM_FAILED = 220
    
    <EnumMember()> _
    EVT_DOOR_ALARM_CLEARED = 221
    
    <EnumMember()> _
    PC_EVT_DBUSER_CLEAR_ALARM = 222
    
    <EnumMember()> _
    EVT_SPARE_R = 223
    
    <EnumMember()> _
    EVT_SPARE_S = 224
    
    <EnumMember()> _
    EVT_SPARE_T = 225
    
    <EnumMember()> _
    EVT_SPARE_U = 226
    
    <EnumMember()> _
    EVT_SPARE_V = 227
    
    <EnumMember()> _
    EVT_SPARE_W = 228
    
    <EnumMember()> _
    EVT_SPARE_X = 229
    
    <EnumMember()> _
    EVT_SPARE_Y = 230
    
    <EnumMember()> _
    EVT_SPARE_Z = 231
    
    ''' <summary>
    ''' Values jump from 231 to 256. From here on, codes no longer fit in a byte, which the UShort
    ''' base type allows.
    ''' </summary>
    <EnumMember()> _
    EVT_LOCKDOWN_ISSUED = 256
    
    <EnumMember()> _
    EVT_CLEAR_LOCKDOWN_ISSUED = 257
    
    <EnumMember()> _
    EVT_GENERAL_ERROR_ON_CONTROLLER = 258
    
    <EnumMember()> _
    EVT_RULE_TRIGGERED = 259
    
    ''' <summary>
    ''' 500 to 530 form one consecutive run sharing the EVT_SPC_ prefix, so the range test 500 to
    ''' 530 selects exactly this group.
    ''' </summary>
    <EnumMember()> _
    EVT_SPC_ALARM = 500
    
    <EnumMember()> _
    EVT_SPC_GLASSBREAK = 501
    
    <EnumMember()> _
    EVT_SPC_SEISMIC = 502
    
    <EnumMember()> _
    EVT_SPC_FAULT = 503
    
    <EnumMember()> _
    EVT_SPC_PANIC = 504
    
    <EnumMember()> _
    EVT_SPC_HOLDUP = 505
    
    <EnumMember()> _
    EVT_SPC_MEDIC = 506
    
    <EnumMember()> _
    EVT_SPC_WATER = 507
    
    <EnumMember()> _
    EVT_SPC_HEAT = 508
    
    <EnumMember()> _
    EVT_SPC_FRIDGE = 509
    
    <EnumMember()> _
    EVT_SPC_GAS = 510
    
    <EnumMember()> _
    EVT_SPC_SPRINKLER = 511
    
    <EnumMember()> _
    EVT_SPC_CO = 512
    
    <EnumMember()> _
    EVT_SPC_FIRE = 513
    
    <EnumMember()> _
    EVT_SPC_TECH = 514
    
    <EnumMember()> _
    EVT_SPC_RESTORE = 515
    
    <EnumMember()> _
    EVT_SPC_TAMPER = 516
    
    <EnumMember()> _
    EVT_SPC_TAMPER_RESTORE = 517
    
    <EnumMember()> _
    EVT_SPC_INHIBIT = 518
    
    <EnumMember()> _
    EVT_SPC_DEINHIBIT = 519
    
    <EnumMember()> _
    EVT_SPC_ISOLATE = 520
    
    <EnumMember()> _
    EVT_SPC_DEISOLATE = 521
    
    <EnumMember()> _
    EVT_SPC_AREA_UNSET = 522
    
    <EnumMember()> _
    EVT_SPC_PARTSET_A = 523
    
    <EnumMember()> _
    EVT_SPC_PARTSET_B = 524
    
    <EnumMember()> _
    EVT_SPC_AREA_FULLSET = 525
    
    <EnumMember()> _
    EVT_SPC_FAIL_TO_SET = 526
    
    <EnumMember()> _
    EVT_SPC_PANEL_FULLSET = 527
    
    <EnumMember()> _
    EVT_SPC_PANEL_UNSET = 528
    
    <EnumMember()> _
    EVT_SPC_ZONE_OPEN = 529
    
    <EnumMember()> _
    EVT_SPC_ZONE_CLOSED = 530
    
    ''' <summary>
    ''' 550 to 554 are a separate consecutive run sharing the EVT_USAGE_LIMIT prefix. 531 to 549
    ''' have no members.
    ''' </summary>
    <EnumMember()> _
    EVT_USAGE_LIMIT_HIT_DISABLED = 550
    
    <EnumMember()> _
    EVT_USAGE_LIMIT_HIT_INVALIDATED = 551
    
    <EnumMember()> _
    EVT_USAGE_LIMIT_HIT_WARNING = 552
    
    <EnumMember()> _
    EVT_USAGE_LIMITS_RESET = 553
    
    <EnumMember()> _
    EVT_USAGE_LIMIT_MANUAL_OVERRIDE = 554
    
    ''' <summary>
    ''' 570 stands alone before 571 to 579, a consecutive run whose names share one prefix. 555 to
    ''' 569 have no members.
    ''' </summary>
    <EnumMember()> _
    EVT_RANDOM_CHALLENGE_DENIAL = 570
    
    <EnumMember()> _
    EVT_KONE_DISCONNECTED = 571
    
    <EnumMember()> _
    EVT_KONE_RESPONSE_ERROR = 572
    
    <EnumMember()> _
    EVT_KONE_ELEVATOR_REQUEST = 573
    
    <EnumMember()> _
    EVT_KONE_DESTINATION_CALL = 574
    
    <EnumMember()> _
    EVT_KONE_CONNECTED = 575
    
    <EnumMember()> _
    EVT_KONE_NO_ACCESS_DEFINED = 576
    
    <EnumMember()> _
    EVT_KONE_ACCESS_DENIED_FOR_PANEL = 577
    
    <EnumMember()> _
    EVT_KONE_RESPONSE_SWITCH = 578
    
    <EnumMember()> _
    EVT_KONE_TIMEZONE_SWITCH = 579
    
    ''' <summary>
    ''' 580 to 582 close the list. 582 is the largest code, well within the UShort limit of 65535.
    ''' </summary>
    <EnumMember()> _
    EVT_SPARE_X1 = 580
    
    <EnumMember()> _
    EVT_SPARE_Y1 = 581
    
    <EnumMember()> _
    EVT_SPARE_Z1 = 582
End Enum
