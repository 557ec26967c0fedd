Namespace RFID

    Public Module modSharedRFIDEnums
        ' rfid_readers.rfid_reader_type_id. The Freedom board (0) and radio readers (4) keep logs that are
        ' fetched every tag_collection_interval_ms.
        Public Enum RFID_READER_TYPES
            UNKNOWN = -1
            FreedomIOR2000 = 0
            Impinj = 1
            MercInplay = 2
            NFC = 3
            Radio = 4
        End Enum

        Public Enum RFID_FILTER_MODE
            Deduplicate = 0
        End Enum

        Public Enum ANTENNA_LOCATION_TYPES
            Entry = 0
        End Enum
    End Module

End Namespace
