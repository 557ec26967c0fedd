' Declares the enumerations exchanged with a remote service: event message codes, device
' categories, and the field, direction and comparison selectors used for badge and card queries.
' Each enum carries a data contract name and namespace and marks every member with EnumMember, so
' the data contract serializer writes and reads member names, and the integers behind them matter
' only to local code. The types hold no state and call nothing. They meet only where code copies a
' choice from one to another, and because the filter and sort field enums number the same columns
' differently, that copy must go through member names. Under Option Strict On, an Integer reaches
' any of these types only through an explicit conversion such as CType, which does not check that
' the value is defined.
Option Strict On
Option Explicit On


Namespace PwDtuServiceReference
    
    ''' <summary>
    ''' The data contract serializer writes these members by name, not by number. Renaming a member
    ''' changes what goes over the wire, while renumbering only changes local code and integer
    ''' casts. A name from the service with no matching member here makes deserialization fail, and
    ''' so does sending an integer cast that matches no member. The Name and Namespace strings must
    ''' match the service's contract exactly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwEventMessageType", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwEventMessageType
        
        ''' <summary>
        ''' Because 0 is a defined member, a field of this type that is never assigned holds None
        ''' and still serializes. It does not fail as an undefined value would.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        None = 0
        
        ''' <summary>
        ''' Codes 1 through 7 are consecutive, and 8 to 18 are not members. CType(10,
        ''' pwEventMessageType) compiles and runs, but Enum.IsDefined returns False for the result
        ''' and the serializer cannot write it.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EVLOG_THRESHOLD_LIMIT = 1
        
        ''' <summary>
        ''' The four DATABASE_ members are exactly the values 2 to 5, so a range test of 2 to 5
        ''' selects them and nothing else. A new member placed in that range would be picked up by
        ''' such a test.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DATABASE_ADD = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DATABASE_UPDATE = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DATABASE_DELETE = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DATABASE_QUERY = 5
        
        ''' <summary>
        ''' Operator_LogOn and Operator_Logoff are the only mixed-case names here, and they
        ''' capitalize "On" and "off" differently. The serializer writes each name exactly as
        ''' spelled, capitals included, so any text comparison against the wire value must use this
        ''' same spelling.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Operator_LogOn = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Operator_Logoff = 7
        
        ''' <summary>
        ''' PROCEDURE_ISSUED stands alone at 19. Values 20 to 40 hold no member, so the next code up
        ''' is CardValidationFailed 41.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PROCEDURE_ISSUED = 19
        
        ''' <summary>
        ''' In this pair Failed takes the lower number, 41, and Passed takes 42. The
        ''' PIVClassValidation pair below runs the other way, with Passed 48 and Failed 49, so a
        ''' pass code cannot be derived from a fail code by adding or subtracting one for both
        ''' pairs.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardValidationFailed = 41
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardValidationPassed = 42
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DTU_MESSAGE = 43
        
        ''' <summary>
        ''' PIVClass members fill 44 to 49 with no gap, while PIVClassReaderMessage sits far away at
        ''' 655. A range test of 44 to 49 therefore finds every PIVClass name except that one.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassPAMMessage = 44
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassCertMgrActivated = 45
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassCertMgrRevoked = 46
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassCertMgrError = 47
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassValidationPassed = 48
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassValidationFailed = 49
        
        ''' <summary>
        ''' 655 is declared between 49 and 50. Declaration order sets no values, because every
        ''' member carries its own explicit number. The codes also have wide gaps, so a loop from
        ''' the lowest to the highest code would pass through many undefined values.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PIVClassReaderMessage = 655
        
        ''' <summary>
        ''' Enum.GetValues and Enum.GetNames order by value, not by declaration. DOWNLOAD_REQUEST 50
        ''' is therefore listed right after PIVClassValidationFailed 49, and PIVClassReaderMessage
        ''' 655 moves to between HOST_GRANT_USED 613 and INPUT_ALARM 900.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DOWNLOAD_REQUEST = 50
        
        ''' <summary>
        ''' The CHANNEL_ names take 100, 105 to 107, 109, 110 and 114. Values 101 to 104, 108 and
        ''' 111 to 113 are not members.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_COMM_BREAK = 100
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_STARTED = 105
        
        ''' <summary>
        ''' Any edit to the letters of this name changes the text the serializer sends, even though
        ''' the value 106 stays the same.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_SUCCESSFULL = 106
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_FAILED = 107
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_SIGNON_SUCCESS = 109
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_SIGNON_FAILED = 110
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CHANNEL_DISCONNECT_COMPLETE = 114
        
        ''' <summary>
        ''' PANEL_ codes run from 200 to 212. PANEL_POWER_LOSS, PANEL_TAMPER, PANEL_OFFLINE and
        ''' PANEL_LOCAL_ACCESS each have an RTN_ member 10000 higher, but PANEL_RESTART and
        ''' PANEL_BUFFER_FULL have none.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_POWER_LOSS = 200
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_TAMPER = 202
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_OFFLINE = 203
        
        ''' <summary>
        ''' 204 + 10000 = 10204 is not a member. Code that builds an RTN_ value by adding 10000 to
        ''' this code gets an undefined value that the serializer cannot write.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_RESTART = 204
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_LOCAL_ACCESS = 205
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PANEL_BUFFER_FULL = 212
        
        ''' <summary>
        ''' SUBPANEL_ codes fill 300 to 306 with no gap. Only SUBPANEL_BATTERY_LOW 301 has an RTN_
        ''' member, 10301.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_POWER_LOSS = 300
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_BATTERY_LOW = 301
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_TAMPER_ALARM = 302
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_OFFLINE = 303
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_COMMS_DISABLED = 304
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_INVALID_ID = 305
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SUBPANEL_CMD_LONG = 306
        
        ''' <summary>
        ''' The 400 block is dense from UNKNOWN_CARD 400 to ANTIPASSBACK_VIOLATION 419, twenty
        ''' consecutive members. Above that it is sparse: 423, 426, 429, 435, 436, 448 and 451.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UNKNOWN_CARD = 400
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        VOID_CARD = 401
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EXPIRED_CARD = 402
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CARD_TRACE = 403
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_DENY = 404
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RESTRICT_READER = 405
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LOSTCARD_ATTEMPT = 406
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        STOLEN_ATTEMPT = 407
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        UNACCT_ATTEMPT = 408
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        DEACT_ATTEMPT = 409
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        TERMINATED_ATTEMPT = 410
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_CARD_TIMEZONE = 411
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_READER_TIMEZONE = 412
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_PIN = 413
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_FACILITY_CODE = 414
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_ISSUE = 415
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_TO = 416
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_INXIT = 417
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INVALID_THREAT = 418
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ANTIPASSBACK_VIOLATION = 419
        
        ''' <summary>
        ''' RDR_ names do not share one hundreds block: RDR_LOCKED_ATTEMPT is 423,
        ''' RDR_UNLOCKED_ATTEMPT 508 and RDR_LOCKED 602. Grouping by prefix and grouping by value
        ''' therefore give different sets.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_LOCKED_ATTEMPT = 423
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_SECOND_CARD_MISSING = 426
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_USE_LIMIT = 429
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_EXIT_GRANTED = 435
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_EXIT_DENIED = 436
        
        ''' <summary>
        ''' RDR_COMM_FAIL is the only code in the 400 block with an RTN_ member, RTN_RDR_COMM_FAIL
        ''' 10448.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_COMM_FAIL = 448
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_DENY_VERIFICATION = 451
        
        ''' <summary>
        ''' The 500 block holds 500 to 504, 507, 508, and 512 to 519 except 516. LOCAL_GRANT 500 and
        ''' HOST_GRANT 501 are adjacent, but their longer variants are spread out, for example
        ''' LOCAL_GRANT_DURESS_USED 514 and HOST_GRANT_VERIFICATION 517.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LOCAL_GRANT = 500
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_GRANT = 501
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EXEC_PRIV = 502
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_TIMEDOVERRIDE_ENABLED = 503
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_TIMEDOVERRIDE_DISABLED = 504
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_TIMEDOVERRIDE_EXPIRED = 507
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_UNLOCKED_ATTEMPT = 508
        
        ''' <summary>
        ''' This name only adds a suffix to the one below it. A prefix test such as
        ''' StartsWith("SOFT_ANTIPASSBACK_VIOLATION") therefore matches both 512 and 513. Both
        ''' values are defined and both serialize.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SOFT_ANTIPASSBACK_VIOLATION_NOT_USED = 512
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        SOFT_ANTIPASSBACK_VIOLATION = 513
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LOCAL_GRANT_DURESS_USED = 514
        
        ''' <summary>
        ''' A test on the prefix LOCAL_GRANT selects four members: 500, 514, 515 and 518.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LOCAL_GRANT_DOOR_NOT_USED = 515
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_GRANT_VERIFICATION = 517
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LOCAL_GRANT_IN_PROGRESS = 518
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_GRANT_IN_PROGRESS = 519
        
        ''' <summary>
        ''' The 600 block has only four members: RDR_DISABLED 600, RDR_UNLOCKED 601, RDR_LOCKED 602
        ''' and HOST_GRANT_USED 613.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_DISABLED = 600
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_UNLOCKED = 601
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RDR_LOCKED = 602
        
        ''' <summary>
        ''' The prefix HOST_GRANT spans two blocks: HOST_GRANT 501, HOST_GRANT_VERIFICATION 517,
        ''' HOST_GRANT_IN_PROGRESS 519 and HOST_GRANT_USED 613.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        HOST_GRANT_USED = 613
        
        ''' <summary>
        ''' INPUT_ codes take 900 to 908 and 910, and 909 is not a member. Six of the eleven codes
        ''' from 900 to 911 have RTN_ members: 900 to 904 and 907.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_ALARM = 900
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_SHORT = 901
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_OPEN = 902
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_HELD_PAST_SHUNT = 903
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_TROUBLE = 904
        
        ''' <summary>
        ''' INPUT_MASKED_ENTRY_DELAY 905 and INPUT_MASKED_EXIT_DELAY 906 have no RTN_ members, so
        ''' 10905 and 10906 are undefined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_MASKED_ENTRY_DELAY = 905
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_MASKED_EXIT_DELAY = 906
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_FAULT = 907
        
        ''' <summary>
        ''' 909 lies between INPUT_STATUS_UNKNOWN 908 and INPUT_DISCONNECTED 910 and is not a
        ''' member, so a loop over 900 to 911 meets an undefined value there.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_STATUS_UNKNOWN = 908
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        INPUT_DISCONNECTED = 910
        
        ''' <summary>
        ''' The name ends in INPUT_ALARM, so an EndsWith("INPUT_ALARM") test matches both this
        ''' member and INPUT_ALARM 900. This member has no RTN_ counterpart, and 10911 is undefined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        MONITOR_INPUT_ALARM = 911
        
        ''' <summary>
        ''' OUTPUT_ACTIVE 950 is the highest code below 10000, and nothing lies between it and
        ''' RTN_PANEL_POWER_LOSS 10200. A test for values of 10000 or more therefore separates every
        ''' RTN_ member from all the others.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OUTPUT_ACTIVE = 950
        
        ''' <summary>
        ''' Each value from here down is 10000 plus the code of the member with the same name minus
        ''' the RTN_ prefix. For example, RTN_PANEL_POWER_LOSS 10200 = 10000 + PANEL_POWER_LOSS 200,
        ''' and RTN_OUTPUT_ACTIVE 10950 = 10000 + OUTPUT_ACTIVE 950. Keep that offset when adding a
        ''' member here.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_PANEL_POWER_LOSS = 10200
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_PANEL_TAMPER = 10202
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_PANEL_OFFLINE = 10203
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_PANEL_LOCAL_ACCESS = 10205
        
        ''' <summary>
        ''' Subtracting 10000 maps each RTN_ member back to a defined code, for example 10301 -
        ''' 10000 = 301, SUBPANEL_BATTERY_LOW. The reverse step is not always defined, because 301
        ''' is the only subpanel code with a counterpart.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_SUBPANEL_BATTERY_LOW = 10301
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_RDR_COMM_FAIL = 10448
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_ALARM = 10900
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_SHORT = 10901
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_OPEN = 10902
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_HELD_PAST_SHUNT = 10903
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_TROUBLE = 10904
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_INPUT_FAULT = 10907
        
        ''' <summary>
        ''' 10950 is the largest value in this enum. It fits easily in the Integer that backs an
        ''' enum declared with no As clause.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RTN_OUTPUT_ACTIVE = 10950
    End Enum
    
    ''' <summary>
    ''' The contract name contains a dot and the VB name drops it. Only the Name argument has to
    ''' match the service, so the two may differ. Values are neither contiguous nor in order: Portal
    ''' 137 is declared before OutputPoint 10.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="PwDeviceType.pwCategory", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum PwDeviceTypepwCategory
        
        ''' <summary>
        ''' An unassigned category field holds None, which serializes because 0 is defined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        None = 0
        
        ''' <summary>
        ''' Values 1 and 2 are not members, so Channel 3 is the lowest category above None.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Channel = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Panel = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Reader = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        InputPoint = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        AlarmTypes = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Portal = 137
        
        ''' <summary>
        ''' OutputPoint 10 is declared after Portal 137, but Enum.GetValues sorts by value and lists
        ''' it between InputPoint 9 and AlarmTypes 11.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        OutputPoint = 10
        
        ''' <summary>
        ''' Workstations 18 is the only member between AlarmTypes 11 and GalaxyZone 134.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Workstations = 18
        
        ''' <summary>
        ''' GalaxyZone 134, IntrusionZoneList 135, IntrusionGroup 136 and Portal 137 form a run of
        ''' four consecutive values, although they are declared apart from each other.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IntrusionGroup = 136
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        GalaxyZone = 134
        
        ''' <summary>
        ''' Keypad 148 is the highest category. It is declared before RemoteIO 146, and 147 between
        ''' them is not a member.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Keypad = 148
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        RemoteIO = 146
        
        ''' <summary>
        ''' Subpanel 5 is declared second to last yet sits between Panel 4 and Reader 8. Values 6
        ''' and 7 are not members.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Subpanel = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IntrusionZoneList = 135
    End Enum
    
    ''' <summary>
    ''' BadgeLastName is 0, so an unset field of this type reads as BadgeLastName rather than as no
    ''' field. The numbers do not line up with the other field enums: BadgeTypeDesc is 6 here but 5
    ''' in pwSortBadgeField. Convert between these enums by name, never by casting the integer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwFilterBadgeField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwFilterBadgeField
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeLastName = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeFirstName = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeMiddleInit = 2
        
        ''' <summary>
        ''' BadgeIssueDate is 3 here and in pwSortBadgeField, but 4 in pwFilterCardField, where
        ''' BadgeID takes 0.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeIssueDate = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeExpireDate = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeTypeID = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeTypeDesc = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeStatusID = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeStatusDesc = 8
        
        ''' <summary>
        ''' BadgeCustom 9 is the last badge field here, and card fields follow from 10.
        ''' pwFilterCardField starts its card fields at 11 instead.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeCustom = 9
        
        ''' <summary>
        ''' CardIssueDate is 10 here and 13 in pwFilterCardField. Casting 10 into pwFilterCardField
        ''' gives BadgeCustom, not a card field.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardIssueDate = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardExpireDate = 11
        
        ''' <summary>
        ''' Casting this value, 12, into pwFilterCardField gives CardPINCode rather than CardStatus.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardStatus = 12
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardCompanyID = 13
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardCompanyDesc = 14
        
        ''' <summary>
        ''' No other enum here has a member named LastAuditDate. Enum.TryParse of this name into
        ''' another of these types returns False, and Enum.Parse throws ArgumentException.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LastAuditDate = 15
    End Enum
    
    ''' <summary>
    ''' CardStatus is 4 here but 15 in pwFilterCardField. A sort field and a filter field for the
    ''' same column therefore never share a number.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwSortCardField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwSortCardField
        
        ''' <summary>
        ''' CardNumber is 0, so a sort field left unset sorts by card number.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardNumber = 0
        
        ''' <summary>
        ''' pwFilterCardField has no member named PINCode, only CardPINCode 12. Enum.TryParse of
        ''' this name into that type therefore returns False unless the name is mapped first.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        PINCode = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IssueDate = 2
        
        ''' <summary>
        ''' IssueDate 2 and ExpireDate 3 have no Card prefix, while pwFilterCardField uses
        ''' CardIssueDate 13 and CardExpireDate 14. A conversion between the two enums must map the
        ''' names as well as the numbers.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        ExpireDate = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardStatus = 4
        
        ''' <summary>
        ''' No filter enum here has a member named CardTypeDesc or CompanyDesc, so a name lookup for
        ''' either finds nothing there.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardTypeDesc = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CompanyDesc = 6
        
        ''' <summary>
        ''' LastChangeDate 7 is the highest sort card field. Values 8 and above are undefined.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LastChangeDate = 7
    End Enum
    
    ''' <summary>
    ''' These values match pwFilterBadgeField only up to BadgeExpireDate 4. From there on, the two
    ''' enums diverge because this one has no BadgeTypeID or BadgeStatusID.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwSortBadgeField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwSortBadgeField
        
        ''' <summary>
        ''' BadgeLastName is 0, so a sort field left unset sorts by last name.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeLastName = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeFirstName = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeMiddleInit = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeIssueDate = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeExpireDate = 4
        
        ''' <summary>
        ''' BadgeTypeDesc is 5 here, 6 in pwFilterBadgeField and 7 in pwFilterCardField.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeTypeDesc = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeStatusDesc = 6
        
        ''' <summary>
        ''' BadgeCustom 7 is the last member here. The same name is 9 in pwFilterBadgeField and 10
        ''' in pwFilterCardField, and casting 7 into pwFilterBadgeField gives BadgeStatusID.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeCustom = 7
    End Enum
    
    ''' <summary>
    ''' Ascending is 0, so a direction left unset sorts ascending.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwSortAscDesc", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwSortAscDesc
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Ascending = 0
        
        ''' <summary>
        ''' Only 0 and 1 are defined. In Visual Basic CInt(True) is -1, so CType(CInt(True),
        ''' pwSortAscDesc) is an undefined value, not Descending. Choose the member from the Boolean
        ''' instead.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Descending = 1
    End Enum
    
    ''' <summary>
    ''' Equals is 0, so a comparer left unset compares for equality.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwFilterComparer", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwFilterComparer
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Equals = 0
        
        ''' <summary>
        ''' Three tests sit next to their negation one value up: Equals 0 and NotEquals 1, IsNull 9
        ''' and IsNotNull 10, IsBlank 11 and IsNotBlank 12.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        NotEquals = 1
        
        ''' <summary>
        ''' StartsWith 2, EndsWith 3 and Contains 4 have no negated members, so this enum has no
        ''' value for the opposite of these tests.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        StartsWith = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        EndsWith = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        Contains = 4
        
        ''' <summary>
        ''' Values 5 to 8 are the four ordering comparers. Each strict form is followed by its
        ''' inclusive form: GreaterThan 5 then GreaterThanEqualTo 6, LessThan 7 then LessThanEqualTo
        ''' 8.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        GreaterThan = 5
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        GreaterThanEqualTo = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LessThan = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        LessThanEqualTo = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IsNull = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IsNotNull = 10
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IsBlank = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        IsNotBlank = 12
    End Enum
    
    ''' <summary>
    ''' BadgeID takes 0, which shifts every badge field up by one compared to pwFilterBadgeField.
    ''' For example, BadgeCustom is 10 here and 9 there. CardStatus is 15 here, 12 in
    ''' pwFilterBadgeField and 4 in pwSortCardField, so an integer cast between any two of them
    ''' picks the wrong field.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.Runtime.Serialization.DataContractAttribute(Name:="pwFilterCardField", [Namespace]:="http://HoneywellAccess/ProWatch/DTUService/DataContracts")>  _
    Public Enum pwFilterCardField
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeID = 0
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeLastName = 1
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeFirstName = 2
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeMiddleInit = 3
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeIssueDate = 4
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeExpireDate = 5
        
        ''' <summary>
        ''' BadgeTypeID 6 and BadgeStatusID 8 exist here and in pwFilterBadgeField but not in
        ''' pwSortBadgeField, so a filter on either has no sort member of the same name.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeTypeID = 6
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeTypeDesc = 7
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeStatusID = 8
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeStatusDesc = 9
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        BadgeCustom = 10
        
        ''' <summary>
        ''' Card fields start at 11, directly after the last badge field, BadgeCustom 10. A new
        ''' badge field inserted above this point would renumber every card field below it.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardNumber = 11
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardPINCode = 12
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardIssueDate = 13
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardExpireDate = 14
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardStatus = 15
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardCompanyID = 16
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardCompanyDesc = 17
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardLastChangeDate = 18
        
        ''' <summary>
        ''' CardTrace 19 through CardPrintCount 33 have no member of the same name in any other enum
        ''' here. They can be chosen only through this type.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardTrace = 19
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardPINExempt = 20
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardGuardTour = 21
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardADA = 22
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardVIP = 23
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardUserLevel = 24
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardAutoDisableDays = 25
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardUseCount = 26
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardNumberOfAttempts = 27
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardParadeText = 28
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardNotes = 29
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardNumberExt = 30
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardReturnDate = 31
        
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardLastPrintDate = 32
        
        ''' <summary>
        ''' Values 0 to 33 are all defined, 34 members with no gap. Enum.IsDefined is True for any
        ''' value in that range and False for 34 and above.
        ''' </summary>
        <System.Runtime.Serialization.EnumMemberAttribute()>  _
        CardPrintCount = 33
    End Enum
End Namespace
