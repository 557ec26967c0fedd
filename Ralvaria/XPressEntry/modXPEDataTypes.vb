' Whether the client holds a connection to the service.
Namespace Global.XPressEntry

    Public Module modXPEDataTypes
        Public Enum CONNECTION_STATUS
            SERVICE_NOT_CONNECTED = 0
            SERVICE_CONNECTED = 1
        End Enum
    End Module

End Namespace
