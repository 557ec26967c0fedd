''' <summary>
''' Holds the shared enumerations and string constants for the data manager layer: a LISTS enum that
''' numbers kinds of record lists, small option enums for muster handling, features and
''' activity-deletion intervals, a DATAMANAGER_TYPE enum naming integration types, and a block of
''' field-name strings. GetDMTypeFromTypeName is the only executable code, turning a type name into
''' a DATAMANAGER_TYPE and falling back to NONE. Every enum member has an explicit value, so
''' reordering or inserting members never shifts an existing number. Nothing here keeps state, and
''' no call order is required.
''' </summary>
Public Module modDataManagerEnums
#Region "Enums"
    ''' <summary>
    ''' Numbers the kinds of record lists, from ZONES at 0 up to CONTRACTOR_UDF at 40. The values
    ''' are explicit, so a new member needs its own unused number rather than relying on position.
    ''' </summary>
    Public Enum LISTS
        ''' <summary>
        ''' ALL is the only negative member, which keeps it apart from every real list number from 0
        ''' upward.
        ''' </summary>
        ALL = -1
        ZONES = 0
        GROUPS = 1
        GROUPS_USERS = 2
        GROUPS_ZONES = 3
        USERS = 4
        BADGES = 5
        READERS = 6
        COMPANIES = 7
        DOORS = 8
        ACTIVITIES = 9
        PICTURES = 10
        USERS_LAST_ZONE = 11
        GROUPS_READERS = 12
        TIMEZONES = 13
        TIMEZONE_INTERVALS = 14
        FINGERPRINTS = 15
        BADGE_TYPES = 16
        WATCH_LISTS = 17
        MUSTER_ACTIVITIES = 18
        GROUPS_HOLIDAYS = 19
        HOLIDAYS = 20
        UDFS = 21
        USERS_UDFS = 22
        ACTIVITY_FORM_FIELDS = 23
        USERS_ZONES = 24
        VALIDATION_MESSAGES = 25
        ''' <summary>
        ''' NONE sits in the middle of the range at 26 rather than at an end, so a test such as
        ''' "value &gt; NONE" would also match lists like SOFTWARE_EVENTS and OCCUPANCY.
        ''' </summary>
        NONE = 26
        SOFTWARE_EVENTS = 27
        OCCUPANCY = 28
        READER_ACCESS_UPSERTS = 29
        BACKUP_READER_ACCESS_UPSERTS = 30
        READER_ACCESS = 31
        TWO_PERSON_ONE_READER_REQUESTS = 32
        BADGE_ACCESS = 33
        ZONE_GUARDS = 34
        MUSTER_CARDS = 35
        SYSTEM_USERS = 36
        SEGMENT_REQUIREMENTS = 37
        USERS_ENROLLMENTS_AND_WORK_AROUND = 38
        VISITOR_UDF = 39
        CONTRACTOR_UDF = 40
    End Enum

    ''' <summary>
    ''' Three-way setting for scanned users under muster, numbered 0 to 2 with NEVER as the zero
    ''' default.
    ''' </summary>
    Public Enum MUSTER_SCANNED_USERS
        NEVER = 0
        DURING_MUSTER_ONLY = 1
        ALWAYS = 2
    End Enum

    ''' <summary>
    ''' Starts at 1, so a zero-initialized DM_FEATURES variable holds no named member.
    ''' </summary>
    Public Enum DM_FEATURES
        SEND_ACTIVITIES_TO_DM = 1
        SOFTWARE_EVENTS = 2
        DATABASE_QUEUE = 3
        MESSAGE_QUEUE = 4
        SEND_XPE_RECORDS = 5
        SEND_LIVE_ACTIVITIES = 6
        ACTIVITY_SYNC = 7
        OCCUPANCY_SYNC = 8
        PARTIAL_SYNC = 9
        FULL_SYNC = 10
        CUSTOM_SYNC = 11
    End Enum

    ''' <summary>
    ''' None is 0, so an unset interval reads as None; the other members run from Weekly at 1 to
    ''' Yearly at 5 in increasing length.
    ''' </summary>
    Public Enum DM_DeleteActivityInterval
        None = 0
        Weekly = 1
        Monthly = 2
        Quarterly = 3
        HalfYearly = 4
        Yearly = 5
    End Enum

    ''' <summary>
    ''' The values are not in source order and have gaps: no member uses 5, 39, 53 or 54, and SAMPLE
    ''' jumps to 99. Look a number up by value, not by position in the list.
    ''' </summary>
    Public Enum DATAMANAGER_TYPE
        NONE = 0
        ONGUARD = 1
        CCURE_9000 = 2
        CCURE_800 = 3
        HONEYWELL_EBI = 4
        ACCESS_NSITE = 6
        GALAXY = 7
        JCI_P2000 = 8
        IDENTICARD = 9
        BOSCH_ACE = 10
        SQL_IMPORT = 11
        AMAG = 12
        INVIXIUM = 13
        CCURE_9000_SQL = 14
        KANTECH = 15
        GENETEC = 16
        ''' <summary>
        ''' GENETEC_57 and ODYSSEY below are both 29, so they are the same enum value: comparing
        ''' against either one matches both, and converting 29 back to a name gives only one of the
        ''' two.
        ''' </summary>
        GENETEC_57 = 29
        PROWATCH_DTU = 17
        ICPAM = 18
        RS2 = 19
        BRIVO = 20
        SIPASS = 21
        VELOCITY = 22
        OPEN_OPTIONS = 23
        PACOMGMS = 24
        S2 = 25
        BLUVISION = 26
        KEYSCAN = 27
        TELTAVIO = 28
        ODYSSEY = 29
        IRIS_ACCESS = 30
        LUNA = 31
        PROTEGE = 32
        GENETEC55 = 33
        CEM8 = 35
        AMADEUS = 36
        PAXTON = 37
        CREDOID_MIDPOINT = 38
        MAXXESS = 40
        PROWATCH_REST = 41
        EVMERIA_APACS = 42
        _3XLOGIC = 43
        GENETEC58 = 44
        AVIGILON_ACM = 45
        ZENBEBEX = 46
        IPROTECT = 47
        DSX = 48
        BIOSTAR = 49
        ZENBEBEXACTPRO = 50
        RS2_REST = 51
        GALLAGHER = 52
        FRONTIER = 55
        KABA_EXOS = 56
        FEENICS = 57
        PREMISYS = 58
        CCURE9000REST = 59
        CYVELIN = 60
        GALAXY_REST = 61
        ''' <summary>
        ''' AEOS_NEDAP is listed here but has value 34, which falls between GENETEC55 (33) and CEM8
        ''' (35); check both places before reusing a number.
        ''' </summary>
        AEOS_NEDAP = 34
        AEOS = 62
        WINPAK = 63
        SIPASS_INTEGRATED = 64
        HONEYWELL_MAXPRO = 65
        DMP_ENTRE = 66
        ZKTECO = 67
        BOSCH_5_ACE = 68
        DMP_VIRTUAL_KEYPAD = 69
        CALLAREL_MULTIACCESS = 70
        VERKADA = 71
        JALDELIX = 72
        SPICA = 73
        AZURE_ENTRA = 74
        CSDATA = 75
        CSV_TEXT_FILE_IMPORT = 76
        GARRETT_IS2020 = 77
        GENERIC_SQL_MDB = 78
        GENERIC_SQL_MEMO = 79
        GENERIC_SQL_STAR = 80
        GENERIC_SQL_USERINFO = 81
        INDALA_READER_OPENPATH = 82
        INNOMETRIKS = 83
        ISONAS = 84
        IS_ITS = 85
        KEYSCAN_V_CLOUD = 86
        MD5_PARDON_POINT = 87
        MEDITECH_ADT = 88
        OPENPATH = 89
        PASSCHECK = 90
        TIME_WATCH_API = 91
        SAMPLE = 99
    End Enum

    ''' <summary>
    ''' Maps a type name to its DATAMANAGER_TYPE by exact match on the lowercased text. The
    ''' comparison ignores case but not spaces or extra characters, so "RS2DataManager" gives RS2
    ''' (19), while " rs2datamanager" with a leading space gives NONE.
    ''' </summary>
    Public Function GetDMTypeFromTypeName(sName As String) As DATAMANAGER_TYPE
        ' ToLower is called on sName directly, so sName must not be Nothing or the call throws a
        ' NullReferenceException before any case is tested.
        Select Case sName.ToLower()
            Case "onguarddatamanager"
                Return DATAMANAGER_TYPE.ONGUARD
            Case "sqlimportdatamanager"
                Return DATAMANAGER_TYPE.SQL_IMPORT
            Case "ccure800datamanager"
                Return DATAMANAGER_TYPE.CCURE_800
            Case "ccure9000datamanager"
                Return DATAMANAGER_TYPE.CCURE_9000
            Case "ccure9000restdatamanager"
                Return DATAMANAGER_TYPE.CCURE9000REST
            Case "prowatchdtudatamanager"
                Return DATAMANAGER_TYPE.PROWATCH_DTU
            Case "rs2datamanager"
                Return DATAMANAGER_TYPE.RS2
            Case "s2datamanager"
                Return DATAMANAGER_TYPE.S2
            Case "honeywellebidatamanager"
                Return DATAMANAGER_TYPE.HONEYWELL_EBI
            Case "accessnsitedatamanager"
                Return DATAMANAGER_TYPE.ACCESS_NSITE
            Case "galaxydatamanager"
                Return DATAMANAGER_TYPE.GALAXY
            Case "jcip2000datamanager"
                Return DATAMANAGER_TYPE.JCI_P2000
            Case "identicarddatamanager"
                Return DATAMANAGER_TYPE.IDENTICARD
            Case "amagdatamanager"
                Return DATAMANAGER_TYPE.AMAG
            Case "invixiumdatamanager"
                Return DATAMANAGER_TYPE.INVIXIUM
            Case "kantechdatamanager"
                Return DATAMANAGER_TYPE.KANTECH
            Case "genetecdatamanager"
                Return DATAMANAGER_TYPE.GENETEC
            Case "icpamdatamanager"
                Return DATAMANAGER_TYPE.ICPAM
            Case "brivodatamanager"
                Return DATAMANAGER_TYPE.BRIVO
            Case "sipassdatamanager"
                Return DATAMANAGER_TYPE.SIPASS
            Case "velocitydatamanager"
                Return DATAMANAGER_TYPE.VELOCITY
            Case "openoptionsdatamanager"
                Return DATAMANAGER_TYPE.OPEN_OPTIONS
            Case "pacomgmsdatamanager"
                Return DATAMANAGER_TYPE.PACOMGMS
            Case "bluvisiondatamanager"
                Return DATAMANAGER_TYPE.BLUVISION
            Case "keyscandatamanager"
                Return DATAMANAGER_TYPE.KEYSCAN
            Case "teltaviodatamanager"
                Return DATAMANAGER_TYPE.TELTAVIO
            Case "odysseydatamanager"
                ' This name returns GENETEC_57, which has the same value 29 as ODYSSEY, so the
                ' result also equals DATAMANAGER_TYPE.ODYSSEY.
                Return DATAMANAGER_TYPE.GENETEC_57
            Case "irisaccessdatamanager"
                Return DATAMANAGER_TYPE.IRIS_ACCESS
            ' The text is matched as written; "lunadatamanager" would not match this case and
            ' returns NONE.
            Case "lundatamanager"
                Return DATAMANAGER_TYPE.LUNA
            ' Two different names give the same result, AEOS_NEDAP (34); "aeosdatamanager" further
            ' down gives the separate member AEOS (62).
            Case "nedapdatamanager", "aeosnedapdatamanager"
                Return DATAMANAGER_TYPE.AEOS_NEDAP
            Case "protegedatamanager"
                Return DATAMANAGER_TYPE.PROTEGE
            Case "boschdatamanager"
                Return DATAMANAGER_TYPE.BOSCH_ACE
            Case "bosch5datamanager"
                Return DATAMANAGER_TYPE.BOSCH_5_ACE
            Case "genetec55datamanager"
                Return DATAMANAGER_TYPE.GENETEC55
            Case "cem8datamanager"
                Return DATAMANAGER_TYPE.CEM8
            Case "amadeusdatamanager"
                Return DATAMANAGER_TYPE.AMADEUS
            Case "paxtondatamanager"
                Return DATAMANAGER_TYPE.PAXTON
            Case "credoidmidpointdatamanager"
                Return DATAMANAGER_TYPE.CREDOID_MIDPOINT
            Case "maxxessdatamanager"
                Return DATAMANAGER_TYPE.MAXXESS
            Case "prowatchrestdatamanager"
                Return DATAMANAGER_TYPE.PROWATCH_REST
            Case "3xlogicdatamanager"
                Return DATAMANAGER_TYPE._3XLOGIC
            Case "evmeriaapacsdatamanager"
                Return DATAMANAGER_TYPE.EVMERIA_APACS
            Case "genetec58datamanager"
                Return DATAMANAGER_TYPE.GENETEC58
            Case "avigilonacmdatamanager"
                Return DATAMANAGER_TYPE.AVIGILON_ACM
            Case "zenbebexdatamanager"
                Return DATAMANAGER_TYPE.ZENBEBEX
            Case "iprotectdatamanager"
                Return DATAMANAGER_TYPE.IPROTECT
            Case "gallagherdatamanager"
                Return DATAMANAGER_TYPE.GALLAGHER
            Case "dsxdatamanager"
                Return DATAMANAGER_TYPE.DSX
            Case "biostardatamanager"
                Return DATAMANAGER_TYPE.BIOSTAR
            Case "zenbebexactprodatamanager"
                Return DATAMANAGER_TYPE.ZENBEBEXACTPRO
            Case "rs2restdatamanager"
                Return DATAMANAGER_TYPE.RS2_REST
            Case "frontierdatamanager"
                Return DATAMANAGER_TYPE.FRONTIER
            Case "kabaexosdatamanager"
                Return DATAMANAGER_TYPE.KABA_EXOS
            Case "feenicsdatamanager"
                Return DATAMANAGER_TYPE.FEENICS
            Case "premisysdatamanager"
                Return DATAMANAGER_TYPE.PREMISYS
            Case "cyvelindatamanager"
                Return DATAMANAGER_TYPE.CYVELIN
            Case "galaxyrestdatamanager"
                Return DATAMANAGER_TYPE.GALAXY_REST
            Case "aeosdatamanager"
                Return DATAMANAGER_TYPE.AEOS
            Case "winpakdatamanager"
                Return DATAMANAGER_TYPE.WINPAK
            Case "sipassintegrateddatamanager"
                Return DATAMANAGER_TYPE.SIPASS_INTEGRATED
            Case "honeywellmaxprodatamanager"
                Return DATAMANAGER_TYPE.HONEYWELL_MAXPRO
            Case "dmpvirtualkeypaddatamanager"
                Return DATAMANAGER_TYPE.DMP_VIRTUAL_KEYPAD
            Case "dmpentredatamanager"
                Return DATAMANAGER_TYPE.DMP_ENTRE
            Case "zktecodatamanager"
                Return DATAMANAGER_TYPE.ZKTECO
            Case "callarelmultiaccessdatamanager"
                Return DATAMANAGER_TYPE.CALLAREL_MULTIACCESS
            Case "jaldelixdatamanager"
                Return DATAMANAGER_TYPE.JALDELIX
            Case "verkadadatamanager"
                Return DATAMANAGER_TYPE.VERKADA
            Case "spicadatamanager"
                Return DATAMANAGER_TYPE.SPICA
            Case "sampledatamanager"
                Return DATAMANAGER_TYPE.SAMPLE
            ' Any text without a case above returns NONE (0). Some members, such as CCURE_9000_SQL
            ' and everything from AZURE_ENTRA (74) to TIME_WATCH_API (91), have no case and can
            ' never be returned by this function.
            Case Else
                Return DATAMANAGER_TYPE.NONE
        End Select
    End Function

#End Region
#Region "DataBase Case  Constants"
    ''' <summary>
    ''' Column or key names for data manager settings. Code matches on the string values, not on the
    ''' constant names, so editing a string changes which stored field is read or written while
    ''' renaming a constant stays local to the code.
    ''' </summary>
    Public Const DM_FIELD_DM_NAME As String = "data_manager_name"
    Public Const DM_FIELD_ENABLED As String = "enable_data_manager"
    Public Const DM_FIELD_DATA_MANAGER_TYPE As String = "data_manager_type"
    Public Const DM_FIELD_DM_INDEX As String = "dm_index"
    Public Const DM_FIELD_DM_GUID As String = "dm_guid"
    Public Const DM_FIELD_ENABLE_DELETE_ACTIVITIES_TIMER As String = "dm_enable_delete_activities_timer"
    Public Const DM_FIELD_DM_CUSTOM_SYNC_FREQUENCY As String = "dm_custom_sync_frequency"
    Public Const DM_FIELD_DM_FULL_SYNC_FREQUENCY As String = "dm_full_sync_frequency"
    Public Const DM_FIELD_DM_PARTIAL_SYNC_FREQUENCY As String = "dm_partial_sync_frequency"
    Public Const DM_FIELD_DM_OCCUPANCY_SYNC_FREQUENCY As String = "dm_occupancy_sync_frequency"
    Public Const DM_FIELD_DM_ACTIVITY_SYNC_FREQUENCY As String = "dm_activity_sync_frequency"
    Public Const DM_FIELD_DM_WATCH_TABLES As String = "dm_watch_tables"
    Public Const DM_FIELD_DM_NO_SYNCHRONOUS_SYNCS As String = "dm_no_synchronous_syncs"
    Public Const DM_FIELD_DM_DEFAULT_USER_PROFILE As String = "dm_default_user_profile"
    Public Const DM_FIELD_ID_PREFIX As String = "id_prefix"
    ''' <summary>
    ''' The stored name differs from the constant's name, so search by the string
    ''' "convert_act_to_muster_type" as well as by the constant when tracing where it is used.
    ''' </summary>
    Public Const DM_FIELD_MUSTER_SCANNED_USERS As String = "convert_act_to_muster_type"
    Public Const DM_FIELD_CUSTOM_SYNC_SETTINGS As String = "custom_sync_settings"
    Public Const DM_FIELD_DM_ACTIVITY_DELETE_FREQUENCY As String = "dm_activity_delete_frequency"
    Public Const DM_FIELD_DEFAULT_OUTSIDE_ZONE_ID As String = "default_outside_zone_id"

    ''' <summary>
    ''' Settings about sending and pulling activities and occupancy, plus the trace log and
    ''' message-queue options.
    ''' </summary>
    Public Const DM_FIELD_SYNC_XPE_ACTIVITIES As String = "sync_xpe_activities"
    Public Const DM_FIELD_SEND_XPE_LIVE_ACTIVITIES As String = "send_xpe_live_activities"
    Public Const DM_FIELD_PULL_DATA_MANAGER_OCCUPANCY As String = "pull_data_manager_occupancy"
    Public Const DM_FIELD_SYNC_DM_ACTIVITIES As String = "sync_dm_activities"
    Public Const DM_FIELD_TRACE_LOG_FILE_NAME As String = "trace_log_file_name"
    Public Const DM_FIELD_ENABLE_MSMQ As String = "enable_msmq"
    Public Const DM_FIELD_MSMQ_LOOP_LIMIT As String = "msmq_loop_limit"
    Public Const DM_FIELD_MSMQ_NAME As String = "msmq_name"

    ''' <summary>
    ''' Retry counts, API instance, Wiegand formats and record-update flags share this group.
    ''' </summary>
    Public Const DM_FIELD_RETRY_SEND_ACTIVITIES_COUNT As String = "retry_send_activities_count"
    Public Const DM_FIELD_XPE_API_INSTANCE As String = "xpe_api_instance"
    Public Const DM_FIELD_WIEGAND_FORMATS As String = "wiegand_formats"
    Public Const DM_FIELD_SOFTWARE_EVENT_RETRY_COUNT As String = "software_event_retry_count"
    Public Const DM_FIELD_UPDATE_CARDHOLDER_OCCUPANCY As String = "update_cardholder_occupancy"
    Public Const DM_FIELD_SEND_XPE_RECORD_UPDATES As String = "send_xpe_record_updates"


    ''' <summary>
    ''' As with the muster field above, the constant's name does not match its string, which ends in
    ''' "_only".
    ''' </summary>
    Public Const DM_FIELD_ONLY_VISITOR_UPDATES As String = "send_xpe_visitor_updates_only"
    ''' <summary>
    ''' One last-run field for each sync kind and for pushing and deleting activities, named in the
    ''' same pattern as the frequency fields above.
    ''' </summary>
    Public Const DM_FIELD_DATA_MANAGER_ACTIVITY_SYNC_LAST_RUN As String = "data_manager_activity_sync_last_run"
    Public Const DM_FIELD_DATA_MANAGER_OCCUPANCY_SYNC_LAST_RUN As String = "data_manager_occupancy_sync_last_run"
    Public Const DM_FIELD_DATA_MANAGER_PARTIAL_SYNC_LAST_RUN As String = "data_manager_partial_sync_last_run"
    Public Const DM_FIELD_DATA_MANAGER_FULL_SYNC_LAST_RUN As String = "data_manager_full_sync_last_run"
    Public Const DM_FIELD_DATA_MANAGER_CUSTOM_SYNC_LAST_RUN As String = "data_manager_custom_sync_last_run"
    Public Const DM_FIELD_DATA_MANAGER_PUSH_ACTIVITY_LAST_RUN As String = "data_manager_push_activity_last_run"
    Public Const DM_FIELD_DATA_MANAGER_DELETE_ACTIVITY_LAST_RUN As String = "data_manager_delete_activity_last_run"

#End Region
End Module
