Namespace RFID

    Public Module modRFID
        ' The link state a reader reports (cBaseRFIDClass.ConnectionEstablished, cRFIDManager.GetReaderState).
        Public Enum ConnectionStatus
            DISABLED = 0
            Try_Connect = 1
            CONNECTED = 2
        End Enum

        ' The RFID manager running in this process, while there is one.
        Public g_cXPERFID As modRFIDManager.cRFIDManager = Nothing
    End Module

End Namespace
