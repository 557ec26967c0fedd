' Synchronises an external access-control system held in two SQL Server databases with the local
' data store, and writes local badge events back into that system's event log. SetSettings loads
' the connection string, the password substitution and the feature flags. GetStatus and
' ConnectToLogDb then rebuild the shared DSXConn and DSXLogConn helpers that the fetchers use, so
' one of them has to run before a download. UpdateTables, UpdatePartialTables and
' UpdateSingleTable run per-entity steps in which a fetcher returns a DataTable, a mapper turns
' each row into a BaseData record, GetDeletedRecords yields the records to remove, and the Raise
' callbacks pass both lists on. Link records (group-reader, group-user, group-zone, timezone
' intervals) resolve local ids through hashtables keyed by GetExternalIDPrefix() plus the source
' id, so they run after the tables they point at, and activities are both read from and inserted
' into the same event log table.
Imports System.Data.Common
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Forms.modImageProcessing
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Overrides the cBaseDataManager hooks for settings, table sync, occupancy and activity posting,
''' and relies on the base for logging, the Raise callbacks, GetDeletedRecords,
''' GetTableMappingsIntoHashTable and the g_dbConn local connection.
''' </summary>
Public Class DSXDataManager
    Inherits cBaseDataManager

#Region "Constants"
    ''' <summary>
    ''' Signature of the fetchers passed to UpdateGenericTable; returning Nothing marks the download
    ''' as failed, which skips the deletion check.
    ''' </summary>
    Delegate Function GetDataDelegate() As DataTable
    ''' <summary>
    ''' Receives the mapped records of one sync step; UpdateGenericTable calls it only when at least
    ''' one row mapped to a non-Nothing record.
    ''' </summary>
    Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))
    ''' <summary>
    ''' Receives the records GetDeletedRecords returned; it may be Nothing only for the
    ''' badge_activities step, because that is the one table name where UpdateGenericTable never
    ''' invokes it.
    ''' </summary>
    Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))
    ''' <summary>
    ''' Maps one source row with no further lookups; UpdateGenericTable uses it only when no
    ''' BaseDataLookupTableDelegateMapData is given.
    ''' </summary>
    Delegate Function BaseDataDelegateMapData(ByVal dr As DataRow) As BaseData
    ''' <summary>
    ''' Maps one source row using an already open local connection for lookups; UpdateGenericTable
    ''' opens that connection once and shares it across all rows of the table.
    ''' </summary>
    Delegate Function BaseDataLookupTableDelegateMapData(ByVal dr As DataRow, conn As DbConnection) As BaseData

    ''' <summary>
    ''' Numeric codes of the event log's Event column; DSXMapActivity reads them to decide
    ''' entry_granted and notes, and AddActivity writes one of them back as the Event value of the
    ''' row it inserts.
    ''' </summary>
    Private Enum ACTION_EVENT_CODES
        ElevatorAccessGranted = 7                   '([Name]) Elevator Access Granted
        AccessGranted = 8                          '([Name]) Access Granted
        AccessGrantedPassbackViolation = 14               '([Name]) Access Granted with Passback Violation
        UnknownEventType = 102
        DeniedUnknownCode = 174                 '([Name]) Denied Unknown Code
        DeniedTimeZoneInActive = 175                '([Name]) Denied Time Zone Inactive
        DeniedWrongAccessLevel = 176               '([Name]) Denied Wrong Access Level
        DeniedUnknownFacilityCode = 177                '([Name]) Denied Unknown Facility Code
        BadCardRead = 186                       '([CardNode]) Bad Card Read
        ExitRequest = 187                       '([DevName]) Exit Request
        DeniedParityError = 188                '([CardNode]) Denied Parity Error
        DeniedCodeReuseTimer = 189                '([CardNode]) Denied Code Reuse Time
        DeniedMaxReaderBitsExceeded = 207                '([CardNode]) Denied Card Format Reader Bits Exceed
        DeniedPassbackViolation = 219                '([Name]) Denied Passback Violation
        AntiPassBackForgive = 220               '([Name]) Anti-Passback Forgive
        DeniedCardPlusPinError = 227                '([CardNode]) Denied Card Plus PIN Error
        DeniedInvalidPin = 228                '([CardNode]) Denied Invalid PIN
        ActionMessage = 256              '([message text])
        GenericMessage = 258
        AccessGrantedPlusData = 279
        CardReadData = 280                      '([CardNode]) Card Read Data
        DeniedDeadboltEngaged = 293
        DeniedPrivacyActive = 294
        DeniedCheckInVerifyFailed = 297
    End Enum

#End Region

#Region "Form Variables"
    Protected m_DatabaseConnString As String
    ''' <summary>
    ''' Rebuilt by ConnectToDb and TestSql on every call; the GetDSX fetchers, UpdateUsers,
    ''' UpdatePictures and UpdateBadges dereference it, so it is Nothing until one of those connects
    ''' has run.
    ''' </summary>
    Dim DSXConn As cDb = Nothing
    ''' <summary>
    ''' Rebuilt by ConnectToLogDb; GetDSXActivities and PostDataToDSX use it, so ConnectToLogDb has
    ''' to run before either.
    ''' </summary>
    Dim DSXLogConn As cDb = Nothing
    ''' <summary>
    ''' Batch size for UpdatePictures, which raises collected pictures each time the row count
    ''' reaches a multiple of this value; it is a Mod divisor, so it has to be greater than zero.
    ''' </summary>
    Protected m_iImagesPerQuery As Integer = 500
    ''' <summary>
    ''' Look-back window for GetDSXActivities in hours; the sign is dropped with Math.Abs, so 24 and
    ''' -24 both read the last 24 hours, and 0 reads only rows newer than the current server time.
    ''' </summary>
    Protected m_HoursOfActivitiesDownload As Integer
    ''' <summary>
    ''' Default folder that DSXMapPicture combines with each image FileName; the DSXImageDirectory
    ''' setting replaces it.
    ''' </summary>
    Dim m_userImageDirectoryPath As String = "\\imageserver.example\images"
    ''' <summary>
    ''' When True, the table syncs also turn each reader row into a door through UpdateDSXDoors.
    ''' </summary>
    Dim m_bDownloadDoors As Boolean = False
    ''' <summary>
    ''' When True, LOC rows are synced as zones and group-zone links are built; both steps are
    ''' skipped otherwise.
    ''' </summary>
    Dim m_bDownloadLocationsAsZones As Boolean = False
    ''' <summary>
    ''' When True, UpdateTables downloads picture files; UpdatePartialTables never does.
    ''' </summary>
    Dim m_bDownloadPictures As Boolean = False
    Dim m_bTrustedConnection As Boolean = False
#End Region

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.DSX
    End Function

    ''' <summary>
    ''' The base call runs first because it fills m_htSettings, which every lookup below reads;
    ''' settings that are absent keep the field defaults declared above.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("DSXDbConnectionString") Then
            m_DatabaseConnString = CType(m_htSettings("DSXDbConnectionString"), String)
        End If

        ' Read before the password step, because the substitution below depends on this flag.
        If m_htSettings.Contains("DSXTrustedConnection") Then
            m_bTrustedConnection = CType(m_htSettings("DSXTrustedConnection"), Boolean)
        End If

        'set the credentials for a non-trusted connection
        If m_bTrustedConnection = False Then
            If m_htSettings.Contains("DSXConnStringPassword") Then
                ' Replaces the literal @Password token with the setting wrapped in single quotes,
                ' so a string ending in Password=@Password with the password abc becomes
                ' Password='abc'; if the token is absent, the string is unchanged.
                m_DatabaseConnString = m_DatabaseConnString.Replace("@Password", "'" & m_htSettings("DSXConnStringPassword") & "'")
            End If
        End If

        ' Hashtable.ContainsKey and Contains behave the same, so the mixed use in this method
        ' gives the same results.
        If m_htSettings.ContainsKey("DSXImagesPerQuery") Then
            m_iImagesPerQuery = CType(m_htSettings("DSXImagesPerQuery"), Integer)
        End If

        If m_htSettings.ContainsKey("DSXImageDirectory") Then
            m_userImageDirectoryPath = CType(m_htSettings("DSXImageDirectory"), String)
        End If

        If m_htSettings.ContainsKey("DSXDownloadDoors") Then
            m_bDownloadDoors = CType(m_htSettings("DSXDownloadDoors"), Boolean)
        End If

        If m_htSettings.ContainsKey("DSXDownloadZones") Then
            m_bDownloadLocationsAsZones = CType(m_htSettings("DSXDownloadZones"), Boolean)
        End If

        If m_htSettings.ContainsKey("DSXDownloadPictures") Then
            m_bDownloadPictures = CType(m_htSettings("DSXDownloadPictures"), Boolean)
        End If

        ' No range check is made here; GetDSXActivities applies Math.Abs to this value when it
        ' builds the time filter.
        If m_htSettings.Contains("DSXHoursOfActivitiesDownload") Then
            m_HoursOfActivitiesDownload = CType(m_htSettings("DSXHoursOfActivitiesDownload"), Integer)
        End If
    End Sub
    ''' <summary>
    ''' The form receives the live settings hashtable and the global local connection, and the
    ''' dialog result is returned as is for the caller to act on.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmSettings As New frmDSXDataManager()
        Return frmSettings.ShowDSXDataSetup(m_htSettings, g_dbConn)
    End Function

#Region "Activitiy Update Functions"
    ''' <summary>
    ''' Pushes pending local activities to the event log first and then pulls new events from it;
    ''' the return value is always True, so callers learn of failures only through the logged
    ''' events.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim sErr As String = ""
        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        ' The push runs only when the log database opens and pushing is enabled; the pull below
        ' does not depend on this result, because ConnectToLogDb assigns DSXLogConn before it
        ' tries to open, so the fetch makes its own attempt and logs its own failure.
        If ConnectToLogDb(sErr) Then
            If m_bActivitiesToDM = True Then
                SendXPressEntryActivitiesToDM(sender)
            End If
        End If

        If m_bActivitiesFromDM = True Then
            ' The lookup mapper is given and the table name is badge_activities, so
            ' UpdateGenericTable opens a local connection for DSXMapActivity and skips the
            ' deletion check, which is why Nothing is passed for both the plain mapper and the
            ' removal callback.
            If UpdateGenericTable(AddressOf GetDSXActivities, "badge_activities", Nothing, AddressOf DSXMapActivity, AddressOf RaiseActivitiesAdded, Nothing) Then
                RaiseLoggedEvent("Successfully Updated XPE Badge Activity: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to Update XPE Badge Activity: " & Now.ToLongTimeString(), LOG_TYPE.CRITICAL)
            End If
        End If

        RaiseLoggedEvent("Activity Update Finish: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        Return True
    End Function
    ''' <summary>
    ''' Reads the same event rows as UpdateActivities but maps each one to the user's current zone;
    ''' it always returns True, with the outcome reported only through logging.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim sErr As String = ""
        RaiseLoggedEvent("Activity Update Begin: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
        ' The result is ignored because GetDSXActivities needs only DSXLogConn to be assigned, and
        ' ConnectToLogDb assigns it before opening.
        ConnectToLogDb(sErr)

        If m_bPullOccupancy = True Then
            ' Uses DSXMapUserLastZone on the same badge_activities fetch, so no deletions are
            ' computed, and the mapped records go to RaiseUsersLastZoneUpdated.
            If UpdateGenericTable(AddressOf GetDSXActivities, "badge_activities", Nothing, AddressOf DSXMapUserLastZone, AddressOf RaiseUsersLastZoneUpdated, Nothing) Then
                RaiseLoggedEvent("Successfully Updated XPE User Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to Update XPE User Occupancy: " & Now.ToLongTimeString(), LOG_TYPE.CRITICAL)
            End If
        End If

        RaiseLoggedEvent("Occupancy Update Finish: " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        Return True
    End Function


#End Region

#Region "Table Update Functions"
    ''' <summary>
    ''' Runs the same ordered chain as UpdateTables except for users and pictures, and each step
    ''' runs only while every earlier step has succeeded. Badges, doors and the link steps look up
    ''' local ids from tables synced earlier in the chain, so reordering can leave ids unresolved
    ''' for rows that are new in this run.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bRet As Boolean = True

        RaiseLoggedEvent("Partial Table Update Begin: " & " " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
        ' GetStatus rebuilds DSXConn, which every fetcher below uses; if it fails, bRet is False
        ' and no step runs.
        bRet = GetStatus(sErr)

        'priorities - companies, users, groups, readers('doors'), timezones, holidays
        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXCompanies, "companies", AddressOf DSXMapCompany, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If

        If m_bDownloadPictures Then
            'PARTIAL SYNC WILL NOT UPDATE PICTURES
        End If

        If bRet Then
            ' Called without bPartial, so badge deletions are still detected during a partial
            ' sync.
            bRet = UpdateBadges()
        End If

        If m_bDownloadLocationsAsZones Then
            If bRet Then
                ' Zones come before groups, readers and the link steps so that GetDSXGroupsZones
                ' can resolve zone ids later in the chain.
                bRet = UpdateGenericTable(AddressOf GetDSXZones, "zones", AddressOf DSXMapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
            End If
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXGroups, "groups", AddressOf DSXMapGroups, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXReaders, "readers", AddressOf DSXMapReader, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        End If

        If m_bDownloadDoors Then
            If bRet Then
                ' Runs after the readers step because UpdateDSXDoors resolves entry and exit
                ' reader ids from the local readers table.
                bRet = UpdateDSXDoors()
            End If
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXTimeZones, "timezones", AddressOf DSXMapTimeZones, Nothing, AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
        End If

        If bRet Then
            ' Must follow the timezones step because interval rows look up their timezone id from
            ' the local timezones table.
            bRet = GetDSXTimeZoneIntervals()
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXHolidays, "holidays", AddressOf DSXMapHolidays, Nothing, AddressOf RaiseHolidaysUpdated, AddressOf RaiseHolidaysRemoved)
        End If

        If bRet Then
            ' Needs the groups, readers and timezones already synced above, since each link
            ' resolves all three ids.
            bRet = GetDSXGroupsReaders()
        End If

        If bRet Then
            ' Resolves users from the local table; in a partial sync those are whatever an earlier
            ' full or single-table sync stored.
            bRet = GetDSXGroupsUsers()
        End If

        If m_bDownloadLocationsAsZones Then
            If bRet Then
                bRet = GetDSXGroupsZones()
            End If
        End If

        RaiseLoggedEvent("Partial Table Update Finish: " & " " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        ' False means a step failed and every later step was skipped; the steps that ran before it
        ' keep their effects.
        Return bRet
    End Function
    ''' <summary>
    ''' Full sync in the order companies, users, pictures, badges, zones, groups, readers, doors,
    ''' timezones, intervals, holidays and the three link types, stopping at the first failed step.
    ''' Users come before pictures and badges because both map NameID through the local users table.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim sErr As String = ""
        Dim bRet As Boolean = True

        RaiseLoggedEvent("Full Table Update Begin: " & " " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)
        bRet = GetStatus(sErr)

        'priorities - companies, users, groups, readers('doors'), timezones, holidays
        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXCompanies, "companies", AddressOf DSXMapCompany, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If

        If bRet Then
            ' Called with bPartial False, so users that are no longer present in the source are
            ' passed to RaiseUsersRemoved.
            bRet = UpdateUsers()
        End If

        If m_bDownloadPictures Then
            If bRet Then
                ' Runs only when DSXDownloadPictures is set and only in the full sync; pictures
                ' have no deletion step.
                bRet = UpdatePictures()
            End If
        End If

        If bRet Then
            bRet = UpdateBadges()
        End If

        If m_bDownloadLocationsAsZones Then
            If bRet Then
                bRet = UpdateGenericTable(AddressOf GetDSXZones, "zones", AddressOf DSXMapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
            End If
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXGroups, "groups", AddressOf DSXMapGroups, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXReaders, "readers", AddressOf DSXMapReader, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
        End If

        If m_bDownloadDoors Then
            If bRet Then
                bRet = UpdateDSXDoors()
            End If
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXTimeZones, "timezones", AddressOf DSXMapTimeZones, Nothing, AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
        End If

        If bRet Then
            bRet = GetDSXTimeZoneIntervals()
        End If

        If bRet Then
            bRet = UpdateGenericTable(AddressOf GetDSXHolidays, "holidays", AddressOf DSXMapHolidays, Nothing, AddressOf RaiseHolidaysUpdated, AddressOf RaiseHolidaysRemoved)
        End If

        If bRet Then
            bRet = GetDSXGroupsReaders()
        End If

        If bRet Then
            bRet = GetDSXGroupsUsers()
        End If

        If m_bDownloadLocationsAsZones Then
            If bRet Then
                bRet = GetDSXGroupsZones()
            End If
        End If

        RaiseLoggedEvent("Full Table Update Finish: " & " " & Now.ToLongTimeString(), LOG_TYPE.INFORMATION)

        Return bRet
    End Function
    ''' <summary>
    ''' Syncs one list on request after GetStatus has rebuilt DSXConn. Only USERS, PICTURES and
    ''' BADGES pass bPartial on, which turns off their deletion check; every other list always runs
    ''' its deletion check.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bRet = False
        ' GetStatus appends a newline plus its message to sErr, so text the caller already put in
        ' sErr is kept.
        bRet = GetStatus(sErr)
        If bRet Then
            ' Reset so that any list without a case below reports failure.
            bRet = False
            Select Case listName
                Case LISTS.DOORS
                    bRet = UpdateDSXDoors()
                Case LISTS.GROUPS
                    bRet = UpdateGenericTable(AddressOf GetDSXGroups, "groups", AddressOf DSXMapGroups, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
                Case LISTS.READERS
                    bRet = UpdateGenericTable(AddressOf GetDSXReaders, "readers", AddressOf DSXMapReader, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
                Case LISTS.USERS
                    bRet = UpdateUsers(bPartial)
                Case LISTS.PICTURES
                    bRet = UpdatePictures(bPartial)
                Case LISTS.BADGES
                    bRet = UpdateBadges(bPartial)
                Case LISTS.ZONES
                    bRet = UpdateGenericTable(AddressOf GetDSXZones, "zones", AddressOf DSXMapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
                Case LISTS.COMPANIES
                    bRet = UpdateGenericTable(AddressOf GetDSXCompanies, "companies", AddressOf DSXMapCompany, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
                Case LISTS.GROUPS_READERS
                    bRet = GetDSXGroupsReaders()
                Case LISTS.GROUPS_USERS
                    bRet = GetDSXGroupsUsers()
                Case LISTS.GROUPS_ZONES
                    bRet = GetDSXGroupsZones()
                Case LISTS.TIMEZONES
                    bRet = UpdateGenericTable(AddressOf GetDSXTimeZones, "timezones", AddressOf DSXMapTimeZones, Nothing, AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
                Case LISTS.TIMEZONE_INTERVALS
                    bRet = GetDSXTimeZoneIntervals()
                Case LISTS.HOLIDAYS
                    bRet = UpdateGenericTable(AddressOf GetDSXHolidays, "holidays", AddressOf DSXMapHolidays, Nothing, AddressOf RaiseHolidaysUpdated, AddressOf RaiseHolidaysRemoved)
                Case LISTS.ACTIVITIES
                    ' Activities read from the log database, so it is opened here first; a failed
                    ' connect returns at once with sErr set by ConnectToLogDb.
                    bRet = ConnectToLogDb(sErr)
                    If bRet = False Then
                        Return bRet
                    End If
                    bRet = False
                    bRet = UpdateGenericTable(AddressOf GetDSXActivities, "badge_activities", Nothing, AddressOf DSXMapActivity, AddressOf RaiseActivitiesAdded, Nothing)
                Case Else
                    bRet = False
                    ' The unsupported list name is put into sErr so the caller can report it.
                    sErr = $"Single Table Update not supported for {listName.ToString}"
            End Select
        End If
        Return bRet
    End Function
#End Region

#Region "Connection Functions"
    ''' <summary>
    ''' Example: with an incoming sErr of "" and a failed connect, sErr ends up as a newline
    ''' followed by the connect message; on success the newline is still appended.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sTemp As String = ""
        Dim bRet As Boolean = ConnectToDb(sTemp)
        sErr = sErr & vbNewLine & sTemp
        Return bRet
    End Function

    ''' <summary>
    ''' Creates a new DSXConn on every call and proves the string works by opening and closing a
    ''' throwaway connection; the fetchers open their own connections later from DSXConn.
    ''' </summary>
    Private Function ConnectToDb(Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = True
        ' The provider name selects the SQL Server client for cDb.
        DSXConn = New cDb(m_DatabaseConnString, "System.Data.SqlClient")
        Dim downConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the data
            downConnection = DSXConn.CreateDbConnection("")

            If Not downConnection Is Nothing Then
                downConnection.Open()
            Else
                sErr = "Failed to connect to database"
                ' The Return inside Try still runs Finally, which has nothing to close here
                ' because the connection is Nothing.
                Return False
            End If
        Catch ex As Exception
            sErr = "Failed to connect to database: " & vbNewLine & ex.Message
            bRet = False
        Finally
            ' The test connection is closed even when Open succeeded, because only the
            ' reachability check is wanted.
            If Not downConnection Is Nothing Then
                If downConnection.State = ConnectionState.Open Then
                    downConnection.Close()
                End If

                downConnection = Nothing
            End If
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Creates DSXLogConn from the source string with the database name swapped, so Initial
    ''' Catalog=AcsData becomes Initial Catalog=AcsLog; String.Replace is case-sensitive, so a
    ''' string spelling it acsdata is left unchanged and points at the same database.
    ''' </summary>
    Private Function ConnectToLogDb(Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = True
        Dim logConnString As String = m_DatabaseConnString.Replace("AcsData", "AcsLog")
        DSXLogConn = New cDb(logConnString, "System.Data.SqlClient")
        Dim activityLogConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the logging database to get the Activities
            activityLogConnection = DSXLogConn.CreateDbConnection()
            ' An exception here, including one raised when CreateDbConnection returns Nothing, is
            ' caught below and turns into a False result with the message in sErr.
            activityLogConnection.Open()
        Catch ex As Exception
            sErr = "Failed to connect to database: " & vbNewLine & ex.Message
            bRet = False
        Finally
            If Not activityLogConnection Is Nothing Then
                If activityLogConnection.State = ConnectionState.Open Then
                    activityLogConnection.Close()
                End If

                activityLogConnection = Nothing
            End If
        End Try
        Return bRet
    End Function
#End Region

    ''' <summary>
    ''' Runs the given SQL over a fresh connection to the source database and returns the rows, or
    ''' Nothing with sErr set; it also replaces DSXConn as a side effect.
    ''' </summary>
    Public Function TestSql(ByVal sSQL As String, ByRef sErr As String) As DataTable
        Dim dTable As DataTable = Nothing
        Dim conn As DbConnection = Nothing

        Try
            DSXConn = New cDb(m_DatabaseConnString, "System.Data.SqlClient")
            conn = DSXConn.CreateDbConnection
            conn.Open()
            ' The query runs through the global helper over the source connection opened on the
            ' line above.
            dTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)

        Catch ex As Exception
            sErr = ex.Message

        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()

                conn.Dispose()
                conn = Nothing
            End If

        End Try

        Return dTable
    End Function

    ''' <summary>
    ''' Shared sync step: fetch a table through GetDataFunction, map each row, drop Nothing results,
    ''' compute deletions and raise both lists. Deletions are computed only when the download and
    ''' mapping fully succeed, so a partial list never drives removals, but any rows mapped before
    ''' an exception are still raised as updated. Exactly one of the two mappers is used, and
    ''' deletedFunction must be given unless the table name is badge_activities.
    ''' </summary>
    Private Function UpdateGenericTable(ByVal GetDataFunction As GetDataDelegate, ByVal sXPETableName As String, ByVal mapDataFunction As BaseDataDelegateMapData, ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted) As Boolean

        Dim bRet As Boolean = True
        Dim lst As New List(Of BaseData)
        Dim deletedRecords As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim dTable As DataTable = Nothing

        Try
            ' With no fetcher, dTable stays Nothing and the step reports failure below.
            If Not GetDataFunction Is Nothing Then
                dTable = GetDataFunction.Invoke
            End If

            If Not dTable Is Nothing Then
                ' The local connection is opened only when the lookup mapper exists and rows are
                ' present, so an empty table never opens one.
                If Not mapRelatedDataFunction Is Nothing Then
                    If dTable.Rows.Count > 0 Then
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                    End If
                End If

                For Each dRow As DataRow In dTable.Rows
                    Dim oData As BaseData = Nothing

                    ' The lookup mapper takes precedence, so callers pass Nothing for whichever
                    ' mapper they do not use.
                    If Not mapRelatedDataFunction Is Nothing Then
                        oData = mapRelatedDataFunction.Invoke(dRow, conn)
                    Else
                        oData = mapDataFunction.Invoke(dRow)
                    End If

                    ' Mappers return Nothing for rows to skip, such as activities without a badge
                    ' or door match, so those rows never reach the callbacks.
                    If Not oData Is Nothing Then
                        lst.Add(oData)
                    End If
                Next
            Else
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to update " & sXPETableName & ": " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            ' Disposes the local connection whether mapping succeeded or threw.
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()

                conn.Dispose()
                conn = Nothing
            End If
        End Try

        If bRet Then
            ' Activities are append-only, so only the other tables are compared with the freshly
            ' mapped list to find removed records.
            If Not sXPETableName = "badge_activities" Then
                deletedRecords = GetDeletedRecords(sXPETableName, lst, True, Nothing)

                If deletedRecords.Count > 0 Then
                    deletedFunction.Invoke(deletedRecords)
                End If
            End If
        End If

        ' Runs even when bRet is False, so rows mapped before a failure are still delivered.
        If lst.Count > 0 Then
            updatedFunction.Invoke(lst)
        End If

        Return bRet

    End Function

#Region "Get Companies Data"

    ''' <summary>
    ''' Fetch pattern shared by all the GetDSX table readers: open a new connection from DSXConn,
    ''' run one SELECT, log the row count, and return the table or Nothing. Errors are logged rather
    ''' than thrown, so UpdateGenericTable sees a failed download only as a Nothing result.
    ''' </summary>
    Private Function GetDSXCompanies() As DataTable
        RaiseLoggedEvent("Downloading Companies", LOG_TYPE.INFORMATION)
        Dim Err As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim dTable As DataTable = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            ' ID becomes the company external id and the Company column is the key that
            ' UpdateUsers joins user rows on.
            Dim sSQL As String = "SELECT ID, LocGrp, Company, Name, Contact, Phone, Fax, Notes FROM [dbo].[COMPANY]"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, Err)

            If dTable Is Nothing Then
                RaiseLoggedEvent("Failed to get Companies: " & Err, LOG_TYPE.CRITICAL)
            Else
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Companies", LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get DSX Companies: " & vbNewLine & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable
    End Function
    ''' <summary>
    ''' Returns Nothing only for a Nothing row. ID and Company are assigned without NullToString, so
    ''' they carry the raw column values, while the other columns fall back to "" when NULL; the
    ''' Contact column is stored in address.
    ''' </summary>
    Private Function DSXMapCompany(ByVal dr As DataRow) As CompanyData
        Dim oCompany As CompanyData = Nothing

        If Not dr Is Nothing Then
            oCompany = New CompanyData
            oCompany.external_id = dr("ID")
            oCompany.external_data = dr("Company")
            oCompany.name = NullToString(dr("Name"), "")
            oCompany.address = NullToString(dr("Contact"), "")
            oCompany.telephone = NullToString(dr("Phone"), "")
            oCompany.fax = NullToString(dr("Fax"), "")
            oCompany.notes = NullToString(dr("Notes"), "")
        End If

        Return oCompany

    End Function

#End Region

#Region "Get User & Picture Data"

    ''' <summary>
    ''' Builds a company lookup from local companies, reads every person with one joined query, and
    ''' maps each row with DSXMapUser. Because images, UDF and phone are LEFT JOINs, a person with
    ''' two UDF rows and one phone row comes back as two rows, and so as two UserData with the same
    ''' external_id. A query that returns Nothing is logged but leaves the result True, while an
    ''' exception makes it False.
    ''' </summary>
    Private Function UpdateUsers(Optional bPartial As Boolean = False) As Boolean
        Dim bRet = True
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim sErr As String = ""
        Dim dbConn As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing
        Dim dTable As New DataTable
        Dim htCompanies As New Hashtable
        RaiseLoggedEvent("Downloading Users", LOG_TYPE.INFORMATION)

        Try
            'Get the single threaded connection to the database to get the BI data
            htCompanies = GetTableMappingsIntoHashTable("companies", "external_id", False, medicalConnection, Nothing)

            dbConn = DSXConn.CreateDbConnection("")
            dbConn.Open()

            Dim sSQL As String = ""
            sSQL = "SELECT name.ID AS 'external_id', name.LocGrp AS 'location_group', name.LName AS 'last_name', name.FName AS 'first_name', name.Company AS 'company', name.Visitor AS 'visitor', name.Notes AS 'notes', image.imgType AS 'image_type', image.FileName AS 'image_file_name', udf.ID AS 'udf_id', " & _
                " udf.UdfNum AS 'udf_number', " & _
                " udf.UdfText AS 'udf_text', phone.Phone AS 'phone', company.ID AS 'company_external_id' " & _
            " FROM [dbo].[Names] name LEFT JOIN [dbo].[Images] image ON name.ID = image.NameID LEFT JOIN [dbo].UDF udf ON name.ID = udf.NameID LEFT JOIN [dbo].PHONE phone ON name.ID = phone.NameID LEFT JOIN [dbo].COMPANY company ON name.Company = company.Company"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            ' Result columns are aliased to the field names DSXMapUser reads, such as external_id
            ' and company_external_id.
            dTable = DSXConn.GetDataTableBySQL(sSQL, dbConn, Nothing, sErr)

            If Not dTable Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Users", LOG_TYPE.INFORMATION)

                Dim user As UserData = Nothing

                For Each dr As DataRow In dTable.Rows
                    user = DSXMapUser(dr, htCompanies)

                    If Not user Is Nothing Then
                        lst.Add(user)
                    End If
                Next

                ' Updates are raised before the deletion check, so users that are new in this run
                ' are already present when GetDeletedRecords compares.
                If lst.Count > 0 Then RaiseUsersUpdated(lst, Nothing)

                ' A partial sync never removes users.
                If Not bPartial Then
                    lstDeleted = GetDeletedRecords("users", lst, True, Nothing)

                    If Not lstDeleted Is Nothing Then
                        If lstDeleted.Count > 0 Then RaiseUsersRemoved(lstDeleted)
                    End If
                End If
            Else
                RaiseLoggedEvent("Failed to get Users: " & sErr, LOG_TYPE.CRITICAL)

            End If

        Catch ex As Exception
            bRet = False
            Dim detailEx As String = ""

            If ex.InnerException IsNot Nothing Then detailEx = ex.InnerException.ToString
            RaiseLoggedEvent("Failed to Get Users: " & vbNewLine & ex.Message & vbNewLine & detailEx, LOG_TYPE.CRITICAL)

        End Try

        Return bRet
    End Function
    ''' <summary>
    ''' Maps one joined person row; the company id is set only when the prefixed company external id
    ''' is found in htCompanies, and otherwise keeps its default. location_group goes to
    ''' external_data, phone goes through NullToInteger with -1 as the fallback, and visitor through
    ''' NullToBoolean.
    ''' </summary>
    Private Function DSXMapUser(ByVal dr As DataRow, htCompanies As Hashtable) As UserData
        Dim oUser As UserData = Nothing

        If Not dr Is Nothing Then
            oUser = New UserData

            Dim extId As String = NullToString(dr("company_external_id"), "")
            If Not htCompanies Is Nothing AndAlso htCompanies.ContainsKey(GetExternalIDPrefix() & extId) Then
                oUser.company_id = CInt(htCompanies(GetExternalIDPrefix() & extId))
            End If
            oUser.external_id = NullToString(dr("external_id"), "")


            oUser.external_data = NullToString(dr("location_group"), "")
            oUser.first_name = NullToString(dr("first_name"), "")
            oUser.last_name = NullToString(dr("last_name"), "")
            oUser.last_name = NullToString(dr("last_name"), "")
            oUser.telephone = NullToInteger(dr("phone"), -1)
            oUser.is_visitor = NullToBoolean(dr("visitor"))


        End If

        Return oUser
    End Function


    ''' <summary>
    ''' Streams the Images table through a DataReader and raises pictures in batches instead of
    ''' building one large list. With 500 per batch and 1203 rows, batches are raised after rows 500
    ''' and 1000 and the rest after the loop; the batch test counts rows, not pictures, so a batch
    ''' holds fewer items whenever files were missing. No deletion check is made for pictures.
    ''' </summary>
    Private Function UpdatePictures(Optional bPartial As Boolean = False) As Boolean
        Dim bRet = True
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim sErr As String = ""
        Dim dbConn As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing
        Dim htUsers As New Hashtable
        Dim sTemp As String = "Downloading Pictures"
        RaiseLoggedEvent(sTemp, LOG_TYPE.INFORMATION)

        Try
            'Get cardholder to user mapping
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, medicalConnection, Nothing)

            'Get the single threaded connection to the database to get the BI data
            Dim activityCount As Integer = 0
            dbConn = DSXConn.CreateDbConnection("")
            dbConn.Open()

            Dim sSQL As String = ""
            sSQL = "SELECT ID, NameID, ImgType, FileName FROM [dbo].[Images]"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            ' The total is used only in progress messages, so a partial run skips the COUNT and
            ' logs a total of 0.
            If Not bPartial Then
                activityCount = DSXConn.ExecuteScalarQuery("SELECT COUNT(*) FROM [dbo].[Images]", "", dbConn, Nothing, sErr)
            End If

            Using dbComm As DbCommand = DSXConn.NewDbCommand(sSQL, dbConn)
                Using dr As DbDataReader = dbComm.ExecuteReader()
                    If dr.HasRows Then
                        Dim errorCount As Integer = 0
                        Dim imageCount As Integer = 0

                        While dr.Read
                            ' Errors are counted per row so that one bad row does not end the
                            ' stream; failures inside DSXMapPicture's file handling are logged
                            ' there and return Nothing, so they do not count toward the limit.
                            Try
                                imageCount = imageCount + 1

                                Dim picture As PictureData = DSXMapPicture(dr, htUsers)

                                If Not picture Is Nothing Then lst.Add(picture)

                                ' Raising and clearing here keeps at most one batch of image bytes
                                ' in memory.
                                If imageCount Mod m_iImagesPerQuery = 0 Then
                                    RaiseLoggedEvent("Downloaded " & imageCount & "/" & activityCount & " images", LOG_TYPE.INFORMATION)
                                    If lst.Count > 0 Then
                                        RaisePicturesUpdated(lst)
                                        lst.Clear()
                                    End If
                                End If


                            Catch ex As Exception

                                errorCount = errorCount + 1

                                If dr Is Nothing Then
                                    RaiseLoggedEvent("DataReader Is nothing: " & ex.Message & vbNewLine & ". Exiting Function", LOG_TYPE.CRITICAL)
                                    bRet = False
                                    Exit While
                                Else
                                    ' The sixth error in one run ends the loop and marks the step
                                    ' as failed; the pictures already collected are still raised
                                    ' after the loop.
                                    If errorCount > 5 Then
                                        bRet = False
                                        RaiseLoggedEvent("Error Count Exceeded: " & ex.Message & vbNewLine & ". Exiting Function", LOG_TYPE.CRITICAL)
                                        Exit While
                                    End If
                                End If

                                Dim err As String = "Failed to retrieve images: " & ex.Message & vbNewLine & "Error: " & ex.Message
                                RaiseLoggedEvent(err, LOG_TYPE.CRITICAL)

                            End Try
                        End While
                    End If

                End Using
            End Using

            ' Sends the last partial batch, including after an early Exit While.
            If lst.Count > 0 Then RaisePicturesUpdated(lst)

        Catch ex As Exception
            bRet = False
            Dim detailEx As String = ""

            If ex.InnerException IsNot Nothing Then detailEx = ex.InnerException.ToString
            RaiseLoggedEvent("Failed to Get Images: " & vbNewLine & ex.Message & vbNewLine & detailEx, LOG_TYPE.CRITICAL)

        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Builds one picture from a reader row: the file is found by combining
    ''' m_userImageDirectoryPath with FileName, loaded with Image.FromFile and converted to bytes. A
    ''' missing file or any load error is logged and returns Nothing. A NULL FileName is DBNull, not
    ''' Nothing, so it becomes "" and the combined path is the folder itself, which File.Exists
    ''' reports as missing.
    ''' </summary>
    Private Function DSXMapPicture(ByVal dr As DbDataReader, htUsers As Hashtable) As PictureData
        Dim oPicture As PictureData = Nothing

        If Not m_userImageDirectoryPath Is Nothing Then
            If Not dr Is Nothing AndAlso Not dr("FileName") Is Nothing Then
                Dim imageData As Byte() = Nothing
                Try
                    Dim fullImagePath As String = Path.Combine(m_userImageDirectoryPath, NullToString(dr("FileName"), ""))

                    If Not File.Exists(fullImagePath) Then
                        RaiseLoggedEvent("Image file not exists: " & fullImagePath, LOG_TYPE.CRITICAL)
                        Return oPicture
                    End If

                    Dim ImageFromFile As Image = Image.FromFile(fullImagePath)
                    'Get image data as byte array.
                    imageData = ImageToByteArray(ImageFromFile)
                    If Not imageData Is Nothing Then
                        oPicture = New PictureData
                        oPicture.external_id = NullToString(dr("NameID"), "")
                        oPicture.picture = imageData

                        ' The user id is set only when the prefixed NameID is in the local users
                        ' mapping; the picture is returned either way.
                        If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & dr("NameID")) Then
                            oPicture.user_id = CInt(htUsers(GetExternalIDPrefix() & dr("NameID")))
                        End If
                    End If

                Catch ex As Exception
                    RaiseLoggedEvent("Failed to get image from cardholder: " & ex.Message & " Cardholder External ID-" & NullToString(dr("NameID"), ""), LOG_TYPE.CRITICAL)
                End Try
            End If
        End If

        Return oPicture

    End Function

#End Region
#Region "Get Badge Data"

    ''' <summary>
    ''' Resolves users through a local connection, reads all CARDS rows over a source connection and
    ''' maps each with DSXMapBadge. Deletions are computed only on success in a full run, while any
    ''' badges already mapped are raised even after a failure; a progress line is logged every 1000
    ''' rows.
    ''' </summary>
    Private Function UpdateBadges(Optional bPartial As Boolean = False) As Boolean
        RaiseLoggedEvent("Downloading Badges", LOG_TYPE.INFORMATION)
        Dim bRet = True
        Dim sErr As String = ""
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing
        Dim dTable As New DataTable
        Dim htUsers As New Hashtable

        Try
            'Get the single threaded connection to the database to get the BI data
            conn = g_dbConn.CreateDbConnection()
            conn.Open()
            ' The local users mapping, keyed by prefix plus user external id, is loaded before the
            ' source query.
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, conn, Nothing)

            Dim sSQL As String = "SELECT c.ID, c.NameID, c.Pin, c.LocGrp, c.Code, c.StartDate, c.StopDate, c.Status, c.CardNum FROM [dbo].[CARDS] c"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            medicalConnection = DSXConn.CreateDbConnection
            medicalConnection.Open()

            dTable = DSXConn.GetDataTableBySQL(sSQL, medicalConnection, Nothing, sErr)

            If dTable Is Nothing Then
                bRet = False
                RaiseLoggedEvent("Failed to get Badges: " & sErr, LOG_TYPE.CRITICAL)
            Else
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Badges", LOG_TYPE.INFORMATION)

                Dim badge As BadgeData = Nothing
                Dim dbProcessCount = 0
                For Each dr As DataRow In dTable.Rows
                    badge = DSXMapBadge(dr, htUsers)

                    dbProcessCount += 1
                    ' Example: 2500 cards log progress at 1000 and 2000 only.
                    If dbProcessCount Mod 1000 = 0 Then
                        RaiseLoggedEvent($"Mapped {dbProcessCount}/{dTable.Rows.Count} badges to users", LOG_TYPE.VERBOSE)
                    End If

                    If Not badge Is Nothing Then lst.Add(badge)
                Next

            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Badges: " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If Not medicalConnection Is Nothing Then
                If medicalConnection.State <> ConnectionState.Closed Then

                    medicalConnection.Close()
                    medicalConnection.Dispose()
                End If

                medicalConnection = Nothing
            End If
        End Try

        If bRet Then
            If Not bPartial Then
                ' Skipped in a partial run, so a partial sync never removes badges.
                lstDeleted = GetDeletedRecords("badges", lst, True, Nothing)
                If lstDeleted.Count > 0 Then RaiseBadgesRemoved(lstDeleted)
            End If
        End If

        If lst.Count > 0 Then RaiseBadgesUpdated(lst)

        Return bRet
    End Function
    ''' <summary>
    ''' Maps one card row: NameID resolves the local user, ID becomes external_id, Pin and CardNum
    ''' go to the two external data fields, and Code becomes badge_no. Dates use the yyyy-MM-dd
    ''' HH:mm:ss.FFFFFFF format, where F drops trailing zero digits of the fraction. When Status is
    ''' False and StopDate has passed, invalid is set to an expiration message; when Status is True,
    ''' invalid is left unset whatever the dates.
    ''' </summary>
    Private Function DSXMapBadge(ByVal dr As DataRow, htUsers As Hashtable) As BadgeData
        Dim badge As BadgeData = Nothing
        If Not dr Is Nothing Then
            badge = New BadgeData

            Dim extId As String = NullToString(dr("NameID"), "")
            If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & extId) Then
                badge.user_id = CInt(htUsers(GetExternalIDPrefix() & extId))
            End If
            badge.external_id = NullToString(dr("ID"), "")
            badge.external_data = NullToString(dr("Pin"), "")
            badge.external_data_2 = NullToString(dr("CardNum"), "")
            badge.badge_no = NullToString(dr("Code"), "")
            badge.activation_date = NullToDate(dr("StartDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

            badge.expiration_date = NullToDate(dr("StopDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim status As Boolean = dr("Status")
            If status = False Then
                If NullToDate(dr("StopDate")) < DateTime.Now Then
                    badge.invalid = "EXPIRATION DATE EXCEEDED: " & NullToDate(dr("StopDate")).ToShortDateString
                End If
            End If

        End If

        Return badge

    End Function

#End Region

#Region "Get Zone Data"

    ''' <summary>
    ''' Reads LOC rows following the fetch pattern above; each row becomes a zone whose external id
    ''' is the LOC ID.
    ''' </summary>
    Private Function GetDSXZones() As DataTable
        RaiseLoggedEvent("Downloading Zones", LOG_TYPE.INFORMATION)
        Dim Err As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim dTable As DataTable = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT ID, Loc, Name FROM [dbo].[LOC]"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, Err)

            If dTable Is Nothing Then
                RaiseLoggedEvent("Failed to get Groups: " & Err, LOG_TYPE.CRITICAL)
            Else
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Zones", LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get DSX Zones: " & vbNewLine & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable
    End Function
    ''' <summary>
    ''' The ID column is used as external_id because GetDSXGroupsZones links groups to loc.ID, and
    ''' Loc goes to external_data.
    ''' </summary>
    Private Function DSXMapZones(ByVal dr As DataRow) As ZoneData
        Dim zone As ZoneData = Nothing

        If Not dr Is Nothing Then
            zone = New ZoneData
            zone.external_id = NullToString(dr("ID"), "")
            zone.external_data = NullToString(dr("Loc"), "")
            zone.name = NullToString(dr("Name"), "")
        End If

        Return zone

    End Function
#End Region

#Region "Group Data Functions"
    ''' <summary>
    ''' Reads access group names following the fetch pattern above; GetDSXGroupsReaders and
    ''' GetDSXGroupsUsers later link to the ID column.
    ''' </summary>
    Private Function GetDSXGroups() As DataTable
        RaiseLoggedEvent("Downloading Groups", LOG_TYPE.INFORMATION)
        Dim Err As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim dTable As DataTable = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT acl.ID, acl.LocGrp, acl.Name, acl.IsMaster FROM [dbo].[AclGrpName] acl"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, Err)

            If dTable Is Nothing Then
                RaiseLoggedEvent("Failed to get Groups: " & Err, LOG_TYPE.CRITICAL)
            Else
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Groups", LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get DSX Groups: " & vbNewLine & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable
    End Function

#End Region

#Region "Get Readers as Doors Data"
    ''' <summary>
    ''' Reads DEV rows following the fetch pattern above; both the readers step and UpdateDSXDoors
    ''' call it, so one download serves both lists.
    ''' </summary>
    Private Function GetDSXReaders() As DataTable
        RaiseLoggedEvent("Downloading Readers", LOG_TYPE.INFORMATION)

        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT dev.ID, dev.Loc, dev.Device, dev.Name, dev.TNA FROM [dbo].[DEV] dev"

            RaiseLoggedEvent("SQL: " & sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)

            If Not dTable Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Readers", LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to download readers: " & expError, LOG_TYPE.CRITICAL)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers: " & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable

    End Function

    ''' <summary>
    ''' Turns each DEV row into a door that carries the same external id as its reader, and resolves
    ''' the reader id from the local readers table, so the readers step has to come first. Door
    ''' deletions are checked whenever the download succeeded, and RaiseDoorsUpdated is called even
    ''' with an empty list. A failed download or an exception is logged and still returns True.
    ''' </summary>
    Private Function UpdateDSXDoors() As Boolean
        RaiseLoggedEvent("Downloading Readers for Doors", LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True
        Dim dTable As DataTable = Nothing
        Dim conn As DbConnection = Nothing
        Dim htReaders As New Hashtable
        Dim oData As List(Of BaseData) = New List(Of BaseData)
        Dim lstDelete As List(Of BaseData) = Nothing

        Try
            dTable = GetDSXReaders()
            ' Built before the rows are mapped; a door whose reader is not yet stored locally gets
            ' no reader id.
            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, conn, Nothing)

            If Not dTable Is Nothing Then
                For Each dr As DataRow In dTable.Rows
                    Dim door As BaseData = DSXMapDoors(dr, htReaders)
                    If Not door Is Nothing Then
                        oData.Add(door)
                    End If
                Next

                lstDelete = GetDeletedRecords("doors", oData, True, Nothing)
                If Not lstDelete Is Nothing Then
                    If lstDelete.Count > 0 Then
                        RaiseDoorsRemoved(lstDelete)
                    End If
                End If

                If Not oData Is Nothing Then
                    RaiseDoorsUpdated(oData)
                Else
                    bRet = False
                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Readers for Doors: " & ex.Message, LOG_TYPE.CRITICAL)
        End Try

        Return bRet
    End Function
#End Region

#Region "Get Timezone Data"
    ''' <summary>
    ''' Reads TZ rows following the fetch pattern above; DSXMapTimeZones keys each timezone by its
    ''' TZ number, which is the value AclGrp timezone slots refer to.
    ''' </summary>
    Private Function GetDSXTimeZones() As DataTable
        RaiseLoggedEvent("Downloading Timezones", LOG_TYPE.INFORMATION)

        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT ID, Loc, TZ, Name, Notes FROM [dbo].[TZ]"

            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)

            If Not dTable Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Timezones", LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get Timezones: " & expError, LOG_TYPE.CRITICAL)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Timezones: " & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable

    End Function
#End Region

#Region "Get TimeZone Interval Data"
    ''' <summary>
    ''' Re-reads TZ with the seven day start and stop columns and expands each row into interval
    ''' records through DSXMapTimeZoneInterval. bRet is passed by reference, so once any row fails,
    ''' it stays False and the intervals of every later row are dropped. In that case deletions are
    ''' skipped, but intervals gathered before the failure are still raised.
    ''' </summary>
    Private Function GetDSXTimeZoneIntervals() As Boolean
        RaiseLoggedEvent("Downloading Timezone Intervals", LOG_TYPE.INFORMATION)

        Dim bRet As Boolean = True
        Dim lstTimeZoneIntervals As New List(Of Ralvaria.Models.BaseData)
        Dim htTimeZones As New Hashtable
        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()
            Dim sSQL As String = "SELECT ID, Loc, TZ, Name, SunStart, SunStop, MonStart, MonStop, TueStart, TueStop, WedStart, WedStop, ThuStart, ThuStop, FriStart, FriStop, SatStart, SatStop FROM [dbo].[TZ]"
            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)
            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)

            htTimeZones = GetTableMappingsIntoHashTable("timezones", "external_id", False, medicalConnection, Nothing)

            If Not htTimeZones Is Nothing Then
                ' A Nothing table throws here, and the Catch turns that into a False result.
                For Each dr As DataRow In dTable.Rows
                    Dim lstTimeZoneInt = DSXMapTimeZoneInterval(dr, htTimeZones, bRet)
                    If bRet Then
                        lstTimeZoneIntervals.AddRange(lstTimeZoneInt)
                    End If
                Next
            Else
                bRet = False
            End If


            If bRet Then
                Dim lstDeletedTimeZoneIntervals As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstTimeZoneIntervals, True, Nothing)
                If lstDeletedTimeZoneIntervals.Count > 0 Then
                    RaiseTimezoneIntervalsRemoved(lstDeletedTimeZoneIntervals)
                End If
            End If

            If lstTimeZoneIntervals.Count > 0 Then
                RaiseTimezoneIntervalsUpdated(lstTimeZoneIntervals)
                lstTimeZoneIntervals.Clear()
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Timezone Intervals: " & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return bRet

    End Function
#End Region

#Region "Get Holiday Data"

    Private Function GetDSXHolidays() As DataTable

        RaiseLoggedEvent("Downloading Holidays", LOG_TYPE.INFORMATION)

        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT ID, Loc, HolDate, Type, Name, Notes, ReOccurring FROM [dbo].[HOL]"

            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)

            If Not dTable Is Nothing Then
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Holidays", LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Failed to get TimHolidaysezones: " & expError, LOG_TYPE.CRITICAL)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Holidays: " & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return dTable

    End Function
#End Region

#Region "Get Group Readers Data"
    ''' <summary>
    ''' Each AclGrp row ties one group to one device with up to four timezone slots, and
    ''' DSXMapGroupsReaders expands it to one link per non-zero slot. Groups, readers and timezones
    ''' are resolved from their local tables, and both the deletion check and the update are skipped
    ''' as soon as any row fails.
    ''' </summary>
    Private Function GetDSXGroupsReaders() As Boolean
        RaiseLoggedEvent("Downloading GroupsReaders", LOG_TYPE.INFORMATION)

        Dim bRet As Boolean = True
        Dim lstGroupsReaders As New List(Of Ralvaria.Models.BaseData)
        Dim htGroups As New Hashtable
        Dim htReaders As New Hashtable
        Dim htTimezones As New Hashtable
        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            ' Dev holds the device number, which matches reader external ids because DSXMapReader
            ' takes them from the Device column.
            Dim sSQL As String = "SELECT [ID], [AclGrpNameID], [Loc], [Dev], [Tz1], [Tz2], [Tz3], [Tz4] FROM [dbo].AclGrp"

            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)

            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, medicalConnection, Nothing)
            htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, medicalConnection, Nothing)
            htTimezones = GetTableMappingsIntoHashTable("timezones", "external_id", False, medicalConnection, Nothing)

            If Not dTable Is Nothing Then
                For Each dr As DataRow In dTable.Rows
                    Dim lstGroupsReaders1 = DSXMapGroupsReaders(dr, htGroups, htReaders, htTimezones, bRet)
                    If bRet Then
                        lstGroupsReaders.AddRange(lstGroupsReaders1)
                    End If
                Next
            Else
                bRet = False
            End If

            If bRet Then
                Dim lstDeletedGroupsReaders As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
                If lstDeletedGroupsReaders.Count > 0 Then
                    If bRet Then
                        RaiseGroupsReadersRemoved(lstDeletedGroupsReaders)
                        lstDeletedGroupsReaders.Clear()
                    End If
                End If

                If lstGroupsReaders.Count > 0 Then
                    RaiseGroupsReadersUpdated(lstGroupsReaders)
                    lstGroupsReaders.Clear()
                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get GroupsReaders: " & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Reads one row per distinct combination of card holder, group and combo from cards whose
    ''' AclGrpComboID is non-zero, and maps each to a group-user link. Two cards of the same person
    ''' with the same combo and LocGrp collapse into one row through DISTINCT. Deletions and updates
    ''' run only when the query returned a table.
    ''' </summary>
    Private Function GetDSXGroupsUsers() As Boolean
        RaiseLoggedEvent("Downloading GroupsUser", LOG_TYPE.INFORMATION)

        Dim bRet As Boolean = True
        Dim lstGroupsUsers As New List(Of Ralvaria.Models.BaseData)
        Dim htGroups As New Hashtable
        Dim htUsers As New Hashtable
        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            ' Because acl is a LEFT JOIN, a combo with no group name gives a NULL GroupId, which
            ' the mapper turns into an id starting with an underscore.
            Dim sSQL As String = "SELECT DISTINCT cards.NameID, cards.LocGrp, names.FName, names.LName, acl.ID As GroupId, acl.Name, cards.AclGrpComboID FROM [dbo].CARDS cards LEFT JOIN [dbo].AclGrpCombo combo On combo.ComboID = cards.AclGrpComboID LEFT JOIN [dbo].AclGrpName acl ON acl.ID = combo.AclGrpNameID LEFT JOIN [dbo].NAMES names ON names.ID = NameID WHERE AclGrpComboID !=0"
            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)
            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, medicalConnection, Nothing)
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, medicalConnection, Nothing)

            If Not dTable Is Nothing Then
                Dim oGroupUser As GroupUserData = Nothing

                For Each dr As DataRow In dTable.Rows
                    oGroupUser = DSXMapGroupsUsers(dr, htGroups, htUsers)

                    If Not oGroupUser Is Nothing Then
                        If bRet Then
                            lstGroupsUsers.Add(oGroupUser)
                        End If
                    End If
                Next
            Else
                bRet = False
            End If

            If bRet Then
                Dim lstDeletedGroupsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupsUsers, True, Nothing)
                If lstDeletedGroupsUsers.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstDeletedGroupsUsers)
                End If

                If lstGroupsUsers.Count > 0 Then
                    RaiseGroupsUsersUpdated(lstGroupsUsers)
                    lstGroupsUsers.Clear()
                End If

            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get GroupsUser: " & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return bRet

    End Function
    ''' <summary>
    ''' Pairs every access group with each LOC row that shares its LocGrp. For example, group 5 in
    ''' LocGrp 2 with locations 10 and 11 yields the links 5_10 and 5_11, while a group with no
    ''' matching location still yields one row with a NULL ZoneId, which becomes 5_.
    ''' </summary>
    Private Function GetDSXGroupsZones() As Boolean
        RaiseLoggedEvent("Downloading GroupsZones", LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True
        Dim lstGroupsZones As New List(Of Ralvaria.Models.BaseData)
        Dim htGroups As New Hashtable
        Dim htZones As New Hashtable
        Dim dTable As DataTable = Nothing
        Dim expError As String = ""
        Dim downConnection As DbConnection = Nothing
        Dim medicalConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the database to get the BI data
            downConnection = DSXConn.CreateDbConnection("")
            downConnection.Open()

            Dim sSQL As String = "SELECT acl.ID As GroupId, loc.ID As ZoneId FROM [dbo].[AclGrpName] acl LEFT JOIN [dbo].[Loc] loc On loc.LocGrp = acl.LocGrp"
            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)
            dTable = DSXConn.GetDataTableBySQL(sSQL, downConnection, Nothing, expError)
            htGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, medicalConnection, Nothing)
            htZones = GetTableMappingsIntoHashTable("zones", "external_id", False, medicalConnection, Nothing)

            If Not dTable Is Nothing Then
                Dim oGroupZone As GroupZoneData = Nothing

                For Each dr As DataRow In dTable.Rows
                    oGroupZone = DSXMapGroupsZones(dr, htGroups, htZones)

                    If Not oGroupZone Is Nothing Then
                        If bRet Then
                            lstGroupsZones.Add(oGroupZone)
                        End If
                    End If
                Next
            Else
                bRet = False
            End If
            If bRet Then
                Dim lstDeletedGroupsZones As List(Of BaseData) = GetDeletedRecords("groups_zones", lstGroupsZones, True, Nothing)
                If lstDeletedGroupsZones.Count > 0 Then
                    If bRet Then
                        RaiseGroupsZonesRemoved(lstDeletedGroupsZones)
                        lstDeletedGroupsZones.Clear()
                    End If
                End If
                If lstGroupsZones.Count > 0 Then
                    RaiseGroupsZonesUpdated(lstGroupsZones)
                    lstGroupsZones.Clear()
                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get GroupsZones: " & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try

        Return bRet

    End Function
#End Region

#Region "Get Activities Data"
    ''' <summary>
    ''' Reads recent events from the log database through DSXLogConn, so ConnectToLogDb has to run
    ''' first. Rows with a negative Dev or Code are excluded, and the rest are ordered oldest first.
    ''' The window is computed on the database server, so with 24 hours the filter becomes
    ''' DateAdd(hour, -24, GETDATE()). Both a failed query and an exception return Nothing.
    ''' </summary>
    Private Function GetDSXActivities() As DataTable
        RaiseLoggedEvent("Downloading DSX Activities", LOG_TYPE.INFORMATION)
        Dim dTable As DataTable = Nothing
        Dim Err As String = ""
        Dim downConnection As DbConnection = Nothing

        Try
            'Get the single threaded connection to the log database to get the activities
            downConnection = DSXLogConn.CreateDbConnection("")
            downConnection.Open()

            ' The Abs and negation always produce a negative offset, so the query looks back in
            ' time whatever sign the setting has.
            Dim strDate As String = "EventLog.[TimeDate] > DateAdd(hour, " + (Math.Abs(m_HoursOfActivitiesDownload) * -1).ToString() + ", GETDATE())"
            Dim strWhere As String = "WHERE eventLog.[Dev] >=0 AND eventLog.[Code] >=0 AND " + strDate + " ORDER BY eventLog.[TimeDate] ASC "

            ' Opr is aliased to NameId and Dev to Reader, which are the names DSXMapActivity and
            ' DSXMapUserLastZone read.
            Dim sSQL As String = "Select eventLog.[TimeDate], eventLog.[Loc], eventLog.[Event], eventLog.[Dev] As Reader, eventLog.[IOName] As DeviceName, eventLog.[Code], eventLog.[LName], eventLog.[FName], eventLog.[Opr] As NameId " +
                                  "FROM [AcsLog].[dbo].[EvnLog] eventLog " & strWhere

            dTable = DSXLogConn.GetDataTableBySQL(sSQL, downConnection, Nothing, Err)

            If dTable Is Nothing Then
                RaiseLoggedEvent("Failed To Get Activities: " & Err, LOG_TYPE.CRITICAL)
                Return Nothing
            Else
                RaiseLoggedEvent("Downloaded " & dTable.Rows.Count & " Activities", LOG_TYPE.INFORMATION)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to get Activities: " & ex.Message, LOG_TYPE.CRITICAL)

        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then downConnection.Dispose()
        End Try
        Return dTable
    End Function

#End Region

#Region "Convert Table Data Functions"
    ''' <summary>
    ''' The Device column, not ID, becomes the reader's external id because AclGrp.Dev and the event
    ''' log's Dev refer to device numbers; TNA goes to external_data_2 and marks the reader's
    ''' direction.
    ''' </summary>
    Private Function DSXMapReader(ByVal dr As DataRow) As ReaderData
        Dim reader As ReaderData = Nothing

        If Not dr Is Nothing Then
            reader = New ReaderData
            reader.external_id = NullToString(dr("Device"), "")
            reader.external_data = NullToString(dr("Loc"), "")
            reader.external_data_2 = NullToString(dr("TNA"), "")
            reader.name = NullToString(dr("Name"), "")
        End If

        Return reader
    End Function
    ''' <summary>
    ''' IsMaster is stored as 1 or 0 in external_data_2, and LocGrp goes to external_data for the
    ''' group-zone join.
    ''' </summary>
    Private Function DSXMapGroups(ByVal dr As DataRow) As GroupData
        Dim group As GroupData = Nothing

        If Not dr Is Nothing Then
            group = New GroupData
            group.external_id = NullToString(dr("ID"), "")
            group.name = NullToString(dr("Name"), "")
            group.external_data = NullToString(dr("LocGrp"), "")
            If CBool(dr("IsMaster")) Then
                group.external_data_2 = 1
            Else
                group.external_data_2 = 0
            End If

        End If

        Return group

    End Function

    Private Function DSXMapDoors(ByVal dr As DataRow, htReader As Hashtable, Optional htZone As Hashtable = Nothing) As DoorData
        Dim doorData As DoorData = Nothing
        If Not dr Is Nothing Then
            doorData = New DoorData
            Dim extId As String = NullToString(dr("Device"), "")
            doorData.external_id = extId
            doorData.external_data = NullToString(dr("Loc"), "")
            doorData.external_data_2 = NullToString(dr("TNA"), "")
            doorData.name = NullToString(dr("name") & " Door", "")
            If Not htReader Is Nothing Then
                If htReader.ContainsKey(GetExternalIDPrefix() & extId) Then
                    Select Case NullToString(dr("TNA"), "")
                        Case "I"
                            doorData.external_entry_reader_id = CInt(htReader(GetExternalIDPrefix() & extId))
                        Case "O"
                            doorData.external_exit_reader_id = CInt(htReader(GetExternalIDPrefix() & extId))
                        Case "N"
                    End Select
                End If
            End If
        End If
        Return doorData
    End Function

    ''' <summary>
    ''' The TZ number becomes external_id, so group-reader links and intervals find a timezone by
    ''' the number stored in AclGrp slots and in TZ rows.
    ''' </summary>
    Private Function DSXMapTimeZones(ByVal dr As DataRow) As TimezoneData
        Dim timezoneData As TimezoneData = Nothing
        If Not dr Is Nothing Then
            timezoneData = New TimezoneData
            timezoneData.external_id = NullToString(dr("TZ"), "")
            timezoneData.name = NullToString(dr("Name"), "")
            timezoneData.description = NullToString(dr("Notes"), "")
            timezoneData.external_data = NullToString(dr("Loc"), "")
        End If
        Return timezoneData
    End Function

    ''' <summary>
    ''' Groups the seven day columns by their start_stop pair so that days with the same hours share
    ''' one interval record. For example, Monday to Friday at 800_1700 with the weekend at 0_0 gives
    ''' one interval flagged for five days, and 0_0 is skipped. Any exception sets bRet False and
    ''' returns the intervals built so far.
    ''' </summary>
    Private Function DSXMapTimeZoneInterval(ByVal dr As DataRow, htTimeZones As Hashtable, ByRef bRet As Boolean) As List(Of BaseData)
        Dim lstTZ As New List(Of BaseData)
        Try
            If Not dr Is Nothing Then
                Dim htTimeZoneInterval = New Hashtable
                ' The hashtable key is the start and stop joined by an underscore, and
                ' SetTimeIntervelHashtable appends each day that has the same key.
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("SunStart") & "_" & dr("SunStop")), "Sunday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("MonStart") & "_" & dr("MonStop")), "Monday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("TueStart") & "_" & dr("TueStop")), "Tuesday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("WedStart") & "_" & dr("WedStop")), "Wednesday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("ThuStart") & "_" & dr("ThuStop")), "Thursday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("FriStart") & "_" & dr("FriStop")), "Friday")
                SetTimeIntervelHashtable(htTimeZoneInterval, (dr("SatStart") & "_" & dr("SatStop")), "Saturday")
                ' Hashtable enumeration order is not defined, so the intervals of one row come out
                ' in no fixed order.
                For Each kvp As DictionaryEntry In htTimeZoneInterval
                    Dim splitTimeArray As String() = kvp.Key.ToString().Split("_"c)
                    If splitTimeArray.Length = 2 Then
                        Dim startInt = Convert.ToInt32(splitTimeArray(0))
                        Dim endInt = Convert.ToInt32(splitTimeArray(1))
                        If startInt = 0 AndAlso endInt = 0 AndAlso startInt = endInt Then
                            Continue For
                        Else
                            Dim timezoneData As TimezoneIntervalData = New TimezoneIntervalData
                            Dim tzID = NullToString(dr("TZ"), "")
                            If Not htTimeZones Is Nothing AndAlso htTimeZones.ContainsKey(GetExternalIDPrefix() & tzID) Then
                                timezoneData.timezone_id = CInt(htTimeZones(GetExternalIDPrefix() & tzID))
                            End If
                            ' The timezone name plus the start_stop key, such as Office_800_1700,
                            ' identifies the interval for the deletion check.
                            timezoneData.external_id = dr("name") & "_" & kvp.Key.ToString()
                            timezoneData.external_data = NullToString(dr("Loc"), "")
                            ' Values outside 0 to 2400 produce no interval for that key.
                            If startInt >= 0 AndAlso endInt <= 2400 Then
                                ' 2400 is replaced by 2359 because 24:00 cannot be parsed as a
                                ' time of day, so a full day is stored as 00:00 to 23:59.
                                If endInt = 2400 Then splitTimeArray(1) = "2359"
                                ' FormatMinutes turns 800 into 08:00, and all times are pinned to
                                ' 1970-01-01 so only the time of day matters.
                                Dim startTime As DateTime = DateTime.Parse("1970-01-01 " & FormatMinutes(splitTimeArray(0)))
                                Dim endTime As DateTime = DateTime.Parse("1970-01-01 " & FormatMinutes(splitTimeArray(1)))
                                timezoneData.start_time = startTime
                                timezoneData.end_time = endTime
                                ' The comma-separated day list built by SetTimeIntervelHashtable
                                ' sets one flag per day.
                                Dim splitWeekDays As String() = kvp.Value.ToString().Split(","c)
                                For Each strday As String In splitWeekDays
                                    Select Case strday
                                        Case "Monday"
                                            timezoneData.monday = True
                                        Case "Tuesday"
                                            timezoneData.tuesday = True
                                        Case "Wednesday"
                                            timezoneData.wednesday = True
                                        Case "Thursday"
                                            timezoneData.thursday = True
                                        Case "Friday"
                                            timezoneData.friday = True
                                        Case "Saturday"
                                            timezoneData.saturday = True
                                        Case "Sunday"
                                            timezoneData.sunday = True
                                    End Select
                                Next
                                lstTZ.Add(timezoneData)
                            End If
                        End If

                    End If
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured in Timezone Interval mapping!!" & ex.Message, LOG_TYPE.CRITICAL)

        End Try

        Return lstTZ
    End Function

    ''' <summary>
    ''' Each holiday covers a single day, so the start and end dates are both taken from HolDate; ID
    ''' and Loc are assigned directly without NullToString, and ReOccurring sets repeat_yearly.
    ''' </summary>
    Private Function DSXMapHolidays(ByVal dr As DataRow) As HolidayData
        Dim h As HolidayData = Nothing
        If Not dr Is Nothing Then
            h = New HolidayData
            h.external_id = dr("ID")
            h.external_data = dr("Loc")
            h.name = NullToString(dr("Name"), "")
            h.description = NullToString(dr("Notes"), "")
            h.start_date = NullToDate(dr("HolDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            h.end_date = NullToDate(dr("HolDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim RepeatYearly As Boolean = dr("ReOccurring")
            h.repeat_yearly = RepeatYearly
        End If
        Return h
    End Function

    ''' <summary>
    ''' Expands one AclGrp row into one link per timezone slot that is not 0. For example, group 7
    ''' on device 12 with slots 3, 0, 0, 0 gives the single link 7_12_3. Each of the group, reader
    ''' and timezone ids is set only when its prefixed value is found, and any exception sets bRet
    ''' False for the caller.
    ''' </summary>
    Private Function DSXMapGroupsReaders(ByVal dr As DataRow, htGroups As Hashtable, htReaders As Hashtable, htTimezones As Hashtable, ByRef bRet As Boolean) As List(Of BaseData)
        Dim lstGroupsReaders As New List(Of BaseData)
        Try
            If Not dr Is Nothing Then
                Dim tz1 As Integer = NullToInteger(dr("Tz1"), -1)
                Dim tz2 As Integer = NullToInteger(dr("Tz2"), -1)
                Dim tz3 As Integer = NullToInteger(dr("Tz3"), -1)
                Dim tz4 As Integer = NullToInteger(dr("Tz4"), -1)
                Dim arrayTzs As Integer() = {tz1, tz2, tz3, tz4}

                For Each itm In arrayTzs
                    ' A slot of 0 means no timezone is assigned, so it gets no link.
                    If itm <> 0 Then
                        Dim groupReader As GroupReaderData = New GroupReaderData
                        Dim grpId = NullToString(dr("AclGrpNameID"), "")
                        Dim readerId = NullToString(dr("Dev"), "")
                        Dim tzId = itm.ToString()
                        groupReader.external_id = grpId + "_" + readerId + "_" + tzId
                        If htGroups.ContainsKey(GetExternalIDPrefix() & grpId) Then
                            groupReader.group_id = CInt(htGroups(GetExternalIDPrefix() & grpId))
                        End If
                        If htReaders.ContainsKey(GetExternalIDPrefix() & readerId) Then
                            groupReader.reader_id = CInt(htReaders(GetExternalIDPrefix() & readerId))
                        End If
                        If htTimezones.ContainsKey(GetExternalIDPrefix() & tzId) Then
                            groupReader.timezone_id = CInt(htTimezones(GetExternalIDPrefix() & tzId))
                        End If
                        groupReader.external_data = NullToString(dr("Loc"), "")
                        groupReader.external_data_2 = NullToString(dr("AclGrpNameID"), "")
                        lstGroupsReaders.Add(groupReader)
                    End If
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error Occured In Group Readers mapping!!" & ex.Message, LOG_TYPE.CRITICAL)

        End Try
        Return lstGroupsReaders
    End Function
    ''' <summary>
    ''' The link id is the group id and the person id joined by an underscore, such as 4_118; either
    ''' local id is set only when found in its mapping, and LocGrp goes to external_data.
    ''' </summary>
    Private Function DSXMapGroupsUsers(ByVal dr As DataRow, htGroups As Hashtable, htUsers As Hashtable) As BaseData
        Dim groupUser As GroupUserData = Nothing
        Try
            If Not dr Is Nothing Then
                groupUser = New GroupUserData
                Dim grpId = NullToString(dr("GroupId"), "")
                Dim userId = NullToString(dr("NameID"), "")
                groupUser.external_id = grpId + "_" + userId
                If Not htGroups Is Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & grpId) Then
                    groupUser.group_id = CInt(htGroups(GetExternalIDPrefix() & grpId))
                End If
                If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & userId) Then
                    groupUser.user_id = CInt(htUsers(GetExternalIDPrefix() & userId))
                End If
                groupUser.external_data = NullToString(dr("LocGrp"), "")
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Occured In Groups Users mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return groupUser
    End Function

    ''' <summary>
    ''' The link id is the group id and the LOC id joined by an underscore, matching the pairs built
    ''' by GetDSXGroupsZones; the local group and zone ids are filled in only when found.
    ''' </summary>
    Private Function DSXMapGroupsZones(ByVal dr As DataRow, htGroups As Hashtable, htZones As Hashtable) As BaseData
        Dim groupZone As GroupZoneData = Nothing
        Try
            If Not dr Is Nothing Then
                groupZone = New GroupZoneData
                Dim grpId = NullToString(dr("GroupId"), "")
                Dim zoneId = NullToString(dr("ZoneId"), "")
                groupZone.external_id = grpId + "_" + zoneId
                If Not htGroups Is Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & grpId) Then
                    groupZone.group_id = CInt(htGroups(GetExternalIDPrefix() & grpId))
                End If
                If Not htZones Is Nothing AndAlso htZones.ContainsKey(GetExternalIDPrefix() & zoneId) Then
                    groupZone.zone_id = CInt(htZones(GetExternalIDPrefix() & zoneId))
                End If

            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error Occured In Group Zones mapping!!" & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return groupZone
    End Function

    ''' <summary>
    ''' Turns one event log row into a badge activity using local lookups over the connection opened
    ''' by UpdateGenericTable. It returns Nothing when the reader or code is not positive, the badge
    ''' number is not a live local badge, the same user already has an activity within two seconds,
    ''' or no door uses the reader. Otherwise it sets the reader, the door, the zone direction and
    ''' the grant outcome from the event code.
    ''' </summary>
    Public Function DSXMapActivity(ByVal dr As DataRow, conn As DbConnection) As ActivityData
        Dim Err As String = ""
        Dim badgeActivity As New BadgeActivityData
        ' Event times are stored in UTC; AddActivity converts back with ToLocalTime when writing,
        ' so both directions agree.
        Dim utcTime As DateTime = NullToDate(dr("TimeDate")).ToUniversalTime
        Dim dsxReaderId As String = NullToString(dr("Reader"), "")
        Dim badge_no As String = NullToString(dr("Code"), "")
        Dim userId As Integer = NullToInteger(dr("NameId"), -1)

        If dsxReaderId <= 0 Or badge_no <= 0 Then
            Return Nothing
        End If

        badgeActivity.timestamp = utcTime
        ' The external id is the badge number, the UTC tick count and the source reader joined by
        ' underscores, so the same read on the same reader at the same instant gets the same id.
        badgeActivity.external_id = badge_no & "_" & badgeActivity.timestamp.Ticks & "_" & dsxReaderId

        Dim strQuery = "Select b.id As badge_id, b.badge_no, u.id As user_id, u.last_name || ', ' || u.first_name AS user_name" +
            " FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NULL AND u.deleted_at IS NULL AND b.badge_no = " & badge_no

        Dim dTbl As DataTable = g_dbConn.GetDataTableBySQL(strQuery, conn, Nothing, Err)

        ' Only the first matching badge row is used.
        If Not dTbl Is Nothing AndAlso dTbl.Rows.Count > 0 Then
            badgeActivity.badge_id = dTbl.Rows(0)("badge_id")
            badgeActivity.badge_no = dTbl.Rows(0)("badge_no")
            badgeActivity.user_id = dTbl.Rows(0)("user_id")
            badgeActivity.user_name = dTbl.Rows(0)("user_name")
        Else
            Return Nothing
        End If
        'Check to see if there are any activity already downloaded within the 2 Seconds Limit
        Dim startDateTime As Date = badgeActivity.timestamp.AddSeconds(-2)
        Dim endDateTime As Date = badgeActivity.timestamp.AddSeconds(2)
        Dim sDsxTimeStart = Format(startDateTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sDsxTimeEnd = Format(endDateTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        'If ActivityExists within these 4 seconds no need to add Activity - Activity sent previously
        If g_dbConn.ExecuteScalarQuery("select id from badge_activities where user_id=" & badgeActivity.user_id & " AND timestamp > '" & sDsxTimeStart & "' AND timestamp < '" & sDsxTimeEnd & "' ", "", conn, Nothing, "") > 0 Then
            Return Nothing
        End If

        ' Reader external ids in the local store carry GetExternalIDPrefix(), so the raw Dev value
        ' is prefixed before matching either the exit or the entry reader of a door.
        strQuery = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external" +
            " FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id" +
            " WHERE (rExit.external_id = '" & GetExternalIDPrefix() & dsxReaderId & "' OR rEntry.external_id = '" & GetExternalIDPrefix() & dsxReaderId & "') AND d.deleted_at IS NULL "

        Dim dTbl1 As DataTable = g_dbConn.GetDataTableBySQL(strQuery, conn, Nothing, Err)

        If Not dTbl1 Is Nothing AndAlso dTbl1.Rows.Count > 0 Then
            ' An exit-reader read moves the person from zone 2 to zone 1, and an entry-reader read
            ' from zone 1 to zone 2; the prefix is removed and both sides compared as integers, so
            ' 012 and 12 are equal.
            If NullToInteger(RemoveDMPrefix(NullToString(dTbl1.Rows(0)("exit_external"), "")), -1) = NullToInteger(dsxReaderId, -1) Then
                badgeActivity.reader_id = NullToInteger(dTbl1.Rows(0)("external_exit_reader_id"), -1)
                badgeActivity.zone_start_id = dTbl1.Rows(0)("zone_2_id")
                badgeActivity.zone_end_id = dTbl1.Rows(0)("zone_1_id")
            ElseIf NullToInteger(RemoveDMPrefix(NullToString(dTbl1.Rows(0)("entry_external"), "")), -1) = NullToInteger(dsxReaderId, -1) Then
                badgeActivity.reader_id = NullToInteger(dTbl1.Rows(0)("external_entry_reader_id"), -1)
                badgeActivity.zone_end_id = dTbl1.Rows(0)("zone_2_id")
                badgeActivity.zone_start_id = dTbl1.Rows(0)("zone_1_id")
            End If
            ' Only the first door is used when several doors share the reader.
            badgeActivity.door_id = dTbl1.Rows(0)("id")
            Select Case NullToInteger(dr("Event"), -1)
                ' This case has no body, so entry_granted and notes keep the values
                ' BadgeActivityData starts with.
                Case ACTION_EVENT_CODES.DeniedUnknownCode
                Case ACTION_EVENT_CODES.AccessGranted
                    badgeActivity.entry_granted = True
                    badgeActivity.notes = "Access Granted"
                Case ACTION_EVENT_CODES.AccessGrantedPlusData
                    badgeActivity.entry_granted = True
                    badgeActivity.notes = "Access Granted with Data"
                Case ACTION_EVENT_CODES.AccessGrantedPassbackViolation
                    badgeActivity.entry_granted = True
                    badgeActivity.notes = "Access Granted with Passback Violation"
                Case ACTION_EVENT_CODES.BadCardRead
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Unknown Badge Code"
                Case ACTION_EVENT_CODES.DeniedCardPlusPinError
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied with Card and Pin Error"
                Case ACTION_EVENT_CODES.DeniedTimeZoneInActive
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied Timezone Inactive"
                Case ACTION_EVENT_CODES.DeniedWrongAccessLevel
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied Wrong AccesLevel"
                Case ACTION_EVENT_CODES.DeniedUnknownFacilityCode
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied Unknown Facility Code"
                Case ACTION_EVENT_CODES.DeniedPassbackViolation
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied Passback Violation"
                Case ACTION_EVENT_CODES.DeniedInvalidPin
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied Invalid Pin"
                Case ACTION_EVENT_CODES.DeniedPrivacyActive
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied by UDF"
                Case ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = "Access Denied CheckIn Verify Failed"
                ' Codes without a case of their own, such as ExitRequest or CardReadData, count as
                ' not granted with empty notes.
                Case Else
                    badgeActivity.entry_granted = False
                    badgeActivity.notes = ""
            End Select
        Else
            RaiseLoggedEvent("Activity ignored.  No Door associated with the reader", LOG_TYPE.VERBOSE)
            Return Nothing
        End If
        Return badgeActivity
    End Function

    ''' <summary>
    ''' Records the zone a user was last seen entering, from one event log row, using the same badge
    ''' and door lookups as DSXMapActivity. An exit-reader read places the user in zone 1 and an
    ''' entry-reader read in zone 2, and the row is dropped when there is no live badge or no door
    ''' for the reader. Both timestamps are the event time in UTC.
    ''' </summary>
    Public Function DSXMapUserLastZone(ByVal dr As DataRow, conn As DbConnection) As UserLastZoneData
        Dim Err As String = ""
        Dim userLastZoneData As New UserLastZoneData
        Dim utcTime As DateTime = NullToDate(dr("TimeDate")).ToUniversalTime
        Dim readerId As String = NullToString(dr("Reader"), "")
        Dim badge_no As String = NullToString(dr("Code"), "")
        Dim userId As Integer = NullToInteger(dr("NameId"), -1)
        Dim eventActivity As Integer = NullToInteger(dr("Event"), -1)

        If readerId <= 0 Or badge_no <= 0 Then
            Return Nothing
        End If

        userLastZoneData.current_zone_timestamp = utcTime
        userLastZoneData.last_seen_timestamp = userLastZoneData.current_zone_timestamp

        Dim strQuery = "SELECT b.id AS badge_id, b.badge_no, u.id AS user_id, u.external_id as user_external, u.last_name || ', ' || u.first_name AS user_name" +
            " FROM badges b LEFT JOIN users u ON u.id = b.user_id WHERE b.deleted_at IS NULL AND u.deleted_at IS NULL AND b.badge_no = " & badge_no

        Dim dTbl As DataTable = g_dbConn.GetDataTableBySQL(strQuery, conn, Nothing, Err)

        If Not dTbl Is Nothing AndAlso dTbl.Rows.Count > 0 Then
            ' The user's local external id, not the badge, identifies the record passed to
            ' RaiseUsersLastZoneUpdated.
            userLastZoneData.external_id = dTbl.Rows(0)("user_external")
            userId = dTbl.Rows(0)("user_id")
        Else
            Return Nothing
        End If

        Dim startDateTime As Date = DateTime.Parse(userLastZoneData.current_zone_timestamp).AddSeconds(-2)
        Dim endDateTime As Date = DateTime.Parse(userLastZoneData.current_zone_timestamp).AddSeconds(2)
        Dim sDsxTimeStart = Format(startDateTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        Dim sDsxTimeEnd = Format(endDateTime, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

        strQuery = "SELECT d.id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, rExit.external_id as exit_external, rEntry.external_id as entry_external" +
               " FROM doors d LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id" +
               " WHERE (rExit.external_id = '" & GetExternalIDPrefix() & NullToInteger(readerId, -1) & "' OR rEntry.external_id = '" & GetExternalIDPrefix() & NullToInteger(readerId, -1) & "') AND d.deleted_at IS NULL"

        Dim dTbl1 As DataTable = g_dbConn.GetDataTableBySQL(strQuery, conn, Nothing, Err)

        If Not dTbl1 Is Nothing AndAlso dTbl1.Rows.Count > 0 Then
            If NullToInteger(RemoveDMPrefix(NullToString(dTbl1.Rows(0)("exit_external"), "")), -1) = NullToInteger(readerId, -1) Then
                userLastZoneData.current_zone_id = dTbl1.Rows(0)("zone_1_id")
                userLastZoneData.last_seen_reader_id = NullToInteger(dTbl1.Rows(0)("external_exit_reader_id"), -1)
            ElseIf NullToInteger(RemoveDMPrefix(NullToString(dTbl1.Rows(0)("entry_external"), "")), -1) = NullToInteger(readerId, -1) Then
                userLastZoneData.current_zone_id = dTbl1.Rows(0)("zone_2_id")
                userLastZoneData.last_seen_reader_id = NullToInteger(dTbl1.Rows(0)("external_entry_reader_id"), -1)
            End If
        Else
            RaiseLoggedEvent("Activity ignored in User Last Zone Mapping.  No Door associated with the reader", LOG_TYPE.VERBOSE)
            Return Nothing
        End If

        Return userLastZoneData
    End Function
#End Region

#Region "Funciton Helpers "

    ''' <summary>
    ''' Appends the day name to any existing entry, so after Monday and Tuesday both use 800_1700,
    ''' the value is Monday,Tuesday.
    ''' </summary>
    Private Sub SetTimeIntervelHashtable(ByRef myHash As Hashtable, key As String, value As String)
        If myHash.ContainsKey(key) Then
            myHash(key) = myHash(key) & "," & value
        Else
            myHash.Add(key, value)
        End If
    End Sub

    ''' <summary>
    ''' Left-pads an HHMM number to four digits and splits it into hours and minutes, so 5 gives
    ''' 00:05 and 930 gives 09:30. Being ByRef, it also replaces the caller's array element with the
    ''' padded text; a longer string keeps only its first four characters, so 12345 gives 12:34.
    ''' </summary>
    Private Function FormatMinutes(ByRef time As String) As String
        If time.Length = 3 Then
            time = "0" + time
        ElseIf time.Length = 2 Then
            time = "00" + time
        ElseIf time.Length = 1 Then
            time = "000" + time
        End If
        Dim hour = time.Substring(0, 2)
        Dim minute = time.Substring(2, 2)
        Return hour + ":" + minute
    End Function
#End Region

#Region "Authenticate User For Webservice"
    ''' <summary>
    ''' Writes one local activity into the event log table as an Event row. The result code tells
    ''' the caller how to treat it: RES_ERROR for data that cannot be sent, RES_DB_ERROR when a
    ''' local lookup returns Nothing, RES_TRY_LATER when the log database is unreachable or the
    ''' insert fails, and RES_DO_NOT_RETRY for alarms and unexpected exceptions.
    ''' </summary>
    Public Overrides Function AddActivity(ByVal activityData As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        RaiseLoggedEvent("Sending Activity", LOG_TYPE.INFORMATION)
        If TypeOf (activityData) Is AlarmActivityData Then Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_DO_NOT_RETRY 'Ignore alarms but take activity off retry list
        Dim reader_id As String = activityData.reader_id
        Dim card_no As String = activityData.badge_no
        ' Converted to local time to undo the UTC conversion made when events are pulled from the
        ' log.
        Dim timestamp As DateTime = activityData.timestamp.ToLocalTime()
        Dim sSQL As String = ""

        Try
            If String.IsNullOrEmpty(card_no) Then
                sErr = "Error sending activity to DSX. Empty badge number from activity"
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
            End If

            'DSX Badge table has Code field to store badge number
            'We need the card number to look up ID field for use on DSX log table
            Dim card_formatted As Long = 0
            ' The badge number is inserted unquoted into the Code column, so it must parse as a
            ' Long.
            If Long.TryParse(card_no, card_formatted) = False Then
                sErr = "Error sending activity to Evmeria. Badly formatted badge number from activity:" & card_no
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
            End If

            If TypeOf (activityData) Is BadgeActivityData Then
                'Convert our exit/entry reader into the DSX single reader ID
                sSQL = "SELECT * FROM doors WHERE id=" & activityData.door_id
                RaiseLoggedEvent("DB Query: " & sSQL, LOG_TYPE.DEBUG)
                Dim doorTbl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")

                If doorTbl Is Nothing Then
                    'DB timed out or connection was fubar.
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_DB_ERROR
                End If

                If doorTbl.Count <> 1 Then
                    sErr = "Invalid Door ID:" & "-1"
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
                End If

                'Entry or exit?
                If NullToInteger(doorTbl(0)("zone_2_id"), -1) = activityData.zone_end_id Then
                    reader_id = NullToString(doorTbl(0)("external_entry_reader_id"), "")
                Else
                    reader_id = NullToString(doorTbl(0)("external_exit_reader_id"), "")
                End If
            ElseIf TypeOf (activityData) Is MusterActivityData Then

                'Take the readers specific muster reader if any
                Dim muster_reader_id As Integer = g_dbConn.GetFieldFromDB("readers", "id = " & activityData.reader_id, g_dbConn.ConnectionString, "external_muster_reader_id", Nothing, conn, trans)
                If muster_reader_id > 0 Then
                    reader_id = muster_reader_id
                Else
                    'If we don't have a muster reader attached to door then reader_id is a straight read and we use that
                    reader_id = activityData.reader_id
                End If
            End If

            ' Catches doors with no reader on the chosen side, since NullToString turns a NULL
            ' reader id into "".
            If reader_id = "" Then
                sErr = "Invalid activity data no reader attached to door"
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
            End If

            sSQL = "Select * from readers where id = " & reader_id
            Dim readerTbl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, "")
            Dim reader_external_id As String 'DSX reader/rogue
            Dim dsxLocation As String 'DSX facility ID
            Dim reader_name As String = ""

            If readerTbl Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_DB_ERROR
            End If

            If readerTbl.Count <> 1 Then
                sErr = "Invalid Reader ID:" & "-1"
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
            End If

            ' The prefix is removed so that the Dev column receives the bare device number, and
            ' the reader's external_data supplies the Loc value set by DSXMapReader.
            reader_external_id = RemoveDMPrefix(NullToString(readerTbl(0)("external_id"), ""))
            reader_name = NullToString(readerTbl(0)("name"), "")
            dsxLocation = NullToString(readerTbl(0)("external_data"), "")

            Dim user_extId As String = ""
            Dim first_name As String = ""
            Dim last_name As String = ""
            ' A user id of -1 means no user, so the name columns are written empty.
            If activityData.user_id <> -1 Then
                sSQL = "Select * from users where id = " & activityData.user_id
                Dim userTbl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)

                If userTbl Is Nothing Then
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_DB_ERROR
                End If

                If userTbl.Count <> 1 Then
                    sErr = "Activity invalid user data."
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_ERROR
                End If

                user_extId = NullToString(userTbl(0)("external_id"), "")
                first_name = NullToString(userTbl(0)("first_name"), "")
                last_name = NullToString(userTbl(0)("last_name"), "")
            Else
                RaiseLoggedEvent("Invalid user ID: " & activityData.user_id, LOG_TYPE.DEBUG)
            End If

            Dim command As String = ""
            If TypeOf (activityData) Is BadgeActivityData Then
                'Could be NOT GRANTED but in muster mode
                If activityData.entry_granted Then
                    command = ACTION_EVENT_CODES.AccessGranted
                Else
                    Dim sNotes As String = NullToString(activityData.notes, "")
                    If activityData.user_id < 1 Then
                        command = ACTION_EVENT_CODES.DeniedUnknownCode
                    ElseIf CDbl(card_no) < 1 Then
                        command = ACTION_EVENT_CODES.BadCardRead
                    ElseIf sNotes.ToUpper().Contains("NOT ACTIVE YET") Then
                        command = ACTION_EVENT_CODES.DeniedWrongAccessLevel
                    ElseIf sNotes.ToUpper().Contains("EXPIRED") Then
                        command = ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                    ElseIf sNotes.ToUpper().Contains("DENY ANTIPASSBACK") Then
                        command = ACTION_EVENT_CODES.DeniedPassbackViolation
                    ElseIf sNotes.ToUpper().Contains("INVALID FACILITY CODE") Then
                        command = ACTION_EVENT_CODES.DeniedUnknownFacilityCode
                    ElseIf sNotes.ToUpper().Contains("NOT AT THIS TIME") Then
                        command = ACTION_EVENT_CODES.DeniedTimeZoneInActive
                    ElseIf sNotes.ToUpper().Contains("DISABLED") Then
                        command = ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                    ElseIf sNotes.ToUpper().Contains("LOST") Then
                        command = ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                    ElseIf sNotes.ToUpper().Contains("INACTIVE") Then
                        command = ACTION_EVENT_CODES.DeniedUnknownCode
                    Else
                        command = ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                    End If
                End If
            Else
                ' Activities other than badge activities carry no denial reason, so they map to
                ' granted or to DeniedCheckInVerifyFailed only.
                If activityData.entry_granted Then
                    command = ACTION_EVENT_CODES.AccessGranted
                Else
                    command = ACTION_EVENT_CODES.DeniedCheckInVerifyFailed
                End If
            End If

            ' Fixed values for the IO, IOName, Opr and Ws columns, which this insert does not fill
            ' from the activity.
            Dim algnTbl As String = "-1"
            Dim algnFld As String = ""
            Dim algnFctr As String = ""
            Dim algnFct As String = ""

            'Insert: TimeStamp, Loc, Event code e.g. 257, Device code, IO, IOName, card number, lastname, firstname,Opr,Ws
            Dim sSQLEventUpdate = "INSERT INTO [AcsLog].[dbo].[EvnLog] (TimeDate, Loc, Event, Dev, IO, IOName, Code, LName, FName, Opr, Ws) VALUES ( '" +
                                    timestamp.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF") + "', " + dsxLocation + ", " + command + ", " + reader_external_id + ", " +
                                    algnTbl + ", '" + algnFld + "', " + card_no + ", '" + last_name.Replace("'", "''") + "', '" + first_name.Replace("'", "''") + "', '" + algnFctr + "', '" + algnFct + "' )"

            RaiseLoggedEvent("sSQLEventUpdate: " & sSQLEventUpdate, LOG_TYPE.VERBOSE)

            ' Rebuilds DSXLogConn, which PostDataToDSX reads; an unreachable log database is
            ' reported as RES_TRY_LATER so the activity stays queued.
            If ConnectToLogDb(sErr) Then
                Return PostDataToDSX(sSQLEventUpdate, sErr)
            Else
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_TRY_LATER
            End If

        Catch ex As Exception
            sErr = "Failed to send activity due to error: " & vbNewLine & GetExceptionText(ex, 25)
            ' Assigning the function name sets the return value that the function returns when it
            ' ends after the Catch.
            AddActivity = modXPEModelDataTypes.ACTIVITY_RESULT.RES_DO_NOT_RETRY
            RaiseLoggedEvent("Send Activity Failed", LOG_TYPE.CRITICAL)
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection from DSXLogConn and runs the insert; a missing or unopenable connection,
    ''' zero affected rows or an exception all return RES_TRY_LATER, and only a positive row count
    ''' returns RES_SUCCESS with sErr cleared.
    ''' </summary>
    Private Function PostDataToDSX(ByVal sSQLEventUpdate As String, ByRef sErr As String) As modXPEModelDataTypes.ACTIVITY_RESULT
        Dim bRet As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.RES_DO_NOT_RETRY
        Dim downConnection As DbConnection = Nothing

        Try

            downConnection = DSXLogConn.CreateDbConnection(sErr)

            If downConnection Is Nothing Then
                Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_TRY_LATER
            Else
                Try
                    downConnection.Open()
                Catch ex As Exception
                    Return modXPEModelDataTypes.ACTIVITY_RESULT.RES_TRY_LATER
                End Try
            End If

            Dim iRecords As Integer = DSXLogConn.ExecuteNonQuery(sSQLEventUpdate, sErr, downConnection, Nothing)

            'SEND ACTIVITY
            'This writes the event to DSX - this will also mean the reader will flash
            If iRecords <= 0 Then
                sErr = "Error - Failed to insert activity to table - [AcsLog].[dbo].[EvnLog]: " & vbNewLine & sErr
                RaiseLoggedEvent("Event post Error " & vbNewLine & sErr, LOG_TYPE.DEBUG)
                bRet = modXPEModelDataTypes.ACTIVITY_RESULT.RES_TRY_LATER
            Else
                ' Cleared so the caller does not log a stale message from connection creation
                ' after a successful insert.
                sErr = ""
                bRet = modXPEModelDataTypes.ACTIVITY_RESULT.RES_SUCCESS
                RaiseLoggedEvent("Event post success ", LOG_TYPE.DEBUG)
            End If

        Catch ex As Exception
            sErr = "Failed to sent Activities: " & GetExceptionText(ex, 25)
            bRet = modXPEModelDataTypes.ACTIVITY_RESULT.RES_TRY_LATER
        Finally
            If downConnection.State <> ConnectionState.Closed Then downConnection.Close()
            If Not downConnection Is Nothing Then
                downConnection.Dispose()
                downConnection = Nothing
            End If
        End Try

        Return bRet

    End Function

#End Region

End Class
