' Declares the delegate signatures, SmartLink numeric constants and background-work helper types
' used by the rest of the data manager, plus one HTTP helper. DownloadPageAsync is the only
' executable code: it either posts an XML document or issues a GET through the class's m_client
' field, and it reduces a POST to a fixed success marker or an empty string. The enums carry
' explicit integer values that are compared against numbers coming from outside, so their values
' matter more than their order. Option Strict Off allows late binding and implicit narrowing
' conversions throughout this part of the class.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports System.Windows.Forms
Imports KDMI_Global_Definitions
Imports System.Drawing
Imports TMDXML
Imports System.Xml.Linq
Imports System.Data
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Advantage.Data.Provider
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Text
Imports System.Threading.Tasks

Partial Public Class KantechDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Private handler shape taking a response string and an integer thread id, so a receiver can
    ''' tell which worker thread produced the response.
    ''' </summary>
    Private Delegate Sub RequestFoundEventHandler(ByVal sResponse As String, iThreadID As Integer)

#Region "Get Data from SmartLink Module via Kantech DLL Classic Module"
    ''' <summary>
    ''' An implementation returns an XElement and also passes back an error message and an integer
    ''' status through its ByRef arguments, so a caller reads all three after one call.
    ''' </summary>
    Public Delegate Function GetDataDelegate(ByRef sErr As String, ByRef iStatusID As Integer) As XElement

    ''' <summary>
    ''' Takes the batch of records as one list, not one call per record.
    ''' </summary>
    Public Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))
    ''' <summary>
    ''' Has the same signature as DelegateRecordsUpdated but is a separate delegate type, so a
    ''' variable of one type cannot be assigned to the other without an explicit conversion.
    ''' </summary>
    Public Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))
#End Region

#Region "Kantech API Constants"
    ''' <summary>
    ''' The values are sparse (1, 2, 5, 6, 7, 52, 53), so they are fixed identifiers rather than
    ''' ordinals; inserting a member without an explicit value would take the number after the
    ''' previous one.
    ''' </summary>
    Private Enum OBJECT_NAMES As Integer
        ACCESS_LEVEL = 1
        ACCESS_LEVEL_GROUP = 2
        CARD = 5
        CARD_ACCESS_GROUP = 6
        DOOR = 7
        SCHEDULE = 52
        SITE = 53
    End Enum

    ''' <summary>
    ''' Event codes run from 203 to 232 with gaps. AccessDenied (232) is a separate, general code
    ''' alongside the specific denial reasons. Some numbers also appear in StatusCodes (203, for
    ''' example) with unrelated meanings, so values from the two enums must not be mixed.
    ''' </summary>
    Private Enum CardEvents As Integer
        AccessGranted = 203
        AccessDeniedCardUnknown = 204
        AccessDeniedBadCardStatus = 205
        AccessDeniedCardLostOrStolen = 206
        AccessDeniedCardExpired = 207
        AccessDeniedCardPending = 208
        AccessDeniedScheduleException = 210
        AccessDeniedBadAccessLevel = 213
        AccessDenied = 232
    End Enum


    ''' <summary>
    ''' Zero is the only success value listed; every other member names a failure or condition. The
    ''' numbering jumps from 177 to 180, so an integer of 178 or 179, or one above 240, matches no
    ''' member, and converting it to a string yields the bare number, for example "178".
    ''' </summary>
    Private Enum StatusCodes As Integer
        SMARTLINK_COMMAND_OK = 0
        SMARTLINK_NOT_CONNECTED = 1
        SMARTLINK_ALREADY_CONNECTED = 2
        SMARTLINK_INVALID_INPUT_POINTER = 3
        SMARTLINK_INVALID_OUTPUT_POINTER = 4
        SMARTLINK_INVALID_INPUT_LENGTH = 5
        SMARTLINK_INVALID_OUTPUT_LENGTH = 6
        SMARTLINK_RETURNVALUE_TOO_LONG = 7
        SMARTLINK_PICTURE_NOT_FOUND = 8
        SMARTLINK_NO_IPADDRESS_DEFINED = 9
        SMARTLINK_NOT_LOGIN = 10
        SMARTLINK_EMPTY_LIST = 11
        SMARTLINK_NETWORK_ERROR = 12
        SMARTLINK_NO_SERVER_CONNECTION = 13
        SMARTLINK_COMMAND_CANCEL = 14
        SMARTLINK_INCOMPATIBLE_VERSION = 15
        SMARTLINK_NOT_ENOUGH_SPACE = 16
        SMARTLINK_NO_MESSAGE_AVAILABLE = 17
        SMARTLINK_SERVER_NOT_READY = 18
        SMARTLINK_COMMANDS_PROCESS_DENIED = 19
        SMARTLINK_MESSAGES_PROCESS_DENIED = 20
        SMARTLINK_ERROR_PROCEED_NETWORK = 21
        SMARTLINK_NETWORK_TAG_ALREADY_EXIST = 22
        SMARTLINK_INTERNAL_DIALOG_ERROR = 23
        SMARTLINK_NETWORK_UNKNOWN_ERROR = 24
        SMARTLINK_ERROR_TCPIP_CONNECTION = 25
        SMARTLINK_NOT_ABLE_TO_CONNECTION = 26
        SMARTLINK_UNEXPECTED_ERROR = 27
        SMARTLINK_INVALID_CHANNEL_VALUE = 28
        SMARTLINK_INVALID_TAG = 29
        SMARTLINK_ACTIVITY_ALREADY_ENABLE = 30
        SMARTLINK_ACTIVITY_ALREADY_DISABLE = 31
        SMARTLINK_INVALID_SESSIONID_LIST = 32
        SMARTLINK_INVALID_LOGIN = 33
        SMARTLINK_INVALID_LOGINNAME = 34
        SMARTLINK_INVALID_PASSWORD = 35
        SMARTLINK_COMMAND_INVALID = 36
        SMARTLINK_INVALIDCARDEXIST = 37
        SMARTLINK_INVALIDCARDNOTEXIST = 38
        SMARTLINK_COMMANDINVALIDKEYWORD = 39
        SMARTLINK_COMMANDTIMEOUT = 40
        SMARTLINK_COMMANDWAITINGDATA = 41
        SMARTLINK_SECURITYRESTRICTED = 42
        SMARTLINK_ASKCOMMAND_ERROR = 43
        SMARTLINK_ASKCOMMAND_SUBERROR = 44
        SMARTLINK_COMPONENT_NOT_EXIST = 45
        SMARTLINK_OPERATOR_ALREADY_LOGIN = 46
        SMARTLINK_CARDNUMBER_MUST_BE_LOWER = 47
        SMARTLINK_CHANGECOMMAND_ERROR = 48
        SMARTLINK_CHANGECOMMAND_SUBERROR = 49
        SMARTLINK_PROCESS_INVALID = 50
        SMARTLINK_CANNOT_CREATE_FILE = 51
        SMARTLINK_ERROR_DURING_WRITE_FILE = 52
        SMARTLINK_INVALID_CARD_INDEX = 53
        SMARTLINK_INVALIDCARD_NOT_EXIST = 54
        SMARTLINK_INVALID_DATETIME_FORMAT = 55
        SMARTLINK_CANNOT_PROCESS_REPORT = 56
        SMARTLINK_INVALID_REPORT_FORMAT = 57
        SMARTLINK_SITE_NOT_CONNECTED = 58
        SMARTLINK_CANNOT_PROCESS_AS_REQUESTED = 59
        SMARTLINK_COMMAND_ARGUMENT = 60
        SMARTLINK_INVALID_FIRST_COMMAND = 61
        SMARTLINK_UNKNOWN_WEB_SDK_ID = 62
        SMARTLINK_INVALID_COMPONENT_ID = 63
        SMARTLINK_ERROR_NO_CONFIGURATION = 64
        SMARTLINK_NOT_ENOUGH_ALLOCATE_MEMORY = 65
        SMARTLINK_CARDNUMBER_UNKNOWN_FORMAT = 66
        SMARTLINK_CARD_UNDEFINED = 67
        SMARTLINK_CARD_DELETED = 68
        SMARTLINK_UNSUPPPORTED_PICTURE_TYPE = 69
        SMARTLINK_NO_PICTURE = 70
        SMARTLINK_NO_SIGNATURE = 71
        SMARTLINK_REACH_MAXIMUM_CONNECTION = 72
        SMARTLINK_NO_GATEWAY_COMMUNICATION = 73
        SMARTLINK_CANNOT_PROCESS_GATEWAY_RELOAD = 74
        SMARTLINK_GATEWAY_COMMAND_NOT_COMPLETED = 75
        SMARTLINK_GATEWAY_INVALID_DATA = 76
        SMARTLINK_GATEWAY_INVALID_COMPONENT = 77
        SMARTLINK_GATEWAY_INVALID_COMMAND = 78
        SMARTLINK_INVALID_EMAIL = 79
        SMARTLINK_OLD_PASSWORD_MISMATCH = 80
        SMARTLINK_NEW_PASSWORD_BAD_SIZE = 81
        SMARTLINK_REPORT_EMAIL_UNDEFINED = 82
        SMARTLINK_IMAGE_NOT_SUPPORTED = 83
        SMARTLINK_CONTROLLER_IN_FAILURE = 84
        SMARTLINK_CALLBACK_FAILED = 85
        SMARTLINK_REACH_MAXIMUM_COMPONENT = 86
        SMARTLINK_MAC_ADDRESS_ALREADY_EXIST = 87
        SMARTLINK_UNKNOWN_WEB_ID = 88
        SMARTLINK_NOT_ABLE_SEND_EMAIL = 89
        SMARTLINK_NO_OPERATOR_SPACE = 90
        SMARTLINK_NO_MORE_ROOM = 91
        SMARTLINK_INVALID_REFERENCE = 92
        SMARTLINK_COMMANDINVALIDKEYWORDVALUE = 93
        SMARTLINK_DLL_ALREADY_EXIST = 94
        SMARTLINK_FEATURE_NOT_EXIST = 95
        SMARTLINK_COMMAND_NOT_ALLOWED = 96
        SMARTLINK_RPC_EXCEPTION = 97
        SMARTLINK_INVALID_FILTER_VALUE = 98
        SMARTLINK_INVALID_OPTION = 99
        SMARTLINK_INVALID_OBJECT = 100
        SMARTLINK_INVALID_PKDATA = 101
        SMARTLINK_IMAGE_TOO_BIG = 102
        SMARTLINK_NO_RECORD_FOUND = 103
        SMARTLINK_ERROR_IN_CARDNUMBER_PROCESS = 104
        SMARTLINK_NO_DLL_VIRTUAL_KEYPAD = 105
        SMARTLINK_ERROR_VK_FUNCTION = 106
        SMARTLINK_ERROR_VK_UNDEFINED = 107
        SMARTLINK_ERROR_VK_LOADDLL = 108
        SMARTLINK_NO_ACCOUNT_SPACE = 109
        SMARTLINK_DLL_TRANSFERT_IN_PROGRESS = 110
        SMARTLINK_DATABASE_LOCK = 111
        SMARTLINK_INVALID_REPORT_PARAMETERS = 112
        SMARTLINK_CODE_EXCEPTION = 113
        SMARTLINK_ERROR_CANNOT_RETRIEVE_DATA_FROM_SERVER = 114
        SMARTLINK_COMMAND_NOT_SUPPORTED_ON_GATEWAY_TYPE = 115
        SMARTLINK_INVALID_STATUSID = 116
        SMARTLINK_PIN_OUT_OF_LIMITS = 117
        SMARTLINK_PIN_ALREADY_EXIST = 118
        SMARTLINK_INVALID_CONTROLLER_TYPE = 119
        SMARTLINK_INVALID_READER_DRIVER = 120
        SMARTLINK_PARAMETER_VALUE_OUT_OF_RANGE = 121
        SMARTLINK_MULTI_VIDEO_VENDOR_NOT_SUPPORTED = 122
        SMARTLINK_INVALID_LOGIN_SCHEDULE = 123
        SMARTLINK_LOGIN_NOT_ALLOWED = 124
        SMARTLINK_OPERATOR_EXPIRED = 125
        SMARTLINK_OPERATOR_DISABLED = 126
        SMARTLINK_OPERATOR_INVALID_SECURITYLEVEL = 127
        SMARTLINK_CONTROLLER_COUNT_INVALID = 128
        SMARTLINK_DOOR_COUNT_INVALID = 129
        SMARTLINK_RELAY_COUNT_INVALID = 130
        SMARTLINK_INPUT_COUNT_INVALID = 131
        SMARTLINK_OUTPUT_COUNT_INVALID = 132
        SMARTLINK_VALUE_CANNOT_BE_ZERO = 133
        SMARTLINK_MUST_BE_NUMERICAL_VALUE = 134
        SMARTLINK_EMPTY_FIELD_NOT_ALLOWED = 135
        SMARTLINK_BADGING_CREDENTIAL_NOT_ACTIVATED = 136
        SMARTLINK_BADGE_NOT_IN_SHIPPED_STATE = 137
        SMARTLINK_NO_BADGE_TO_ACTIVATE = 138
        SMARTLINK_BADGE_NO_CARDNUMBER = 139
        SMARTLINK_PICTURE_UP_TO_DATE = 140
        SMARTLINK_DUPLICATE_CARD_NUMBER = 141
        SMARTLINK_CANNOT_ACCESS_SERVER_DATA = 142
        SMARTLINK_ERROR_EXTRACT_FIELD = 143
        SMARTLINK_ERROR_READING_STRUCTURE = 144
        SMARTLINK_COMMANDMISSINGKEYWORD = 145
        SMARTLINK_BILLING_ZIP_CODE_REQUIRED = 146
        SMARTLINK_ERROR_PROCESSING_DATE = 147
        SMARTLINK_SYSTEM_TOO_BUSY = 148
        SMARTLINK_MAXIMUM_SITE_COUNT_REACHED = 149
        SMARTLINK_NOT_SUPPORT_IN_SWITCH_ACCOUNT_MODE = 150
        SMARTLINK_NO_BADGING_TO_CREATE_BADGE = 151
        SMARTLINK_CANNOT_CREATE_BADGE = 152
        SMARTLINK_MAX_ERROR_MESSAGE = 153
        SMARTLINK_NO_DLL_PROGRAM_FORM = 154
        SMARTLINK_ERROR_PF_FUNCTION = 155
        SMARTLINK_ERROR_PF_UNDEFINED = 156
        SMARTLINK_ERROR_PF_LOADDLL = 157
        SMARTLINK_INTEGRATION_NOT_SUPPORTED = 158
        SMARTLINK_COMMAND_REQUIRES_HATTRIX_ACTIVATION = 159
        SMARTLINK_ADD_PANELCOMPONENT_NOT_ALLOWED = 160
        SMARTLINK_TOO_MANY_CONNECTION_INSTANCE = 161
        SMARTLINK_MISSING_INPUT_PARAMETER = 162
        SMARTLINK_CACHE_PROBLEM = 163
        SMARTLINK_NEW_PASSWORD_TOO_SMALL = 164
        SMARTLINK_NEW_PASSWORD_MISSING_CAPITALS = 165
        SMARTLINK_NEW_PASSWORD_MISSING_DIGITS = 166
        SMARTLINK_NEW_PASSWORD_MISSING_SPECIAL_CHARACTERS = 167
        SMARTLINK_EXTENDED_SCHEDULE_NOT_PERMITTED = 168
        SMARTLINK_NO_REPORTTEMPLATE = 169
        SMARTLINK_FEATURE_NOT_ENABLED = 170
        SMARTLINK_SITE_MANDATORY_WHEN_ADD_CONNECTION = 171
        SMARTLINK_NO_SITE_WHEN_ADD_CONNECTION = 172
        SMARTLINK_DEMO_ACCOUNT_LIMITATION = 173
        SMARTLINK_REACH_MAXIMUM_SIMULTANEOUS_REPORT = 174
        SMARTLINK_CANCEL_SAME_REPORT_REQUEST = 175
        SMARTLINK_INVALID_MAC_ADDRESS = 176
        SMARTLINK_PHONE_NUMBER_FORMAT = 177
        SMARTLINK_EMPTY_FIELD = 180
        SMARTLINK_TENANTCODE_ALREADY_EXIST = 181
        SMARTLINK_COMPONENT_DELETED = 182
        SMARTLINK_CARDFILTER_MANDATORY = 183
        SMARTLINK_CARDTYPE_MANDATORY = 184
        SMARTLINK_CANNOT_DELETE_DEFAULT_COMPONENT = 185
        SMARTLINK_LDAPREFERENCE_NOT_FOUND = 186
        SMARTLINK_LDAPREFERENCE_ALREADY_EXIST = 187
        SMARTLINK_OPERATOR_ALREADY_EXIST = 188
        SMARTLINK_INVALID_NAME_OR_LOGINNAME = 189
        SMARTLINK_LDAP_SYNCHRONIZATION_DISABLED = 190
        SMARTLINK_INVALID_COMMAND_OR_PARAM_FOR_OPERATOR = 191
        SMARTLINK_CONNECTION_RESET = 192
        SMARTLINK_MANDATORY_FIELD_IS_EMPTY = 193
        SMARTLINK_XML_INVALID_CHARACTERS = 194
        SMARTLINK_CANNOT_PROCESS_ON_DISCONNECTED_DEVICE = 195
        SMARTLINK_NO_COMMISSIONING = 196
        SMARTLINK_ENTRAPASS_GO_PASS_FAILED = 197
        SMARTLINK_OPERATION_NOT_PERMITTED = 198
        SMARTLINK_NO_MORE_LICENSE_AVAILABLE = 199
        SMARTLINK_ERROR_WHILE_CONFIGURING_LICENSED_DOORS = 200
        SMARTLINK_VALID_SSA_NEED = 201
        SMARTLINK_INVALID_CONNECTED_PROGRAM = 202
        SMARTLINK_CONNECTED_PROGRAM_TOKEN_ALREADY_USED = 203
        SMARTLINK_EMAIL_MANDATORY = 204
        SMARTLINK_CARDNUMBER_MANDATORY = 205
        SMARTLINK_HID_MOBILE_OPERATION_NOT_PERMITTED = 206
        SMARTLINK_FEATURE_TEMPORARILY_DISABLE = 207
        SMARTLINK_GET_MESSAGES_MULTIPLE_INSTANCE_DENIED = 208
        SMARTLINK_ERROR_UNABLE_TO_LOAD_LIBRARY = 209
        SMARTLINK_ERROR_HID_MOBILE_UNABLE_TO_AUTHENTICATE = 210
        SMARTLINK_ERROR_UNABLE_TO_REACH_HOST = 211
        SMARTLINK_ERROR_UNSPECIFIED_CLIENT_CERTIFICATE = 212
        SMARTLINK_ERROR_HID_MOBILE_USER_UNKNOWN = 213
        SMARTLINK_ERROR_HID_MOBILE_UNABLE_TO_CREATE_USER = 214
        SMARTLINK_ERROR_HID_MOBILE_UNABLE_TO_ISSUE_MOBILE_ID = 215
        SMARTLINK_ERROR_HID_MOBILE_NO_ROOM_TO_ISSUE_MOBILE_ID = 216
        SMARTLINK_ERROR_HID_MOBILE_WHILE_CONFIGURING_DB = 217
        SMARTLINK_ERROR_HID_MOBILE_PART_NUMBER_IS_EMPTY = 218
        SMARTLINK_ERROR_HID_MOBILE_USER_IN_DELETING_STATE = 219
        SMARTLINK_ERROR_HID_MOBILE_EMAIL_IS_ALREADY_ENROLLED = 220
        SMARTLINK_HTTP_ERROR_REQUEST_FAILED = 221
        SMARTLINK_HTTP_ERROR_CODE_400_BAD_REQUEST = 222
        SMARTLINK_HTTP_ERROR_CODE_401_UNAUTHORIZED = 223
        SMARTLINK_HTTP_ERROR_CODE_403_FORBIDDEN = 224
        SMARTLINK_HTTP_ERROR_CODE_404_NOT_FOUND = 225
        SMARTLINK_HTTP_ERROR_CODE_409_CONFLICT = 226
        SMARTLINK_HTTP_ERROR_CODE_412_PRECONDITION_FAILED = 227
        SMARTLINK_HTTP_ERROR_CODE_500_INTERNAL_SERVER_ERROR = 228
        SMARTLINK_HTTP_ERROR_CODE_501_NOT_IMPLEMENTED = 229
        SMARTLINK_ERROR_UNABLE_TO_PROCESS_REQUEST = 230
        SMARTLINK_DATABASE_MANUALLY_READ_ONLY = 231
        SMARTLINK_NEGATIVE_VALUE_NOT_PERMITTED = 232
        SMARTLINK_INVALID_XML_NOTIFICATION = 233
        SMARTLINK_INVALID_VIRTUAL_KEYPAD = 234
        SMARTLINK_CANNOT_ACKNOWLEDGE = 235
        SMARTLINK_MISSING_MANDATORY_COMMENT = 236
        SMARTLINK_ENCRYPTION_REQUIRED = 237
        SMARTLINK_INVALID_OWNER_ID = 238
        SMARTLINK_ERROR_WHILE_CONFIGURING_RS485_MODULES = 239
        SMARTLINK_BAD_FILTER_ASSIGNMENT = 240
    End Enum

    ''' <summary>
    ''' Values are contiguous from 0 to 5. Valid is 0, so an uninitialised CARD_STATE variable reads
    ''' as Valid, not as an error state.
    ''' </summary>
    Private Enum CARD_STATE As Integer
        [Valid] = 0
        [Invalid] = 1
        StolenLost = 2
        Pending_Or_Post_Dated = 3
        Expired = 4
        To_Be_Activated = 5
    End Enum

#End Region


    ''' <summary>
    ''' No explicit values are given, so FullSync is 0, PartialSync 1 and ActivitySync 2, and a
    ''' default SyncTypes value is FullSync.
    ''' </summary>
    Private Enum SyncTypes
        FullSync
        PartialSync
        ActivitySync
    End Enum

    ''' <summary>
    ''' Members declared with Dim in a Structure are Public. Being a value type, the structure is
    ''' copied on assignment, but the list and worker inside are references, so copies still share
    ''' them.
    ''' </summary>
    Private Structure BackgroundWorkerToolBox
        ''' <summary>
        ''' Left as Nothing until assigned; a fresh structure holds no list.
        ''' </summary>
        Dim lstIds As List(Of Integer)
        Dim SyncType As SyncTypes
        Dim bw As BackgroundWorker
    End Structure

    ''' <summary>
    ''' Unlike the structure above, this is a reference type, so every holder of an instance sees
    ''' the same fields. A new instance starts with lPictures as Nothing and SyncType as FullSync.
    ''' </summary>
    Private Class BackgroundWorkerUserState
        Public lPictures As List(Of BaseData)
        Public SyncType As SyncTypes
    End Class

    ''' <summary>
    ''' Returns a string whose meaning depends on the path taken. A POST returns the literal
    ''' "&lt;Success&gt;OK&lt;/Success&gt;" on a success status and an empty string otherwise, and
    ''' the response body is discarded. Any other call returns the downloaded body text. Network
    ''' failures surface as exceptions from the awaited call, not as an empty result.
    ''' </summary>
    Public Async Function DownloadPageAsync(sUri As String, sMethodType As String, xmlPostdata As XDocument) As Task(Of String)

        ' Every branch below overwrites this value, so the initial empty string is never what gets
        ' returned.
        Dim sResult As String = ""

        ' ToUpper makes the method check case-insensitive, so "post" and "Post" both match. A POST
        ' with no document, or any other method such as "PUT", falls through to a GET. A Nothing
        ' sMethodType throws here before any request is made.
        If sMethodType.ToUpper = "POST" AndAlso xmlPostdata IsNot Nothing Then
            ' Encoding.UTF8 keeps every character, including accented names. XDocument.ToString
            ' also leaves out any XML declaration.
            Dim byteArr As Byte() = Encoding.UTF8.GetBytes(xmlPostdata.ToString)
            ' Wraps the encoded bytes as the request body; the content length comes from the
            ' array.
            Dim newPost As New ByteArrayContent(byteArr)
            ' The media type goes on the content headers, not the request headers. It has no
            ' charset, so the XML body is read with its default encoding, UTF-8.
            newPost.Headers.Add("Content-Type", "text/xml")
            ' This await has no ConfigureAwait(False), so in a Windows Forms caller the code after
            ' it resumes on the captured synchronization context. The GET branch below does not.
            Dim res = Await m_client.PostAsync(sUri, newPost)
            ' IsSuccessStatusCode is true for status codes 200 to 299. For example, 201 Created
            ' gives the success marker, while 404 or 500 gives an empty string rather than an
            ' exception.
            If res.IsSuccessStatusCode Then
                sResult = "<Success>OK</Success>"
            Else
                ' Callers therefore distinguish a failed POST only by the empty string; the status
                ' code itself is not passed on.
                sResult = ""
            End If
        Else
            ' GetStringAsync throws HttpRequestException for a non-success status, so unlike the
            ' POST branch, a failed GET never returns an empty string for that reason. An empty
            ' string here means the server sent an empty body.
            sResult = Await m_client.GetStringAsync(sUri).ConfigureAwait(False)
        End If

        ' Either the POST marker or empty string, or the raw GET response text.
        Return sResult

    End Function

#Region "Custom Delegate Functions"
    ''' <summary>
    ''' Turns a single XElement into one BaseData object, so a generic loader can walk a list of
    ''' elements and call any matching mapper per element.
    ''' </summary>
    Public Delegate Function BaseDataDelegateMapData(xEl As XElement) As BaseData
    ''' <summary>
    ''' Same shape as BaseDataDelegateMapData, except that it also receives a DbConnection argument.
    ''' </summary>
    Public Delegate Function BaseDataLookupTableDelegateMapData(xEl As XElement, conn As DbConnection) As BaseData
#End Region

End Class
