' Numeric codes found in server replies: access-history TYPE values, of which the activity mappers
' test VALID_ACCESS, and APIERROR codes that ReturnErrorTextFromErrCode turns into messages.
Partial Public Class S2DataManager
    Inherits DataManagerBase.cBaseDataManager
#Region "Enums"

    Private Enum TYPE
        VALID_ACCESS = 1
        INVALID_ACCESS = 2
        ELEVATOR_VALID_ACCESS = 37
        ELEVATOR_INVALID_ACCESS = 38
        ACCESS_NOT_COMPLETE = 64
    End Enum

    Private Enum API_ERROR
        FAILED_TO_INITIALIZE = 1
        API_NOT_ENABLED = 2
        INVALID_API_COMMAND = 3
        UNABLE_TO_PARSE_REQUEST = 4
        AUTHENTICATION_FAILURE = 5
        UNKNOWN_COMMAND = 6
    End Enum

#End Region
End Class
