''' <summary>
''' Holds fixed defaults for the server connection, login, language and paging, the API route
''' prefixes, and the numbered zones a new database starts with; being Const, each value is compiled
''' into any code that reads it.
''' </summary>
Module JaldelixConstants
    'Default Settings
    Public Const DEFAULT_SERVER_IP As String = "localhost"
    Public Const DEFAULT_SERVER_PORT As Integer = 33000
    Public Const DEFAULT_PANEL_TIMEOUT As Integer = 2000 '2 seconds
    Public Const DEFAULT_USER_NAME As String = "ABC"
    Public Const DEFAULT_PASSWORD As String = "1234"
    Public Const DEFAULT_LANG_CODE As String = "A"
    Public Const DEFAULT_PAGE_SIZE As Integer = 500
    Public Const SIGNALR_BASE As String = ""
    Public Const SIGNALR_METHOD As String = ""
    Public Const XMP_API_BASE_ROUTE As String = "/XMPRest"
    Public Const CMM_API_BASE_ROUTE As String = "/1"
    ''' <summary>
    ''' A separate page size from DEFAULT_PAGE_SIZE, at 100 against 500.
    ''' </summary>
    Public Const OCCUPANCY_PAGE_SIZE As Integer = 100
    ''' <summary>Zones a new database starts with (modDatabaseXPE): 1 Building (inside), 2 Outside.</summary>
    Public Enum ZONE_DEFAULTS
        ROOM_IN = 1
        ROOM_OUT = 2
    End Enum
End Module
