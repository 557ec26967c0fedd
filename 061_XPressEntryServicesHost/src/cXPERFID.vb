' Connects an RFID reader manager to the access database. Reader and antenna settings are loaded
' from the rfid_readers and readers tables, and the manager is created only once at least one
' reader row exists. Its scan, trend, personnel and message events are then wired to handlers
' here. Scanned tags are resolved to a badge, a user, a door and zones, checked against recent
' activity and the user's current zone, and saved through the service host inside a transaction.
' The results are republished through LogDownloaded, UserLastZoneChanged and ServerLogEvent. The
' manager field is shared state: every pass-through checks it for Nothing, and it is disposed and
' cleared once its reader list is empty.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports Ralvaria.Alerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.RFID
Imports Ralvaria.RFID.modSharedRFIDEnums
Imports Ralvaria.RFID.modXPEXPTSharedRFID
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressReportsBackend

''' <summary>
''' Owns at most one reader manager at a time and translates its events into database writes and
''' events of its own; downloaded reader logs and board memory snapshots are also saved here.
''' </summary>
Public Class cXPERFID

#Region "Global Variables"


    ''' <summary>
    ''' Stays Nothing until UpdateOrCreateReaderThreadsFromDatabase finds at least one reader row.
    ''' It is set back to Nothing after disposal in NotifyReadersRemoval and CloseReaderThreads, and
    ''' when the manager's reader list becomes empty. It is public, so code that assigns it directly
    ''' bypasses AddHandlers and Start.
    ''' </summary>
    Public m_ManagementClass As modRFIDManager.cRFIDManager = Nothing
    ''' <summary>
    ''' Used only as a constructor argument for the manager; the queries in this class go through
    ''' modDatabase and g_sConn instead.
    ''' </summary>
    Dim m_db As cDb = Nothing
    ''' <summary>
    ''' Performs the actual inserts of entry and muster activities; both save paths here depend on
    ''' it being set.
    ''' </summary>
    Private m_serviceHost As cXPEServiceHost
#End Region

    ''' <summary>
    ''' Raised once per processed batch with the activities that were saved; every raise site checks
    ''' that the list is not empty first.
    ''' </summary>
    Public Event LogDownloaded(lst As List(Of ActivityData))
    Public Sub RaiseLogDownloaded(lst As List(Of ActivityData))
        RaiseEvent LogDownloaded(lst)
    End Sub
    ''' <summary>
    ''' Raised only by the trend handler, with last-seen data for users who were scanned into the
    ''' zone they were already in.
    ''' </summary>
    Public Event UserLastZoneChanged(lst As List(Of UserLastZoneData))

    Public Sub RaiseUserLastZoneChanged(lst As List(Of UserLastZoneData))
        RaiseEvent UserLastZoneChanged(lst)
    End Sub
    ''' <summary>
    ''' Carries informational entries that explain why a scanned activity was not saved.
    ''' </summary>
    Public Event ServerLogEvent(lst As List(Of LogEntry))

    Public Sub RaiseServerLogEvent(lst As List(Of LogEntry))
        RaiseEvent ServerLogEvent(lst)
    End Sub

    ''' <summary>
    ''' Raised after a reader's memory snapshot is stored, with the badge count and badge length
    ''' taken from the snapshot's header bytes.
    ''' </summary>
    Public Event FreedomBoardUpdated(iRFIDReaderId As Integer, iBadges As Integer, iBadgeLength As Integer, iCurrentINdex As Integer)

    Private Sub RaiseFreedomBoardUpdated(iRFIDReaderId As Integer, iBadges As Integer, iBadgeLength As Integer, icurrentindex As Integer)
        RaiseEvent FreedomBoardUpdated(iRFIDReaderId, iBadges, iBadgeLength, icurrentindex)
    End Sub


    ''' <summary>
    ''' Does not create the reader manager; no reader runs until
    ''' UpdateOrCreateReaderThreadsFromDatabase has been called.
    ''' </summary>
    Public Sub New(db As cDb, serviceHost As cXPEServiceHost)
        m_db = db
        m_serviceHost = serviceHost

    End Sub

    ''' <summary>
    ''' Each handler is removed before it is added, so calling this again never attaches a handler
    ''' twice. Start runs only after all four events are wired, so no early event is lost.
    ''' </summary>
    Private Sub AddHandlers()
        If m_ManagementClass Is Nothing Then
            Return
        End If
        RemoveHandler m_ManagementClass.TagsScanned, AddressOf ProcessManagementLoopLog
        AddHandler m_ManagementClass.TagsScanned, AddressOf ProcessManagementLoopLog

        RemoveHandler m_ManagementClass.SetPersonelToMatch, AddressOf SendPersonelToRFIDManager
        AddHandler m_ManagementClass.SetPersonelToMatch, AddressOf SendPersonelToRFIDManager

        RemoveHandler m_ManagementClass.TagScannedThroughDoor, AddressOf ProcessManagementLoopLogTrend
        AddHandler m_ManagementClass.TagScannedThroughDoor, AddressOf ProcessManagementLoopLogTrend
        RemoveHandler m_ManagementClass.RFIDMessage, AddressOf HandleRFIDMessage
        AddHandler m_ManagementClass.RFIDMessage, AddressOf HandleRFIDMessage
        m_ManagementClass.Start()
    End Sub

    ''' <summary>
    ''' Without a manager this returns a new empty dictionary, so callers can enumerate the result
    ''' without a null check; adding to that dictionary does not reach any manager.
    ''' </summary>
    Public Function GetRFIDReaderList() As ConcurrentDictionary(Of Integer, cBaseRFIDClass)
        If m_ManagementClass Is Nothing Then
            Return New ConcurrentDictionary(Of Integer, cBaseRFIDClass)
        End If
        Return m_ManagementClass.GetRFIDReaderList()
    End Function

    ''' <summary>
    ''' Returns -1 when no manager exists, and in that case sIPAddress is left as the caller passed
    ''' it.
    ''' </summary>
    Public Function GetReaderState(iReaderID As Integer, ByRef sIPAddress As String) As Integer
        GetReaderState = -1
        If Not m_ManagementClass Is Nothing Then
            GetReaderState = m_ManagementClass.GetReaderState(iReaderID, sIPAddress)
        End If
    End Function

    ''' <summary>
    ''' A non-negative id first marks the reader row disabled, and the row itself is kept;
    ''' UpdateOrCreateReaderThreadsFromDatabase with the same id sets enabled back to 1. The
    ''' database update runs even when no manager exists, and that case is only logged.
    ''' </summary>
    Public Sub NotifyReadersRemoval(iReaderID As Integer)
        If iReaderID > -1 Then
            Dim sSql As String = "UPDATE rfid_readers SET enabled = 0 WHERE id = " & iReaderID
            modDatabase.ExecuteNonQuery(sSql, "", Nothing, Nothing, 0)
        End If

        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReadersRemoval(iReaderID)
            ' When the last reader has been removed, the manager is disposed and cleared, so the
            ' next load builds a fresh one from the current g_Settings values.
            If m_ManagementClass.GetRFIDReaderList.Count = 0 Then
                m_ManagementClass.Dispose()
                m_ManagementClass = Nothing
            End If
        Else
            AddToAppSpecificDatabaseLog("Reader removal called but management class did not exist. Reader id = " & iReaderID, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
        End If
    End Sub

    ''' <summary>
    ''' This and the pass-throughs below do nothing when no manager exists, and they report nothing
    ''' back to the caller.
    ''' </summary>
    Public Sub NotifyReadersDisconnect(iReaderID As Integer)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReadersDisconnect(iReaderID)
        End If
    End Sub

    ''' <summary>
    ''' The gate, antenna port and duration are handed to the manager unchanged; no range checks are
    ''' made here.
    ''' </summary>
    Public Sub NotifyReaderToActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaPort As Integer, iSeconds As Integer)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReaderToActuateRelay(bOpenGate, iReaderID, iAntennaPort, iSeconds)
        End If
    End Sub

    ''' <summary>
    ''' Either list may be Nothing and is forwarded as given; the manager decides what a missing
    ''' list means.
    ''' </summary>
    Public Sub NotifyReadersToUpdatePersonel(Optional lsBadgeNo As List(Of BadgeData) = Nothing, Optional lsBadgesToDelete As List(Of String) = Nothing)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReadersToUpdatePersonel(lsBadgeNo, lsBadgesToDelete)
        End If
    End Sub

    Public Sub NotifyReadersToDeleteActivities(iReaderId As Integer)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReadersToDeleteActivities(iReaderId)
        End If
    End Sub

    Public Sub NotifyReaderToRestoreFactoryDefaults(iReaderId As Integer)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.NotifyReaderToRestoreFactoryDefaults(iReaderId)
        End If
    End Sub

    ''' <summary>
    ''' Threads are closed before the manager is disposed. Clearing the field turns later
    ''' pass-through calls into no-ops until a reload creates a new manager.
    ''' </summary>
    Public Sub CloseReaderThreads()
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.CloseReaderThreads()
            m_ManagementClass.Dispose()
            m_ManagementClass = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Affects only a manager that already exists; a manager created later takes its values from
    ''' g_Settings instead. The manager's UpdateSettings expects a different argument order, so the
    ''' boolean, interval and coefficient are reordered here. The three trailing -1 values fill
    ''' positions that have no parameter in this method.
    ''' </summary>
    Public Sub UpdateRFIDSettings(iSeconds As Integer,
            iTrendIntervalTimeoutMS As Integer,
            iTrendProcessPercentageThreshold As Integer,
            iTrendProcessThresholdMinScans As Integer,
                                  dSmoothingCoefficient As Decimal, iIntervalMS As Integer, iNullValuesToAverage As Integer,
             bRequireActivityFromBothEntryAndExit As Boolean, iRFIDNullValuesToTrim As Integer, iRFIDEvaluationMethod As Integer, bRFIDDebug As Boolean)
        If Not m_ManagementClass Is Nothing Then
            m_ManagementClass.UpdateSettings(iSeconds, iTrendIntervalTimeoutMS, iTrendProcessPercentageThreshold, iTrendProcessThresholdMinScans,
                                             bRequireActivityFromBothEntryAndExit, iIntervalMS, dSmoothingCoefficient, bRFIDDebug, iNullValuesToAverage, iRFIDNullValuesToTrim,
                                             -1, iRFIDEvaluationMethod, -1D, -1)
        End If
    End Sub

    ''' <summary>
    ''' An id of -1 loads every reader that is not deleted. Any other id re-enables that reader and
    ''' loads it alone. The method returns the reader objects the manager produced, or an empty list
    ''' when the query fails, finds no rows, or leaves no manager.
    ''' </summary>
    Public Function UpdateOrCreateReaderThreadsFromDatabase(Optional iReaderID As Integer = -1) As List(Of cBaseRFIDClass)
        ' Passed to the manager so it knows that the list holds one reader, not the full set.
        Dim bIsSingleReaderUpdate As Boolean = iReaderID > -1
        Dim lAntennas As New List(Of Integer)
        Dim lFinalReaderInfo As New List(Of RFIDReaderInfo)
        If iReaderID > -1 Then
            ' The update runs before the select, so a reader loaded by id always comes back with
            ' enabled = 1.
            Dim sSql As String = "UPDATE rfid_readers SET enabled = 1 WHERE id = " & iReaderID
            modDatabase.ExecuteNonQuery(sSql, "", Nothing, Nothing, 0)
        End If
        Dim sWhere As String = ""
        If iReaderID = -1 Then
            ' Deleted readers are excluded, but disabled ones are still loaded; their enabled flag
            ' travels in bEnabled for the manager to act on.
            sWhere = "WHERE rf.deleted_at IS NULL"
        Else
            sWhere = "WHERE rf.id=" & iReaderID & " AND rf.deleted_at IS NULL"
        End If
        Dim dt As String = "SELECT rf.id,rf.name,rf.rfid_reader_type_id as type_id,rf.number_of_antennas, rf.ip_address, rf.port, rf.other_settings, rf.enabled, rf.only_known_badges, rf.connection_mode, rf.single_tag_mode, rf.tag_collection_interval_ms, wait_to_send_alert_ms, rf.convert_tag_scans_to_decimal FROM rfid_readers rf " & sWhere
        Dim sErr As String = ""
        ' Nothing means the query failed, and sErr then holds the reason; an empty collection
        ' means no reader matched.
        Dim objTable As DataRowCollection = modDatabase.GetDataRowsBySQL(dt, Nothing, Nothing, sErr, -1)
        If objTable Is Nothing Then
            AddToAppSpecificDatabaseLog("Error Getting RFID Settings: " + sErr, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
            Return New List(Of cBaseRFIDClass)
        Else
            If objTable.Count = 0 Then
                Return New List(Of cBaseRFIDClass)
            End If

            Dim lReaderId As New List(Of Integer)
            For Each drReader As DataRow In objTable
                Dim rfidReaderInfo As New RFIDReaderInfo
                ' Each NULL column falls back to the default passed here, mostly -1 or an empty
                ' string.
                rfidReaderInfo.iRFIDReaderID = NullToInteger(drReader("id"), -1)
                rfidReaderInfo.sIPAddress = NullToString(drReader("ip_address"), "")
                rfidReaderInfo.iTCPPort = NullToInteger(drReader("port"), -1)
                rfidReaderInfo.bEnabled = NullToBoolean(drReader("enabled"))
                rfidReaderInfo.sReaderName = NullToString(drReader("name"), "")
                rfidReaderInfo.iTypeId = CType(NullToInteger(drReader("type_id"), -1), RFID_READER_TYPES)
                rfidReaderInfo.bOnlyKnownTags = CInt(NullToBoolean(drReader("only_known_badges"), False))
                rfidReaderInfo.iConnectionType = NullToInteger(drReader("connection_mode"), -1) '0 if we should use tcp, 1 if using serial
                rfidReaderInfo.bSingleTagMode = NullToBoolean(drReader("single_tag_mode"), False)
                rfidReaderInfo.iTagCollectionInterval = NullToInteger(drReader("tag_collection_interval_ms"), -1)
                rfidReaderInfo.iWaitToSendAlertMS = NullToInteger(drReader("wait_to_send_alert_ms"), -1)
                ' In serial mode the ip_address column holds the COM port number and the port
                ' column holds the baud rate. For example, ip_address "3" and port 9600 give
                ' iComPort 3 and iBaudRate 9600. Non-numeric text makes TryParse leave iComPort at
                ' 0.
                If rfidReaderInfo.iConnectionType = 1 Then
                    Integer.TryParse(rfidReaderInfo.sIPAddress, rfidReaderInfo.iComPort)
                    rfidReaderInfo.iBaudRate = rfidReaderInfo.iTCPPort
                End If
                ' Each setting is looked up separately by key in the other_settings text, and the
                ' default given is returned when the key is absent.
                rfidReaderInfo.sUsername = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "username", "")
                rfidReaderInfo.sPassword = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "password", "")
                ' Convert.ToInt32 throws on non-numeric text. Nothing in this method catches the
                ' exception, so one bad value stops the whole load.
                Dim sSeconds As String = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "seconds_until_update_personel", "")
                If Not String.IsNullOrEmpty(sSeconds) Then
                    rfidReaderInfo.iSecondsUntilUpdatePersonel = Convert.ToInt32(sSeconds)
                End If
                Dim sMSToVend = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "milliseconds_vend_gate", "")
                If Not String.IsNullOrEmpty(sMSToVend) Then
                    rfidReaderInfo.iNumberofMillisecondsVendGate = Convert.ToInt32(sMSToVend)
                End If
                Dim sSearchMode As String = ""
                Dim sReaderMode As String = ""
                Dim sVarAntennaPorts As String = ""
                Dim sSession As String = ""
                Dim sPower As String = ""
                ' Search mode, reader mode and session are read only for this reader type. CInt
                ' throws on non-numeric text, while the last four settings use TryParse with text
                ' defaults. A missing link_down_threshold therefore gives 5, and a present but
                ' non-numeric one gives 0.
                If rfidReaderInfo.iTypeId = RFID_READER_TYPES.Impinj Then 'Check if this is an Impinj reader
                    sSearchMode = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "search_mode", "")
                    sReaderMode = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "reader_mode", "")
                    sSession = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "session", "")
                    sPower = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "power", "")

                    If sSearchMode <> "" Then
                        rfidReaderInfo.iSearchMode = CInt(sSearchMode)
                    End If

                    If sReaderMode <> "" Then
                        rfidReaderInfo.iReaderMode = CInt(sReaderMode)
                    End If

                    If sSession <> "" Then
                        rfidReaderInfo.iSession = CInt(sSession)
                    End If

                    Integer.TryParse(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "reboot_after_failures", "0"), rfidReaderInfo.iRebootAfterFailures)
                    Integer.TryParse(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "link_down_threshold", "5"), rfidReaderInfo.iLinkDownThreshold)
                    Integer.TryParse(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "keep_alive_timeout", "3000"), rfidReaderInfo.iKeepAliveTimeout)

                    Boolean.TryParse(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "query_mode", "false"), rfidReaderInfo.bQueryMode)

                End If

                ' Only these three types read antenna_ports and power from the settings; every
                ' other type is limited to antenna port 1 and never sets a power value. For
                ' example, antenna_ports "1,2" produces the clause antenna_port IN( 1,2).
                If rfidReaderInfo.iTypeId = RFID_READER_TYPES.MercInplay Or rfidReaderInfo.iTypeId = RFID_READER_TYPES.Impinj Or rfidReaderInfo.iTypeId = RFID_READER_TYPES.FreedomIOR2000 Then
                    'set antenna ports and power
                    sVarAntennaPorts = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "antenna_ports", "")

                    sPower = GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "power", "")

                Else
                    sVarAntennaPorts = "1"
                End If
                ' For this type, the stored memory snapshot and the last byte read are loaded with
                ' the reader. days_between_purge defaults to 7 and badge_allocation defaults to
                ' 10000. CType throws if days_between_purge is not numeric.
                If rfidReaderInfo.iTypeId = RFID_READER_TYPES.FreedomIOR2000 Then
                    rfidReaderInfo.FreedomMemory = GetByteArrayForFreedom(rfidReaderInfo.iRFIDReaderID, rfidReaderInfo.iLastReadByte)
                    rfidReaderInfo.DaysBetweenPurge = CType(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "days_between_purge", "7"), Integer)
                    ' CType(False, String) gives the text "False", so a missing version_old
                    ' converts back to False.
                    rfidReaderInfo.FreedomVersionOld = CType(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "version_old", CType(False, String)), Boolean)
                    Integer.TryParse(GetSettingsFromOtherSetting(NullToString(drReader("other_settings"), ""), "badge_allocation", "10000"), rfidReaderInfo.iBadgeAllocation)
                End If


                ' The rows returned are readers records (one per antenna) attached to this RFID
                ' reader, limited to the ports listed in sVarAntennaPorts and to rows that are not
                ' deleted.
                Dim sAntennasSql As String = "SELECT id, door_id, antenna_port, rfid_entry_mode, rfid_process_as_trend, enable_same_zone_entry FROM readers WHERE deleted_at IS NULL AND rfid_reader_id = " & rfidReaderInfo.iRFIDReaderID & " AND antenna_port IN( " & sVarAntennaPorts & ")"
                Dim dtAntennas As DataTable = modDatabase.GetDataTableBySQL(sAntennasSql, Nothing, Nothing, "")
                Dim lAntennaId As New List(Of Integer)
                Dim lPortList As New List(Of RFIDAntennaInfo)
                If Not dtAntennas.Rows Is Nothing AndAlso dtAntennas.Rows.Count > 0 Then
                    For Each drAntenna As DataRow In dtAntennas.Rows
                        lAntennas.Add(NullToInteger(drAntenna("id"), -1))
                        Dim newantInfo As New RFIDAntennaInfo
                        ' ReaderID receives the readers row id, not the RFID reader id held in
                        ' rfidReaderInfo.
                        newantInfo.ReaderID = NullToInteger(drAntenna("id"), -1)
                        If rfidReaderInfo.iTypeId = RFID_READER_TYPES.Impinj Then
                            newantInfo.AntennaPort = NullToInteger(drAntenna("antenna_port"), -1)
                        Else
                            newantInfo.AntennaPort = NullToInteger(drAntenna("antenna_port"), -1)
                        End If
                        ' Each antenna gets exactly one entry mode, taken from its own readers
                        ' row.
                        newantInfo.liModes.Add(NullToInteger(drAntenna("rfid_entry_mode"), -1))
                        newantInfo.bProcessAsTrend = NullToBoolean(drAntenna("rfid_process_as_trend"))
                        newantInfo.bProcessActivitiesTwice = NullToBoolean(drAntenna("enable_same_zone_entry"), False)
                        newantInfo.LocationID = NullToInteger(drAntenna("door_id"), -1)
                        ' Every antenna built here is marked as an entry location, whatever its
                        ' entry mode.
                        newantInfo.LocationType = ANTENNA_LOCATION_TYPES.Entry
                        newantInfo.bOnlyKnownTags = rfidReaderInfo.bOnlyKnownTags
                        newantInfo.ReaderType = rfidReaderInfo.iTypeId
                        newantInfo.bSingleTagMode = rfidReaderInfo.bSingleTagMode
                        ' The same power value goes to every antenna of the reader; CType throws
                        ' if the setting is not numeric.
                        If Not String.IsNullOrEmpty(sPower) Then
                            newantInfo.Power = CType(sPower, Integer)
                        End If
                        lPortList.Add(newantInfo)
                    Next
                End If

                ' A reader with no matching antenna rows is still added, with an empty antenna
                ' list.
                rfidReaderInfo.lAntennaInfo = lPortList
                lFinalReaderInfo.Add(rfidReaderInfo)
            Next
            ' The manager is built only once, using g_Settings values and SaveFreedomMemory as the
            ' callback for storing board memory. Later loads reuse it, and setting changes then
            ' arrive only through UpdateRFIDSettings.
            If m_ManagementClass Is Nothing And lFinalReaderInfo.Count > 0 Then
                m_ManagementClass = New modRFIDManager.cRFIDManager(m_db, g_Settings.RFIDDownloadInterval, RFID_FILTER_MODE.Deduplicate,
                                                                        AddressOf SaveFreedomMemory, g_Settings.RFIDDTrendIntervalms, g_Settings.RFIDTrendPercentageThreshold, g_Settings.RFIDTrendThresholdMinScans, g_Settings.RFIDNullValuesToAverageScans, g_Settings.RfidSmoothingCoefficient, g_Settings.RFIDEvaluationInterval, g_Settings.RFIDRequireActivityFromEntryAndExit, g_Settings.RFIDNullValuesToTrim, g_Settings.RFIDEvaluationMethod, g_Settings.RFIDDebug)
                AddHandlers()
            End If
            Dim lReaders As New List(Of cBaseRFIDClass)
            If Not m_ManagementClass Is Nothing Then
                ' An existing manager reconciles its reader threads against this list. A
                ' single-reader update should affect only the reader it names.
                lReaders = m_ManagementClass.UpdateOrCreateReaderThreadsFromDatabase(lFinalReaderInfo, bIsSingleReaderUpdate)
            End If
            If Not m_ManagementClass Is Nothing Then
                ' If the reconcile left no reader running, the manager is released so that an idle
                ' instance is not kept.
                If m_ManagementClass.GetRFIDReaderList.Count = 0 Then
                    m_ManagementClass.Dispose()
                    m_ManagementClass = Nothing
                End If
            End If
            Return lReaders
        End If
    End Function

    Public Function getRFIDManager() As modRFIDManager.cRFIDManager
        Return m_ManagementClass
    End Function

    ''' <summary>
    ''' Every manager message is written to the RFID log, and an error-level message also raises a
    ''' system alert. SaveActivity also calls this at information level when it rejects a repeated
    ''' scan, so those rejections never raise an alert.
    ''' </summary>
    Sub HandleRFIDMessage(sMsg As String, lvl As LOG_TYPE, sTag As String)
        AddToAppSpecificDatabaseLog("RFID Manager Message-" + vbCrLf + sMsg, lvl, LOG_SOURCE.RFID)
        If lvl = LOG_TYPE.ERROR Then
            AddNewAlert("RFID Manager Alert", sMsg, "RFID Manager", ALERT_SOURCE_TYPES.SYSTEM, False, -1)
        End If

    End Sub
    ''' <summary>
    ''' Handles the manager's TagsScanned batches. Repeated reads are reduced to one per location
    ''' and tag, each survivor is saved, and LogDownloaded and ServerLogEvent are raised once for
    ''' the whole batch.
    ''' </summary>
    Private Sub ProcessManagementLoopLog(lRa As List(Of modXPEXPTSharedRFID.RecentActivity))
        ' An empty batch returns before any database work and without raising events.
        If lRa.Count < 1 Then
            Return
        End If
        Dim sErr = ""
        Dim lRaToUse As New List(Of modXPEXPTSharedRFID.RecentActivity)
        'Clean Up any dupes
        Dim lsActivityData As New List(Of ActivityData)
        Dim lsulzData As New List(Of UserLastZoneData)
        Dim lsLogData As New List(Of LogEntry)
        Try
            For Each ra In lRa
                Dim bAddNewRa As Boolean = True
                ' Activities with a LocationID of 0 or less are dropped without being saved or
                ' logged.
                If ra.LocationID > 0 Then
                    ' Reads from these types, and single-tag reads, are kept as they are, so
                    ' repeated reads of one tag are each saved.
                    If ra.ReaderType = RFID_READER_TYPES.FreedomIOR2000 Or ra.ReaderType = RFID_READER_TYPES.NFC Or ra.bSingleTagModeScan Then

                        lRaToUse.Add(ra)

                    Else
                        ' Earlier kept reads are searched linearly for the same location and tag,
                        ' so at most one read per pair survives. A winning read replaces the old
                        ' one at its position, which keeps the save order equal to first-seen
                        ' order.
                        For indexRa As Integer = 0 To lRaToUse.Count - 1
                            Dim ra2 As modXPEXPTSharedRFID.RecentActivity = lRaToUse(indexRa)
                            If ra2.LocationID = ra.LocationID And ra2.TagNo = ra.TagNo Then 'We've found another reading from this door
                                ' For radio reads the higher RSSI wins: an earlier read at -60 is
                                ' replaced by a new read at -50, but not by one at -70. A tie
                                ' keeps the earlier read.
                                If ra.ReaderType = RFID_READER_TYPES.Radio Then ' do RSSI rules- strongest wins
                                    If ra2.RSSI < ra.RSSI Then
                                        'This is more reliable, lets remove the old one from the list and add the new one
                                        lRaToUse.Item(indexRa) = ra
                                        bAddNewRa = False
                                        Exit For
                                    Else
                                        ' old one is more reliable. don't add the new one
                                        bAddNewRa = False
                                        Exit For
                                    End If
                                Else
                                    ' For other types the read with the larger millisecond value
                                    ' on RecentActivity wins, and a tie keeps the earlier read.
                                    If ra2.MillisecondsFromDavesPrime < ra.MillisecondsFromDavesPrime Then
                                        lRaToUse.Item(indexRa) = ra
                                        bAddNewRa = False
                                        Exit For
                                    Else
                                        bAddNewRa = False
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If bAddNewRa Then
                            lRaToUse.Add(ra)
                        End If
                    End If
                End If
            Next

            'Process
            If lRaToUse.Count > 0 Then
                ' Each kept activity is saved separately. An exception thrown outside
                ' SaveActivity's own try block ends this loop in the outer Catch, but activities
                ' collected before it are still raised after the Try.
                For Each RAToSave In lRaToUse
                    Dim saved As ActivityData = Nothing
                    Dim ulzData As UserLastZoneData = Nothing
                    ' Starts as True, so the result counts as saved only when an ActivityData also
                    ' comes back.
                    Dim bActivitySaved As Boolean = True
                    saved = SaveActivity(RAToSave, ulzData, lsLogData, sErr, bActivitySaved)
                    If bActivitySaved And saved IsNot Nothing Then
                        lsActivityData.Add(saved)
                    ElseIf ulzData IsNot Nothing Then
                        lsulzData.Add(ulzData)
                    Else
                        ' sErr is shared across the loop, so the text logged here is whatever the
                        ' last failing step left in it.
                        lsLogData.Add(New LogEntry(LOG_TYPE.INFORMATION, "Activity was not saved: " & sErr, LOG_SOURCE.RFID))
                    End If
                Next
            End If
        Catch ex As Exception
            ' The accumulated sErr is logged together with the exception text.
            sErr &= vbCrLf & "Handled Exception: " & ex.Message
            AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
        End Try
        ' These events run after the Try block, so partial results from a batch that failed
        ' part-way are still published.
        If lsActivityData.Count > 0 Then
            RaiseLogDownloaded(lsActivityData)
        End If
        If lsLogData.Count > 0 Then
            RaiseServerLogEvent(lsLogData)
        End If
    End Sub

    ''' <summary>
    ''' Returns the saved ActivityData on success. On a rejection it returns Nothing and sets
    ''' bActivitySaved to False and sErr to the reason. When the user is already in the target zone
    ''' and last-seen display is enabled, it returns Nothing with ulzData filled and bActivitySaved
    ''' set to True.
    ''' </summary>
    Private Function SaveActivity(ra As modXPEXPTSharedRFID.RecentActivity, ByRef ulzData As UserLastZoneData, ByRef lsLogData As List(Of LogEntry), ByRef sErr As String, ByRef bActivitySaved As Boolean) As ActivityData

        Dim bResult As Boolean = True

        Dim iNumberSaved As Integer = 0
        Dim iBadgeUserId As Integer = -1
        Dim sUserName As String = ""
        Dim iBadgeId As Integer = -1
        Dim sBadgeNo As String = ""
        Dim iDoorId As Integer = -1
        Dim bIsInbound As Boolean = False
        Dim iReaderId = -1
        Dim iRFIDReaderId As Integer = -1
        Dim sDoorName As String = ""
        Dim iZoneIdLocReader As Integer = -1
        Dim iZone1Id As Integer = -1
        Dim iZone2Id As Integer = -1
        Dim bAllowed As Boolean = False
        Dim sZone1Name As String = ""
        Dim sZone2Name As String = ""
        Dim sMsg As String = ""
        ' Filled from the user's current_zone_id in user_occupancy; -1 means no occupancy row or
        ' no zone.
        Dim lastZoneId As Integer = -1
        ' ra.LocationID = READER ID for all RFID readers

        'make sure the badge is in the first verification method. if so, store the Battery reading from the Radio
        Dim sSaveBadgeNo As String = ra.TagNo
        Dim iIndex As Integer = 0

        ' Text that already contains "0x" is used as it is. Shorter tags are left-padded with
        ' zeros to 8 characters and prefixed with the fixed value 26. Longer tags are prefixed
        ' with four times their length, for example 40 for a 10-character tag. The prefix is
        ' written by IntToHex.
        If g_Settings.RFIDEnableWiegandBadgeConversion Then
            Dim sHexString As String = ""

            If sSaveBadgeNo.Contains("0x") Then
                sHexString = sSaveBadgeNo
            ElseIf sSaveBadgeNo.Length < 8 Then 'if has less than 8 characters add 0s
                While sSaveBadgeNo.Length < 8
                    sSaveBadgeNo = "0" & sSaveBadgeNo
                End While
                Dim i As Integer = 26
                sHexString = "0x" & Ralvaria.Utilities.modBaseConversions.Conversions.IntToHex(i, 1) & sSaveBadgeNo
            Else
                Dim i = sSaveBadgeNo.Length * 4
                sHexString = "0x" & Ralvaria.Utilities.modBaseConversions.Conversions.IntToHex(i, 1) & sSaveBadgeNo
            End If
            Dim ob As New Ralvaria.Utilities.cWiegandBadgeInput(Ralvaria.Utilities.cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, sHexString, 26, 1, g_aWF)
            ' An empty conversion result becomes "Unknown Badge Format", which the badge lookups
            ' below will not match.
            If Not String.IsNullOrEmpty(ob.ToString()) Then
                sSaveBadgeNo = ob.ToString()

            Else
                sSaveBadgeNo = "Unknown Badge Format"

            End If
            ' A result that still holds "0x", or equals "-1", only sets sErr; processing carries
            ' on with that badge number.
            If sSaveBadgeNo.Contains("0x") Or sSaveBadgeNo = "-1" Then
                sErr = "Invalid Tag: " & vbCrLf &
                    "Tag Number- " & sSaveBadgeNo & vbCrLf &
        "TimeStamp- " & ra.TimeStamp & vbCrLf &
       "Hex String- " & sHexString
            End If
        End If

        ' Strings that begin with "0x" keep their prefix; all others have leading null padding
        ' removed.
        If Not sSaveBadgeNo.StartsWith("0x") Then
            sSaveBadgeNo = ShaveNullOffFrontOfHexString(sSaveBadgeNo)
        End If
        ' Only the last characters are kept: 150 in general and 24 for NFC reads. For example, a
        ' 30-character NFC tag is cut to Substring(6, 24).
        Dim len As Integer = 150
        If ra.ReaderType = RFID_READER_TYPES.NFC Then
            len = 24
        End If
        If sSaveBadgeNo.Length > len Then
            sSaveBadgeNo = sSaveBadgeNo.Substring(sSaveBadgeNo.Length - len, len)
        End If

        ' do we only process the activity if it's a badge we know?
        ' limit the search to only include badges that we know in the database.
        If ra.bProcessOnlyKnownTags AndAlso modDatabase.ExecuteScalarQuery("SELECT COUNT(b.id) FROM badges b LEFT JOIN users u ON b.user_id = u.id WHERE b.badge_no = '" & Replace(sSaveBadgeNo, "'", "''") & "' AND b.deleted_at IS NULL AND u.deleted_at IS NULL", g_sConn, Nothing, Nothing, "") < 1 Then
            ' This rejection applies only to readers that process known tags alone. Because of the
            ' LEFT JOIN, a badge with no user still counts as known here.
            sErr = "Tag unknown= " & sSaveBadgeNo

            bActivitySaved = False
            Return Nothing
        End If

        ' This lookup requires the badge to have a user and returns at most one row. If no badge
        ' matches, the user id, badge id and last zone all stay -1 for the steps below.
        Dim dtBadges As DataTable = modDatabase.GetDataTableBySQL("SELECT b.id AS badge_id, b.badge_no AS 'BadgeNo', user_occupancy.current_zone_id, u.id AS user_id, (u.first_name || ' ' || u.last_name) AS 'user_name', b.battery FROM badges b LEFT JOIN users u ON b.user_id = u.id LEFT JOIN user_occupancy on user_occupancy.id = u.id WHERE b.badge_no = '" & Replace(sSaveBadgeNo, "'", "''") & "' AND b.user_id IS NOT NULL AND b.deleted_at Is NULL And u.deleted_at Is NULL LIMIT 1", Nothing, Nothing, sErr)
        If dtBadges IsNot Nothing AndAlso dtBadges.Rows.Count > 0 Then
            iBadgeUserId = NullToInteger(dtBadges.Rows(0)("user_id"), -1)
            sUserName = NullToString(dtBadges.Rows(0)("user_name"), "")
            iBadgeId = NullToInteger(dtBadges.Rows(0)("badge_id"), -1)
            lastZoneId = NullToInteger(dtBadges.Rows(0)("current_zone_id"), -1)
            sBadgeNo = NullToString(dtBadges.Rows(0)("BadgeNo"), "")
            Dim bSaveBattery As Boolean = False
            ' Battery levels are stored only for radio reads. A NULL stored level (read as -1) is
            ' always replaced. Otherwise a stored 40 is replaced by a reading of 55 but kept
            ' against a reading of 30.
            If ra.ReaderType = RFID_READER_TYPES.Radio Then
                If NullToInteger(dtBadges.Rows(0)("battery"), -1) > -1 Then
                    If NullToInteger(dtBadges.Rows(0)("battery"), -1) < ra.BatteryLevel Then
                        'SAVE NEW BATTERY LEVEL
                        bSaveBattery = True
                    End If
                Else
                    bSaveBattery = True
                End If
            End If
            If bSaveBattery Then
                Dim lFields As New List(Of String)
                Dim lValues As New List(Of Object)
                lFields.Add("battery")
                lValues.Add(ra.BatteryLevel)
                Dim iTotal As Integer = 0
                ' This update runs outside the activity transaction and before it, so it stays in
                ' place even when the activity is later rejected.
                modDatabase.UpdateRecord(lFields, lValues, "badges", g_sConn, " WHERE id = " & iBadgeId, iTotal, Nothing, Nothing, sErr, False)
            End If
        End If


        'Get Reader Info
        Dim dt2 As DataTable = modDatabase.GetDataTableBySQL("SELECT r.id AS reader_id, r.name AS 'Reader_Name', r.rfid_entry_mode, d.id AS door_id, d.name AS 'door_name', d.zone_1_id, d.zone_2_id, z1.name as 'zone_1_name', z2.name as 'zone_2_name', rf.id AS rfid_id FROM readers r LEFT JOIN doors d ON r.door_id = d.id LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id LEFT JOIN zones z1 ON d.zone_1_id = z1.id LEFT JOIN zones z2 ON d.zone_2_id = z2.id WHERE r.[rfid_reader_id] IS NOT NULL AND r.id = " & ra.iReaderID & " AND r.deleted_at IS NULL LIMIT 1", Nothing, Nothing, sErr)
        ' The reader row is looked up by ra.iReaderID. If it is missing, the reader, door and zone
        ' ids all stay -1.
        If Not dt2 Is Nothing AndAlso dt2.Rows.Count > 0 Then
            iReaderId = NullToInteger(dt2.Rows(0)("reader_id"), -1)
            sDoorName = NullToString(dt2.Rows(0)("Reader_Name"), "")
            iDoorId = NullToInteger(dt2.Rows(0)("door_id"), -1)
            sDoorName = NullToString(dt2.Rows(0)("door_name"), "")
            iZoneIdLocReader = iReaderId
            ' Holds the rfid_entry_mode value. It picks the zone order below and later chooses
            ' between a muster save and an entry save.
            iRFIDReaderId = NullToInteger(dt2.Rows(0)("rfid_entry_mode"), -1)
            ' Mode 0 reverses the door's zones. With zone_1 = 10 and zone_2 = 20, mode 0 gives a
            ' start of 20 and an end of 10, while every other mode gives a start of 10 and an end
            ' of 20.
            Select Case iRFIDReaderId
                Case 0 'Back Door mode-
                    iZone1Id = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                    iZone2Id = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                    sZone1Name = NullToString(dt2.Rows(0)("zone_1_name"), "")
                    sZone2Name = NullToString(dt2.Rows(0)("zone_2_name"), "")
                Case 1 'Only In
                    iZone1Id = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                    iZone2Id = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                    sZone1Name = NullToString(dt2.Rows(0)("zone_1_name"), "")
                    sZone2Name = NullToString(dt2.Rows(0)("zone_2_name"), "")
                Case 3 'Two way
                    iZone1Id = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                    iZone2Id = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                    sZone1Name = NullToString(dt2.Rows(0)("zone_1_name"), "")
                    sZone2Name = NullToString(dt2.Rows(0)("zone_2_name"), "")
                Case 4 'Two way
                    iZone1Id = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                    iZone2Id = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                    sZone1Name = NullToString(dt2.Rows(0)("zone_1_name"), "")
                    sZone2Name = NullToString(dt2.Rows(0)("zone_2_name"), "")
                Case Else
                    iZone1Id = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                    iZone2Id = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                    sZone1Name = NullToString(dt2.Rows(0)("zone_1_name"), "")
                    sZone2Name = NullToString(dt2.Rows(0)("zone_2_name"), "")
            End Select
        End If
        ' we don't want the same door twice in a row
        If g_Settings.RFIDMinSecondsBetweenActivities > 0 Then
            ' The window runs back from the scan time. For a scan at 10:00:30 with a setting of
            ' 20, it looks from 10:00:10. This runs before the UTC conversion below, so it converts
            ' ra.TimeStamp to UTC to match the stored times. Only an exact match of start zone,
            ' end zone and door rejects the scan.
            Dim dtCheckRecentActivity As DataTable = modDatabase.GetDataTableBySQL("SELECT zone_start_id, zone_end_id, door_id FROM badge_activities WHERE user_id = " & iBadgeUserId & " AND timestamp > DATETIME('" & ra.TimeStamp.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "', '-" & g_Settings.RFIDMinSecondsBetweenActivities & " Seconds') ORDER BY id desc LIMIT 1 ", Nothing, Nothing, sErr)
            If Not dtCheckRecentActivity Is Nothing AndAlso dtCheckRecentActivity.Rows.Count > 0 Then
                If NullToInteger(dtCheckRecentActivity.Rows(0)("zone_start_id"), -1) = iZone1Id And NullToInteger(dtCheckRecentActivity.Rows(0)("zone_end_id"), -1) = iZone2Id And NullToInteger(dtCheckRecentActivity.Rows(0)("door_id"), -1) = iDoorId Then
                    sErr = "Tag: " & sSaveBadgeNo & " Direction Determined but returned nothing because the latest recent activity was the same the same direction."
                    ' The rejection is logged at information level, so it produces no alert.
                    HandleRFIDMessage(sErr, LOG_TYPE.INFORMATION, sSaveBadgeNo)
                    bActivitySaved = False
                    Return Nothing
                End If
            End If
        End If

        Dim sverificationMethods As String = ""
        ' Verification methods come from the reader's profile and stay empty when the profile is
        ' missing or deleted.
        Dim dtReaderProfile As DataTable = modDatabase.GetDataTableBySQL("SELECT verification_methods,event_duration_hours,event_error_message FROM reader_profiles WHERE id = (SELECT profile_id from readers where id=" & iReaderId & " LIMIT 1)  AND deleted_at IS NULL", Nothing, Nothing, sErr)
        If Not dtReaderProfile Is Nothing AndAlso dtReaderProfile.Rows.Count > 0 Then
            sverificationMethods = NullToString(dtReaderProfile.Rows(0)("verification_methods"), "")
            Dim iEventDurationHours As Integer = NullToInteger(dtReaderProfile.Rows(0)("event_duration_hours"), -1)
            Dim sEventErrorMessage As String = NullToString(dtReaderProfile.Rows(0)("event_error_message"), "")
        End If
        ' A user that is not found does not stop the save; the activity is recorded as denied,
        ' with "User Not Found" plus any message the reader supplied.
        Dim drUser As DataRow = FindUserRowFromBadgeNumber(sSaveBadgeNo, Nothing, Nothing)

        If drUser Is Nothing Then
            bAllowed = False
            sMsg = "User Not Found"
            If Not String.IsNullOrEmpty(ra.sMessage) Then
                sMsg &= ". " & ra.sMessage
            End If
        Else
            ' For most types, permission is checked here against the target zone and the entry
            ' mode. For NFC and the board type the decision arrives with the read in ra.Success. A
            ' denial keeps the verification message in sMsg, and a grant replaces it with the
            ' reader's message.
            If ra.ReaderType <> RFID_READER_TYPES.FreedomIOR2000 AndAlso ra.ReaderType <> RFID_READER_TYPES.NFC Then
                bAllowed = cXPEValidations.VerifyUserPermission(iReaderId, sMsg, sverificationMethods, drUser, iZone2Id, Nothing, iDoorId, CType(iRFIDReaderId, EntryMode))
                If bAllowed Then sMsg = ra.sMessage
            Else
                'it's already been processed
                bAllowed = ra.Success
                sMsg = ra.sMessage
            End If

        End If
        ' The UTC conversion happens after the recent-activity check, which converts separately,
        ' and before every save, because stored times are UTC.
        ra.TimeStamp = ra.TimeStamp.ToUniversalTime
        Dim sTimeStamp As String = Format(ra.TimeStamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF")


        ' Reaching the zone the user is already in creates no activity, unless the reader
        ' processes activities twice. Two unknown zones, both -1, also count as a match here.
        If iZone2Id = lastZoneId And ra.bProcessActivitiesTwice = False Then


            'only interested in the last seen details then
            UpdateLastSeenInZone(iBadgeUserId, ra.TimeStamp, Nothing, Nothing, sErr)
            If g_Settings.DisplayTimeSinceLastSeenTimestamp Then
                ulzData = New UserLastZoneData
                ulzData.last_seen_timestamp = ra.TimeStamp
                ulzData.last_seen_reader_id = ra.iReaderID
                ulzData.id = iBadgeUserId
                ulzData.current_zone_id = iZone2Id
                bActivitySaved = True
                Return Nothing
            Else
                bActivitySaved = False
                sErr = "User already in zone. Tag Number= " & sSaveBadgeNo
                Return Nothing
            End If

        End If


        Dim ActivityToReturn As ActivityData = Nothing
        Dim Tran As DbTransaction = Nothing
        Dim Conn As DbConnection = Nothing
        Dim bTransSuccess As Boolean = True

        Try
            ' Each activity opens its own connection. The transaction covers both the mustering
            ' group lookup and the save.
            Conn = NewDBConnection(g_sConn, g_iConnType)
            Conn.Open()
            Tran = Conn.BeginTransaction()
            Dim musteringgroupid As Integer = ExecuteScalarQuery("SELECT reader_profiles.mustering_group_id as mustering_group_id from readers left join reader_profiles on readers.profile_id=reader_profiles.id where readers.id = " & iReaderId, "", Conn, Tran, "")
            ' Entry modes 3 and 4 produce a muster activity using the badge number stored in the
            ' database. Every other mode saves an entry activity using the converted tag number.
            If iRFIDReaderId = 3 Or iRFIDReaderId = 4 Then
                bResult = m_serviceHost.SaveMusterActivity(iReaderId, iBadgeId, sBadgeNo, ra.TimeStamp, iBadgeUserId, iDoorId, sUserName, iZone1Id, iZone2Id, musteringgroupid, ActivityToReturn, sMsg, Conn, Tran, sErr)

            Else
                bResult = m_serviceHost.SaveEntryActivity(iBadgeUserId, sUserName, iBadgeId, sSaveBadgeNo, bAllowed, iReaderId, iDoorId, ra.TimeStamp, iZone1Id, iZone2Id, ActivityToReturn, sMsg, -1, 1, "", "", Conn, Tran, sErr, "", "", "", -1)
            End If

            ' The commit happens only when the service host reports success; if it does not, the
            ' transaction is only disposed in Finally.
            If bResult Then
                bActivitySaved = True
                If Not Tran Is Nothing Then
                    Tran.Commit()
                End If
            End If
        Catch ex As Exception
            If Not Tran Is Nothing Then
                Tran.Rollback()
            End If
            bResult = False
            sErr &= vbCrLf & "Handled Exception: " & ex.Message
        Finally
            ' The transaction and connection are released on every path, whether the save
            ' committed, was rolled back, or did neither.
            If Not Tran Is Nothing Then
                Tran.Dispose()
                Tran = Nothing
            End If
            If Not Conn Is Nothing Then
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
                Conn.Dispose()
                Conn = Nothing
            End If
        End Try
        ' A failed save adds its reason to sErr and returns whatever ActivityToReturn holds, which
        ' the callers treat as unsaved when it is Nothing.
        If Not bResult Then
            sErr &= vbCrLf & "Failed to save entry activity for " & iBadgeId
        End If

        Return ActivityToReturn

    End Function

    ''' <summary>
    ''' Imports a downloaded event table for RFID reader iID, using its timestamp, ownertag and
    ''' etype columns. Every row newer than the reader's latest stored activity is saved in one
    ''' transaction, so an exception rolls back the whole import.
    ''' </summary>
    Public Function ProcessLogDownloadedInXPE(dt As DataTable, iID As Integer) As Boolean
        Dim sErr As String = ""
        Dim bResult As Boolean = True
        Dim Conn As DbConnection = Nothing
        Dim Tran As DbTransaction = Nothing

        Dim lsActivityData As New List(Of ActivityData)
        Try
            Conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            Conn.Open()
            Tran = Conn.BeginTransaction()

            ' This fixed cutoff is used only when the MAX query fails. A stored maximum replaces
            ' it, and an empty result sets bLastRecordSeenSet instead.
            Dim dtDefaultMostRecentActivityTime As Date = #5/1/1999 8:30:52 AM#
            'Retrieve the most recent activity that's been recorded
            Dim db As DataTable = GetDataTableBySQL("SELECT MAX(ba.timestamp), r.id FROM badge_activities ba LEFT JOIN readers r ON ba.reader_id = r.id LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id WHERE rf.id = " & iID & " LIMIT 1", Conn, Tran, sErr)
            Dim bLastRecordSeenSet As Boolean = False
            If db IsNot Nothing Then

                If db.Rows.Count > 0 Then

                    If NullToString(db.Rows(0)("MAX(ba.timestamp)"), "") <> "" Then
                        Dim dtTimestamp As Date = Date.Parse(NullToString(db.Rows(0)("MAX(ba.timestamp)"), ""))
                        ' Date.Parse of text without a zone gives an Unspecified kind, which
                        ' ToLocalTime treats as UTC. This brings the stored UTC time into the
                        ' local time of the log rows.
                        dtDefaultMostRecentActivityTime = dtTimestamp.ToLocalTime
                    Else
                        bLastRecordSeenSet = True
                    End If
                Else
                    bLastRecordSeenSet = True
                End If

            End If
            Dim iIndex As Integer = 0

            For Each drLog As DataRow In dt.Rows

                Dim iUserID As Integer = -1
                Dim sName As String = ""
                Dim iBadgeID As Integer = -1
                Dim sBadgeNumber As String = ""

                Dim iReaderID As Integer = -1
                Dim sReaderName As String = ""
                Dim iDoorID As Integer = -1
                Dim sDoorName As String = ""

                Dim iEntryMode As Integer = -1
                Dim iZoneIDToUserLoc As Integer = -1
                Dim iZoneIDFromUserLoc As Integer = -1

                Dim bAllowed As Boolean = False

                Dim sDesc As String = ""

                iIndex += 1


                Dim dtLogTimestamp As DateTime = NullToDate(drLog("timestamp"))

                ' The comparison is strictly greater than, so a row at exactly the stored maximum
                ' is skipped; once no history exists, every row is imported.
                If (dtLogTimestamp > dtDefaultMostRecentActivityTime) Or bLastRecordSeenSet Then

                    Dim sBadgeHex As String = modByteFunctions.ShaveNullOffFrontOfHexString(NullToString(drLog("ownertag"), ""))

                    'Get user data from badge no (NFC#)
                    Dim dt1 As DataTable = GetDataTableBySQL("SELECT b.id AS badge_id, b.badge_no AS 'BadgeNo', u.id AS user_id, (u.first_name || ' ' || u.last_name) AS 'user_name' FROM badges b LEFT JOIN users u ON b.user_id = u.id WHERE b.badge_no = '" & Replace(sBadgeHex, "'", "''") & "' AND b.deleted_at IS NULL AND u.deleted_at IS NULL LIMIT 1", Conn, Tran, sErr)
                    ' An unknown badge leaves the user and badge ids at -1, and the row is still
                    ' saved under the hex number.
                    If Not dt1 Is Nothing AndAlso dt1.Rows.Count > 0 Then

                        iUserID = NullToInteger(dt1.Rows(0)("user_id"), -1)
                        sName = NullToString(dt1.Rows(0)("user_name"), "")
                        iBadgeID = NullToInteger(dt1.Rows(0)("badge_id"), -1)

                    End If

                    'Get Reader Info
                    Dim dt2 As DataTable = GetDataTableBySQL("SELECT r.id AS reader_id, r.name AS 'Reader_Name', r.rfid_entry_mode, d.id AS door_id, d.name AS 'door_name', d.zone_1_id, d.zone_2_id, z1.name as 'zone_1_name', z2.name as 'zone_2_name', rf.id AS rfid_id FROM readers r LEFT JOIN doors d ON r.door_id = d.id LEFT JOIN rfid_readers rf ON r.rfid_reader_id = rf.id LEFT JOIN zones z1 ON d.zone_1_id = z1.id LEFT JOIN zones z2 ON d.zone_2_id = z2.id WHERE r.[rfid_reader_id] IS NOT NULL AND r.rfid_reader_id = " & iID & " AND r.deleted_at IS NULL LIMIT 1", Conn, Tran, sErr)
                    ' The first readers row attached to this RFID reader is used for every log
                    ' row, whatever antenna produced it.
                    If Not dt2 Is Nothing AndAlso dt2.Rows.Count > 0 Then

                        iReaderID = NullToInteger(dt2.Rows(0)("reader_id"), -1)
                        sReaderName = NullToString(dt2.Rows(0)("Reader_Name"), "")
                        iDoorID = NullToInteger(dt2.Rows(0)("door_id"), -1)
                        sDoorName = NullToString(dt2.Rows(0)("door_name"), "")
                        iEntryMode = NullToInteger(dt2.Rows(0)("rfid_entry_mode"), -1)

                        ' Mode 0 gives a destination of zone_2 and a source of zone_1. This is the
                        ' same order SaveActivity passes for mode 0, so both paths store direction
                        ' the same way.
                        Select Case iEntryMode
                            Case 0 'Back Door mode-
                                iZoneIDToUserLoc = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                                iZoneIDFromUserLoc = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                                Dim sZone1Name As String = NullToString(dt2.Rows(0)("zone_1_name"), "")
                                Dim sZone2Name As String = NullToString(dt2.Rows(0)("zone_2_name"), "")

                            Case 1 'Only In
                                iZoneIDToUserLoc = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                                iZoneIDFromUserLoc = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                                Dim sZone1Name As String = NullToString(dt2.Rows(0)("zone_1_name"), "")
                                Dim sZone2Name As String = NullToString(dt2.Rows(0)("zone_2_name"), "")

                            Case Else
                                iZoneIDToUserLoc = NullToInteger(dt2.Rows(0)("zone_1_id"), -1)
                                iZoneIDFromUserLoc = NullToInteger(dt2.Rows(0)("zone_2_id"), -1)
                                Dim sZone1Name As String = NullToString(dt2.Rows(0)("zone_1_name"), "")
                                Dim sZone2Name As String = NullToString(dt2.Rows(0)("zone_2_name"), "")
                        End Select

                    End If

                    Dim dtNew As DateTime = dtLogTimestamp
                    ' The time is turned into UTC text and parsed back by CType below. The saved
                    ' Date therefore carries the UTC clock time with an unspecified kind.
                    Dim sTime As String = Format(dtNew.ToUniversalTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

                    ' Only the exact text "Granted access" counts as allowed. The same text
                    ' becomes the activity description.
                    If NullToString(drLog("etype"), "") = "Granted access" Then
                        bAllowed = True
                    Else
                        bAllowed = False
                    End If
                    sDesc = CType(NullToString(drLog("etype"), ""), String)

                    Dim LastActivity As ActivityData = Nothing
                    bResult = m_serviceHost.SaveEntryActivity(iUserID, sName, iBadgeID, sBadgeHex, bAllowed, iReaderID, iDoorID, CType(sTime, Date), iZoneIDToUserLoc, iZoneIDFromUserLoc, LastActivity, sDesc, -1, 1, "", "", Conn, Tran, sErr, "", "", "", -1)
                    ' A failed row does not stop the loop; later rows continue in the same
                    ' transaction.
                    If Not bResult Then
                        sErr &= vbCrLf & "Failed to save entry activity for " & iBadgeID
                    Else
                        ' Rows the service host reports as duplicates through sErr are saved
                        ' without being raised to listeners.
                        If Not sErr.StartsWith("Duplicate") Then
                            lsActivityData.Add(LastActivity)
                        End If
                    End If
                End If

            Next

            ' Listeners are notified inside the Try, before the transaction is committed.
            If lsActivityData.Count > 0 Then
                RaiseLogDownloaded(lsActivityData)
            End If
            If Not Tran Is Nothing Then
                Tran.Commit()
            End If
        Catch ex As Exception
            If Not Tran Is Nothing Then
                Tran.Rollback()
            End If
            bResult = False
            sErr &= vbCrLf & "Handled Exception: " & ex.Message
            AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
        Finally
            If Not Tran Is Nothing Then
                Tran.Dispose()
                Tran = Nothing
            End If
            If Not Conn Is Nothing Then
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
                Conn.Dispose()
                Conn = Nothing
            End If
        End Try

        ' bResult is overwritten for each processed row. It reports the last row saved, True
        ' when no row passed the cutoff, or False after an exception.
        Return bResult
    End Function

    ''' <summary>
    ''' Handles the manager's SetPersonelToMatch request. It sends every UHF badge that reaches an
    ''' RFID-backed reader through group membership, leaving out deleted, expired, ended and invalid
    ''' records. The joins give one row per badge, group and reader combination. A failed query
    ''' sends nothing.
    ''' </summary>
    Private Sub SendPersonelToRFIDManager()
        Dim sErr As String = ""
        Dim sSql As String = "SELECT u.first_name, u.last_name, b.raw_badge_data, b.badge_no, b.[facility_code], b.[id] AS 'badge_id', c.name AS 'company_name', gu.group_id AS 'group_id', gr.[reader_id], rf.id AS 'rfid_id', t.is_uhf FROM badges b INNER JOIN users u ON b.user_id = u.id INNER JOIN badge_types t ON b.badge_type_id = t.id  LEFT JOIN companies c ON c.id = u.company_id INNER JOIN groups_users gu ON gu.user_id = u.id INNER JOIN groups_readers gr ON gr.[group_id] = gu.group_id INNER JOIN readers r ON r.[id] = gr.reader_id INNER JOIN rfid_readers rf ON rf.id = r.[rfid_reader_id] WHERE u.deleted_at Is NULL AND b.deleted_at IS NULL AND t.is_uhf <> 0 AND (b.expiration_date > NOW() OR b.expiration_date IS NULL OR b.expiration_date = '') AND (u.end_date > NOW() OR u.end_date IS NULL OR u.end_date = '') AND gr.deleted_at IS NULL AND gu.deleted_at IS NULL AND (b.invalid IS NULL OR b.invalid = '') " &
            " AND r.deleted_at IS NULL AND rf.deleted_at IS NULL"
        Dim lsBadges As New List(Of RFIDUserInfo)
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                Dim user As New RFIDUserInfo
                user.sBadge = NullToString(dr("badge_no"), "")
                user.sRawBadgeData = NullToString(dr("raw_badge_data"), "")
                user.iBadge = NullToInteger(dr("badge_id"), -1)
                user.sFirstName = NullToString(dr("first_name"), "")
                user.sLastName = NullToString(dr("last_name"), "")
                user.sCompanyName = NullToString(dr("company_name"), "")
                user.iGroupId = NullToInteger(dr("group_id"), -1)
                user.iRFIDReaderId = NullToInteger(dr("rfid_id"), -1)
                user.bIsUHF = NullToBoolean(dr("is_uhf"))
                Dim sFacilityCode As String = NullToString(dr("facility_code"), "")

                ' Facility codes are read as hex, so "1A" gives 26 and "10" gives 16. Decimal text
                ' below zero, such as "-5", becomes "1", and a blank code also gives 1. Text that
                ' is not hex makes Convert.ToInt32 throw.
                If sFacilityCode.Trim <> "" Then
                    Dim iVal As Integer = 0
                    If Integer.TryParse(sFacilityCode, iVal) Then
                        If iVal < 0 Then
                            sFacilityCode = "1" 'check if the facility code was saved incorrectly
                        End If
                    End If
                    user.iFacilityCode = Convert.ToInt32(sFacilityCode, 16)
                Else
                    user.iFacilityCode = 1
                End If
                lsBadges.Add(user)
            Next
            ' The list is built even without a manager, but it is passed on only when a manager
            ' exists.
            If Not m_ManagementClass Is Nothing Then
                m_ManagementClass.NotifyReaderThreadsToUpdatePersonel(lsBadges)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the stored snapshot and sets iLastByteRead from the same row. Without a stored row,
    ''' it returns a zero-filled array of (8192 * 2) * 8 = 131072 bytes and leaves iLastByteRead as
    ''' it was.
    ''' </summary>
    Private Function GetByteArrayForFreedom(iReaderId As Integer, ByRef iLastByteRead As Integer) As Byte()
        Dim defaultarray((8192 * 2) * 8 - 1) As Byte
        Dim sSql As String = "SELECT memory, last_byte_read FROM freedom_memory WHERE rfid_reader_id = " & iReaderId & " AND deleted_at IS NULL"
        Dim sErr As String = ""
        Dim dt As DataTable = modDatabase.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 AndAlso Not dt.Rows(0)("memory") Is DBNull.Value Then
            Dim rowMemory() As Byte = CType(dt.Rows(0)("memory"), Byte())
            ' A NULL last_byte_read next to stored memory makes this CType throw.
            iLastByteRead = CType(dt.Rows(0)("last_byte_read"), Integer)
            Return rowMemory
        End If


        Return defaultarray


    End Function

    ''' <summary>
    ''' Used as the manager's callback for storing a reader's memory snapshot. It reads the badge
    ''' count from the four bytes at offset 5 with BitConverter, and the badge length from byte 0,
    ''' so the array must hold at least 9 bytes. It updates the existing row, or inserts one when no
    ''' row matches.
    ''' </summary>
    Public Sub SaveFreedomMemory(iRFIDReaderId As Integer, baMemory As Byte(), iLastByteRead As Integer)
        Dim sErr As String = ""
        Dim iNoOfBadgesOnBoard As Integer = BitConverter.ToInt32(baMemory, 5)
        Dim iLengthOfBadge As Integer = Convert.ToInt32(baMemory(0))
        Dim bSuccess As Boolean
        Dim lDBFields As New List(Of String)
        Dim lDBValues As New List(Of Object)


        lDBFields.Add("updated_at")
        lDBValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

        lDBFields.Add("memory")
        lDBValues.Add(baMemory)

        lDBFields.Add("badges_on_board")
        lDBValues.Add(iNoOfBadgesOnBoard)

        lDBFields.Add("badge_length")
        lDBValues.Add(iLengthOfBadge)

        lDBFields.Add("last_byte_read")
        lDBValues.Add(iLastByteRead)

        Dim iRowsAffected As Integer = 0
        bSuccess = modDatabase.UpdateRecord(lDBFields, lDBValues, "freedom_memory", g_sConn, "WHERE rfid_reader_id = " & iRFIDReaderId, iRowsAffected, Nothing, Nothing, sErr, True)

        ' When no row was updated, created_at and rfid_reader_id are added to the same lists, so
        ' the insert also writes every updated field.
        If iRowsAffected = 0 Then
            lDBFields.Add("created_at")
            lDBValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)
            lDBFields.Add("rfid_reader_id")
            lDBValues.Add(iRFIDReaderId)

            ' The insert passes no error text, so on failure the logged sErr holds only what the
            ' update left in it.
            bSuccess = modDatabase.InsertRecord(lDBFields, lDBValues, "freedom_memory", g_sConn, 0, Nothing, Nothing, "", True, -1)
        End If

        If Not bSuccess Then
            AddToAppSpecificDatabaseLog("Failed to save Freedom Memory (RFID Reader " & iRFIDReaderId & "): " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
        Else
            ' The event fires only after a successful update or insert.
            RaiseFreedomBoardUpdated(iRFIDReaderId, iNoOfBadgesOnBoard, iLengthOfBadge, iLastByteRead)
        End If
    End Sub

    ''' <summary>
    ''' Handles the manager's TagScannedThroughDoor batches without removing repeated reads. A
    ''' result counts as saved whenever an ActivityData comes back, and all three events are raised
    ''' when their lists are not empty.
    ''' </summary>
    Private Sub ProcessManagementLoopLogTrend(lRaToUse As List(Of RecentActivity))
        Dim sErr = ""
        Dim lsActivityData As New List(Of ActivityData)
        Dim lsLogEntries As New List(Of LogEntry)
        Dim lsulzData As New List(Of UserLastZoneData)
        Try
            'Process
            If Not lRaToUse Is Nothing Then

                If lRaToUse.Count > 0 Then
                    For Each RAToSave In lRaToUse
                        Dim saved As ActivityData = Nothing
                        Dim bActivitySaved As Boolean = False
                        Dim ulzData As UserLastZoneData = Nothing
                        saved = SaveActivity(RAToSave, ulzData, lsLogEntries, sErr, bActivitySaved)
                        If Not saved Is Nothing Then
                            lsActivityData.Add(saved)
                        ElseIf Not ulzData Is Nothing Then
                            lsulzData.Add(ulzData)
                        Else
                            lsLogEntries.Add(New LogEntry(LOG_TYPE.INFORMATION, "Activity was not saved: " & sErr, LOG_SOURCE.RFID))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The exception text is added to the reasons collected from earlier activities in the
            ' batch.
            sErr &= vbCrLf & "Error In ProcessManagementLoopLogTrend: " & modGeneral.GetExceptionText(ex, 25)
            AddToAppSpecificDatabaseLog(sErr, LOG_TYPE.ERROR, LOG_SOURCE.RFID)
        End Try

        ' Each event is raised after the Try block, so results gathered before an exception are
        ' still published.
        If lsActivityData.Count > 0 Then
            RaiseLogDownloaded(lsActivityData)
        End If
        If lsulzData.Count > 0 Then
            RaiseUserLastZoneChanged(lsulzData)
        End If
        If lsLogEntries.Count > 0 Then
            RaiseServerLogEvent(lsLogEntries)
        End If

    End Sub

End Class
