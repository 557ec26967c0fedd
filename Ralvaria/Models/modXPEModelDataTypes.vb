' Declares the enums that the model and data-manager code share: activity results, activity kinds,
' sync kinds, alarm fields, update kinds and application data types. Two classes of column and
' table name constants follow them. ACTIVITY_RESULT gives many names to a handful of values, so
' any alias equals the others with the same number. Enum.ToString or GetName on such a value may
' return any one of its aliases, so a log can show a different name from the one assigned.
' ApplicationDataTypes numbers its members by position after user = 0.
Namespace Models

    ''' <summary>
    ''' Enums declared in a VB Module are in scope wherever Models is imported, without the
    ''' modXPEModelDataTypes qualifier.
    ''' </summary>
    Public Module modXPEModelDataTypes

        ''' <summary>What a data manager made of an activity or record it was sent (cBaseDataManager reads the value).</summary>
        Public Enum ACTIVITY_RESULT
            ' 0: done, the activity is marked processed
            SUCCESS = 0
            ''' <summary>
            ''' Each alias states its value explicitly; a member written without one would take the
            ''' previous member's value plus one.
            ''' </summary>
            ACTIVITY_RESULT_SUCCESS = 0
            ACT_RESULT_SUCCESS = 0
            DMA_SUCCESS = 0
            RES_SUCCESS = 0
            RESULT_SUCCESS = 0
            RESULT_OK = 0
            SUCCESS_NO_ERROR = 0
            OK = 0
            ACK = 0
            ACCEPTED = 0
            ACT_SENT = 0
            ADDED_ACTIVITY = 0
            AlreadySent = 0
            UPDATED = 0
            AT_VERSION = 0
            STARTED = 0
            ACT_NO_EXPORT = 0
            ACTIVITY_SEND_SUCCESS_PARSING_SUPPORTED = 0
            ACTIVITY_SEND_SUCCESS_PARSING_NOT_SUPPORTED = 0
            RESULT_ACCESS_GRANTED_BY_CARD = 10 ' 10-12: transaction codes 023 sends with an activity, not results
            RESULT_ACCESS_DENIED_BY_CARD = 11
            RESULT_POINT_VISITED = 12
            ''' <summary>
            ''' The explicit 0 is needed here, because left bare this member would follow
            ''' RESULT_POINT_VISITED and take 13.
            ''' </summary>
            RESULT_SENT_CONFIG = 0
            ' -1/-2: the system or its database could not be reached; the activity is sent again later
            CONNECTION_ERROR = -1
            CONNECTION_FAILED = -1
            COMMUNICATION_ERROR = -1
            COMMS_FAIL = -1
            ERROR_COMMUNICATING = -1
            RESULT_CONNECTION_ERR = -1
            NOT_CONNECTED = -1
            ACT_NOT_CONNECTED = -1
            DidNotConnect = -1
            OFFLINE_ERROR = -1
            SERVER_ERROR = -1
            SERVER_NOT_AVAILABLE = -1
            HARDWARE_ERROR = -1
            Busy = -1
            DM_NOT_RUNNING = -1
            DMA_UNREGISTERED = -1
            UNAUTHORIZED = -1
            SEND_FAILED = -1
            FAIL_TO_POST = -1
            NO_RESULT = -1
            RETRY = -1
            ERR_RETRY = -1
            ErrorRetry = -1
            IgnoredRetry = -1
            RetryableError = -1
            RES_TRY_LATER = -1
            TEMPORARY_FAILURE = -1
            TEMP_FAILURE = -1
            TRANSIENT = -1
            ACTIVITY_RESULT_TEMPORARY_FAIL = -1
            ACTIVITY_SEND_NEVER_RETURNED_SHOULD_RETRY = -1
            REFRESH_NEEDED_PIPOLL_FAIL = -1
            DB_ERROR = -2
            DB_ERR = -2
            DB_FAIL = -2
            DB_FAILURE = -2
            DB_CONNECTION_ERROR = -2
            DB_CONN_ERR = -2
            ACT_DB_ERR = -2
            ERROR_DATABASE = -2
            ERROR_DB_ERROR = -2
            FAILED_DB_ERROR = -2
            RESULT_DATABASEERROR = -2
            RESULT_DBFAILURE = -2
            RESULT_DB_ERR = -2
            RES_DB_ERROR = -2
            ACTIVITY_RESULT_DATABASE_QUERY_FAIL = -2
            ' 1/2: the data was refused or another error occurred; the activity is marked processed
            INVALID_DATA = 1
            INVALID = 1
            InvalidData = 1
            INVALID_DATA_ERROR = 1
            INVALID_ACTIVITY = 1
            INVALID_PARAMETER = 1
            invalid_request = 1
            BAD_DATA = 1
            ERR_BAD_DATA = 1
            DATA_ERR = 1
            DMA_INCOMPLETE_DATA = 1
            ACTIVITY_FAILED_FOR_DATA_ERROR = 1
            ACTIVITY_FAILED_FOR_DUPLICATE_DATA = 1
            ACTIVITY_FAILED_FOR_INVALID_DATA = 1
            EXCEPTION_ACTIVITY_INVALID = 1
            RESULT_BADACTIVITY = 1
            ERROR_BAD_LOOKUP = 1
            ERROR_GETTING_DATA = 1
            DESERIALIZE_ERROR = 1
            CONFIG_ERROR = 1
            CONFIG_FAIL = 1
            DATAMANAGER_ERROR = 1
            PERMANENT_FAILURE = 1
            PERMANENT_FAILURE_DATAMANAGER = 1
            ACTIVITY_RESULT_UNRECOVERABLE = 1
            FATAL_ERROR = 1
            ERR_FATAL = 1
            RES_DO_NOT_RETRY = 1
            REJECT = 1
            NAK = 1
            IGNORED = 1
            IGNORABLE_ERROR = 1
            SKIPPED = 1
            RESULT_SKIP = 1
            ACTIVITY_ABORT = 1
            INACTIVATE_PERSONNEL = 1
            activity_orphaned = 1
            NOT_IMPLEMENTED = 1
            ''' <summary>
            ''' ERROR is bracketed because Error is a Visual Basic keyword; code refers to it as
            ''' ACTIVITY_RESULT.ERROR or [ERROR].
            ''' </summary>
            [ERROR] = 2
            ERR = 2
            ERROR_OTHER = 2
            OTHER = 2
            GENERAL_ERROR = 2
            ErrorGeneric = 2
            ERROR_EXCEPTION = 2
            EXCEPTION = 2
            ERROR_XPE = 2
            FAIL = 2
            FAILED = 2
            FAILURE = 2
            FAILED_ENTIRE_TRANS = 2
            FAILED_NOT_ADDED = 2
            ACTIVITY_RESULT_FAIL = 2
            ACTIVITY_RESULT_ERROR = 2
            ACT_ERR = 2
            ACT_RESULT_FAILED = 2
            DMA_ERROR = 2
            DMA_FAIL = 2
            PROCESS_ERR = 2
            RESULT_CONTENT_ERR = 2
            RESULT_ERROR = 2
            RESULT_FAILED = 2
            RESULT_FAILURE = 2
            RES_ERROR = 2
            UNKNOWN = 2
            ACTIVITY_UNKNOWN = 2
            ' 3: the record the activity names was not found
            RECORD_NOT_FOUND = 3
            document_not_found = 3
        End Enum

        ''' <summary>The kinds of activities_for_data_managers rows (activity_type).</summary>
        Public Enum ActivityType
            GENERIC_ACTIVITY = 0
            BADGE_ACTIVITY = 1
            MUSTER_ACTIVITY = 2
            VERIFY_ACTIVITY = 3
            ALARM_ACTIVITY = 4
            USER_ROW_UPDATE = 5
            BADGE_ROW_UPDATE = 6
            PICTURE_ROW_UPDATE = 7
            GROUP_USER_ROW_UPDATE = 8
        End Enum

        Public Enum SyncType
            ''' <summary>
            ''' Every SyncType value is written out, so reordering the members does not change their
            ''' numbers.
            ''' </summary>
            FullSync = 0
            PartialDataSync = 1
            OccupancySync = 2
            DMActivitySync = 3
            XPEActivitySync = 4
            Custom = 5
        End Enum

        ''' <summary>alarm_activities.alarm_type</summary>
        Public Enum AlarmType
            ''' <summary>
            ''' alarm_type and source_type both use 0 and 1 under unrelated names, so a stored
            ''' number has to be read through the right enum.
            ''' </summary>
            TYPE_PANIC = 0
            alarm_type_alert = 1
        End Enum

        ''' <summary>alarm_activities.source_type</summary>
        Public Enum AlarmSourceType
            USER_PANEL_COMMAND = 0
            alarm_source_external = 1
        End Enum

        Public Enum UpdateType
            CREATE = 0
            UPDATE = 1
            DELETE_LOCAL = 2
            DELETE_EXTERNAL = 3
        End Enum

        ''' <summary>The record types the services hand out (see BaseData.GetTypeFromApplicationDataType).</summary>
        Public Enum ApplicationDataTypes
            ''' <summary>
            ''' -1 lies outside the 0 to 27 range that the positional members take.
            ''' </summary>
            TYPE_UNKNOWN_KEY = -1
            user = 0
            ''' <summary>
            ''' Members from badges onward count up from user = 0: badges is 1, groups 4,
            ''' fingerprints 23 and ItemTypeZone 27. Inserting a member shifts every later value, so
            ''' a number already stored or sent would then name a different type.
            ''' </summary>
            badges
            readers
            doors
            groups
            xpe_zones
            pictures
            UDFs
            xpe_users_last_zone
            readerprofiles
            timezones
            timezone_intervals
            groups_users
            groups_readers
            groups_zones
            holidays
            badge_types
            companies
            badge_activities
            muster_activities
            muster_sites
            MusterDashboards
            adtMapViewSummaries
            fingerprints
            print_station
            ItemTypeDoor
            ItemTypeReader
            ItemTypeZone
        End Enum

    End Module

    ''' <summary>Column names as records and dependencies name them.</summary>
    Public NotInheritable Class DATABASE_KEY_FIELD_NAME
        ''' <summary>
        ''' Holds the same text as cXPE_DB.FIELD_EXTERNAL_ID.
        ''' </summary>
        Public Const external_id As String = "external_id"
        Public Const reader_id As String = "reader_id"
        Public Const timezone_id As String = "timezone_id"
    End Class

    ''' <summary>Table names as the sync code names them.</summary>
    Public NotInheritable Class DATABASE_TABLE_NAME
        ''' <summary>
        ''' These strings equal the ToString of the ApplicationDataTypes members with the same
        ''' names, since those members have no aliases.
        ''' </summary>
        Public Const groups As String = "groups"
        Public Const groups_readers As String = "groups_readers"
        Public Const groups_zones As String = "groups_zones"
    End Class

End Namespace
