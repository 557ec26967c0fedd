' Pulls access-control data from a VelocityAdapter server session into the local tables (readers,
' doors, groups, group-reader links, users, pictures, badges and group-user links) and sends local
' badge activity back as integrated events. Full, partial, custom and activity work each keep
' their own VelocityServer field, which CreateSyncTimerSessionIfNeeded connects on first use and
' rebuilds when it has dropped; StopWatchingTables ends them all. Each pull maps remote objects to
' BaseData records, uses GetDeletedRecords on complete lists to raise removals, then raises the
' updated records. A background watcher thread keeps one more session connected with
' SystemTransactionHandler attached, which stores transaction events that ProcessTransactionEvent
' later turns into last-zone records. Within a sync, groups come before group-reader links and
' users before credentials, because the later steps resolve local IDs through external_id lookups
' on those tables.
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports System.Runtime.InteropServices
Imports VelocityAdapter
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports VelocityAdapter.Credential
Imports VelocityAdapter.People
Imports VelocityAdapter.Filters


Imports System.Threading
Imports System.Data.SqlClient
Imports VelocityAdapter.Devices.Doors
Imports VelocityAdapter.Devices
Imports Ralvaria.Utilities.modGeneral
Imports VelocityFunctionGroups.FunctionGroups
Imports VelocityAdapter.CredentialFunctions
Imports VelocityAdapter.UserDefinedFields
Imports VelocityDoorGroups.Readers
Imports VelocityDoorGroups.MasterDoors
Imports VelocityDoorGroups.Doors
Imports Ralvaria.Models
Imports System.Data.Common

''' <summary>
''' Plugs into cBaseDataManager through its overrides; its own state lives in instance fields shared
''' between the sync entry points, the watcher thread and the activity push.
''' </summary>
Public Class VelocityDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' These delegate shapes let UpdateGenericTable handle any table the same way: one fetches the
    ''' remote items, one maps each item to a BaseData record (the lookup variant also gets an open
    ''' database connection), and the last two raise the updated and removed lists.
    ''' UpdateGenericTable casts the fetch result to an IEnumerator(Of Object), so the function
    ''' behind GetDataDelegate has to return an enumerator.
    ''' </summary>
    Delegate Function GetDataDelegate(ByVal vs As VelocityAdapter.VelocityServer) As IEnumerable
    Delegate Function BaseDataDelegateMapData(ByVal dr As Object) As Ralvaria.Models.BaseData
    Delegate Function BaseDataLookupTableDelegateMapData(ByVal dr As Object, ByVal conn As DbConnection) As Ralvaria.Models.BaseData
    Delegate Sub DelegateRecordsUpdated(lst As List(Of Ralvaria.Models.BaseData))
    Delegate Sub DelegateRecordDeleted(lst As List(Of Ralvaria.Models.BaseData))


    ''' <summary>
    ''' Event IDs compared against the event ID stored in a VelocitySWEvent; ProcessTransactionEvent
    ''' acts on ACCESS_GRANTED events.
    ''' </summary>
    Private Enum TRANSACTION_EVENTS
        'OCCUPANCY ZONE CHANGE / AREA CHANGE EVENTS
        ACCESS_GRANTED = 2000   'Doors.AreaFromZone.ToZone
        ACCESS_DENIED_CODE = 2002
        ACCESS_DENIED_ACCESS_ZONE_NOT_ALLOWED_AT_THIS_DOOR = 2031 'Doors.AreaFromZone.ToZone

    End Enum


    ''' <summary>
    ''' Snapshot of the transaction fields that ProcessTransactionEvent needs; it is Serializable
    ''' because SystemTransactionHandler hands it to the message queue or database insert and
    ''' DeserializeSoftwareEventObject rebuilds it later. iU1D1 holds the event's UID1, which is
    ''' matched against badge external IDs.
    ''' </summary>
    <Serializable>
    Private Class VelocitySWEvent
        Public dtTimestamp As Date
        Public iU1D1 As Integer
        Public iEventID As Integer
        Public sAddress As String

        ''' <summary>
        ''' Copies the four values at construction so nothing in the stored object refers back to
        ''' the ITransactionEvent.
        ''' </summary>
        Public Sub New(ByVal _t As ITransactionEvent)
            iEventID = _t.EventID
            iU1D1 = _t.UID1
            sAddress = _t.Address
            dtTimestamp = _t.ServerTime
        End Sub
    End Class
    ''' <summary>
    ''' Carries one outgoing integrated event from getIntegeratedEventData to InsertActivity; P1 to
    ''' P4 are untyped and InsertActivity converts each with CStr, so any value with a string form
    ''' fits.
    ''' </summary>
    Private Class IntegratedEventData
        Public Sub New()

        End Sub
        Public EventID As Integer
        Public Address As String
        Public P1
        Public P2
        Public P3
        Public P4

    End Class


    ''' <summary>
    ''' Splits a dotted address into typed parts; fields start at -1 or empty so an unparsed
    ''' instance can be told apart.
    ''' </summary>
    Private Class NETAddress
        Public sFullAddress As String = ""
        Public sNETType As String = ""
        Public iServerAddress As Integer = -1
        Public iPortAddress As Integer = -1
        Public iDTAddress As Integer = -1
        Public iXAddress As Integer = -1
        Public sPortType As String = ""

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Only an address with exactly six dot-separated parts is parsed: "N.1.2.3.4.P" gives
        ''' sNETType "N", iServerAddress 1, iPortAddress 2, iDTAddress 3, iXAddress 4 and sPortType
        ''' "P". Any other part count keeps the defaults, and a non-numeric middle part makes CInt
        ''' throw. sFullAddress takes the raw input whenever nothing throws.
        ''' </summary>
        Public Sub New(ByVal sAddress As String)


            Dim saNetParameters() As String = sAddress.Split(".")
            If saNetParameters.Length = 6 Then
                sNETType = saNetParameters(0)
                iServerAddress = CInt(saNetParameters(1))
                iPortAddress = CInt(saNetParameters(2))
                iDTAddress = CInt(saNetParameters(3))
                iXAddress = CInt(saNetParameters(4))
                sPortType = saNetParameters(5)
            End If
            sFullAddress = sAddress
        End Sub
    End Class


    'reference settings
    Dim m_sSQLServerInstance As String = ""
    ''' <summary>
    ''' The connection fields are filled by SetSettings and read each time BeginSyncSession or
    ''' TestConnect opens a session; an empty m_sPassword selects the Connect overload without a
    ''' password.
    ''' </summary>
    Dim m_sDatabaseName As String = ""
    Dim m_sPassword As String = ""
    Dim m_bEnableLog As Boolean = False
    Dim m_sWritelogPath As String = ""

    ''' <summary>
    ''' Chooses which Init overload the GetVelocity* helpers use on their door-group and
    ''' function-group adapters: the Boolean one when set, the password one otherwise.
    ''' </summary>
    Dim m_bUseWindowsAuthOnDataAdapter As Boolean = False
    ''' <summary>
    ''' The three trim fields reshape badge numbers in MapVelocityBadges; m_iNumTrailing0s caps how
    ''' many trailing zeros are removed.
    ''' </summary>
    Dim m_bTrimLeading0s As Boolean = False
    Dim m_bTrimTrailing0s As Boolean = False
    Dim m_iNumTrailing0s As Integer = 0
    ''' <summary>
    ''' Set by WatcherThread while its loop runs and polled by StopWatchingTables to know when the
    ''' thread has left.
    ''' </summary>
    Dim m_bWatcherThreadRunning As Boolean = False

    'Session to Velocity to watch the system transactions
    Dim m_vsWatchTables As VelocityAdapter.VelocityServer = Nothing


    'Session to Velocity to pull partial updates
    Dim m_vsPartial As VelocityAdapter.VelocityServer = Nothing
    'Session to Velocity to pull full sync
    Dim m_vsFull As VelocityAdapter.VelocityServer = Nothing
    'Session to Velocity used for Custom Sync Operations
    Dim m_vsCustom As VelocityAdapter.VelocityServer = Nothing
    'Session to Velocity used for to push activity information back into Velocity
    Dim m_vsActivityPush As VelocityAdapter.VelocityServer = Nothing

    ''' <summary>
    ''' Stays Nothing until FillUDFs gets a UDF list; every sync entry point calls FillUDFs only
    ''' while it is Nothing, so once built, even empty, it is not rebuilt for this instance. Keys
    ''' are local custom field names and values the remote UDF IDs, as FillUDFsForUser reads them.
    ''' </summary>
    Dim m_htCustomFieldsWithVelocityIDs As System.Collections.Hashtable = Nothing

    ''' <summary>
    ''' From the CustomFields setting: keys are remote UDF captions and values the local custom
    ''' field names they feed.
    ''' </summary>
    Dim m_htCustomFields As Hashtable = New Hashtable
    Dim m_bCreateDoorForEachReader As Boolean = False
    ''' <summary>
    ''' Zones assigned to doors that MapVelocityDoorFromReader creates from readers.
    ''' </summary>
    Dim m_iZone1 As Integer = -1
    Dim m_iZone2 As Integer = -1

    ''' <summary>
    ''' Stamp of the last successful sync, loaded from the last_partial_sync setting and written
    ''' back after each successful pull; GetVelocityCardholdersPartial filters persons on it minus
    ''' one day.
    ''' </summary>
    Dim m_dtLastPartialUpdate As Date

    ''' <summary>
    ''' Read by WatcherThread at the top of each one-second pass; StartWatchingTables clears it and
    ''' StopWatchingTables sets it.
    ''' </summary>
    Dim m_bAbortThread As Boolean = False
    Dim m_Thread As System.Threading.Thread = Nothing


    ''' <summary>
    ''' Keeps a session field usable: with no object it connects a new one, with a dropped one it
    ''' disconnects and, if that succeeds, reconnects. vs is ByRef so the caller's field receives
    ''' the new object. The result is True only when vs ends up non-Nothing and connected; sErr
    ''' carries any connect or disconnect message.
    ''' </summary>
    Private Function CreateSyncTimerSessionIfNeeded(ByRef vs As VelocityAdapter.VelocityServer, ByRef sErr As String, ByVal sSessionType As String)
        Dim bRet As Boolean = False
        'if the session is nothing then we know
        'we need to connect to velocity, so lets create the session
        If vs Is Nothing Then
            vs = BeginSyncSession(sErr)
        ElseIf Not vs.IsConnected Then
            'we need to disconnect anf see if we can reconnect
            RaiseLoggedEvent("Resetting " & sSessionType & " Session", LOG_TYPE.DEBUG)
            ' If the disconnect throws, the old object stays in vs and the final check returns
            ' False, so the next call tries again.
            bRet = EndSyncSession(vs, sErr)
            If bRet Then
                vs = BeginSyncSession(sErr)
            End If
        End If
        'make sure we are connected
        If vs IsNot Nothing AndAlso vs.IsConnected Then
            bRet = True
        Else
            bRet = False
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Starts off your Velocity Sync
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Private Function BeginSyncSession(ByRef sErr As String) As VelocityAdapter.VelocityServer
        ' Always returns a new object, even when Connect failed, so callers must test IsConnected.
        ' The logging constructor is used only when logging is enabled.
        Dim vs As VelocityAdapter.VelocityServer = Nothing
        If m_bEnableLog Then
            vs = New VelocityAdapter.VelocityServer(m_bEnableLog, m_sWritelogPath)
        Else
            vs = New VelocityAdapter.VelocityServer()
        End If

        ' Connect exceptions are caught and turned into sErr text instead of reaching the caller.
        Try
            If m_sPassword = "" Then
                vs.Connect(m_sSQLServerInstance, m_sDatabaseName)
            Else
                vs.Connect(m_sSQLServerInstance, m_sDatabaseName, m_sPassword)
            End If
        Catch ex As Exception
            sErr = "Failed to create Sync Thread Session: " & ex.Message & vbCrLf & "0x" & ex.HResult & vbCrLf
        End Try


        ' A session that did not connect is disconnected and the error is logged; if Connect
        ' returned without throwing yet is not connected, sErr still holds whatever the caller
        ' passed in.
        If vs Is Nothing OrElse vs.IsConnected = False Then
            If (vs IsNot Nothing) Then
                vs.Disconnect()
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End If

        Return vs
    End Function

    ''' <summary>
    ''' Ends a session only if it is connected and returns True for Nothing or already dropped
    ''' sessions. The caller's field keeps its object, so a later CreateSyncTimerSessionIfNeeded
    ''' takes the not-connected branch and builds a fresh session.
    ''' </summary>
    Private Function EndSyncSessionIfNecessary(ByRef vs As VelocityAdapter.VelocityServer, ByRef sErr As String, ByVal sSyncType As String) As Boolean
        Dim bRet As Boolean = True

        If vs IsNot Nothing AndAlso vs.IsConnected Then
            bRet = EndSyncSession(vs, sErr)
            If Not bRet Then
                RaiseLoggedEvent("Failed to end " & sSyncType & " Session: " & sErr, LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Successfully Ended " & sSyncType & " Session: " & sErr, LOG_TYPE.DEBUG)
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Returns False only when Disconnect throws; a Nothing or already disconnected session counts
    ''' as ended.
    ''' </summary>
    Private Function EndSyncSession(ByVal vs As VelocityAdapter.VelocityServer, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            If vs IsNot Nothing Then
                If vs.IsConnected Then
                    vs.Disconnect()
                End If
                vs = Nothing
            End If
            bRet = True
        Catch ex As Exception
            sErr = "Failed to Disconnect Velocity Server: " & ex.Message
            bRet = False
        End Try

        Return bRet
    End Function
    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.VELOCITY
    End Function

    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Base settings are applied first; each key here is optional and a missing key keeps the
    ''' field's earlier value or default. CStr, CBool, CDate and CInt throw on values they cannot
    ''' convert, while the zone keys go through Integer.TryParse instead.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.ContainsKey("SQLServerInstance") Then
            m_sSQLServerInstance = CStr(ht("SQLServerInstance"))
        End If
        If ht.ContainsKey("DatabaseName") Then
            m_sDatabaseName = CStr(ht("DatabaseName"))
        End If
        If ht.ContainsKey("Password") Then
            m_sPassword = CStr(ht("Password"))
        End If
        If ht.ContainsKey("EnableLogging") Then
            m_bEnableLog = CBool(ht("EnableLogging"))
        End If

        If ht.ContainsKey("WriteLogPath") Then
            m_sWritelogPath = CStr(ht("WriteLogPath"))
        End If

        If ht.ContainsKey("last_partial_sync") Then
            m_dtLastPartialUpdate = CDate(ht("last_partial_sync"))
        End If
        If ht.ContainsKey("UseWindowsAuthOnDataAdapter") Then
            m_bUseWindowsAuthOnDataAdapter = CBool(ht("UseWindowsAuthOnDataAdapter"))
        End If
        If ht.ContainsKey("TrimLeading0s") Then
            m_bTrimLeading0s = CBool(ht("TrimLeading0s"))
        End If
        If ht.ContainsKey("TrimTrailing0s") Then
            m_bTrimTrailing0s = CBool(ht("TrimTrailing0s"))
        End If
        If ht.ContainsKey("NumTrailing0s") Then
            m_iNumTrailing0s = CInt(ht("NumTrailing0s"))
        End If
        If ht.ContainsKey("CreateDoorForEachReader") Then
            m_bCreateDoorForEachReader = CBool(ht("CreateDoorForEachReader"))
        End If
        If ht.ContainsKey("Zone1") Then
            ' Integer.TryParse writes 0 when parsing fails, so a non-numeric Zone1 such as "abc"
            ' gives 0 rather than the -1 the local starts with.
            Dim iZone1 As Integer = -1
            Integer.TryParse(CStr(ht("Zone1")), iZone1)
            m_iZone1 = iZone1
        End If
        If ht.ContainsKey("Zone2") Then
            Dim iZone2 As Integer = -1
            Integer.TryParse(CStr(ht("Zone2")), iZone2)
            m_iZone2 = iZone2
        End If
        If ht.ContainsKey("CustomFields") Then
            ' The CustomFields entry is assigned as a reference, so later changes to that
            ' Hashtable show through here.
            m_htCustomFields = ht("CustomFields")
        End If

    End Sub

    ''' <summary>
    ''' Status is a live test: TestConnect opens and closes a separate session on each call.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Return TestConnect(sErr)
    End Function

    ''' <summary>
    ''' The form receives the shared settings table and the database connection.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim vsf As New frmVelocityDataManager
        Return vsf.ShowVelocitySetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Runs the partial pull on m_vsPartial: the UDF map if still missing and custom fields are
    ''' configured, groups and group-reader links, changed users and pictures, then badges and group
    ''' links for only those users. Each step runs only while every earlier one succeeded, and the
    ''' stamp moves forward only when all succeed, so a failed run is covered by the next one.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bRet As Boolean = True

        RaiseLoggedEvent("Partial Table Update Begin: " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        ' The return value is replaced by the explicit state check below, which also logs the
        ' failure.
        bRet = CreateSyncTimerSessionIfNeeded(m_vsPartial, sErr, "partial")
        If m_vsPartial Is Nothing OrElse Not m_vsPartial.IsConnected Then
            bRet = False
            RaiseLoggedEvent("Failed to start Sync Session: " & sErr & vbCrLf & "Exiting Partial Sync", LOG_TYPE.ERROR)
        End If

        'Fill up the custom fields if we havent yet
        If m_htCustomFieldsWithVelocityIDs Is Nothing AndAlso m_htCustomFields.Count > 0 Then
            'dont update if an error opccured
            If bRet Then FillUDFs(m_vsPartial)
        End If

        'update the groups and reader groups
        If bRet Then bRet = GetGroupsAndReaderGroups(m_vsPartial)

        ' Update all the users and credentials that changed
        Dim lChangedUsers As List(Of BaseData) = Nothing
        ' On a partial pull GetUsersAndPictures hands back the changed users through
        ' lChangedUsers, which limits the credential query that follows.
        If bRet Then bRet = GetUsersAndPictures(m_vsPartial, True, lChangedUsers)

        If bRet Then bRet = GetUserGroupsFromCredential(m_vsPartial, True, lChangedUsers)

        'update the last sync time
        If bRet Then
            ' The new stamp is stored in the settings table and raised so the host can keep it;
            ' the next partial pull compares person versions against it minus one day.
            m_dtLastPartialUpdate = Now
            m_htSettings("last_partial_sync") = m_dtLastPartialUpdate
            RaiseTableStateChangedFromDataManager("last_partial_sync", m_dtLastPartialUpdate)
        End If

        RaiseLoggedEvent("Partial Table Update Finish: " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        Return bRet
    End Function

    ''' <summary>
    ''' Runs the full pull on m_vsFull: readers, optionally one door per reader, groups and
    ''' group-reader links, all users and pictures, then all badges and group-user links. Every step
    ''' here works on complete lists, so records missing from the remote side are raised as removed.
    ''' A success also moves the partial stamp forward.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bRet As Boolean = True

        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        bRet = CreateSyncTimerSessionIfNeeded(m_vsFull, sErr, "full")
        If m_vsFull Is Nothing OrElse Not m_vsFull.IsConnected Then
            bRet = False
            RaiseLoggedEvent("Failed to start Sync Session: " & sErr & vbCrLf & "Exiting Full Sync", LOG_TYPE.ERROR)
        Else
            RaiseLoggedEvent("Successfully connected", LOG_TYPE.DATABASE)
        End If

        'Fill up the custom fields if we havent yet
        If m_htCustomFieldsWithVelocityIDs Is Nothing AndAlso m_htCustomFields.Count > 0 Then
            'dont update if an error opccured
            If bRet Then FillUDFs(m_vsFull)
        End If


        'UPDATE READERS
        'non optimized but easier to read version
        RaiseLoggedEvent("Begin Update Readers", LOG_TYPE.DATABASE)
        If bRet Then
            ' Readers use the generic path; no lookup mapper is given, so MapVelocityReader maps
            ' each item without a database connection.
            bRet = UpdateGenericTable(m_vsFull, AddressOf GetVelocityReaders, "readers", AddressOf MapVelocityReader, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        End If
        ' Doors are derived from readers: htReaders gives the local ID for each prefixed reader
        ' external_id and htDoors holds the existing undeleted doors by external_id.
        ' MapVelocityDoorFromReader reuses an existing door as is and creates a new one with the
        ' configured zones; the reader list is fetched a second time for this pass.
        If bRet AndAlso m_bCreateDoorForEachReader Then
            Dim htReaders As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False)
            Dim htDoors As New Hashtable
            For Each dr As DataRow In g_dbConn.GetDataTableBySQL("SELECT * FROM doors WHERE external_id IS NOT NULL AND deleted_at IS NULL", Nothing, Nothing, "").Rows
                htDoors(CStr(dr("external_id"))) = New DoorData(dr)
            Next
            bRet = UpdateGenericTable(m_vsFull, AddressOf GetVelocityReaders, "doors", Function(r) MapVelocityDoorFromReader(CType(MapVelocityReader(r), ReaderData), htDoors, htReaders), Nothing, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
        End If

        'UPDATE GROUPS AND READER GROUPS
        'We will by default run this on partial and full syncs
        If bRet Then bRet = GetGroupsAndReaderGroups(m_vsFull)


        ' UPDATE USERS AND PICTURES
        If bRet Then bRet = GetUsersAndPictures(m_vsFull)

        ' UPDATE USER GROUPS
        If bRet Then bRet = GetUserGroupsFromCredential(m_vsFull, False, Nothing)

        'update the last sync time
        If bRet Then
            ' Same stamp bookkeeping as the partial pull.
            m_dtLastPartialUpdate = Date.Now
            m_htSettings("last_partial_sync") = m_dtLastPartialUpdate
            RaiseTableStateChangedFromDataManager("last_partial_sync", m_dtLastPartialUpdate)
        End If

        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

        Return bRet
    End Function

    ''' <summary>
    ''' Pulls one list on m_vsCustom. USERS with bPartial pulls changed users, their badges and
    ''' group links, and moves the stamp; USERS without bPartial pulls all users and pictures only;
    ''' GROUPS_USERS pulls all badges and group links with removals. Any other list connects and
    ''' returns True without pulling.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(ByVal sender As Object, ByVal listName As LISTS, ByVal bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bRet As Boolean = False

        bRet = CreateSyncTimerSessionIfNeeded(m_vsCustom, sErr, "custom")
        If Not bRet Then
            RaiseLoggedEvent("Failed to start Sync Session: " & sErr & vbCrLf & "Exiting Custom Sync", LOG_TYPE.ERROR)
            Return False
        End If
        Dim lstChangedUsers As List(Of BaseData) = Nothing

        Select Case listName
            Case LISTS.USERS

                If bPartial Then
                    If m_htCustomFieldsWithVelocityIDs Is Nothing AndAlso m_htCustomFields.Count > 0 Then
                        'dont update if an error occured
                        If bRet Then FillUDFs(m_vsCustom)
                    End If

                    'Set the start time of the sync
                    Dim dtStartSync As Date = Date.Now

                    ' Changed users are passed to the credential pull through lstChangedUsers, as
                    ' in UpdatePartialTables.
                    bRet = GetUsersAndPictures(m_vsCustom, True, lstChangedUsers)

                    If bRet Then bRet = GetUserGroupsFromCredential(m_vsCustom, True, lstChangedUsers)

                    'update the last sync time
                    If bRet Then
                        m_dtLastPartialUpdate = Date.Now
                        m_htSettings("last_partial_sync") = m_dtLastPartialUpdate
                        RaiseTableStateChangedFromDataManager("last_partial_sync", m_dtLastPartialUpdate)
                    End If

                Else
                    If m_htCustomFieldsWithVelocityIDs Is Nothing AndAlso m_htCustomFields.Count > 0 Then
                        'dont update if an error occured
                        If bRet Then FillUDFs(m_vsCustom)
                    End If
                    ' The full user pull here does not touch badges or the sync stamp.
                    bRet = GetUsersAndPictures(m_vsCustom)
                End If
            Case LISTS.GROUPS_USERS
                bRet = GetUserGroupsFromCredential(m_vsCustom, False, Nothing)

        End Select

        Return bRet
    End Function

    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        'Velocity doesnt have the ability to pull occupancy last zone data very well.
        'However using software events we can accomidate that feature
        Throw New NotImplementedException("Not Implemented In this data manager. Occupancy updates via Software Events Only")
    End Function

    ''' <summary>
    ''' The activity row is read from the local database before any session is used, so lookup
    ''' problems return the code getIntegeratedEventData set without connecting. A connection
    ''' failure is reported as PERMANENT_FAILURE_DATAMANAGER; otherwise the result of InsertActivity
    ''' is returned and logged.
    ''' </summary>
    Public Overrides Function AddActivity(obj As Ralvaria.Models.ActivityData, oSessionArgument As Object, ByRef sErr As String, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT
        Dim ret As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
        Dim activityData As VelocityDataManager.IntegratedEventData = getIntegeratedEventData(obj, sErr, ret, conn, trans)
        If activityData Is Nothing Then
            Return ret
        End If

        If Not CreateSyncTimerSessionIfNeeded(m_vsActivityPush, sErr, "activity") Then
            sErr = "Failed to connect to send activity.  Could not connect to Velocity- " & obj.id & " Error- " & sErr
            Return modXPEModelDataTypes.ACTIVITY_RESULT.PERMANENT_FAILURE_DATAMANAGER
        End If

        ' ret is still SUCCESS here whenever activity data came back, since
        ' getIntegeratedEventData sets aRet only on the paths that return Nothing.
        If ret = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS Then
            ret = InsertActivity(activityData, m_vsActivityPush, sErr)
            If ret <> modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS Then
                RaiseLoggedEvent("Failed to send activity id- " & obj.id & " Error- " & sErr, LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Successfully Sent activity id- " & obj.id, LOG_TYPE.DEBUG)
            End If

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Both software event entry points hand the serialized object to ProcessTransactionEvent;
    ''' queue processing passes its connection and transaction through.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Return ProcessTransactionEvent(obj, lst, sErr, conn, trans)
    End Function

    ''' <summary>
    ''' lType and bRemoveEvent do not change the result here, and no connection is passed.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Return ProcessTransactionEvent(obj, lBaseData, sErr, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The watcher thread starts only when occupancy pulling or activities from the data manager
    ''' are enabled. It is a background thread, so it does not keep the process alive on its own.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()
        If m_bPullOccupancy Or m_bActivitiesFromDM Then

            'Start a new thread to watch the activity
            m_bAbortThread = False
            m_Thread = New System.Threading.Thread(AddressOf WatcherThread)
            m_Thread.Name = "Velocity Activity Thread"
            m_Thread.IsBackground = True
            m_Thread.Start()
        End If

    End Sub


    ''' <summary>
    ''' Stopping runs in a fixed order: raise the abort flag, end the four sync sessions, wait for
    ''' the watcher loop, then detach the handler and end the watcher session. Ending the watcher
    ''' session only after the loop has exited keeps the loop from reconnecting it in between.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        Dim sErr As String = ""
        m_bAbortThread = True
        EndSyncSessionIfNecessary(m_vsFull, sErr, "Full")
        EndSyncSessionIfNecessary(m_vsPartial, sErr, "Partial")
        EndSyncSessionIfNecessary(m_vsCustom, sErr, "Custom")
        EndSyncSessionIfNecessary(m_vsActivityPush, sErr, "Activity")

        Dim iCount As Integer = 0

        ' Polls every 200 ms; iCount passes 25 after 26 sleeps, so the thread is aborted after
        ' about 5.2 seconds of waiting.
        While m_bWatcherThreadRunning
            If iCount > 25 Then
                m_Thread.Abort()
                m_Thread = Nothing
                m_bWatcherThreadRunning = False
                Exit While
            End If
            iCount += 1
            Thread.Sleep(200)
        End While

        If m_vsWatchTables IsNot Nothing Then
            RemoveHandler m_vsWatchTables.SystemTransaction, AddressOf SystemTransactionHandler
            EndSyncSessionIfNecessary(m_vsWatchTables, sErr, "Watcher")
        End If

        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Keeps m_vsWatchTables connected, checking once a second until m_bAbortThread is set. The
    ''' handler is attached only when the session goes from not connected to connected, so events
    ''' arrive through the current session object. Exceptions are logged and the loop keeps going.
    ''' </summary>
    Private Sub WatcherThread()
        Dim sErr As String = ""
        m_bWatcherThreadRunning = True

        While True
            Try
                If m_bAbortThread Then
                    Exit While
                End If
                Dim bSessionCreated As Boolean = False
                ' bWasConnected records the state before the reconnect attempt so a rebuilt
                ' session can be told apart from one that stayed up.
                Dim bWasConnected As Boolean = False
                If m_vsWatchTables IsNot Nothing AndAlso m_vsWatchTables.IsConnected Then
                    bWasConnected = True
                End If

                bSessionCreated = CreateSyncTimerSessionIfNeeded(m_vsWatchTables, sErr, "watcher")

                If Not bWasConnected Then
                    If bSessionCreated Then
                        ' Removing first means a session object that already had the handler does
                        ' not get it a second time.
                        RemoveHandler m_vsWatchTables.SystemTransaction, AddressOf SystemTransactionHandler
                        AddHandler m_vsWatchTables.SystemTransaction, AddressOf SystemTransactionHandler
                    End If
                End If

                Thread.Sleep(1000)
            Catch ex As Exception
                RaiseLoggedEvent("Error in watcher threader: " & ex.Message, LOG_TYPE.ERROR)
            End Try
        End While

        m_bWatcherThreadRunning = False
    End Sub

    ''' <summary>
    ''' Only transactions with TransactionType 0 are stored. Each is wrapped in a VelocitySWEvent
    ''' and written to the message queue when m_bEnableMSMQ is set, or to the software events table
    ''' otherwise; failures are logged, and exceptions stop here instead of reaching the code that
    ''' raised the event.
    ''' </summary>
    Private Sub SystemTransactionHandler([event] As ITransactionEvent)
        Dim sErr As String = ""
        If [event].TransactionType = 0 Then
            Try
                If m_bEnableMSMQ Then
                    RaiseLoggedEvent("SoftwareEventHandler Object:" & CStr([event].UID1), LOG_TYPE.VERBOSE)
                    If Not InsertSoftwareEventObjectIntoMessageQueue(New VelocitySWEvent([event]), sErr, False) Then
                        RaiseLoggedEvent("Failed to insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                    End If
                Else
                    If Not InsertSoftwareEventObjectIntoDatabase(New VelocitySWEvent([event]), modDataManagerEnums.LISTS.SOFTWARE_EVENTS, False, sErr, "", False) Then
                        RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                    End If

                End If
            Catch ex As Exception
                RaiseLoggedEvent("Failure in System Transaction Handler- " & ex.Message, LOG_TYPE.ERROR)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Function that checks the list of events for any occupancy events. 
    ''' Each event must have a corresponding occupancy object before it should be fired.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <param name="lBasedata"></param>
    Private Function ProcessTransactionEvent(ByVal obj As Object, ByRef lBasedata As List(Of BaseData), ByRef sErr As String, conn As DbConnection, trans As DbTransaction)
        Dim bRet As Boolean = True
        Dim userLastZone As UserLastZoneData = New UserLastZoneData
        'Update the Occupancy Here from the deserialzied object
        Dim oObj As Object = DeserializeSoftwareEventObject(obj)
        ' Objects of any other type are ignored and the function returns True with nothing added.
        If TypeOf oObj Is VelocitySWEvent Then

            Try
                ' oObj is typed Object, so its fields are read by late binding; only
                ' ACCESS_GRANTED events produce a record.
                If oObj.iEventID = TRANSACTION_EVENTS.ACCESS_GRANTED Then
                    'Add or update occupancy for user who exited
                    Dim getUsername As String = "SELECT u.external_id FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at Is NULL And u.deleted_at Is NULL AND b.external_id ='" & GetExternalIDPrefix() & oObj.iU1D1 & "'"
                    ' The badge is found by its external_id, which is the external ID prefix
                    ' followed by the event's UID1; with no undeleted badge and user, nothing is
                    ' added.
                    Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(getUsername, Nothing, Nothing, sErr)

                    If dtUser IsNot Nothing AndAlso dtUser.Rows.Count > 0 Then
                        userLastZone.external_id = CStr(dtUser.Rows(0)("external_id"))
                        ' The server time is converted to UTC and then marked Unspecified, so the
                        ' stored value carries UTC clock time with no time zone kind; last_seen
                        ' takes the same value.
                        userLastZone.current_zone_timestamp = oObj.dtTimestamp.ToUniversalTime
                        userLastZone.current_zone_timestamp = DateTime.SpecifyKind(userLastZone.current_zone_timestamp, DateTimeKind.Unspecified)
                        userLastZone.last_seen_timestamp = userLastZone.current_zone_timestamp

                        'find our reader id from the address
                        Dim sAddress As String = oObj.sAddress
                        ' Spaces are removed from the event address before matching, and single
                        ' quotes are doubled for the SQL text. Readers store
                        ' "Address&&ReaderIndex" in external_data (see MapVelocityReader), so the
                        ' LIKE finds any door whose entry or exit reader's external_data contains
                        ' the address.
                        sAddress = sAddress.Replace(" ", "")
                        Dim sSqlAddress As String = sAddress.Replace("'", "''")
                        Dim sql As String = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external, rExit.external_data as exit_address, rEntry.external_data as entry_external" & _
                                            " FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id WHERE (rExit.external_data Like '%" & sSqlAddress & "%' OR rEntry.external_data LIKE '%" & sSqlAddress & "%')"
                        Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sql, Nothing, Nothing, sErr)
                        If dtDoor IsNot Nothing AndAlso dtDoor.Rows.Count > 0 Then
                            ' Only the first matching door is used. If its exit reader's
                            ' external_data contains the address, the user is placed in zone_1 of
                            ' that door, otherwise in zone_2; a null zone gives -1. For a door
                            ' from zone 3 to zone 7, a read at its exit reader gives 3 and a read
                            ' at its entry reader gives 7.
                            If NullToString(dtDoor.Rows(0)("exit_address"), "").Contains(sAddress) Then
                                userLastZone.current_zone_id = NullToInteger(dtDoor.Rows(0)("zone_1_id"), -1)
                            Else
                                userLastZone.current_zone_id = NullToInteger(dtDoor.Rows(0)("zone_2_id"), -1)
                            End If

                            ' The record is added only when both the badge owner and a door were
                            ' found.
                            lBasedata.Add(userLastZone)
                        End If

                    End If
                End If
            Catch ex As Exception
                ' Any exception is logged and turns the result to False.
                RaiseLoggedEvent("Failed to process Message Queue Event- " & ex.Message, LOG_TYPE.ERROR)
                bRet = False
            End Try




        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Takes in a velocity data enumerator which is just list of the base data object to map in the reader database 
    ''' </summary>
    ''' <param name="vs">Velocity Server Object used to get the data</param>
    ''' <param name="GetDataFunction">Function delegate used to get the IEnumerable object with the data of ojects for the table</param>
    ''' <param name="sXPETableName">Table name in XPE</param>
    ''' <param name="mapDataFunction">Delegate function used to mape data for non lookup tables</param>
    ''' <param name="mapRelatedDataFunction">Delegate function used to mape data for lookup tables </param>
    ''' <returns></returns>
    Private Function UpdateGenericTable(ByVal vs As VelocityAdapter.VelocityServer, ByVal GetDataFunction As GetDataDelegate, _
                                        ByVal sXPETableName As String, ByVal mapDataFunction As BaseDataDelegateMapData, _
                                        ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, ByVal updatedFunction As DelegateRecordsUpdated, _
                                        ByVal deletedFunction As DelegateRecordDeleted) As Boolean
        ' Pulls one whole table: fetch, map each item, then raise removals and updates. The first
        ' element is peeked so a database connection is opened only when there is data, after
        ' which Reset rewinds the enumerator, so the fetch function has to return one that
        ' supports Reset. The connection goes only to mapRelatedDataFunction, which takes
        ' precedence over mapDataFunction when both are given; items that map to Nothing are
        ' skipped.
        Dim bRet As Boolean = True
        Dim lst As New List(Of BaseData)()
        Dim lstDeleted As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim bListPulled As Boolean = False

        Try
            Dim enum1 As IEnumerator(Of Object) = Nothing
            If GetDataFunction IsNot Nothing Then
                enum1 = CType(GetDataFunction(vs), System.Collections.Generic.IEnumerator(Of Object))
            End If

            If enum1 IsNot Nothing Then
                Dim bHasData As Boolean = False

                While enum1.MoveNext
                    bHasData = True
                    Exit While
                End While
                If bHasData Then
                    enum1.Reset()

                    Dim sConnErr As String = ""
                    conn = g_dbConn.CreateDbConnection(sConnErr)
                    conn.Open()
                End If


                'Lets just update everything
                While enum1.MoveNext
                    'Loop through the results of the dataset
                    'Process the XPE row
                    Dim oResult As BaseData = Nothing


                    If mapRelatedDataFunction IsNot Nothing Then
                        oResult = mapRelatedDataFunction(enum1.Current, conn)
                    Else
                        oResult = mapDataFunction(enum1.Current)
                    End If

                    If oResult IsNot Nothing Then
                        lst.Add(oResult)
                    End If
                End While
                ' bListPulled becomes True only after the whole enumeration has finished, so
                ' removals are computed only from a complete list and a pull that threw part way
                ' never flags records as deleted.
                bListPulled = True

            Else
                RaiseLoggedEvent("Failed to return " & sXPETableName & " data", LOG_TYPE.DATABASE)
            End If

        Catch ex As Exception
            ' Records mapped before the exception are still raised as updated below, though no
            ' removals are computed.
            bRet = False
            RaiseLoggedEvent("Error Pulling Readers: " & ex.Message, LOG_TYPE.DATABASE)
        Finally
            ' The connection is closed and disposed whether or not mapping threw.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose() : conn = Nothing
            End If
        End Try

        ' badge_activities is never compared for removals; every other table raises the records
        ' GetDeletedRecords finds missing from the list.
        If bListPulled AndAlso Not sXPETableName = "badge_activities" Then
            lstDeleted = GetDeletedRecords(sXPETableName, lst, True, Nothing)
            If (lstDeleted.Count > 0) Then
                deletedFunction(lstDeleted)
            End If
        End If
        'this will update the rest of the records

        If lst.Count > 0 Then
            updatedFunction(lst)
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Builds m_htCustomFieldsWithVelocityIDs in two passes: first a caption-to-ID table of the
    ''' remote UDFs, where the first UDF with a given caption wins, then, for each configured
    ''' caption found in it, an entry from the local field name to that UDF ID. If the remote list
    ''' comes back Nothing, the map stays Nothing and the next sync tries again. Example: setting
    ''' "Dept" to "department" with remote UDF "Dept" of ID 7 gives the entry "department" to 7.
    ''' </summary>
    Private Sub FillUDFs(ByVal vs As VelocityAdapter.VelocityServer)
        RaiseLoggedEvent("Building UDF Structure", LOG_TYPE.DEBUG)
        Dim htExistingCustomFields As New System.Collections.Hashtable

        Dim objlst As List(Of IUserDefinedFieldInfo) = vs.GetUserDefinedFields()
        If objlst IsNot Nothing Then
            If m_htCustomFieldsWithVelocityIDs Is Nothing Then
                m_htCustomFieldsWithVelocityIDs = New Hashtable
            End If
            For Each cfInfo As IUserDefinedFieldInfo In objlst
                If htExistingCustomFields.ContainsKey(cfInfo.Caption.ToString) = False Then
                    htExistingCustomFields.Add(cfInfo.Caption.ToString, cfInfo.UserDefinedFieldID)
                End If
            Next
            If m_htCustomFields.Count > 0 Then
                Dim ienum As IDictionaryEnumerator = m_htCustomFields.GetEnumerator()
                Dim de As DictionaryEntry
                While ienum.MoveNext
                    de = ienum.Current

                    ' A caption missing from the remote side is skipped, and a local field name
                    ' already mapped keeps its first UDF ID.
                    If htExistingCustomFields.ContainsKey(de.Key) And m_htCustomFieldsWithVelocityIDs.ContainsKey(de.Value) = False Then
                        'find the name for the physical key for this udf
                        'in this map the key is the physical UDF ID for the velocity object and the value is the name of the custom field
                        'in the datamanager view
                        'We will look up the name of the udf from velocity (may have changed in velocity)
                        'then we will look up the phyiscal key to use in our hashtable
                        m_htCustomFieldsWithVelocityIDs.Add(de.Value, htExistingCustomFields(de.Key))
                    End If
                End While

            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the mapped UDF values from the person onto the user. Each UDF ID is read back as a
    ''' string and parsed, and only non-empty values are used. A field name containing "(UDF" is
    ''' turned into an integer key by ParseUDFText and stored in htCustomFields; any other name is
    ''' set on the UserData member of that name. An exception stops the remaining fields but keeps
    ''' those already set, and htCustomFields is always assigned.
    ''' </summary>
    Private Function FillUDFsForUser(ByRef uData As UserData, p As IPerson)
        Dim htCustomFields As New Hashtable

        Dim sCustomField As String = ""
        Try
            'This next section fills up the custom fields hashtable
            If m_htCustomFieldsWithVelocityIDs IsNot Nothing AndAlso m_htCustomFieldsWithVelocityIDs.Count > 0 Then
                RaiseLoggedEvent("Pulling UDFS for External User- " & uData.external_id, LOG_TYPE.VERBOSE)
                For Each key As String In m_htCustomFieldsWithVelocityIDs.Keys
                    sCustomField = key
                    Dim phyiscalKey As String = m_htCustomFieldsWithVelocityIDs(key)
                    If Not String.IsNullOrEmpty(phyiscalKey) AndAlso Not String.IsNullOrEmpty(key) Then
                        Dim iPhysicalKey As Integer = -1
                        Integer.TryParse(phyiscalKey, iPhysicalKey)
                        Dim userDefine As VelocityAdapter.UserDefinedFields.IUserDefinedField = p.GetUserDefinedFieldByID(iPhysicalKey)
                        If userDefine IsNot Nothing AndAlso Not String.IsNullOrEmpty(userDefine.Value) Then
                            'if our custom key contains the prefix from the reporting view then lets set the value using udf
                            If key.Contains("(UDF") Then
                                Dim sNKey As String = ParseUDFText(key)
                                If Not String.IsNullOrEmpty(sNKey) Then
                                    Dim iNKey As Integer = -1
                                    ' A text that does not parse makes Integer.TryParse store 0,
                                    ' so such values land under key 0.
                                    Integer.TryParse(sNKey, iNKey)
                                    htCustomFields(iNKey) = userDefine.Value
                                End If
                            Else
                                SetUserCustomField(GetType(UserData), uData, key, userDefine.Value)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to set Custom field for user: " & uData.external_id & ". " & sCustomField & " field may not exist. Please Check AMAG database view columns to verify that field exists", LOG_TYPE.ERROR)
        End Try

        uData.htCustomFields = htCustomFields
        Return uData
    End Function


    ''' <summary>
    ''' Pulls persons, either all or those changed since the stamp, and maps each to a user and,
    ''' when it has a photo, a picture. The enumerator is walked once to count for progress logs and
    ''' then reset, so it must support Reset. Only a full pull computes removals, because a partial
    ''' list holds only changed persons; a partial pull instead returns its users through lUsers. If
    ''' the fetch returns Nothing, nothing is raised and the result is still True.
    ''' </summary>
    Private Function GetUsersAndPictures(vs As VelocityAdapter.VelocityServer, Optional bPartial As Boolean = False, Optional ByRef lUsers As List(Of BaseData) = Nothing) As Boolean
        Dim bRet As Boolean = True
        RaiseLoggedEvent("Begin Update Users and Pictures", LOG_TYPE.DATABASE)

        Dim lstUsers As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)

        Dim lstDeletedUsers As New List(Of BaseData)
        Dim lstDeletedPictures As New List(Of BaseData)

        'Update all the users and pictures
        Dim sw As New Stopwatch
        sw.Start()

        Try
            Dim vcs As System.Collections.Generic.IEnumerator(Of IPerson) = Nothing
            If bPartial Then
                vcs = GetVelocityCardholdersPartial(vs)
            Else
                vcs = GetVelocityCardholders(vs)
            End If

            RaiseLoggedEvent("Pulled Employee Object in " & sw.ElapsedMilliseconds & " milliseconds", LOG_TYPE.DATABASE)
            Dim iRecordCount As Integer = 0
            If vcs IsNot Nothing Then
                While vcs.MoveNext
                    iRecordCount += 1
                End While
                RaiseLoggedEvent(iRecordCount & "Users Found", LOG_TYPE.DEBUG)
                ' With zero records there is no Reset, and the mapping loop below finds nothing.
                If iRecordCount > 0 Then
                    vcs.Reset()
                End If


                Dim iCurrentIncrement As Integer = 0
                'Lets just update everything
                While vcs.MoveNext
                    iCurrentIncrement += 1
                    'Loop through the results of the dataset
                    'Process the XPE row
                    Dim oUserResult As UserData = MapVelocityCardholders(vcs.Current)
                    RaiseLoggedEvent("New employee: " & iCurrentIncrement & "/" & iRecordCount & " Total Milliseconds:" & sw.ElapsedMilliseconds, LOG_TYPE.DATABASE)

                    If oUserResult IsNot Nothing Then
                        ' A user without a photo gets no picture record, so on a full pull an
                        ' earlier picture for that user shows up as removed.
                        Dim oPicture As PictureData = MapVelocityPictures(oUserResult, vcs.Current)
                        lstUsers.Add(oUserResult)
                        If oPicture IsNot Nothing Then
                            lstPictures.Add(oPicture)
                        End If
                    End If

                End While
            Else
                RaiseLoggedEvent("Failed to get Users", LOG_TYPE.DATABASE)
            End If
            RaiseLoggedEvent("End of Employees: " & sw.ElapsedMilliseconds, LOG_TYPE.DATABASE)
            ' Removals are computed only on a full pull that got an enumerator; users are compared
            ' against the users table and pictures against the pictures table.
            If Not bPartial AndAlso vcs IsNot Nothing Then
                lstDeletedUsers = GetDeletedRecords("users", lstUsers, True, Nothing)
                lstDeletedPictures = GetDeletedRecords("pictures", lstPictures, True, Nothing)

                If lstDeletedUsers.Count > 0 Then
                    RaiseUsersRemoved(lstDeletedUsers)
                End If

                If lstDeletedPictures.Count > 0 Then
                    RaisePicturesRemoved(lstDeletedPictures)
                End If

            End If

            If lstUsers.Count > 0 Then
                RaiseUsersUpdated(lstUsers, Nothing)
            End If

            If lstPictures.Count > 0 Then
                RaisePicturesUpdated(lstPictures)
            End If

            If bPartial Then
                lUsers = lstUsers
            End If

        Catch ex As Exception
            RaiseLoggedEvent(GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Return False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds the groups list from door groups (external_id is DoorGroupID) and master door groups
    ''' (external_id is "MASTER_" plus its ID), raises it, then links groups to readers. Door groups
    ''' give one link per door reader; master door groups are flattened through their door groups to
    ''' each reader. If either fetch returns Nothing, group removals and all link work are skipped,
    ''' so a failed fetch never flags groups as deleted.
    ''' </summary>
    Private Function GetGroupsAndReaderGroups(vs As VelocityAdapter.VelocityServer) As Boolean
        RaiseLoggedEvent("Updating Groups and Reader Groups", LOG_TYPE.DATABASE)
        Dim bRet As Boolean = True

        Dim lstReaders As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        Dim bGetDeletedRecords As Boolean = False


        Dim sw As New Stopwatch
        sw.Start()
        Try
            ' NOW GROUPS / FUNCTION GROUPS
            'groups = group_id, group_name
            'field mapping = Group:Velocity Function Group, Name:Velocity Function Group Name

            bGetDeletedRecords = True
            Dim lstDoorGroups As IEnumerator(Of IDoorGroup) = GetVelocityDoorGroups(vs)
            If lstDoorGroups IsNot Nothing Then
                While lstDoorGroups.MoveNext()
                    'Loop through the results of the dataset
                    Dim d As IDoorGroup = lstDoorGroups.Current
                    Dim o As New GroupData
                    o.external_id = d.DoorGroupID
                    o.name = d.DoorGroupName
                    lstGroups.Add(o)
                End While
            Else
                bGetDeletedRecords = False
            End If

            Dim lstMasterDoorGroups As IEnumerator(Of IMasterDoorGroup) = GetVelocityMasterDoorGroups(vs)
            If lstMasterDoorGroups IsNot Nothing Then
                While lstMasterDoorGroups.MoveNext()
                    'Loop through the results of the dataset
                    Dim dgMaster As IMasterDoorGroup = lstMasterDoorGroups.Current
                    If dgMaster IsNot Nothing Then
                        Dim o As New GroupData()
                        ' The prefix keeps the two ID spaces apart: door group 5 gives "5" and
                        ' master door group 5 gives "MASTER_5".
                        o.external_id = "MASTER_" & dgMaster.MasterDoorGroupID
                        o.name = dgMaster.MasterDoorGroupName
                        lstGroups.Add(o)
                    End If
                End While

            Else
                bGetDeletedRecords = False
            End If

            If lstGroups.Count > 0 Then
                ' Groups are raised before the external_id mappings below are read; the link step
                ' resolves local group IDs from those mappings.
                RaiseGroupsUpdated(lstGroups)

            End If

            'delete non existing groups
            If bGetDeletedRecords Then
                ' Remove groups that no longer exist
                Dim lstNoLongerExistingGroups As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
                If lstNoLongerExistingGroups IsNot Nothing AndAlso lstNoLongerExistingGroups.Count > 0 Then
                    RaiseGroupsRemoved(lstNoLongerExistingGroups)
                End If

                ' Each table maps a prefixed external_id to the local row ID; the mappers read
                ' them with CInt, where a missing key gives 0.
                Dim htGroupsExternalIDMapping As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
                Dim htReadersExternalIDMapping As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)

                ' Get group/reader mappings
                lstDoorGroups.Reset()
                ' The door group enumerator has been rewound and is walked again, this time
                ' reading each group's doors.
                While lstDoorGroups.MoveNext
                    Dim oCurrentDoorGroup As IDoorGroup = lstDoorGroups.Current
                    Dim enumRelatedDoors As IEnumerator(Of IDoorGroupDoor) = oCurrentDoorGroup.Doors
                    If enumRelatedDoors IsNot Nothing Then
                        While enumRelatedDoors.MoveNext
                            Dim oCurrentDoor As IDoorGroupDoor = enumRelatedDoors.Current()
                            If oCurrentDoor IsNot Nothing Then
                                Dim grMap As GroupReaderData = MapGroupReaders(oCurrentDoorGroup, oCurrentDoor, htGroupsExternalIDMapping, htReadersExternalIDMapping)
                                If grMap IsNot Nothing Then
                                    lstGroupsReaders.Add(grMap)
                                End If
                            End If
                        End While
                    End If
                End While


                ' Now add in the groups and their readers and master door groups for readers
                lstMasterDoorGroups.Reset()
                ' Each master door group's door groups are walked for their doors, so one reader
                ' reached through several door groups of the same master gives repeated links with
                ' the same external_id.
                While lstMasterDoorGroups.MoveNext
                    Dim oCurrentMasterDoorGroup As IMasterDoorGroup = lstMasterDoorGroups.Current

                    If oCurrentMasterDoorGroup IsNot Nothing Then
                        'For each master door group get the doors for the group
                        ' Now for each master door group we need to flatten them into the groups and readers
                        Dim enumRelatedDoorGroups As IEnumerator(Of IDoorGroup) = oCurrentMasterDoorGroup.DoorGroups
                        If enumRelatedDoorGroups IsNot Nothing Then
                            While enumRelatedDoorGroups.MoveNext
                                Dim enumDoors As IEnumerator(Of IDoorGroupDoor) = enumRelatedDoorGroups.Current.Doors
                                If enumDoors IsNot Nothing Then
                                    While enumDoors.MoveNext
                                        Dim oIReader As IDoorGroupDoor = enumDoors.Current()
                                        Dim grMap As GroupReaderData = MapMasterGroupReaders(oCurrentMasterDoorGroup, oIReader, htGroupsExternalIDMapping, htReadersExternalIDMapping)
                                        If grMap IsNot Nothing Then
                                            lstGroupsReaders.Add(grMap)
                                        End If
                                    End While
                                End If
                            End While
                        End If
                    End If

                End While


                ' Removals are checked over the combined door-group and master-group link list.
                Dim lstNoLongerExistingGroupsReaders As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
                If lstNoLongerExistingGroupsReaders IsNot Nothing AndAlso lstNoLongerExistingGroupsReaders.Count > 0 Then
                    RaiseGroupsReadersRemoved(lstNoLongerExistingGroupsReaders)
                End If

                If lstGroupsReaders.Count > 0 Then
                    RaiseGroupsReadersUpdated(lstGroupsReaders)
                End If

            End If

        Catch ex As Exception
            'Log Error '
            RaiseLoggedEvent("Failed to Get Reader Groups: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Pulls credentials and turns each into a badge plus group-user links for its FunctionGroup
    ''' and MasterDoorGroup access functions; other access function types are ignored. A full pull
    ''' preloads external_id maps for groups and users and computes removals; a partial pull queries
    ''' credentials only for the users in lUsers and drops the maps, so each ID falls back to a
    ''' GetIDFromField query on dbConn. The connection opened here serves all those lookups and is
    ''' closed in the Finally block on every path.
    ''' </summary>
    Private Function GetUserGroupsFromCredential(vs As VelocityAdapter.VelocityServer, bPartial As Boolean, lUsers As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        RaiseLoggedEvent("Begin Update User Groups From Credential", LOG_TYPE.DATABASE)
        Dim lstBadgesUpdated As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Dim sw As New Stopwatch
        sw.Start()

        Try
            Dim sConnErr As String = ""
            dbConn = g_dbConn.CreateDbConnection(sConnErr)
            dbConn.Open()


            Dim indexByIDGroups As Hashtable = Nothing
            Dim indexByIDUsers As Hashtable = Nothing


            indexByIDGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, dbConn, Nothing)
            indexByIDUsers = GetTableMappingsIntoHashTable("users", "external_id", False, dbConn, Nothing)
            Dim enumCredentials As System.Collections.Generic.IEnumerator(Of ICredential) = Nothing

            If bPartial Then

                ' With no changed users the partial pull returns True without querying, and the
                ' Finally block still closes the connection.
                If lUsers Is Nothing OrElse lUsers.Count = 0 Then
                    RaiseLoggedEvent("No users to pull credentials from", LOG_TYPE.VERBOSE)
                    Return True
                End If
                enumCredentials = GetVelocityCredentialsPartial(vs, lUsers)

                ' reset our hashtable objects since they are only full list comaparisons of the users and users_groups tables
                indexByIDGroups = Nothing
                indexByIDUsers = Nothing
            Else
                enumCredentials = GetVelocityCredentials(vs)
            End If


            ' Same count, reset and map pattern as the person pull, so the credential enumerator
            ' must support Reset.
            If enumCredentials IsNot Nothing Then
                Dim iCount As Integer = 0
                'Lets just update everything
                While enumCredentials.MoveNext

                    iCount += 1
                End While
                If iCount > 0 Then
                    enumCredentials.Reset()

                End If

                RaiseLoggedEvent("Pulled " & iCount & " Credentials", LOG_TYPE.DEBUG)

                Dim iCurrentIncrement As Integer = 0
                'Lets just update everything
                While enumCredentials.MoveNext
                    ' Progress is logged at 0, 100, 200 and so on mapped credentials.
                    If iCurrentIncrement Mod 100 = 0 Then
                        RaiseLoggedEvent("Mapping Badges and user groups " & iCurrentIncrement & "/" & iCount, LOG_TYPE.DATABASE)
                    End If
                    'Loop through the results of the dataset
                    Dim iUserID As Integer = -1
                    Dim oCredential As ICredential = enumCredentials.Current()
                    'Process the XPE row
                    Dim oBadge As BadgeData = MapVelocityBadges(oCredential, dbConn, iUserID, indexByIDUsers)

                    ' Every credential yields a badge, including one whose person has no local
                    ' user; iUserID then holds whatever GetIDFromField returns.
                    lstBadgesUpdated.Add(oBadge)

                    Dim enumGroupAccessFunctions As IEnumerator(Of IAccessFunction) = oCredential.AccessFunctions
                    If enumGroupAccessFunctions IsNot Nothing Then
                        While enumGroupAccessFunctions.MoveNext
                            Dim oAccessFunction As IAccessFunction = enumGroupAccessFunctions.Current
                            If oAccessFunction IsNot Nothing Then
                                If oAccessFunction.GroupType = ObjectTypes.FunctionGroup Then
                                    Dim gu As New GroupUserData()
                                    If indexByIDGroups IsNot Nothing Then
                                        ' The key is the external ID prefix plus the remote group
                                        ' ID, matching how groups are stored; a key missing from
                                        ' the map falls back to a single-row query.
                                        If indexByIDGroups.ContainsKey(GetExternalIDPrefix() & oAccessFunction.GroupId.ToString()) Then
                                            gu.group_id = CInt(indexByIDGroups(GetExternalIDPrefix() & oAccessFunction.GroupId.ToString()))
                                        Else
                                            gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oAccessFunction.GroupId.ToString(), "groups", "external_id", 1, False, dbConn, Nothing, False)
                                        End If
                                    Else
                                        gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & oAccessFunction.GroupId.ToString(), "groups", "external_id", 1, False, dbConn, Nothing, False)
                                    End If

                                    ' The link's external_id is built from local IDs, so group 12
                                    ' and user 40 give "12_40"; it follows local row IDs rather
                                    ' than remote ones.
                                    gu.user_id = iUserID
                                    '-----
                                    gu.external_id = gu.group_id & "_" & gu.user_id
                                    lstGroupsUsers.Add(gu)
                                ElseIf oAccessFunction.GroupType = ObjectTypes.MasterDoorGroup Then
                                    'get user group data for our master door groups
                                    Dim gu As New GroupUserData()
                                    If indexByIDGroups IsNot Nothing Then
                                        ' Master door group access uses the "MASTER_" form under
                                        ' which GetGroupsAndReaderGroups stored those groups.
                                        If indexByIDGroups.ContainsKey(GetExternalIDPrefix() & "MASTER_" & oAccessFunction.GroupId.ToString()) Then
                                            gu.group_id = CInt(indexByIDGroups(GetExternalIDPrefix() & "MASTER_" & oAccessFunction.GroupId.ToString()))
                                        Else
                                            gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & "MASTER_" & oAccessFunction.GroupId.ToString(), "groups", "external_id", 1, False, dbConn, Nothing, False)
                                        End If
                                    Else
                                        gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & "MASTER_" & oAccessFunction.GroupId.ToString(), "groups", "external_id", 1, False, dbConn, Nothing, False)
                                    End If

                                    gu.user_id = iUserID
                                    '-----
                                    gu.external_id = gu.group_id & "_" & gu.user_id
                                    lstGroupsUsers.Add(gu)
                                End If

                            End If
                        End While
                    End If
                    iCurrentIncrement += 1
                End While
            Else
                RaiseLoggedEvent("Failed to get Credential", LOG_TYPE.DATABASE)
            End If

            ' Removals for badges and group-user links are computed only on a full pull that got
            ' an enumerator.
            If Not bPartial AndAlso enumCredentials IsNot Nothing Then
                Dim lstNoLongerExistingBadges As List(Of BaseData) = GetDeletedRecords("badges", lstBadgesUpdated, True, dbConn)
                Dim lstNoLongerExistingUsersGroups As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupsUsers, True, dbConn)
                If lstNoLongerExistingBadges.Count > 0 Then
                    RaiseBadgesRemoved(lstNoLongerExistingBadges)
                End If
                If lstNoLongerExistingUsersGroups.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstNoLongerExistingUsersGroups)
                End If
            End If

            If lstBadgesUpdated.Count > 0 Then
                RaiseBadgesUpdated(lstBadgesUpdated)
            End If

            If lstGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsers)
            End If

        Catch ex As Exception
            'Log Error '
            RaiseLoggedEvent("Failed to Get User Groups: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Return False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If

        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Lists the remote UDFs as caption and string ID pairs on a session of its own. An exception
    ''' ends the session and replaces sErr with its message; whatever was added to the list before
    ''' that is still returned.
    ''' </summary>
    Public Function getVelocityUDFs(ByRef sErr As String) As List(Of Ralvaria.Forms.ItemWithID)
        Dim lTables As New List(Of Ralvaria.Forms.ItemWithID)()
        Dim lst As List(Of IUserDefinedFieldInfo) = Nothing
        Dim vs As VelocityServer = Nothing
        Try

            vs = BeginSyncSession(sErr)

            lst = vs.GetUserDefinedFields()

            If lst IsNot Nothing Then
                For Each cfInfo As IUserDefinedFieldInfo In lst
                    lTables.Add(New Ralvaria.Forms.ItemWithID(cfInfo.Caption, CStr(cfInfo.UserDefinedFieldID)))
                Next
            End If

            EndSyncSession(vs, sErr)

        Catch ex As Exception
            EndSyncSession(vs, sErr)
            sErr = ex.Message
        End Try

        Return lTables
    End Function

    ''' <summary>
    ''' Doors come straight from the session's RPC object.
    ''' </summary>
    Private Function GetVelocityDoors(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Return vs.RPC.GetDoors()
    End Function

    ''' <summary>
    ''' Each of these helpers builds a new adapter bound to the given session, using the Boolean
    ''' Init overload when m_bUseWindowsAuthOnDataAdapter is set and the password overload
    ''' otherwise, and returns its enumerator.
    ''' </summary>
    Private Function GetVelocityDoorGroups(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vdga As New VelocityDoorGroups.VelocityDGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vdga.Init(vs, True, m_bEnableLog)
        Else
            vdga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vdga.GetDoorGroups()
    End Function

    Private Function GetVelocityMasterDoorGroups(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vdga As New VelocityDoorGroups.VelocityDGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vdga.Init(vs, True, m_bEnableLog)
        Else
            vdga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vdga.GetMasterDoorGroups()

    End Function

    ''' <summary>
    ''' Used by UpdateGenericTable for readers and again for doors built from readers, so each use
    ''' creates its own adapter.
    ''' </summary>
    Private Function GetVelocityReaders(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vdga As New VelocityDoorGroups.VelocityDGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vdga.Init(vs, True, m_bEnableLog)
        Else
            vdga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vdga.GetReaders()

    End Function
    Private Function GetVelocityTimeZones(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vdga As New VelocityDoorGroups.VelocityDGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vdga.Init(vs, True, m_bEnableLog)
        Else
            vdga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vdga.GetTimeZones()
    End Function
    Private Function GetVelocityReaderGroups(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vdga As New VelocityDoorGroups.VelocityDGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vdga.Init(vs, True, m_bEnableLog)
        Else
            vdga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vdga.GetReaderGroups()
    End Function


    ''' <summary>
    ''' Same pattern as the door-group helpers, on the function-group adapter.
    ''' </summary>
    Private Function GetVelocityFunctionGroups(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Dim vfga As New VelocityFunctionGroups.VelocityFGAdapter
        If (m_bUseWindowsAuthOnDataAdapter) Then
            vfga.Init(vs, True, m_bEnableLog)
        Else
            vfga.Init(vs, m_sPassword, m_bEnableLog)
        End If
        Return vfga.GetFunctionGroups()
    End Function

    ''' <summary>
    ''' The unfiltered person list used by full pulls.
    ''' </summary>
    Private Function GetVelocityCardholders(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Return vs.GetPersons()
    End Function

    ''' <summary>
    ''' The filter looks one day further back than the stamp, so persons changed in the day before
    ''' the last sync are returned again.
    ''' </summary>
    Private Function GetVelocityCardholdersPartial(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        ' Partial users are determined by a amag version.date of updates
        ' So lets do a PersonAttribute of Version with value of a datetime (Datetime.addDays(-1)) so we find all the persons newer than the last partial, ad since we are pulling based on any update returned in custom field, we should also return all user and cards as well.
        Dim oFilter As VelocityAdapter.People.PersonFilter = vs.GetPersonFilter()
        Dim dtNewDefaultDT As New Date(1970, 1, 2)

        ' An unset or early stamp is raised to the floor in place, so the field itself changes and
        ' the filter then matches every person whose Version is after the day before that floor.
        If m_dtLastPartialUpdate < dtNewDefaultDT Then m_dtLastPartialUpdate = dtNewDefaultDT
        oFilter.AddQuery(PersonAttribute.Version, m_dtLastPartialUpdate.AddDays(-1), ComparisonOperator.MoreThan, LogicalOperator.AND_)
        Return vs.GetPersons(oFilter, 15)
    End Function

    ''' <summary>
    ''' Builds one CardHolder equality condition per user, the first joined with AND and the rest
    ''' with OR, so users 12, 40 and 57 give "CardHolder = 12 OR CardHolder = 40 OR CardHolder =
    ''' 57". Each external_id must parse as an integer once the data manager prefix is removed, or
    ''' CInt throws; a repeated user only repeats its condition.
    ''' </summary>
    Private Function GetVelocityCredentialsPartial(vs As VelocityAdapter.VelocityServer, lUsers As List(Of BaseData)) As System.Collections.Generic.IEnumerator(Of Object)
        Dim f As VelocityAdapter.Credential.CredentialFilter = vs.GetCredentialFilter()

        Dim bFirstRun As Boolean = True
        For Each u As Ralvaria.Models.BaseData In lUsers
            If bFirstRun Then
                f.AddQuery(VelocityAdapter.Credential.CredentialAttribute.CardHolder, CInt(MyBase.RemoveDMPrefix(u.external_id)), VelocityAdapter.Filters.ComparisonOperator.Equals, VelocityAdapter.Filters.LogicalOperator.AND_)
            Else
                f.AddQuery(VelocityAdapter.Credential.CredentialAttribute.CardHolder, CInt(MyBase.RemoveDMPrefix(u.external_id)), VelocityAdapter.Filters.ComparisonOperator.Equals, VelocityAdapter.Filters.LogicalOperator.OR_)
            End If
            If bFirstRun Then bFirstRun = False

        Next
        Return vs.GetCredentials(f)
    End Function

    Private Function GetVelocityCredentials(vs As VelocityAdapter.VelocityServer) As System.Collections.Generic.IEnumerator(Of Object)
        Return vs.GetCredentials()
    End Function

    ''' <summary>
    ''' Builds a door from a remote door object and a reader table: rows whose BelongTo, with every
    ''' "D" removed, equals the door ID are this door's readers. The first such row gives the entry
    ''' reader and both zones, the second gives the exit reader and ends the scan, and later rows
    ''' are ignored. For BelongTo "D12" the parsed ID is 12. Each local ID comes from a
    ''' GetIDFromField query on conn.
    ''' </summary>
    Private Function MapVelocityDoor(d As VelocityAdapter.Devices.Doors.IDoor, dt As DataTable, conn As System.Data.Common.DbConnection) As BaseData
        Dim ret As DoorData = New DoorData
        ret.external_id = CStr(d.ID)
        ret.name = d.Name
        ret.external_data = CStr(d.Index)

        Dim bFirstDoor As Boolean = True
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                Dim sDoorId As String = NullToString(dr("BelongTo"), "").Replace("D", "")

                Dim iDoorID As Integer = -1
                ' Both conditions are evaluated; when parsing fails iDoorID is 0, so the row is
                ' skipped unless the door ID is 0.
                If Integer.TryParse(sDoorId, iDoorID) And iDoorID = CInt(ret.external_id) Then
                    If bFirstDoor Then
                        ret.external_entry_reader_id = g_dbConn.GetIDFromField(CStr(NullToInteger(dr("ReaderID"), -1)), "readers", "external_id", 1, False, conn, Nothing, False)
                        ret.zone_1_id = g_dbConn.GetIDFromField(CStr(NullToInteger(dr("FromZone"), -1)), "zones", "external_id", 1, False, conn, Nothing, False)
                        ret.zone_2_id = g_dbConn.GetIDFromField(CStr(NullToInteger(dr("ToZone"), -1)), "zones", "external_id", 1, False, conn, Nothing, False)
                    Else
                        ret.external_exit_reader_id = g_dbConn.GetIDFromField(CStr(NullToInteger(dr("ReaderID"), -1)), "readers", "external_id", 1, False, conn, Nothing, False)
                        Exit For
                    End If
                    bFirstDoor = False

                End If

            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' external_data joins the address and reader index with "&amp;&amp;", so address A and index 2
    ''' give "A&amp;&amp;2"; ProcessTransactionEvent finds readers by searching this text for an
    ''' event address.
    ''' </summary>
    Private Function MapVelocityReader(r As VelocityDoorGroups.Readers.IReader) As BaseData
        Dim ret As ReaderData = New ReaderData()
        ret.external_id = CStr(r.ReaderID)
        ret.name = r.ReaderName
        ret.external_data = r.Address & "&&" & CStr(r.ReaderIndex)
        Return ret
    End Function

    ''' <summary>
    ''' Same layout from a database row; a null ReaderID becomes "-1" and null text columns become
    ''' empty.
    ''' </summary>
    Private Function MapVelocityReaderFromDataRow(r As System.Data.DataRow) As BaseData
        Dim ret As ReaderData = New ReaderData()
        ret.external_id = CStr(NullToInteger(r("ReaderID"), -1))
        ret.name = NullToString(r("Name"), "")
        ret.external_data = NullToString(r("Address"), "") & "&&" & NullToString(r("ReaderIndex"), "")
        Return ret
    End Function

    ''' <summary>
    ''' An existing door with the same prefixed external_id is returned unchanged, so its zones and
    ''' readers are kept. A new door takes the reader's external_id and name, the configured zones
    ''' and the reader's local ID as entry reader; a reader missing from htReaders gives
    ''' CInt(Nothing), which is 0.
    ''' </summary>
    Private Function MapVelocityDoorFromReader(rData As ReaderData, htExistingDoors As Hashtable, htReaders As Hashtable) As BaseData
        Dim ret As DoorData = Nothing

        If htExistingDoors.ContainsKey(GetExternalIDPrefix() & rData.external_id) Then
            ret = CType(htExistingDoors(GetExternalIDPrefix() & rData.external_id), DoorData)
        Else
            ret = New DoorData
            ret.external_id = rData.external_id
            ret.name = rData.name

            ret.zone_1_id = m_iZone1
            ret.zone_2_id = m_iZone2
            ret.external_entry_reader_id = CInt(htReaders(GetExternalIDPrefix() & rData.external_id))

        End If


        Return ret
    End Function


    ''' <summary>
    ''' Maps a row from the zones query; Name is the resolved resource string and external_id the
    ''' ZoneIndex, or -1 when null. Every zone is marked as a hazard area and as neither muster
    ''' point nor outside.
    ''' </summary>
    Private Function MapVelocityZones(ByVal dr As System.Data.DataRow, conn As DbConnection) As Ralvaria.Models.ZoneData
        Dim ret As New ZoneData
        ret.name = NullToString(dr("Name"), "") 'Dont use the actual key
        ret.external_id = CStr(NullToInteger(dr("ZoneIndex"), -1))

        ret.is_muster_point = False
        ret.is_hazard_area = True
        ret.zone_outside = False
        Return ret
    End Function

    Private Function MapVelocityGroups(f As VelocityFunctionGroups.FunctionGroups.IFunctionGroup) As Ralvaria.Models.BaseData
        Dim g As New Ralvaria.Models.GroupData
        g.name = f.Name
        g.external_id = CStr(f.Id)
        Return g
    End Function

    ''' <summary>
    ''' Only FunctionGroup access copies GroupId into group_id; every other group type leaves the
    ''' record at its defaults apart from id.
    ''' </summary>
    Private Function MapVelocityCredentialsToGroups(f As VelocityAdapter.CredentialFunctions.IAccessFunction, iUserExternal As Integer, conn As DbConnection) As Ralvaria.Models.BaseData
        Dim ug As New GroupUserData()
        ug.id = f.CredentialFunctionID
        Dim iExternalGroupID As Integer = -1
        If f.GroupType = ObjectTypes.FunctionGroup Then
            ug.group_id = f.GroupId
        ElseIf f.GroupType = ObjectTypes.EventEnable Then

        ElseIf f.GroupType = ObjectTypes.TimeModel Then

        ElseIf f.GroupType = ObjectTypes.AccessModel Then

        ElseIf f.GroupType = ObjectTypes.MasterDoorGroup Then

        ElseIf f.GroupType = ObjectTypes.FireZoneFunction Then

        End If


        Return ug
    End Function

    Private Function MapVelocityReaderGroups(dg As IReaderGroup) As Ralvaria.Models.BaseData
        Return New GroupReaderData
    End Function

    Private Function MapVelocityUserGroups(dg As IPersonGroup) As Ralvaria.Models.BaseData
        Return New GroupReaderData
    End Function

    ''' <summary>
    ''' Maps a person to a user with PhotoID kept in external_data, then fills its custom fields;
    ''' the result is typed Object and converted back to UserData by the caller.
    ''' </summary>
    Private Function MapVelocityCardholders(p As IPerson) As Object
        Dim ret As UserData = New UserData

        ret.first_name = p.FirstName
        ret.last_name = p.LastName
        ret.external_data = CStr(p.PhotoID)
        ret.external_id = CStr(p.PersonID)

        FillUDFsForUser(ret, p)

        Return ret
    End Function

    ''' <summary>
    ''' The picture shares the user's external_id in both external_id and external_data; a person
    ''' without a photo gives Nothing, so no empty picture is stored.
    ''' </summary>
    Private Function MapVelocityPictures(oUser As UserData, p As IPerson) As Ralvaria.Models.BaseData
        Dim ret As New PictureData
        ret.external_id = oUser.external_id
        ret.picture = p.GetPhoto()
        ret.external_data = oUser.external_id
        If ret.picture Is Nothing Then
            ret = Nothing
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Builds a badge from a credential, with badge_no taken from MATCH and reshaped by the trim
    ''' settings, and resolves the owner's local user ID through htUsers or a query, returning it
    ''' through iXPEUserID as well. A deactivated credential is marked invalid.
    ''' </summary>
    Private Function MapVelocityBadges(c As ICredential, conn As DbConnection, ByRef iXPEUserID As Integer, htUsers As Hashtable) As Ralvaria.Models.BaseData
        Dim ret As New BadgeData()
        ret.external_id = c.CredentialID
        ret.external_data = c.CardData
        ret.badge_no = c.MATCH

        ' Leading trim removes every leading zero, so "000123" gives "123" and "0000" gives an
        ' empty string.
        If m_bTrimLeading0s Then
            ret.badge_no = ret.badge_no.TrimStart("0")
        End If
        ' Trailing trim removes at most m_iNumTrailing0s zeros and stops at the first non-zero
        ' end: with 2, "12300" gives "123", "12000" gives "120" and "1230" gives "123".
        If m_bTrimTrailing0s Then
            For i As Integer = 0 To m_iNumTrailing0s - 1
                If ret.badge_no.EndsWith("0") Then
                    ret.badge_no = ret.badge_no.Substring(0, ret.badge_no.Length - 1)
                End If
            Next
        End If

        If htUsers IsNot Nothing Then
            If htUsers.ContainsKey(GetExternalIDPrefix() & c.PersonID.ToString) Then
                iXPEUserID = CInt(htUsers(GetExternalIDPrefix() & c.PersonID.ToString))
            Else
                iXPEUserID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(c.PersonID), "users", "external_id", 1, False, conn, Nothing, False)
            End If
        Else
            iXPEUserID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & CStr(c.PersonID), "users", "external_id", 1, False, conn, Nothing, False)
        End If

        ret.user_id = iXPEUserID

        'This has more to do with activities not badges
        Dim oLastAccessTime = c.LastAccessTime

        If c.fDeactivated Then
            ret.invalid = "Deactivated"
        End If

        Dim sIDFString As String = c.IDFString

        Dim sHostStatusComment As String = c.HostStatusComment
        Dim dtHostExpirationUDF As Date? = c.HostExpirationUDF
        Dim sHostDescription As String = c.HostDescription

        Return ret
    End Function

    ''' <summary>
    ''' Links a master door group to one door reader. group_id and reader_id come from the prefixed
    ''' external_id maps, where a missing key gives 0. An external_id such as "MASTER_5_9" cannot
    ''' clash with a plain door group link "5_9", and external_data_2 holds the master group's
    ''' unprefixed group external_id.
    ''' </summary>
    Private Function MapMasterGroupReaders(idg As IMasterDoorGroup, d As IDoorGroupDoor, htGroups As Hashtable, htReaders As Hashtable) As Ralvaria.Models.GroupReaderData
        Dim ret As Ralvaria.Models.GroupReaderData = Nothing
        If idg IsNot Nothing AndAlso d IsNot Nothing Then
            ret = New Ralvaria.Models.GroupReaderData()
            ret.group_id = CInt(htGroups(GetExternalIDPrefix() & "MASTER_" & idg.MasterDoorGroupID.ToString()))
            ret.reader_id = CInt(htReaders(GetExternalIDPrefix() & d.Reader.ReaderID.ToString))
            ret.external_id = "MASTER_" & idg.MasterDoorGroupID & "_" & d.Reader.ReaderID
            ret.external_data = d.Reader.DoorName & "_" & d.Reader.ReaderID
            'same as exteranl data since one feeds into another
            ret.external_data_2 = "MASTER_" & idg.MasterDoorGroupID
        End If

        Return ret

    End Function


    ''' <summary>
    ''' Links a door group to one door reader, with external_id "group_reader" such as "5_9" for
    ''' door group 5 and reader 9, and external_data_2 set to the door group ID; missing map keys
    ''' give 0.
    ''' </summary>
    Private Function MapGroupReaders(idg As IDoorGroup, d As IDoorGroupDoor, htGroups As Hashtable, htReaders As Hashtable) As Ralvaria.Models.GroupReaderData
        Dim ret As Ralvaria.Models.GroupReaderData = Nothing
        If idg IsNot Nothing AndAlso d IsNot Nothing Then
            ret = New Ralvaria.Models.GroupReaderData()
            ret.group_id = CInt(htGroups(GetExternalIDPrefix() & idg.DoorGroupID.ToString()))
            ret.reader_id = CInt(htReaders(GetExternalIDPrefix() & d.Reader.ReaderID.ToString))
            ret.external_id = idg.DoorGroupID & "_" & d.Reader.ReaderID
            ret.external_data = d.Reader.DoorName & "_" & d.Reader.ReaderID
            'same as exteranl data since one feeds into another
            ret.external_data_2 = idg.DoorGroupID
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Maps a UserCredentials row, with the columns from sSQLGetOccupancySQLServer, to a last-zone
    ''' record: the owner comes from the local badge whose external_id equals CredentialID,
    ''' LastAccess is stored as UTC clock time with no kind, and a reader whose external_data
    ''' contains LastAddress supplies the ID. Nothing is returned when current_zone_id is below 1
    ''' after these lookups.
    ''' </summary>
    Private Function MapSQLServerVelocityOccupancy(dr As System.Data.DataRow, conn As DbConnection) As Ralvaria.Models.UserLastZoneData
        Dim sErr As String = ""
        Dim ret As UserLastZoneData = New UserLastZoneData

        'Need to convert from UID1 to user_id we can do this by passing the UID to the Credential table
        Dim getUsername As String = "SELECT u.external_id FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at Is NULL And u.deleted_at Is NULL And b.external_id =" & dr("CredentialID")
        Dim dtUser As DataTable = g_dbConn.GetDataTableBySQL(getUsername, Nothing, Nothing, sErr)
        If dtUser IsNot Nothing AndAlso dtUser.Rows.Count > 0 Then
            ret.external_id = CStr(dtUser.Rows(0)("external_id"))
            ret.current_zone_timestamp = NullToDate(dr("LastAccess")).ToUniversalTime
            ret.current_zone_timestamp = DateTime.SpecifyKind(ret.current_zone_timestamp, DateTimeKind.Unspecified)
            ret.last_seen_timestamp = ret.current_zone_timestamp

            Dim sql As String = "SELECT id FROM readers " & _
                                "WHERE external_data Like '%" & NullToString(dr("LastAddress"), "").Replace("'", "''") & "%' "
            Dim dt As System.Data.DataTable = g_dbConn.GetDataTableBySQL(sql,
                                                                            conn,
                                                                            Nothing,
                                                                            sErr)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ret.current_zone_id = NullToInteger(dt.Rows(0)("id"), -1)
            End If
        End If
        If ret.current_zone_id < 1 Then
            Return Nothing
        End If
        Return ret
    End Function

    Private Function sSQLUpdateUserCredentials() As String
        Dim sSQL As String = ""

        sSQL += "UPDATE [UserCredentials] "
        sSQL += "set [LastAccess] = @1,"
        sSQL += "[LastAddress] = @2,"
        sSQL += "[LastAccessName] = @3,"
        sSQL += "[LastFromZone] = @4,"
        sSQL += "[LastToZone] = @5 " 'these need to be short 0 values
        sSQL += " WHERE [CredentialID]=@6"
        Return sSQL
    End Function

    ''' <summary>
    ''' Reads the columns MapSQLServerVelocityOccupancy expects, for every credential.
    ''' </summary>
    Private Function sSQLGetOccupancySQLServer() As String
        Dim sSQL As String = ""

        sSQL += "SELECT LastAccess, LastAddress, CredentialId, HostUserId "
        sSQL += "FROM dbo.UserCredentials"

        Return sSQL
    End Function


#Region "sSQLGet Functions"


#Region "sSQLGet Functions for Lookup tables"


    'Compliant
    Private Function sSQLGetVelocityZones() As String
        ' Name falls back to DefaultValue when the resource Value is empty; MapVelocityZones reads
        ' it.
        Dim sSQL As String = ""
        sSQL += "SELECT zones.[ZoneID], zones.[ZoneIndex], zones.[ResourceID], zones.[SiteID], rs.*, CASE WHEN rs.value = '' THEN rs.DefaultValue else rs.Value END AS 'Name' "
        sSQL += "FROM [Velocity].[dbo].[Zones] LEFT JOIN ResourceStrings rs ON zones.ResourceID = rs.ResourceID"
        Return sSQL
    End Function

#End Region


#Region "SQL Get Functions for data syncs"


    'Compliant
    Private Function sSQLGetVelocityReadersWithZonesIds() As String
        ' Supplies the columns MapVelocityReaderFromDataRow and MapVelocityDoor read, including
        ' BelongTo and the zone pair.
        Dim sSQL As String = ""
        sSQL += "SELECT ReaderID, Name, ControllerID, ReaderType, Address, FromZone, ToZone, BelongTo, ReaderIndex "
        sSQL += "FROM dbo.readers"
        Return sSQL
    End Function

#End Region


#End Region


    ''' <summary>
    ''' Loads one badge activity with its user, badge, zones, door, door readers and the reader it
    ''' was recorded on, and turns it into an integrated event. A failed query gives
    ''' DATAMANAGER_ERROR; a row count other than one, an empty badge external_id, or one that is
    ''' not an integer after the prefix is removed gives HARDWARE_ERROR. On success aRet is left as
    ''' passed in.
    ''' </summary>
    Private Function getIntegeratedEventData(ByVal obj As ActivityData, ByRef sErr As String, ByRef aRet As modXPEModelDataTypes.ACTIVITY_RESULT, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As IntegratedEventData
        RaiseLoggedEvent("Sending Activity", LOG_TYPE.DEBUG)

        Dim componentSql As String = "SELECT users.external_id as EMPLOYEE_ID, users.first_name || ' ' || users.last_name as EMPLOYEE_NAME, badges.external_id as EXTERNAL_ID, " &
                 g_dbConn.SQL_LOCALTIME("ba.timestamp") & " as timestamp, ba.entry_granted, " &
                 " ba.zone_end_id as zone_entered, zones.zone_outside, " &
                 " doors.zone_1_id as door_zone_1_id, doors.zone_2_id as door_zone_2_id, " &
                 " ba.zone_start_id as ba_zone_start_id, ba.zone_end_id as ba_zone_end_id, " &
                 " zones.external_id as ZONE_ENTRY_ID, zonesStart.external_id as ZONE_EXIT_ID, " &
                 " doors.external_data AS 'door_index', " &
                 " entry_reader.external_id as entry_reader_external_id, " &
                 " exit_reader.external_id as exit_reader_external_id, " &
                 " entry_reader.external_data as entry_reader_external_data, " &
                 " exit_reader.external_data as exit_reader_external_data, " &
                 " doors.name || '-' || exit_reader.name as LastAccessNameExit, " &
                 " doors.name || '-' || entry_reader.name as LastAccessNameEntry, " &
                 " hh_reader.name as hh_name " &
                 " FROM badge_activities ba LEFT JOIN users on users.id = ba.user_id " &
                 " LEFT JOIN zones on zones.id = ba.zone_end_id " &
                 " LEFT JOIN zones zonesStart on zonesStart.id = ba.zone_start_id  " &
                 "  LEFT JOIN badges on badges.id = ba.badge_id " &
                 " LEFT JOIN doors on doors.id = ba.door_id " &
                 " LEFT JOIN readers hh_reader on ba.reader_id = hh_reader.id " &
                 " LEFT JOIN readers entry_reader on doors.external_entry_reader_id = entry_reader.id " &
                 " LEFT JOIN readers exit_reader on doors.external_exit_reader_id = exit_reader.id  " &
                 " WHERE ba.id = " & CStr(obj.id)

        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(componentSql, conn, trans, sErr)

        If dr Is Nothing Then
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.DATAMANAGER_ERROR
            Return Nothing
        End If

        If dr.Count <> 1 Then
            sErr = "Activity data not found"
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.HARDWARE_ERROR
            Return Nothing
        End If

        Dim sEmployeeName As String = NullToString(dr(0)("EMPLOYEE_NAME"), "")
        Dim sEmployeeID As String = NullToString(dr(0)("EMPLOYEE_ID"), "")
        Dim sExternalID As String = NullToString(dr(0)("EXTERNAL_ID"), "")
        If sExternalID = "" Then
            sErr = "Empty external ID for badge activity"
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.HARDWARE_ERROR
            Return Nothing
        End If

        Dim iBadgeNo As Integer = 0
        If Not Integer.TryParse(RemoveDMPrefix(sExternalID), iBadgeNo) Then
            aRet = modXPEModelDataTypes.ACTIVITY_RESULT.HARDWARE_ERROR
            sErr = "Failed to convert externalID to integer"
            Return Nothing
        End If
        Dim sHardwareName As String = NullToString(dr(0)("hh_name"), "")

        Dim bIsEntry As Boolean = True
        ' The activity counts as ENTRY when its end zone equals the door's zone_2. For a door from
        ' zone 3 to zone 7, an end zone of 7 gives ENTRY and 3 gives EXIT; when both values are
        ' null each becomes -1 and the activity reads as ENTRY.
        Dim doorZone1 As Integer = NullToInteger(dr(0)("door_zone_2_id"), -1)
        Dim activityZoneEntered As Integer = NullToInteger(dr(0)("ba_zone_end_id"), -1)
        bIsEntry = (doorZone1 = activityZoneEntered)


        RaiseLoggedEvent("Integrated Event Send Activity id- " & obj.id, LOG_TYPE.DEBUG)

        Dim integeratedEventData = New IntegratedEventData
        ' The event ID depends only on entry_granted; Address is the name of the reader the
        ' activity was recorded on, P3 its timestamp in local time and P4 its notes.
        If obj.entry_granted Then
            integeratedEventData.EventID = 54003
        Else
            integeratedEventData.EventID = 10031
        End If
        integeratedEventData.Address = sHardwareName
        integeratedEventData.P1 = sEmployeeName
        integeratedEventData.P2 = IIf(bIsEntry, "ENTRY", "EXIT")
        integeratedEventData.P3 = obj.timestamp.ToLocalTime
        integeratedEventData.P4 = obj.notes
        Return integeratedEventData
    End Function


    ''' <summary>
    ''' Copies the event onto a new integrated event from the session and sends it. A failure whose
    ''' message is exactly the adapter's not-connected text is permanent; any other failure is
    ''' temporary, and sErr receives the message either way.
    ''' </summary>
    Private Function InsertActivity(ied As IntegratedEventData, vs As VelocityServer, ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim retVal As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS

        Try
            Dim ie As IIntegratedEvent = vs.GetIntegratedEvent()
            ie.Address = ied.Address
            ie.EventID = ied.EventID
            ie.P1 = CStr(ied.P1)
            ie.P2 = CStr(ied.P2)
            ie.P3 = CStr(ied.P3)
            ie.P4 = CStr(ied.P4)
            vs.SendIntegratedEvent(ie)
        Catch ex As System.Exception
            sErr = ex.Message
            If ex.Message = "Not connected to Velocity." Then
                retVal = modXPEModelDataTypes.ACTIVITY_RESULT.PERMANENT_FAILURE_DATAMANAGER
            Else
                retVal = modXPEModelDataTypes.ACTIVITY_RESULT.TEMPORARY_FAILURE
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Builds a typed SqlParameter with its value, for commands such as the UserCredentials update.
    ''' </summary>
    Private Function sqlParamHelper(ByVal sParamName As String, ByVal dbType As System.Data.SqlDbType, ByVal oValue As Object) As SqlParameter
        Dim sparam As New SqlParameter(sParamName, dbType)
        sparam.Value = oValue
        Return sparam
    End Function


    ''' <summary>
    ''' True means Connect returned without throwing; the session is then disconnected and dropped.
    ''' A disconnect error is written to sErr but leaves the result True. It always uses the logging
    ''' constructor, unlike BeginSyncSession.
    ''' </summary>
    Public Function TestConnect(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim vs As VelocityAdapter.VelocityServer = Nothing
        Try
            vs = New VelocityAdapter.VelocityServer(m_bEnableLog, m_sWritelogPath)
            If m_sPassword = "" Then
                vs.Connect(m_sSQLServerInstance, m_sDatabaseName)
            Else
                vs.Connect(m_sSQLServerInstance, m_sDatabaseName, m_sPassword)
            End If
            bRet = True
            If vs IsNot Nothing Then
                If vs.IsConnected Then
                    Try
                        vs.Disconnect()
                    Catch ex As Exception
                        sErr = ex.Message
                    End Try

                End If
                vs = Nothing
            End If

        Catch ex As System.Exception
            sErr = ex.Message

        End Try

        Return bRet
    End Function


    ''' <summary>
    ''' Pushes local users and badges into the remote system. The query gives one row per user and
    ''' badge pair, so a user's first row creates the person and adds the photo if present, and
    ''' later rows reuse it from htPushedPeople. Each row with a badge number adds a credential with
    ''' that card data, a random MATCH and unrestricted door group access. The result is True only
    ''' when the session ends cleanly after the loop.
    ''' </summary>
    Public Function PushData() As Boolean
        Dim bRet As Boolean = False
        Dim sErr As String = ""
        Dim vs As VelocityAdapter.VelocityServer = Nothing
        Try
            Dim allPeople As VelocityAdapter.People.IPerson
            vs = BeginSyncSession(sErr)
            If vs IsNot Nothing AndAlso vs.IsConnected Then

                'Get People
                Dim sSQL As String = "SELECT u.*, b.*, p.* FROM users u LEFT JOIN badges b ON b.user_id = u.id LEFT JOIN pictures p ON p.id = u.picture_id WHERE b.deleted_at Is NULL And u.deleted_at Is NULL "
                Dim dtPeople As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
                If dtPeople IsNot Nothing Then
                    ' Seeds Rnd from the system timer so MATCH values differ between runs.
                    Randomize()
                    Dim htPushedPeople As New Hashtable
                    For Each dr As DataRow In dtPeople.Rows
                        Dim sUserKey As String = NullToString(dr("id"), "")
                        Dim bNewPerson As Boolean = Not htPushedPeople.ContainsKey(sUserKey)
                        If bNewPerson Then
                            allPeople = vs.GetNewPerson()
                            allPeople.FirstName = NullToString(dr("first_name"), "")
                            allPeople.LastName = NullToString(dr("last_name"), "")
                            allPeople.Add()
                            htPushedPeople(sUserKey) = allPeople
                        Else
                            allPeople = CType(htPushedPeople(sUserKey), VelocityAdapter.People.IPerson)
                        End If
                        ' Persons whose PersonID is not above 0 after Add get no photo or
                        ' credentials.
                        If allPeople.PersonID > 0 Then


                            If bNewPerson AndAlso Not IsDBNull(dr("picture")) Then
                                Dim picture As Byte() = CType(dr("picture"), Byte())
                                If picture IsNot Nothing AndAlso picture.Length > 0 Then
                                    allPeople.SetPhoto(picture)
                                    allPeople.Update()
                                End If
                            End If

                            If NullToString(dr("badge_no"), "") <> "" Then
                                Dim u1d1Cred As ICredential = allPeople.AddCredential()
                                u1d1Cred.CardData = NullToString(dr("badge_no"), "")
                                ' Rnd returns a value in [0, 1) and (99999999 - 10000000 + 1) is
                                ' 90000000, so MATCH lies between 10000000 and 99999999; a Rnd of
                                ' 0.5 gives 45000000 + 10000000 = 55000000.
                                u1d1Cred.MATCH = CInt(Math.Floor((99999999 - 10000000 + 1) * CDbl(Rnd()))) + 10000000
                                u1d1Cred.IDF = CredentialIDF.Not_Checked
                                u1d1Cred.HostDescription = "XPressEntry Card"
                                u1d1Cred.Add()

                                ' Access is added after the credential's own Add and saved with
                                ' Update.
                                u1d1Cred.AddDoorGroupAccess(AccessFunctionType.UnrestrictedAccess, 1)
                                u1d1Cred.Update()
                            End If
                        End If
                    Next
                End If
                bRet = EndSyncSession(vs, sErr)
            End If
        Catch ex As Exception
            sErr = ex.Message
        End Try

        'end the session if it is still connected
        If vs IsNot Nothing Then
            If vs.IsConnected Then
                EndSyncSession(vs, sErr)
            End If

        End If

        Return bRet


    End Function

End Class
