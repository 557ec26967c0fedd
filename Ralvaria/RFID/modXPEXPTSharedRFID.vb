' Plain records passed between the RFID manager and the service: scans, direction windows,
' antennas, reader rows and badges. They carry fields only, with id fields starting at -1, type
' fields at UNKNOWN and strings at "".
Namespace RFID

    ' The records the RFID manager and the service hand each other.
    Public Module modXPEXPTSharedRFID

        ' One tag read at a door (LocationID) by a reader antenna (iReaderID).
        Public Class RecentActivity
            Public TagNo As String = ""
            Public TimeStamp As Date
            Public LocationID As Integer = -1
            Public iReaderID As Integer = -1
            Public ReaderType As RFID_READER_TYPES = RFID_READER_TYPES.UNKNOWN
            Public RSSI As Double
            Public MillisecondsFromDavesPrime As Long
            Public BatteryLevel As Integer = -1
            Public Success As Boolean
            Public sMessage As String = ""
            Public bSingleTagModeScan As Boolean
            Public bProcessOnlyKnownTags As Boolean
            Public bProcessActivitiesTwice As Boolean
        End Class

        ' A daily window (from dtStart, tsLength long) in which a reader takes scans as entries or exits.
        Public Class ExpectedDirectionIntervals
            Public dtStart As Date
            Public tsLength As TimeSpan
            Public bEntry As Boolean
        End Class

        ' One antenna of an RFID reader: a readers row (ReaderID) at a door (LocationID).
        Public Class RFIDAntennaInfo
            Public ReaderID As Integer = -1
            Public AntennaPort As Integer = -1
            Public LocationID As Integer = -1
            ''' <summary>
            ''' Entry is the only member ANTENNA_LOCATION_TYPES declares.
            ''' </summary>
            Public LocationType As ANTENNA_LOCATION_TYPES = ANTENNA_LOCATION_TYPES.Entry
            Public ReaderType As RFID_READER_TYPES = RFID_READER_TYPES.UNKNOWN
            ''' <summary>
            ''' Starts as an empty list, never Nothing.
            ''' </summary>
            Public liModes As New List(Of Integer)
            Public Power As Integer = -1
            Public bProcessAsTrend As Boolean
            Public bProcessActivitiesTwice As Boolean
            Public bOnlyKnownTags As Boolean
            Public bSingleTagMode As Boolean
        End Class

        ' An rfid_readers row with its antennas and its other_settings.
        Public Class RFIDReaderInfo
            ''' <summary>
            ''' The key of cRFIDManager's reader dictionary. A row whose id is already held replaces
            ''' that reader's Info instead of creating another reader.
            ''' </summary>
            Public iRFIDReaderID As Integer = -1
            Public sReaderName As String = ""
            ''' <summary>
            ''' Held as RFID_READER_TYPES; GetReaderTypeName receives it converted to Integer in the
            ''' manager's warnings.
            ''' </summary>
            Public iTypeId As RFID_READER_TYPES = RFID_READER_TYPES.UNKNOWN
            Public bEnabled As Boolean
            ''' <summary>
            ''' cRFIDManager compares iConnectionType, sIPAddress and iTCPPort with a new row to
            ''' decide whether a running reader is stopped before its info is replaced.
            ''' </summary>
            Public iConnectionType As Integer = -1
            Public sIPAddress As String = ""
            Public iTCPPort As Integer = -1
            Public iComPort As Integer
            Public iBaudRate As Integer
            Public sUsername As String = ""
            Public sPassword As String = ""
            Public bOnlyKnownTags As Boolean
            Public bSingleTagMode As Boolean
            Public bQueryMode As Boolean
            Public iTagCollectionInterval As Integer = -1
            Public iWaitToSendAlertMS As Integer = -1
            Public iSecondsUntilUpdatePersonel As Integer
            Public iNumberofMillisecondsVendGate As Integer
            Public iSearchMode As Integer
            Public iReaderMode As Integer
            Public iSession As Integer
            Public iRebootAfterFailures As Integer
            Public iLinkDownThreshold As Integer
            Public iKeepAliveTimeout As Integer
            ''' <summary>
            ''' Same shape as the memory image and last byte read passed to
            ''' SaveFreedomMemoryDelegate.
            ''' </summary>
            Public FreedomMemory As Byte()
            Public iLastReadByte As Integer
            Public DaysBetweenPurge As Integer
            Public FreedomVersionOld As Boolean
            Public iBadgeAllocation As Integer
            ''' <summary>
            ''' Empty, never Nothing, on a new record.
            ''' </summary>
            Public lAntennaInfo As New List(Of RFIDAntennaInfo)
        End Class

        ' A badge a reader may match tags against.
        Public Class RFIDUserInfo
            Public sBadge As String = ""
            Public sRawBadgeData As String = ""
            Public iBadge As Integer = -1
            Public iFacilityCode As Integer
            Public sFirstName As String = ""
            Public sLastName As String = ""
            Public sCompanyName As String = ""
            Public iGroupId As Integer = -1
            ''' <summary>
            ''' NotifyReaderThreadsToUpdatePersonel gives a badge only to the reader whose
            ''' iRFIDReaderID equals this value. A badge left at -1 matches only a reader whose id
            ''' is also -1.
            ''' </summary>
            Public iRFIDReaderId As Integer = -1
            Public bIsUHF As Boolean
        End Class

    End Module

End Namespace
