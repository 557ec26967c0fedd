' Synchronizes an access-control source database with the local store through the cBaseDataManager
' raise events. Companies, groups, users with badges, pictures and group memberships, zones, doors
' and, optionally, schedules are read from source views, mapped to model objects and raised as
' updated or removed. UpdateTables and UpdatePartialTables run the same chain in a fixed order,
' and each step runs only if the one before it succeeded, because later mappers resolve the local
' ids of records raised by earlier steps through g_dbConn.GetIDFromField. UpdateOccupancy polls
' granted door events in small batches past a stored EventID cursor and raises them either as
' badge activities or as users' last zones. GetStatus rebuilds the shared source wrapper
' cdbTeltavio, and the cursor is written back into the settings table whenever it moves.
Imports System.Data.Common
Imports System.Windows.Forms
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Public Class TeltavioDataManager
    Inherits cBaseDataManager
    ''' <summary>
    ''' Holds one lone start or end boundary from a schedule slot whose other side is 9990.
    ''' MapTimezoneIntervals sorts these boundaries across the week and pairs each start with the
    ''' next end, which may fall on a later day.
    ''' </summary>
    Private Class StartOrEndTime
        ''' <summary>
        ''' Minutes from Sunday 00:00, from GetMinutesSinceBeginningOfWeek, used as the sort key for
        ''' pairing; Tuesday 17:30 is 2 * 1440 + 1050 = 3930.
        ''' </summary>
        Public iMinutesSinceBeginningOfWeek As Integer
        Public dow As DayOfWeek
        ''' <summary>
        ''' Only its hour and minute are used when it becomes an interval start or end time.
        ''' </summary>
        Public dtTime As DateTime
        ''' <summary>
        ''' True for a boundary from a slot whose close value is 9990, False for one whose open
        ''' value is 9990.
        ''' </summary>
        Public bIsStart As Boolean
    End Class

    ''' <summary>
    ''' Event DescriptionIDs counted as granted passage. Every value goes into the IN list of the
    ''' UpdateOccupancy query, and MapUserLastZoneData and MapBadgeActivities split them into
    ''' entries and exits. Several names share a value (GRANTED and GRANTED_ENTRY are both
    ''' &amp;H1800), so a Select Case on them matches the first Case that lists that value.
    ''' </summary>
    Public Enum EVENT_DESCRIPTION
        GRANTED = &H1800
        GRANTED_ESCORTED_ENTRY = &H1840
        GRANTED_ESCORTED_EXIT = &H1880
        GRANTED_ENTRY = &H1800
        GRANTED_EXIT = &H1980
        GRANTED_DUAL_CUSTODY_ENTRY = &H19C0
        ''' <summary>
        ''' Same value as GRANTED_DUAL_CUSTODY_ENTRY, so in the Select Case blocks below such events
        ''' take the entry branch, which is listed first.
        ''' </summary>
        GRANTED_DUAL_CUSTODY_EXIT = &H19C0
        MASTER_ENTRY = &H18C0
        MASTER_EXIT = &H1900
    End Enum

    ''' <summary>
    ''' Source connection string; ConnectToDb builds cdbTeltavio from it on each GetStatus.
    ''' </summary>
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' Source database wrapper, replaced on every ConnectToDb. All Get* queries and UpdateOccupancy
    ''' use it, so GetStatus must have run at least once before them.
    ''' </summary>
    Private cdbTeltavio As cDb = Nothing
    ''' <summary>
    ''' Batch size for the user sync: after every m_iUsersPerQuery rows the pending users and
    ''' pictures are raised and the lookup connection is recycled. It is the right operand of Mod,
    ''' so it must be positive.
    ''' </summary>
    Private m_iUsersPerQuery As Integer = 500
    ''' <summary>
    ''' Chooses what UpdateOccupancy produces: badge activities when True, users' last zones when
    ''' False. It also decides which field the event cursor is read from.
    ''' </summary>
    Private m_bSaveActivities As Boolean = False
    ''' <summary>
    ''' When True, partial syncs fetch photos through GetPartialPictures, but only for users that
    ''' have none locally.
    ''' </summary>
    Private m_bPullPicturesOnPartial As Boolean = False
    Private m_bPullSchedules As Boolean = False
    ''' <summary>
    ''' One-based index of the UserInfo dropdown column that holds the company; 0 turns off both the
    ''' company import and company_id on users.
    ''' </summary>
    Private m_iCompanyFieldID As Integer = 0
    ''' <summary>
    ''' SID used to read the dropdown field type and its entries; GetTeltavioCompanies raises values
    ''' below 1 to 1.
    ''' </summary>
    Private m_iAccountID As Integer = 1
    ''' <summary>
    ''' EventID cursor: only events with a larger EventID are pulled, so -1 lets any event past the
    ''' date floor qualify. It is persisted under last_event_id in the settings table.
    ''' </summary>
    Private m_iLastEventID As Integer = -1

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.TELTAVIO
    End Function

    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Reconnects through ConnectToDb, which recreates cdbTeltavio, so each call also picks up the
    ''' current connection string. sErr always gets a newline appended, followed by the error text,
    ''' or by nothing on success.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim sTempErr As String = ""
        Dim bSuccess As Boolean = ConnectToDb(sTempErr)
        sErr += vbNewLine + sTempErr
        Return bSuccess
    End Function

    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        ' Each key is read only if present, so a missing key keeps the field default declared
        ' above; CType throws if a stored value can't be converted to the field's type.
        If m_htSettings.Contains("connection_string") Then
            m_ConnectionString = CType(m_htSettings("connection_string"), String)
        End If
        If m_htSettings.Contains("users_per_query") Then
            m_iUsersPerQuery = CType(m_htSettings("users_per_query"), Integer)
        End If
        If m_htSettings.Contains("last_event_id") Then
            m_iLastEventID = CType(m_htSettings("last_event_id"), Integer)
        End If
        If m_htSettings.Contains("save_badge_activities") Then
            m_bSaveActivities = CType(m_htSettings("save_badge_activities"), Boolean)
        End If
        If m_htSettings.Contains("pull_pictures_on_partial_sync") Then
            m_bPullPicturesOnPartial = CType(m_htSettings("pull_pictures_on_partial_sync"), Boolean)
        End If
        If m_htSettings.Contains("pull_schedules") Then
            m_bPullSchedules = CType(m_htSettings("pull_schedules"), Boolean)
        End If
        If m_htSettings.Contains("company_user_defined_field") Then
            m_iCompanyFieldID = CType(m_htSettings("company_user_defined_field"), Integer)
        End If
        If m_htSettings.Contains("account_id") Then
            m_iAccountID = CType(m_htSettings("account_id"), Integer)
        End If
        ' Registers the ten names UserInfo1 to UserInfo10 as custom fields. MapUsers looks these
        ' same names up in Udfs to key each user's custom values. A failure is only logged, so
        ' SetSettings still completes.
        Dim lstUDFs As New List(Of String)
        For i As Integer = 1 To 10
            lstUDFs.Add("UserInfo" + i.ToString())
        Next
        Dim sDBErr As String = ""
        If Not UpdateUDFs(sDBErr, lstUDFs, Nothing, Nothing, Nothing) Then
            RaiseLoggedEvent(String.Concat("Failed update UDFs: ", sDBErr), LOG_TYPE.ERROR)
        End If
    End Sub

    ''' <summary>
    ''' Edits m_htSettings in a dialog; in this class the private fields are copied from the
    ''' settings only in SetSettings.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmSettings As New frmTeltavioDataManager
        Return frmSettings.ShowFrm(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Pulls at most ten granted events newer than the cursor per call, maps and raises them, and
    ''' advances the cursor to the highest EventID seen. cdbTeltavio must already exist from an earlier
    ''' GetStatus, because this method does not connect.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        Dim lUdata As New List(Of BaseData), iStartingLastID As Integer = m_iLastEventID, bSuccess As Boolean = False, sErr As String = ""
        Dim dbConnection As DbConnection = Nothing
        Try
            'Pull all events with the criteria defined in the sql below.  The total events per query is currently set to 10.
            Dim sDescriptions = "("
            'Add Entry/Exit Event Descriptions
            For Each eType As Integer In [Enum].GetValues(GetType(EVENT_DESCRIPTION))
                ' Enum values are read as Integer, so ToString gives decimal ids: &H1800 becomes
                ' 6144, building a list such as (6144,6208,...).
                sDescriptions += eType.ToString() + ","
            Next
            ' Trims the trailing comma; the leading parenthesis is not a comma, so it stays.
            If sDescriptions.Length > 0 Then
                sDescriptions = sDescriptions.Trim(","c)
            End If
            sDescriptions += ")"

            ' EventDT is compared as an OLE Automation day count, counted from 1899-12-30 with the
            ' fraction as time of day. Flooring the count for this moment yesterday drops the
            ' fraction, so a value of N.75 becomes N, yesterday's midnight, and only events since
            ' then qualify.
            Dim dEventDateOffset As Double = Math.Floor((DateTime.Now.AddDays(-1) - New DateTime(1899, 12, 30)).TotalDays)
            ' Ascending EventID with TOP 10 makes each call take the oldest ten new events, and
            ' the cursor moves to the last of them. Repeated calls therefore work through a
            ' backlog in order.
            Dim sSQL As String = "SELECT TOP 10 * FROM [Director].[dbo].[ViewEvents] WHERE (EventDT > " + dEventDateOffset.ToString() + ") And ([UserNumber] > 0) And ([DoorNumber] > 0) And ([EventID] > " + m_iLastEventID.ToString() + ") AND ([DescriptionID] IN" + sDescriptions + ") ORDER BY [EventID] asc "
            RaiseLoggedEvent("UpdateOccupany SQL: " + sSQL, LOG_TYPE.DEBUG)
            Dim dt As DataTable = cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' A local connection is opened only when there are rows; the mappers share it
                    ' for their id lookups, and the Finally block closes it.
                    dbConnection = g_dbConn.CreateDbConnection()
                    dbConnection.Open()
                    For Each dr As DataRow In dt.Rows
                        Dim baseData As BaseData = Nothing
                        If (m_bSaveActivities) Then
                            ' A badge activity's external_id holds the EventID, so the cursor is
                            ' parsed from it; a non-numeric value parses to 0.
                            baseData = MapBadgeActivities(dr, dbConnection)
                            Dim iLastEventID As Integer = -1
                            Integer.TryParse(baseData.external_id, iLastEventID)
                            If (m_iLastEventID < iLastEventID) Then
                                m_iLastEventID = iLastEventID
                            End If
                        Else
                            ' Here the EventID sits in external_data, because external_id carries
                            ' the user key, so the cursor is read from that field instead.
                            baseData = MapUserLastZoneData(dr, dbConnection)
                            'we have to make external_id not null, do our own id here...
                            Dim iLastEventID As Integer = -1
                            Integer.TryParse(baseData.external_data, iLastEventID)
                            If (m_iLastEventID < iLastEventID) Then
                                m_iLastEventID = iLastEventID
                            End If
                        End If
                        If (baseData IsNot Nothing) Then
                            lUdata.Add(baseData)
                        End If
                    Next
                    bSuccess = True
                Else
                    RaiseLoggedEvent("0 Rows Returned from Activity Pull", LOG_TYPE.WARNING)
                    bSuccess = True
                End If
            Else
                ' A Nothing table means the query failed; the error text left in sErr is not
                ' logged here.
                bSuccess = False
            End If


        Catch excError As Exception
            sErr = excError.Message
            bSuccess = False
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
        ' Runs after the Finally block, so rows mapped before an exception are still raised and
        ' the cursor still moves past them, even when the call reports failure.
        If lUdata.Count > 0 Then
            If m_bSaveActivities Then
                RaiseActivitiesAdded(lUdata)
            Else
                RaiseUsersLastZoneUpdated(lUdata, False)
            End If
        End If
        ' Writes the cursor back into settings and notifies the owner only when it moved, so a
        ' call that found no events leaves stored state untouched.
        If m_iLastEventID > iStartingLastID Then
            m_htSettings("last_event_id") = m_iLastEventID
            RaiseTableStateChangedFromDataManager("last_event_id", m_iLastEventID)
        End If
        If (bSuccess) Then
            RaiseLoggedEvent("Successfully Updated Occupancy: " + Now.ToLongTimeString, LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Failed to Update Occupancy: " + Now.ToLongTimeString, LOG_TYPE.ERROR)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Same chain as UpdateTables, except the user step runs in partial mode with fewer columns and
    ''' no full picture pull. Order matters: companies and groups come before users because MapUsers
    ''' and MapGroupsUsers resolve their local ids, and zones come before doors because MapDoors
    ''' looks zones up. Timezones run only if pull_schedules is set, and every step runs only when
    ''' all earlier steps succeeded.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim sErr As String = "", bSuccess As Boolean = True
        RaiseLoggedEvent("Partial Table Update Begin: " + Now.ToLongTimeString, LOG_TYPE.WARNING)
        Dim dStartofSync As Date = DateTime.Now
        ' GetStatus rebuilds cdbTeltavio; if the source can't be opened, no table is touched.
        bSuccess = GetStatus(sErr)
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioCompanies, "companies", AddressOf MapCompanies, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioAuthorities, "groups", AddressOf MapGroups, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateTeltavioUsersBadgesPicturesAndGroupsUsers(True)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioAreas, "zones", AddressOf MapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioDoors, "doors", Nothing, AddressOf MapDoors, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
        End If
        If m_bPullSchedules Then
            If bSuccess Then
                bSuccess = UpdateTeltavioSchedules()
            End If
        End If
        If bSuccess Then
            RaiseLoggedEvent("Partial Table Update Success", LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Partial Table Update Failed", LOG_TYPE.ERROR)
        End If
        RaiseLoggedEvent("Partial Table Update Finish: " + Now.ToLongTimeString, LOG_TYPE.WARNING)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Full sync: every user column, including Photo, is read and all pictures are raised.
    ''' Otherwise it matches UpdatePartialTables in both order and gating.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        Dim sErr As String = "", bSuccess As Boolean = True
        RaiseLoggedEvent("Full Table Update Begin: " + Now.ToLongTimeString, LOG_TYPE.WARNING)
        bSuccess = GetStatus(sErr)
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioCompanies, "companies", AddressOf MapCompanies, Nothing, AddressOf RaiseCompaniesUpdated, AddressOf RaiseCompaniesRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioAuthorities, "groups", AddressOf MapGroups, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateTeltavioUsersBadgesPicturesAndGroupsUsers(False)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioAreas, "zones", AddressOf MapZones, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
        End If
        If bSuccess Then
            bSuccess = UpdateGenericTable(AddressOf GetTeltavioDoors, "doors", Nothing, AddressOf MapDoors, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
        End If
        If m_bPullSchedules Then
            If bSuccess Then
                bSuccess = UpdateTeltavioSchedules()
            End If
        End If
        If bSuccess Then
            RaiseLoggedEvent("Full Table Update Success", LOG_TYPE.WARNING)
        Else
            RaiseLoggedEvent("Full Table Update Failed", LOG_TYPE.ERROR)
        End If
        RaiseLoggedEvent("Full Table Update Finish: " + Now.ToLongTimeString, LOG_TYPE.WARNING)
        Return bSuccess
    End Function

    ''' <summary>
    ''' These delegate shapes let UpdateGenericTable take any query, any mapper and the matching
    ''' raise events for one table.
    ''' </summary>
    Public Delegate Function GetDataDelegate(ByRef sErr As String) As DataTable
    Public Delegate Sub DelegateRecordsUpdated(ByVal lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordDeleted(ByVal lst As List(Of BaseData))
    Public Delegate Function BaseDataDelegateMapData(ByVal o As Object) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(ByVal o As Object, ByVal conn As DbConnection) As BaseData
    ''' <summary>
    ''' Generic sync for one local table: run the query delegate, map each row, raise the mapped
    ''' list as updated and, on success, raise as removed whatever GetDeletedRecords reports for
    ''' sXPETableName. When mapRelatedDataFunction is given it takes priority over mapDataFunction
    ''' and receives a local connection for lookups; otherwise mapDataFunction must be non-Nothing.
    ''' </summary>
    Private Function UpdateGenericTable(ByVal GetDataFunction As GetDataDelegate, ByVal sXPETableName As String, ByVal mapDataFunction As BaseDataDelegateMapData, ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, ByVal updatedFunction As DelegateRecordsUpdated, ByVal deletedFunction As DelegateRecordDeleted) As Boolean
        Dim bSuccess As Boolean = True, lUdata As New List(Of BaseData), lDeletedData As New List(Of BaseData)
        Dim dbconn As DbConnection = Nothing
        Dim sErr As String = ""
        Try
            Dim dt As DataTable = Nothing
            ' With no query delegate, dt stays Nothing and the call counts as a failure.
            If GetDataFunction IsNot Nothing Then
                dt = GetDataFunction(sErr)
            End If
            If dt IsNot Nothing Then
                ' The local connection is opened only for a lookup mapper, and only when there are
                ' rows to map.
                If mapRelatedDataFunction IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    dbconn = g_dbConn.CreateDbConnection()
                    dbconn.Open()
                End If
                For Each dr As DataRow In dt.Rows
                    Dim d As BaseData = Nothing
                    If mapRelatedDataFunction IsNot Nothing Then
                        d = mapRelatedDataFunction(dr, dbconn)
                    Else
                        d = mapDataFunction(dr)
                    End If
                    If (d IsNot Nothing) Then
                        lUdata.Add(d)
                    End If
                Next
            Else
                bSuccess = False
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to update " + sXPETableName + ": " + ex.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbconn IsNot Nothing Then
                If dbconn.State = ConnectionState.Open Then
                    dbconn.Close()
                End If
                dbconn.Dispose()
                dbconn = Nothing
            End If
        End Try
        ' Deletion is computed only after a complete, successful read, so a failed or interrupted
        ' pull never removes records. An empty but successful result, such as the empty companies
        ' table returned when no company field is set, still goes through GetDeletedRecords with
        ' an empty list.
        If bSuccess AndAlso sXPETableName <> "badge_activities" Then
            lDeletedData = GetDeletedRecords(sXPETableName, lUdata, True, Nothing)
            If lDeletedData.Count > 0 Then
                deletedFunction(lDeletedData)
            End If
        End If
        ' Raised even when bSuccess is False, so rows mapped before an exception are still
        ' applied.
        If lUdata.Count > 0 Then
            updatedFunction(lUdata)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the in/out status view for rows whose LastEventID exceeds the cursor and raises them
    ''' as users' last zones. Unlike UpdateOccupancy, an empty result returns False, and this method
    ''' itself never changes m_iLastEventID.
    ''' </summary>
    Private Function UpdateUserLastZones()
        Dim lUdata As New List(Of BaseData), bSuccess As Boolean = False, sErr As String = ""
        Dim dbConnection As DbConnection = Nothing
        Try
            Dim iStartingLastID As Integer = m_iLastEventID
            Dim sSQL As String = "SELECT * FROM [Director].[dbo].[ViewInOutStatus] WHERE [LastEventID] > " + m_iLastEventID.ToString()
            RaiseLoggedEvent("UpdateUserLastZones SQL: " + sSQL, LOG_TYPE.DEBUG)
            Dim dt As DataTable = cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                dbConnection = g_dbConn.CreateDbConnection()
                dbConnection.Open()
                For Each dr As DataRow In dt.Rows
                    Dim baseData As BaseData = MapUserLastZoneData(dr, dbConnection)
                    'we have to make external_id not null, do our own id here...
                    If (baseData IsNot Nothing) Then
                        lUdata.Add(baseData)
                    End If
                Next
                If lUdata.Count > 0 Then
                    RaiseUsersLastZoneUpdated(lUdata, False)
                End If
                If m_iLastEventID > iStartingLastID Then
                    m_htSettings("last_event_id") = m_iLastEventID
                    RaiseTableStateChangedFromDataManager("last_event_id", m_iLastEventID)
                End If
                bSuccess = True
            Else
                bSuccess = False
            End If
        Catch excError As Exception
            sErr = excError.Message
            bSuccess = False
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Streams source users through one reader and maps each row into a user, a badge, a group
    ''' membership and, in full mode, a picture. Users and pictures are raised in batches of
    ''' m_iUsersPerQuery. Badges and memberships are held until all users are raised, because their
    ''' user ids are then patched from a fresh users map. Deletions of users, badges and memberships
    ''' are raised only if every row mapped without error.
    ''' </summary>
    Private Function UpdateTeltavioUsersBadgesPicturesAndGroupsUsers(ByVal bPartial As Boolean) As Boolean
        Dim lUsersData As New List(Of BaseData), lUsersUpdateData As New List(Of BaseData), lBadgeUdata As New List(Of BaseData), lPictureUdata As New List(Of BaseData), lGroupUserUdata As New List(Of BaseData)
        Dim dbTeltavio As DbConnection = Nothing, dbConnection As DbConnection = Nothing, bSuccess As Boolean = True, sErr As String = "", bAllUsersMapped As Boolean = True

        Dim sSQL As String = ""

        ' Partial mode selects named columns only and leaves out Photo, which is why
        ' MapPicture(reader) runs only when bPartial is False.
        If bPartial Then
            sSQL = "SELECT " +
                           "UserInfo1, " +
                           "UserInfoDropDown1, " +
                           "UserInfo2, " +
                           "UserInfoDropDown2, " +
                           "UserInfo3, " +
                           "UserInfoDropDown3, " +
                           "UserInfo4, " +
                           "UserInfoDropDown4, " +
                           "UserInfo5, " +
                           "UserInfoDropDown5, " +
                           "UserInfo6, " +
                           "UserInfoDropDown6, " +
                           "UserInfo7, " +
                           "UserInfoDropDown7, " +
                           "UserInfo8, " +
                           "UserInfoDropDown8, " +
                           "UserInfo9, " +
                           "UserInfoDropDown9, " +
                           "UserInfo10, " +
                           "UserInfoDropDown10, " +
                           "UserNumber, " +
                           "FirstName, " +
                           "LastName, " +
                           "AuthorityNumber, " +
                           "CardNumber, " +
                           "Phone, " +
                           "Email, " +
                           "InValidOn, " +
                           "ValidOn " +
                    "FROM [Director].[dbo].[ViewUser] " +
                    "WHERE " +
                    "UserNumber > 0 And UserNumber < 64000 "
        Else
            sSQL = "SELECT * FROM [Director].[dbo].[ViewUser] WHERE UserNumber > 0 And UserNumber < 64000 "
        End If

        RaiseLoggedEvent("UpdateChubUsers SQL: " + sSQL, LOG_TYPE.DEBUG)

        Try
            ' A dedicated source connection keeps the reader open for the whole loop, separate
            ' from the local connection used for lookups.
            dbTeltavio = cdbTeltavio.CreateDbConnection()
            dbTeltavio.Open()
            ' Uses the same UserNumber range, 1 to 63999, as the main query, so the progress
            ' figures match; the count feeds only the progress messages.
            Dim sTeltavioCountSQL = "SELECT COUNT(UserNumber) FROM [Director].[dbo].[ViewUser] WHERE UserNumber > 0 And UserNumber < 64000 "
            Dim iTeltavioCount As Integer = cdbTeltavio.ExecuteScalarQuery(sTeltavioCountSQL, "", dbTeltavio, Nothing, sErr)
            RaiseLoggedEvent("UpdateChubUsers SQL: " + sTeltavioCountSQL, LOG_TYPE.DEBUG)

            Using userCmd As DbCommand = cdbTeltavio.NewDbCommand(sSQL, dbTeltavio)
                Using userRdr As DbDataReader = userCmd.ExecuteReader()
                    If userRdr.HasRows Then
                        Dim iErrorCount As Integer = 0, iCountDownloaded As Integer = 0
                        While userRdr.Read()
                            Try
                                iCountDownloaded += 1
                                ' The local lookup connection is created lazily and dropped after
                                ' every batch, so each batch of m_iUsersPerQuery users gets a
                                ' fresh one.
                                If dbConnection Is Nothing Then
                                    dbConnection = g_dbConn.CreateDbConnection()
                                    dbConnection.Open()
                                End If
                                ' Each user goes into lUsersData, kept for the whole run for the
                                ' deletion check, and into lUsersUpdateData, which is cleared
                                ' after each batch.
                                Dim ud As UserData = MapUsers(userRdr, dbConnection)
                                If ud IsNot Nothing Then
                                    lUsersData.Add(ud)
                                    lUsersUpdateData.Add(ud)
                                End If
                                If Not bPartial Then
                                    Dim pd As PictureData = MapPicture(userRdr)
                                    If pd IsNot Nothing Then
                                        lPictureUdata.Add(pd)
                                    End If
                                End If

                                'now we handle groups
                                Dim guData As GroupUserData = MapGroupsUsers(userRdr, dbConnection)
                                If guData IsNot Nothing Then
                                    lGroupUserUdata.Add(guData)
                                End If
                                ' A row without a positive CardNumber yields no badge, but its
                                ' user and membership are still kept.
                                Dim bd As BadgeData = MapBadges(userRdr, dbConnection)
                                If (bd IsNot Nothing) Then
                                    lBadgeUdata.Add(bd)
                                End If

                                ' Flush point: with m_iUsersPerQuery at 500, rows 500, 1000, 1500
                                ' and so on trigger it; the remainder is flushed after the loop.
                                If iCountDownloaded Mod m_iUsersPerQuery = 0 Then
                                    RaiseLoggedEvent("Downloaded " + iCountDownloaded.ToString() + "/" + iTeltavioCount.ToString() + " users", LOG_TYPE.WARNING)
                                    If dbConnection IsNot Nothing Then
                                        If dbConnection.State <> ConnectionState.Closed Then
                                            dbConnection.Close()
                                        End If
                                        dbConnection.Dispose()
                                        dbConnection = Nothing
                                    End If

                                    If lUsersUpdateData.Count > 0 Then
                                        RaiseUsersUpdated(lUsersUpdateData, Nothing)
                                    End If

                                    If Not bPartial Then
                                        If lPictureUdata.Count > 0 Then
                                            RaisePicturesUpdated(lPictureUdata)
                                        End If
                                    Else
                                        ' In partial mode pictures are not read from the reader;
                                        ' GetPartialPictures requests photos only for this batch's
                                        ' users that lack one locally.
                                        lPictureUdata = GetPartialPictures(lUsersUpdateData)
                                        If lPictureUdata.Count > 0 Then
                                            RaisePicturesUpdated(lPictureUdata)
                                        End If
                                    End If
                                    ' Only the per-batch lists are cleared; lUsersData, badges and
                                    ' memberships keep accumulating.
                                    lUsersUpdateData.Clear()
                                    lPictureUdata.Clear()
                                End If
                            Catch ex As Exception
                                ' A failing row is logged and skipped, and any failure clears
                                ' bAllUsersMapped, which blocks every deletion below.
                                iErrorCount += 1
                                bAllUsersMapped = False
                                If userRdr Is Nothing Then
                                    RaiseLoggedEvent("DataReader Is nothing: " + ex.Message + vbNewLine + ". Exiting Function", LOG_TYPE.ERROR)
                                    bSuccess = False
                                    Exit While
                                End If

                                ' The sixth failing row ends the loop and marks the call failed;
                                ' five bad rows are only logged and skipped.
                                If iErrorCount > 5 Then
                                    bSuccess = False
                                    RaiseLoggedEvent("Error Count Exceeded: " + ex.Message + vbNewLine + ". Exiting Function", LOG_TYPE.ERROR)
                                    Exit While
                                End If

                                Dim sErrorMsg As String = "Failed to retrieve user: " + ex.Message + vbNewLine + "Error: " + ex.Message
                                RaiseLoggedEvent(sErrorMsg, LOG_TYPE.ERROR)
                            End Try
                        End While
                    End If
                End Using
            End Using

            ' Closes the last batch's lookup connection before the final flush.
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            ' Flushes the last, possibly short, batch; the progress message reports the total
            ' because the loop has ended.
            If lUsersUpdateData.Count > 0 Then
                RaiseLoggedEvent("Downloaded " + iTeltavioCount.ToString() + "/" + iTeltavioCount.ToString() + " users", LOG_TYPE.WARNING)
                RaiseUsersUpdated(lUsersUpdateData, Nothing)
            End If

            If Not bPartial Then
                If lPictureUdata.Count > 0 Then
                    RaisePicturesUpdated(lPictureUdata)
                End If
            Else
                ' Also called with an empty list, in which case GetPartialPictures returns an
                ' empty list.
                lPictureUdata = GetPartialPictures(lUsersUpdateData)

                If lPictureUdata.Count > 0 Then
                    RaisePicturesUpdated(lPictureUdata)
                End If
            End If
            ' Users absent from lUsersData are removed only when every row mapped, so a skipped
            ' row cannot cause its user to be deleted.
            If bAllUsersMapped Then
                Dim lDeletedUsers As List(Of BaseData) = GetDeletedRecords("users", lUsersData, True, Nothing)
                If lDeletedUsers.Count > 0 Then
                    RaiseUsersRemoved(lDeletedUsers)
                End If
            End If

            ' The lookup connection was closed above, so a new one is opened for the users map and
            ' the lost-badge lookups.
            If dbConnection Is Nothing Then
                dbConnection = g_dbConn.CreateDbConnection()
                dbConnection.Open()
            End If

            ' Built after all users are raised, so users new in this run appear in it. It is keyed
            ' by users.external_id, which is the source UserNumber after the id prefix.
            Dim htUserMapping As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, dbConnection, Nothing)
            If lBadgeUdata IsNot Nothing AndAlso lBadgeUdata.Count > 0 Then
                FixBadgeData(lBadgeUdata, htUserMapping)
            End If

            ' Lost cards are appended to the badge list, so they are raised with a Lost status and
            ' are part of the list GetDeletedRecords compares against.
            Dim dtLostBadges As DataTable = GetLostBadges(sErr)
            If dtLostBadges IsNot Nothing AndAlso dtLostBadges.Rows.Count > 0 Then
                For Each dr As DataRow In dtLostBadges.Rows
                    Dim badgeData As BaseData = MapLostBadges(dr, dbConnection)
                    If badgeData IsNot Nothing Then
                        lBadgeUdata.Add(badgeData)
                    End If
                Next
            End If

            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If

            ' Group memberships are patched after the lookup connection is closed, because
            ' FixGroupUserData only reads the hashtable.
            If lGroupUserUdata IsNot Nothing AndAlso lGroupUserUdata.Count > 0 Then
                FixGroupUserData(lGroupUserUdata, htUserMapping)
            End If

            If lBadgeUdata.Count > 0 Then
                RaiseBadgesUpdated(lBadgeUdata)
            End If

            ' The deleted set is always computed but is raised only when all users mapped.
            Dim lDeletedBadges As List(Of BaseData) = GetDeletedRecords("badges", lBadgeUdata, True, Nothing)
            If bAllUsersMapped AndAlso lDeletedBadges.Count > 0 Then
                RaiseBadgesRemoved(lDeletedBadges)
            End If

            If lGroupUserUdata.Count > 0 Then
                RaiseGroupsUsersUpdated(lGroupUserUdata)
            End If

            Dim lDeletedGroupsUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lGroupUserUdata, True, Nothing)
            If bAllUsersMapped AndAlso lDeletedGroupsUsers.Count > 0 Then
                RaiseGroupsUsersRemoved(lDeletedGroupsUsers)
            End If
        Catch excError As Exception
            ' Catches any exception outside the per-row handler; batches already raised stay
            ' raised.
            RaiseLoggedEvent("Failed to get Users, Pictures, Badges, And User Groups: " + excError.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbTeltavio IsNot Nothing Then
                If dbTeltavio.State <> ConnectionState.Closed Then
                    dbTeltavio.Close()
                End If
                dbTeltavio.Dispose()
                dbTeltavio = Nothing
            End If
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Imports source schedules 1 to 100 as timezones, then their intervals. Timezones are raised
    ''' and pruned first because MapTimezoneIntervals resolves each interval's timezone_id from the
    ''' timezones table by external_id.
    ''' </summary>
    Private Function UpdateTeltavioSchedules() As Boolean
        Dim lTimezoneUdata As New List(Of BaseData), lTimezoneIntervalsUdata As New List(Of BaseData), bSuccess As Boolean = False, sErr As String = ""
        Dim dbConnection As DbConnection = Nothing
        Try
            Dim sSQL As String = "SELECT * FROM [Director].[dbo].[ViewSchedules] WHERE ScheduleNumber > 0 And ScheduleNumber < 101"
            RaiseLoggedEvent(sSQL, LOG_TYPE.DEBUG)
            Dim dt As DataTable = cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim timezoneData As BaseData = MapTimezones(dr)
                        If (timezoneData IsNot Nothing) Then
                            lTimezoneUdata.Add(timezoneData)
                        End If
                    Next
                    If lTimezoneUdata.Count > 0 Then
                        RaiseTimezonesUpdated(lTimezoneUdata)
                    End If
                    Dim ldeletedTimezones As List(Of BaseData) = GetDeletedRecords("timezones", lTimezoneUdata, True, Nothing)
                    If ldeletedTimezones.Count > 0 Then
                        RaiseTimezonesRemoved(ldeletedTimezones)
                    End If
                    ' The lookup connection is opened only after timezones are raised, and all
                    ' interval mappings share it.
                    dbConnection = g_dbConn.CreateDbConnection()
                    dbConnection.Open()
                    ' Second pass over the same rows; one schedule can yield several intervals,
                    ' hence AddRange.
                    For Each dr As DataRow In dt.Rows
                        Dim lTimezoneIntervals As List(Of BaseData) = MapTimezoneIntervals(dr, dbConnection)
                        If lTimezoneIntervals IsNot Nothing AndAlso lTimezoneIntervals.Count > 0 Then
                            lTimezoneIntervalsUdata.AddRange(lTimezoneIntervals)
                        End If
                    Next
                    If lTimezoneIntervalsUdata.Count > 0 Then
                        RaiseTimezoneIntervalsUpdated(lTimezoneIntervalsUdata)
                    End If
                    Dim lDeletedTimezoneIntervals As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lTimezoneIntervalsUdata, True, Nothing)
                    If lDeletedTimezoneIntervals.Count > 0 Then
                        RaiseTimezoneIntervalsRemoved(lDeletedTimezoneIntervals)
                    End If
                    bSuccess = True
                Else
                    RaiseLoggedEvent("0 Timezones returned", LOG_TYPE.INFORMATION)
                    ' Zero schedules counts as success and skips both raise and deletion, so
                    ' existing timezones are kept.
                    bSuccess = True
                End If
            Else
                RaiseLoggedEvent("Failed to retrieve Schedules from Director: " + sErr, LOG_TYPE.ERROR)
                bSuccess = False
            End If
        Catch excError As Exception
            RaiseLoggedEvent("Failed to get Timezones: " + excError.Message, LOG_TYPE.ERROR)
            bSuccess = False
        Finally
            If dbConnection IsNot Nothing Then
                If dbConnection.State <> ConnectionState.Closed Then
                    dbConnection.Close()
                End If
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    Private Function GetTeltavioAreas(ByRef sErr As String) As DataTable
        Dim sSQL As String = "SELECT AreaNumber, Name FROM [Director].[dbo].[ViewArea]"
        RaiseLoggedEvent("GetTeltavioAreas SQL: " + sSQL, LOG_TYPE.DEBUG)
        Return cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
    End Function

    Private Function GetTeltavioDoors(ByRef sErr As String) As DataTable
        ' DoorNumber 0 and below are left out, matching the DoorNumber > 0 filter in
        ' UpdateOccupancy.
        Dim sSQL As String = "SELECT name, Reader1Area, Reader2Area, DoorNumber FROM [Director].[dbo].[ViewDoor] WHERE DoorNumber > 0 "
        RaiseLoggedEvent("UpdateTeltavioDoors SQL: " + sSQL, LOG_TYPE.DEBUG)
        Return cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
    End Function

    ''' <summary>
    ''' Returns an empty table when no company field is set, which UpdateGenericTable treats as a
    ''' successful read of zero companies. Returns Nothing, a failure, when the field type read
    ''' below is not 4.
    ''' </summary>
    Private Function GetTeltavioCompanies(ByRef sErr As String) As DataTable
        Dim dtCompanies As New DataTable

        If m_iCompanyFieldID > 0 Then
            If m_iAccountID < 1 Then
                m_iAccountID = 1
            End If

            ' Reads column UserInfo{n}Type from the account's row in the SID view; with
            ' m_iCompanyFieldID 3 that is UserInfo3Type.
            Dim iFieldType As Double = cdbTeltavio.GetFieldFromID(m_iAccountID, "[Director].[dbo].[ViewSID]", "UserInfo" + m_iCompanyFieldID.ToString() + "Type", -1, Nothing, Nothing, "SID", "", True)

            If iFieldType <> 4 Then
                RaiseLoggedEvent("Could Not get teltavio companies.  Field specified in settings Is Not a dropdown field.", LOG_TYPE.ERROR)
                Return Nothing
            End If

            ' Dropdown entries carry a zero-based Index_, so company field 3 is queried as Index_
            ' = 2.
            Dim sSQL As String = "SELECT NameInIndex, DropDownID FROM [Director].[dbo].[ViewDropDownFields] WHERE SID = " + m_iAccountID.ToString() + " And Index_ = " + (m_iCompanyFieldID - 1).ToString()
            RaiseLoggedEvent("UpdateTeltavioCompanies SQL: " + sSQL, LOG_TYPE.DEBUG)
            dtCompanies = cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)

        End If

        Return dtCompanies
    End Function

    Private Function GetTeltavioAuthorities(ByRef sErr As String) As DataTable
        Dim sSQL As String = "SELECT AuthorityNumber, Name FROM [Director].[dbo].[ViewAuthority] "
        RaiseLoggedEvent("UpdateTeltavioAuthorities SQL: " + sSQL, LOG_TYPE.DEBUG)
        Return cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
    End Function

    Private Function GetLostBadges(ByRef sErr As String) As DataTable
        ' Returns every lost card, with no filter on user or date.
        Dim sSQL As String = "SELECT LostCardID, CardNumber, UserNumber, DT FROM [Director].[dbo].[ViewLostCard]"
        RaiseLoggedEvent("UpdateTeltavioLostBadges SQL: " + sSQL, LOG_TYPE.DEBUG)
        Return cdbTeltavio.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
    End Function

    ''' <summary>
    ''' Returns pictures only for users in lUdata whose local record has no picture and is not
    ''' deleted. Users are matched by external_id and narrowed locally, then photos for that subset
    ''' are fetched from the source view. Returns an empty list when the setting is off, the input
    ''' is empty or a query fails; failures are only logged.
    ''' </summary>
    Private Function GetPartialPictures(ByVal lUdata As List(Of BaseData)) As List(Of BaseData)
        Dim lPictureUdata As New List(Of BaseData), sErr As String = ""
        If m_bPullPicturesOnPartial AndAlso lUdata IsNot Nothing AndAlso lUdata.Count > 0 Then
            Dim sExternalIds As String = ""
            For Each bd As BaseData In lUdata
                Dim iExternalId As Integer = -1
                ' Non-numeric external_ids are skipped, which keeps the IN list numeric.
                If Integer.TryParse(bd.external_id, iExternalId) Then
                    sExternalIds += iExternalId.ToString() + ","
                End If
            Next

            If sExternalIds.Length > 0 Then
                sExternalIds = sExternalIds.Trim(","c)
            End If

            Dim sSQL As String = "SELECT u.id, u.external_id, p.id as picture_id FROM users u LEFT JOIN pictures p ON u.picture_id = p.id WHERE u.picture_id Is NULL And u.deleted_at Is NULL And u.external_id IN(" + sExternalIds + ")"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Dim sTeltavioExternalIds As String = ""
                    For Each dr As DataRow In dt.Rows
                        Dim iTeltavioExternalId As Integer = -1
                        If Integer.TryParse(NullToString(dr("external_id"), ""), iTeltavioExternalId) Then
                            sTeltavioExternalIds += iTeltavioExternalId.ToString() + ","
                        End If
                    Next

                    If sTeltavioExternalIds.Length > 0 Then
                        sTeltavioExternalIds = sTeltavioExternalIds.Trim(","c)
                    End If

                    ' Only source rows with a non-null Photo come back, and MapPicture(DataRow)
                    ' checks for DBNull again.
                    Dim dtPictures As DataTable = cdbTeltavio.GetDataTableBySQL("SELECT UserNumber, Photo FROM [Director].[dbo].[ViewUser] WHERE UserNumber IN(" + sTeltavioExternalIds + ") And Photo Is Not NULL", Nothing, Nothing, sErr)
                    If dtPictures IsNot Nothing Then
                        If dtPictures.Rows.Count > 0 Then
                            For Each dr As DataRow In dtPictures.Rows
                                Dim picData As PictureData = MapPicture(dr)
                                If (picData IsNot Nothing) Then
                                    lPictureUdata.Add(picData)
                                End If
                            Next
                        Else
                            RaiseLoggedEvent("0 Pictures to pull for external ids: " + sTeltavioExternalIds, LOG_TYPE.INFORMATION)
                        End If

                    Else
                        RaiseLoggedEvent("Error getting Teltavio pictures from partial sync: " + sErr, LOG_TYPE.ERROR)
                    End If
                Else
                    RaiseLoggedEvent("All users have picture", LOG_TYPE.INFORMATION)
                End If
            Else
                RaiseLoggedEvent("Failed to get users with no picture: " + sErr, LOG_TYPE.ERROR)
            End If
        End If
        Return lPictureUdata
    End Function

    ''' <summary>
    ''' Builds a UserData from the current reader row. external_id is the raw UserNumber, while
    ''' lookups elsewhere prepend GetExternalIDPrefix.
    ''' </summary>
    Private Function MapUsers(ByVal rdr As DbDataReader, ByVal conn As DbConnection) As UserData
        Dim udData As UserData = Nothing
        If rdr IsNot Nothing Then
            udData = New UserData()
            udData.first_name = NullToString(rdr("FirstName"), "")
            udData.last_name = NullToString(rdr("LastName"), "")
            udData.telephone = NullToString(rdr("Phone"), "")
            udData.email = NullToString(rdr("Email"), "")
            udData.external_id = NullToString(rdr("UserNumber"), "")

            'Handle Updating Custom Fields
            Dim htUserDefinedFields As New Hashtable

            ' m_oUDFLock is held while Udfs is read, so these reads are serialized with any other
            ' code taking the same lock; the ten names checked are the ones registered in
            ' SetSettings.
            SyncLock (m_oUDFLock)
                For intCounter As Integer = 1 To 10
                    ' Empty UDF values are left out, so htCustomFields holds only non-empty
                    ' fields, keyed by whatever Udfs maps each name to.
                    If (Not String.IsNullOrEmpty(NullToString(rdr("UserInfo" + intCounter.ToString), ""))) AndAlso Udfs.ContainsKey("UserInfo" & intCounter) Then
                        htUserDefinedFields(Udfs("UserInfo" & intCounter)) = rdr("UserInfo" & intCounter)
                    End If
                Next
            End SyncLock

            udData.htCustomFields = htUserDefinedFields
            If m_iCompanyFieldID > 0 Then
                ' The company dropdown value, with the id prefix, is looked up in
                ' companies.external_id, and a null dropdown becomes -1 first. CInt of an empty
                ' string throws, so a null lookup result surfaces as a row error in the calling
                ' loop.
                udData.company_id = CInt(NullToString(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToInteger(rdr("UserInfoDropDown" + m_iCompanyFieldID.ToString()), -1), "companies", "external_id", 1, False, conn, Nothing, False), ""))
            End If
        End If
        Return udData
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing or non-positive CardNumber. The key UserNumber_CardNumber,
    ''' such as 42_1001, is the same one MapLostBadges and MapBadgeActivities build, and
    ''' external_data keeps the UserNumber for FixBadgeData.
    ''' </summary>
    Private Function MapBadges(ByVal rdr As DbDataReader, ByVal conn As DbConnection) As BadgeData
        Dim bData As BadgeData = Nothing
        If rdr IsNot Nothing Then
            Dim iBadgeNo As Integer = NullToInteger(rdr("CardNumber"), -1)
            If iBadgeNo > 0 Then
                bData = New BadgeData()
                bData.badge_no = iBadgeNo.ToString()
                bData.external_id = NullToString(rdr("UserNumber"), "") + "_" + NullToString(rdr("CardNumber"), "")
                bData.external_data = NullToString(rdr("UserNumber"), "")
                ' This user lookup passes -1 where most lookups pass 1; user ids still at -1 are
                ' the ones FixBadgeData fills once all users are raised.
                bData.user_id = CInt(NullToString(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(rdr("UserNumber"), ""), "users", "external_id", -1, False, conn, Nothing, False), ""))
                ' InValidOn and ValidOn are OLE Automation day counts; a null becomes 0, which
                ' skips its check.
                Dim dInValidOn As Decimal = CDec(NullToDouble(rdr("InValidOn"), 0.0))
                Dim dValidOn As Decimal = CDec(NullToDouble(rdr("ValidOn"), 0.0))
                If dInValidOn > 0 Then
                    ' This one exact InValidOn value maps to No User Access instead of being read
                    ' as a date.
                    If dInValidOn = 46351.9166666667D Then
                        bData.invalid = "No User Access"
                    Else
                        ' The whole part counts days from 1899-12-30 and the fraction gives the
                        ' time, so a fraction of .5 lands at 12:00. Only a date already past sets
                        ' the expired text.
                        Dim dtProjectedExpiration As DateTime = DateTime.SpecifyKind(New DateTime(1899, 12, 30).AddDays(Convert.ToDouble(dInValidOn)), DateTimeKind.Unspecified)
                        If dtProjectedExpiration < DateTime.Now Then
                            bData.invalid = "User Expired: " + dtProjectedExpiration.ToShortDateString + " " + dtProjectedExpiration.ToShortTimeString
                        End If
                    End If
                End If
                ' Checked after InValidOn, so when both apply, the ValidOn text overwrites the
                ' expiry text.
                If dValidOn > 0 Then
                    Dim dtValidOn As DateTime = DateTime.SpecifyKind(New DateTime(1899, 12, 30).AddDays(Convert.ToDouble(dValidOn)), DateTimeKind.Unspecified)
                    ' This one exact ValidOn value maps to Pending Enrollment; any other value is
                    ' compared as a date against now.
                    If dValidOn = 46351.9583333333D Then
                        bData.invalid = "Pending Enrollment"
                    ElseIf dtValidOn > DateTime.Now Then
                        bData.invalid = "User Not Yet Activated: " + dtValidOn.ToShortDateString + " " + dtValidOn.ToShortTimeString
                    End If
                End If

            End If

        End If
        Return bData
    End Function

    ''' <summary>
    ''' Maps every lost-card row to a badge whose invalid text records the loss. It uses the same
    ''' UserNumber_CardNumber key as MapBadges, so a lost card that is also a user's current card
    ''' produces the same external_id.
    ''' </summary>
    Private Function MapLostBadges(ByVal dr As DataRow, ByVal conn As DbConnection) As BadgeData
        Dim bData As BadgeData = Nothing
        If dr IsNot Nothing Then
            bData = New BadgeData
            bData.badge_no = NullToString(dr("CardNumber"), "")
            bData.external_id = NullToString(dr("UserNumber"), "") + "_" + NullToString(dr("CardNumber"), "")
            bData.external_data = NullToString(dr("UserNumber"), "")
            bData.user_id = CInt(NullToString(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(dr("UserNumber"), ""), "users", "external_id", 1, False, conn, Nothing, False), ""))
            Dim dtLostDate As New DateTime(1899, 12, 30)
            ' DT is a day count like the other dates; a null becomes 0, the base date itself.
            dtLostDate = dtLostDate.AddDays(NullToDouble(dr("DT"), 0.0))

            ' ToLocalTime treats the Unspecified value as UTC, so DT is read as UTC and shown in
            ' local time; the other dates in this class are used without conversion.
            Dim dtFromUTCToLocal As Date = dtLostDate.ToLocalTime()
            bData.invalid = "Lost: " + dtFromUTCToLocal.ToShortDateString() + " " + dtFromUTCToLocal.ToShortTimeString()
        End If
        Return bData
    End Function

    ''' <summary>
    ''' Reader overload, used in full sync where SELECT * includes Photo; a null photo gives
    ''' Nothing.
    ''' </summary>
    Private Function MapPicture(ByVal rdr As DbDataReader) As PictureData
        Dim picData As PictureData = Nothing
        If rdr IsNot Nothing AndAlso Not IsDBNull(rdr("Photo")) Then
            picData = New PictureData()
            picData.picture = rdr("Photo")
            picData.external_id = NullToString(rdr("UserNumber"), "")
            picData.employee_no = NullToString(rdr("UserNumber"), "")
        End If
        Return picData
    End Function

    ''' <summary>
    ''' DataRow overload for the rows GetPartialPictures fetches; it maps the same way as the reader
    ''' version.
    ''' </summary>
    Private Function MapPicture(ByVal dr As DataRow) As PictureData
        Dim picData As PictureData = Nothing
        If dr IsNot Nothing AndAlso Not IsDBNull(dr("Photo")) Then
            picData = New PictureData()
            picData.picture = dr("Photo")
            picData.external_id = NullToString(dr("UserNumber"), "")
            picData.employee_no = NullToString(dr("UserNumber"), "")
        End If
        Return picData
    End Function

    ''' <summary>
    ''' One membership per user, from its single AuthorityNumber. user_id may stay -1 for users not
    ''' yet stored, which FixGroupUserData patches; group_id needs the groups step to have run
    ''' first.
    ''' </summary>
    Private Function MapGroupsUsers(ByVal rdr As DbDataReader, ByVal conn As DbConnection) As GroupUserData
        Dim guData As GroupUserData = Nothing
        If rdr IsNot Nothing Then
            guData = New GroupUserData()
            guData.external_id = NullToString(rdr("UserNumber"), "")
            guData.user_id = NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(rdr("UserNumber"), ""), "users", "external_id", -1, False, conn, Nothing, False), -1)
            guData.group_id = NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(rdr("AuthorityNumber"), ""), "groups", "external_id", 1, False, conn, Nothing, False), -1)
        End If
        Return guData
    End Function

    ''' <summary>
    ''' Every area is imported as a hazard zone, not a muster point and not outside; external_id is
    ''' the raw AreaNumber.
    ''' </summary>
    Private Function MapZones(ByVal dr As DataRow) As BaseData
        Dim zData As ZoneData = Nothing
        If dr IsNot Nothing Then
            zData = New ZoneData
            zData.name = dr("Name")
            zData.external_id = dr("AreaNumber")
            zData.is_hazard_area = True
            zData.is_muster_point = False
            zData.zone_outside = False
        End If
        Return zData
    End Function

    ''' <summary>
    ''' Resolves each reader side's area to a local zone id. Area 31 maps straight to zone id 2, the
    ''' same zone used for exits in MapUserLastZoneData and MapBadgeActivities. A null area leaves
    ''' that side unset, and any other area is looked up by prefixed external_id in zones.
    ''' </summary>
    Private Function MapDoors(ByVal dr As DataRow, ByVal conn As DbConnection) As BaseData
        Dim dData As DoorData = Nothing
        If dr IsNot Nothing Then
            dData = New DoorData()
            dData.name = dr("Name")
            dData.external_id = dr("DoorNumber")
            Dim iDoorZone1 As Integer = NullToInteger(dr("Reader1Area"), -1)
            Dim iDoorZone2 As Integer = NullToInteger(dr("Reader2Area"), -1)
            If iDoorZone1 > -1 Then
                If iDoorZone1 = 31 Then
                    dData.zone_1_id = 2
                Else
                    dData.zone_1_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToInteger(dr("Reader1Area"), -1), "zones", "external_id", 1, False, conn, Nothing, False)
                End If
            End If
            If iDoorZone2 > -1 Then
                If iDoorZone2 = 31 Then
                    dData.zone_2_id = 2
                Else
                    dData.zone_2_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToInteger(dr("Reader2Area"), -1), "zones", "external_id", 1, False, conn, Nothing, False)
                End If
            End If


        End If
        Return dData
    End Function

    ''' <summary>
    ''' One company per dropdown entry: its visible name and its DropDownID, which MapUsers matches
    ''' against the user's dropdown value.
    ''' </summary>
    Private Function MapCompanies(ByVal dr As DataRow) As BaseData
        Dim cData As CompanyData = Nothing
        If dr IsNot Nothing Then
            cData = New CompanyData
            cData.name = dr("NameInIndex")
            cData.external_id = dr("DropDownID")
        End If
        Return cData
    End Function

    ''' <summary>
    ''' Authorities become groups keyed by AuthorityNumber, the value MapGroupsUsers looks up for
    ''' each user.
    ''' </summary>
    Private Function MapGroups(ByVal dr As DataRow) As BaseData
        Dim gData As GroupData = Nothing
        If dr IsNot Nothing Then
            gData = New GroupData()
            gData.name = dr("Name")
            gData.external_id = dr("AuthorityNumber")
        End If
        Return gData
    End Function

    ''' <summary>
    ''' Schedules become timezones keyed by ScheduleNumber, the key MapTimezoneIntervals uses to
    ''' find timezone_id.
    ''' </summary>
    Private Function MapTimezones(ByVal dr As DataRow) As BaseData
        Dim tData As TimezoneData = Nothing
        If dr IsNot Nothing Then
            tData = New TimezoneData
            tData.name = dr("Name")
            tData.external_id = dr("ScheduleNumber")
        End If
        Return tData
    End Function

    ''' <summary>
    ''' Turns one schedule row into timezone intervals. Each of six slots has Open and Close times
    ''' as HHMM integers, where 1730 is 17:30, plus seven day flags. A slot with start after end is
    ''' split at midnight, and an ordinary slot gives one interval. A slot with only one side at
    ''' 9990 yields a lone boundary per flagged day, and those boundaries are paired across the week
    ''' after the loop.
    ''' </summary>
    Private Function MapTimezoneIntervals(ByVal dr As DataRow, ByVal conn As DbConnection) As List(Of BaseData)
        Dim lIntervals As New List(Of BaseData)
        If (dr IsNot Nothing) Then
            Dim lStartEndTime As New List(Of StartOrEndTime)
            Dim iScheduleNumber As Integer = NullToInteger(dr("ScheduleNumber"), -1)
            Dim tzid = g_dbConn.GetIDFromField(GetExternalIDPrefix() & iScheduleNumber, "timezones", "external_id", 1, False, conn, Nothing, False)
            For i = 1 To 6 'Teltavio allows up to 6 times per day
                Dim lDays As New List(Of DayOfWeek)

                ' sDayPrefix, such as 5_2 for schedule 5 slot 2, is the external_id of a plain
                ' interval and the stem for the split ones.
                Dim sDayPrefix As String = iScheduleNumber.ToString() + "_" + i.ToString
                Dim iStartTime As Integer = NullToInteger(dr("W" + i.ToString + "Open"), -1) 'Start Time
                Dim iEndTime As Integer = NullToInteger(dr("W" + i.ToString + "Close"), -1) 'End Time
                Dim bSun As Boolean = NullToBoolean(dr("W" + i.ToString + "Sunday"))
                If bSun Then
                    lDays.Add(DayOfWeek.Sunday)
                End If
                Dim bMon As Boolean = NullToBoolean(dr("W" + i.ToString + "Monday"))
                If bMon Then
                    lDays.Add(DayOfWeek.Monday)
                End If
                Dim bTues As Boolean = NullToBoolean(dr("W" + i.ToString + "Tuesday"))
                If bTues Then
                    lDays.Add(DayOfWeek.Tuesday)
                End If
                Dim bWed As Boolean = NullToBoolean(dr("W" + i.ToString + "Wednesday"))
                If bWed Then
                    lDays.Add(DayOfWeek.Wednesday)
                End If
                Dim bThurs As Boolean = NullToBoolean(dr("W" + i.ToString + "Thursday"))
                If bThurs Then
                    lDays.Add(DayOfWeek.Thursday)
                End If
                Dim bFriday As Boolean = NullToBoolean(dr("W" + i.ToString + "Friday"))
                If bFriday Then
                    lDays.Add(DayOfWeek.Friday)
                End If
                Dim bSat As Boolean = NullToBoolean(dr("W" + i.ToString + "Saturday"))
                If bSat Then
                    lDays.Add(DayOfWeek.Saturday)
                End If
                ' Slots with both times 9990 or both times 0 produce nothing.
                If Not (((iStartTime = 9990) And (iEndTime = 9990)) Or ((iEndTime = 0) And (iStartTime = 0))) Then 'Check if there is no end or start time.  these values translate to 00:00 in teltavio
                    ' When only one side is 9990, the other side becomes a StartOrEndTime for each
                    ' flagged day, to be joined later with a matching boundary from another slot
                    ' or day.
                    If ((iStartTime = 9990) Or (iEndTime = 9990)) Then 'Handle 24 hour start and end times
                        If iStartTime = 9990 Then
                            For Each dow In lDays
                                Dim st As New StartOrEndTime()
                                st.bIsStart = False
                                ' HHMM split: 1730 / 100 floors to 17 hours, leaving 30 minutes.
                                Dim iHours As Integer = Math.Floor(iEndTime / 100)
                                Dim iMinutes As Integer = iEndTime - (iHours * 100)
                                st.dtTime = New DateTime(1970, 1, 1, iHours, iMinutes, 0)
                                st.dow = dow
                                st.iMinutesSinceBeginningOfWeek = GetMinutesSinceBeginningOfWeek(iEndTime, dow)
                                lStartEndTime.Add(st)
                            Next
                        ElseIf iEndTime = 9990 Then
                            For Each dow In lDays
                                Dim st As New StartOrEndTime()
                                st.bIsStart = True
                                Dim iHours As Integer = Math.Floor(iStartTime / 100)
                                Dim iMinutes As Integer = iStartTime - (iHours * 100)
                                st.dtTime = New DateTime(1970, 1, 1, iHours, iMinutes, 0)
                                st.dow = dow
                                st.iMinutesSinceBeginningOfWeek = GetMinutesSinceBeginningOfWeek(iStartTime, dow)
                                lStartEndTime.Add(st)
                            Next
                        End If
                    ElseIf iStartTime > iEndTime Then 'Handle schedules with start greater than endtime.  Record will be recorded as two zones
                        Dim tin As New TimezoneIntervalData()
                        tin.external_id = sDayPrefix + "_" + 1.ToString
                        tin.timezone_id = tzid
                        tin.sunday = bSun
                        tin.monday = bMon
                        tin.tuesday = bTues
                        tin.wednesday = bWed
                        tin.thursday = bThurs
                        tin.friday = bFriday
                        tin.saturday = bSat
                        Dim hours As Integer = Math.Floor(iStartTime / 100)
                        Dim minutes As Integer = iStartTime - (hours * 100)
                        tin.start_time = New DateTime(1970, 1, 1, hours, minutes, 0)
                        tin.end_time = New DateTime(1970, 1, 1, 23, 59, 59)
                        Dim tout As New TimezoneIntervalData()
                        tout.external_id = sDayPrefix + "_" + 2.ToString
                        tout.timezone_id = tzid
                        tout.sunday = bSun
                        tout.monday = bMon
                        tout.tuesday = bTues
                        tout.wednesday = bWed
                        tout.thursday = bThurs
                        tout.friday = bFriday
                        tout.saturday = bSat
                        tout.start_time = New DateTime(1970, 1, 1, 0, 0, 0)
                        Dim hours2 As Integer = Math.Floor(iEndTime / 100)
                        Dim minutes2 As Integer = iEndTime - (hours2 * 100)
                        tout.end_time = New DateTime(1970, 1, 1, hours2, minutes2, 0)
                        lIntervals.Add(tin)
                        lIntervals.Add(tout)
                    Else
                        ' Ordinary case: 0800 to 1700 gives one interval with external_id
                        ' sDayPrefix on all flagged days. Equal start and end also land here.
                        Dim tin As New TimezoneIntervalData()
                        tin.external_id = sDayPrefix
                        tin.timezone_id = tzid
                        tin.sunday = bSun
                        tin.monday = bMon
                        tin.tuesday = bTues
                        tin.wednesday = bWed
                        tin.thursday = bThurs
                        tin.friday = bFriday
                        tin.saturday = bSat
                        Dim Starthours As Integer = Math.Floor(iStartTime / 100)
                        Dim Startminutes As Integer = iStartTime - (Starthours * 100)
                        tin.start_time = New DateTime(1970, 1, 1, Starthours, Startminutes, 0)
                        Dim hours As Integer = Math.Floor(iEndTime / 100)
                        Dim minutes As Integer = iEndTime - (hours * 100)
                        tin.end_time = New DateTime(1970, 1, 1, hours, minutes, 0)
                        lIntervals.Add(tin)
                    End If
                Else 'We dont have a start and end time for this day means that the timezone isnt active on this day
                End If
            Next
            ' Pairing: boundaries are sorted by minutes from Sunday 00:00. Each round takes the
            ' earliest remaining start and scans forward, wrapping past the end of the list, for
            ' the first end. The pair is emitted as one interval per day and both are removed,
            ' until the list is empty or no pair can be formed.
            If lStartEndTime.Count > 0 Then
                lStartEndTime.Sort(Function(x, y) x.iMinutesSinceBeginningOfWeek.CompareTo(y.iMinutesSinceBeginningOfWeek))
                While lStartEndTime.Count > 0
                    Dim stStart As StartOrEndTime = Nothing, stEnd As StartOrEndTime = Nothing, index As Integer = -1
                    For i = 0 To lStartEndTime.Count - 1
                        If lStartEndTime(i).bIsStart Then
                            stStart = lStartEndTime(i)
                            index = i
                            Exit For
                        End If
                    Next
                    ' Only ends remain, so the rest are logged and dropped.
                    If index = -1 Then
                        RaiseLoggedEvent("Exited from schedule intervals improperly, no start time left in list" + vbCrLf +
                                         "Schedule Number-" + iScheduleNumber.ToString(), LOG_TYPE.ERROR)
                        Exit While
                    End If
                    ' Circular scan: with 4 items and a start at index 2, indices 2, 3, 0 and 1
                    ' are checked, so an end early in the week can close a start late in the week.
                    For i = index To lStartEndTime.Count + index - 1
                        Dim iIndex As Integer = i
                        If iIndex > lStartEndTime.Count - 1 Then
                            iIndex = iIndex - lStartEndTime.Count
                        End If
                        If lStartEndTime(iIndex).bIsStart = False Then
                            stEnd = lStartEndTime(iIndex)
                            Exit For
                        End If
                    Next
                    If stEnd Is Nothing Then
                        RaiseLoggedEvent("Exited from schedule intervals improperly, no end time correlating with the start time. " + vbCrLf +
                                         "Schedule Number-" + iScheduleNumber.ToString() + vbCrLf +
                                         "StartTime- " + CStr(stStart.dtTime), LOG_TYPE.ERROR)
                        Exit While
                    End If
                    ' iLast is the end's weekday, moved a week ahead when the end falls before the
                    ' start. A start on Friday 18:00 (dow 5, minute 8280) and an end on Monday
                    ' 06:00 (dow 1, minute 1800) give iLast 8. Days 5, 6, 0 and 1 are emitted:
                    ' Friday from 18:00, Saturday and Sunday whole, Monday until 06:00.
                    Dim iLast As Integer = CType(stEnd.dow, Integer)
                    If CType(stStart.dow, Integer) > CType(stEnd.dow, Integer) OrElse (stStart.dow = stEnd.dow AndAlso stEnd.iMinutesSinceBeginningOfWeek < stStart.iMinutesSinceBeginningOfWeek) Then
                        iLast += 7
                    End If
                    For i = CType(stStart.dow, Integer) To iLast
                        Dim iDay As Integer = i
                        If iDay > 6 Then
                            iDay -= 7
                        End If
                        Dim tin As New TimezoneIntervalData()
                        tin.timezone_id = tzid
                        ' external_id is schedule_startminute_day, so 5_8280_6 is the Saturday of
                        ' the example above for schedule 5.
                        tin.external_id = iScheduleNumber.ToString() + "_" + stStart.iMinutesSinceBeginningOfWeek.ToString() + "_" + iDay.ToString
                        ' When start and end share a weekday with the end earlier, the loop
                        ' reaches that weekday twice. The _i suffix, such as _10 for Wednesday,
                        ' keeps the second id distinct from the first.
                        If i = CType(stStart.dow, Integer) + 7 Then
                            tin.external_id += "_" + i.ToString
                        End If
                        Select Case iDay
                            Case 0
                                tin.sunday = True
                            Case 1
                                tin.monday = True
                            Case 2
                                tin.tuesday = True
                            Case 3
                                tin.wednesday = True
                            Case 4
                                tin.thursday = True
                            Case 5
                                tin.friday = True
                            Case 6
                                tin.saturday = True
                        End Select
                        ' The first day begins at the start time, the last day ends at the end
                        ' time, and days in between span 00:00 to 23:59:59.
                        If i = CType(stStart.dow, Integer) Then
                            tin.start_time = stStart.dtTime
                        Else
                            tin.start_time = New DateTime(1970, 1, 1, 0, 0, 0)
                        End If
                        If i = iLast Then
                            tin.end_time = stEnd.dtTime
                        Else
                            tin.end_time = New DateTime(1970, 1, 1, 23, 59, 59)
                        End If
                        lIntervals.Add(tin)
                    Next
                    ' Removing the pair shrinks the list each round, so the While ends.
                    lStartEndTime.Remove(stStart)
                    lStartEndTime.Remove(stEnd)
                End While
            End If
        End If
        Return lIntervals
    End Function

    ''' <summary>
    ''' Minutes from Sunday 00:00 for an HHMM time on a weekday: 1440 per day, plus hours * 60, plus
    ''' minutes. Tuesday 1730 gives 2880 + 1020 + 30 = 3930.
    ''' </summary>
    Private Function GetMinutesSinceBeginningOfWeek(ByVal iTime As Integer, ByVal dow As DayOfWeek) As Integer
        Dim iMinutesBeforeStartOfDay As Integer = 1440 * CType(dow, Integer)
        Dim iHours As Integer = Math.Floor(iTime / 100)
        Dim iMin As Integer = iTime - (iHours * 100)
        Dim iMinutesAfterStartOfDay As Integer = iHours * 60
        iMinutesAfterStartOfDay += iMin
        Return iMinutesBeforeStartOfDay + iMinutesAfterStartOfDay
    End Function

    ''' <summary>
    ''' Returns the first slot, 1 to 6, whose flag for dow is set and puts its Open and Close values
    ''' in iStart and iEnd. It returns -1 when no slot covers that day and leaves both outputs
    ''' unchanged. Column names come from DayOfWeek.ToString, such as W2Monday.
    ''' </summary>
    Private Function SearchDayStartAndEnd(ByVal dow As DayOfWeek, ByVal dr As DataRow, ByRef iStart As Integer, ByRef iEnd As Integer) As Integer
        Dim iDayPosition As Integer = -1
        For i = 1 To 6
            If dr("W" + i.ToString + dow.ToString()) = True Then
                iStart = dr("W" + i.ToString + "Open")
                iEnd = dr("W" + i.ToString + "Close")
                iDayPosition = i
                Exit For
            End If
        Next
        Return iDayPosition
    End Function

    ''' <summary>
    ''' Maps a granted event to a user's current zone. Entry descriptions resolve AreaNumber to a
    ''' local zone, exit descriptions set zone id 2, and any other description leaves
    ''' current_zone_id unset. Both timestamps are the event's day count with Unspecified kind.
    ''' </summary>
    Private Function MapUserLastZoneData(ByVal dr As DataRow, ByVal conn As DbConnection) As BaseData
        Dim uzData As UserLastZoneData = Nothing
        If dr IsNot Nothing Then
            uzData = New UserLastZoneData
            Dim iDescriptionID As Integer = NullToInteger(dr("DescriptionID"), -1)
            Select Case iDescriptionID
                Case EVENT_DESCRIPTION.GRANTED, EVENT_DESCRIPTION.GRANTED_ESCORTED_ENTRY, EVENT_DESCRIPTION.MASTER_ENTRY, EVENT_DESCRIPTION.GRANTED_DUAL_CUSTODY_ENTRY
                    uzData.current_zone_id = NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(dr("AreaNumber"), ""), "zones", "external_id", 1, False, conn, Nothing, False), -1)
                Case EVENT_DESCRIPTION.GRANTED_ESCORTED_EXIT, EVENT_DESCRIPTION.MASTER_EXIT, EVENT_DESCRIPTION.GRANTED_EXIT
                    uzData.current_zone_id = 2
            End Select

            ' EventID goes into external_data because UpdateOccupancy reads the cursor from it;
            ' external_id is the prefixed UserNumber.
            uzData.external_data = NullToInteger(dr("EventID"), -1)
            uzData.external_id = GetExternalIDPrefix() & NullToInteger(dr("UserNumber"), -1)
            Dim dEventTime As Double = NullToDouble(dr("EventDT"), 0.0)
            uzData.last_seen_timestamp = DateTime.SpecifyKind(New DateTime(1899, 12, 30).AddDays(dEventTime), DateTimeKind.Unspecified)
            uzData.current_zone_timestamp = uzData.last_seen_timestamp
        End If
        Return uzData
    End Function

    ''' <summary>
    ''' Maps a granted event to a badge activity: it resolves badge, door, user and the zone
    ''' reached, and derives the zone left from the door's two sides. Lookup failures are logged and
    ''' leave the field at its default or -1, so the activity is still returned.
    ''' </summary>
    Private Function MapBadgeActivities(ByVal dr As DataRow, ByVal conn As DbConnection) As BaseData
        Dim sErr As String = ""
        Dim baData As BadgeActivityData = Nothing
        If dr IsNot Nothing Then
            baData = New BadgeActivityData
            baData.external_id = NullToInteger(dr("EventID"), -1)
            baData.badge_no = NullToString(dr("CardNumber"), "")
            ' Uses the same UserNumber_CardNumber key, with the prefix, that MapBadges writes.
            baData.badge_id = NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & dr("UserNumber") & "_" & dr("CardNumber"), "badges", "external_id", 1, False, conn, Nothing, False), -1)
            baData.door_id = NullToInteger(g_dbConn.GetIDFromField(GetExternalIDPrefix() & dr("DoorNumber"), "doors", "external_id", 1, False, conn, Nothing, False), -1)
            baData.entry_granted = True
            baData.notes = "ALLOW"
            Dim iAreaNumber As Integer = -1
            ' Area 31 maps to zone 2, as in MapDoors, so the zone_1_id/zone_2_id comparison below
            ' uses the same ids as the door records.
            If NullToInteger(dr("AreaNumber"), -1) = 31 Then
                iAreaNumber = 2
            Else
                iAreaNumber = g_dbConn.GetIDFromField(GetExternalIDPrefix() & dr("AreaNumber"), "zones", "external_id", 1, False, conn, Nothing, False)
            End If
            ' first_name || ' ' || last_name concatenates in the local SQL. Deleted users are
            ' excluded, so an activity for a deleted user gets no user_id.
            Dim dtFindUser As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, first_name || ' ' || last_name as name FROM users WHERE deleted_at IS NULL AND external_id = '" & GetExternalIDPrefix() & NullToInteger(dr("UserNumber"), -1) & "'", conn, Nothing, sErr)
            If dtFindUser IsNot Nothing Then
                If dtFindUser.Rows.Count > 0 Then
                    baData.user_id = NullToInteger(dtFindUser.Rows(0)("id"), -1)
                    baData.user_name = NullToString(dtFindUser.Rows(0)("name"), "")
                Else
                    RaiseLoggedEvent("Could not find user to map badge activity to.  External User id = " & dr("UserNumber"), LOG_TYPE.ERROR)
                End If

            Else
                RaiseLoggedEvent("Failed to map badge activity to user: " + sErr, LOG_TYPE.ERROR)
            End If
            Dim dActivityTime As Double = NullToDouble(dr("EventDT"), 0.0)
            baData.timestamp = DateTime.SpecifyKind(New DateTime(1899, 12, 30).AddDays(dActivityTime), DateTimeKind.Unspecified)

            Dim iDescriptionID As Integer = NullToInteger(dr("DescriptionID"), -1)

            baData.external_id = NullToInteger(dr("EventID"), -1)

            Dim sSQL As String = "SELECT zone_1_id, zone_2_id FROM doors WHERE deleted_at IS NULL AND external_id = '" & GetExternalIDPrefix() & NullToInteger(dr("DoorNumber"), -1) & "'"
            RaiseLoggedEvent("MapBadgeActivities SQL: " + sSQL, LOG_TYPE.DEBUG)
            Dim dtDoorLookup As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
            If dtDoorLookup IsNot Nothing Then
                ' Exactly one door must match; zero or several rows log an error and leave both
                ' zones unset.
                If dtDoorLookup.Rows.Count = 1 Then
                    Select Case iDescriptionID
                        ' Entry: the zone reached is the area's zone, and the zone left is the
                        ' door's other side. A door with zones 7 and 2 entering area zone 7 gives
                        ' start 2, end 7.
                        Case EVENT_DESCRIPTION.GRANTED, EVENT_DESCRIPTION.GRANTED_ESCORTED_ENTRY, EVENT_DESCRIPTION.MASTER_ENTRY, EVENT_DESCRIPTION.GRANTED_DUAL_CUSTODY_ENTRY
                            baData.zone_end_id = iAreaNumber
                            If NullToInteger(dtDoorLookup.Rows(0)("zone_1_id"), -1) = iAreaNumber Then
                                baData.zone_start_id = NullToInteger(dtDoorLookup.Rows(0)("zone_2_id"), -1)
                            Else
                                baData.zone_start_id = NullToInteger(dtDoorLookup.Rows(0)("zone_1_id"), -1)
                            End If
                        ' Exit: the end is zone 2 and the start is whichever door side is not 2;
                        ' the same door gives start 7, end 2.
                        Case EVENT_DESCRIPTION.GRANTED_ESCORTED_EXIT, EVENT_DESCRIPTION.MASTER_EXIT, EVENT_DESCRIPTION.GRANTED_EXIT
                            baData.zone_end_id = 2
                            If NullToInteger(dtDoorLookup.Rows(0)("zone_1_id"), -1) = 2 Then
                                baData.zone_start_id = NullToInteger(dtDoorLookup.Rows(0)("zone_2_id"), -1)
                            Else
                                baData.zone_start_id = NullToInteger(dtDoorLookup.Rows(0)("zone_1_id"), -1)
                            End If
                        Case Else
                    End Select
                Else
                    RaiseLoggedEvent("Error Updating Badge Activities: " + vbNewLine + dtDoorLookup.Rows.Count.ToString + " doors with the same external id.  External door id = " & dr("DoorNumber"), LOG_TYPE.ERROR)
                End If
            Else
                RaiseLoggedEvent("Error Updating Badge Activities: " + vbNewLine + "Failed to get door from external Event.  External door id = " & dr("DoorNumber") & vbNewLine & "Error: " & sErr, LOG_TYPE.ERROR)
            End If
        End If
        Return baData
    End Function

    ''' <summary>
    ''' Fills user_id only where it is still unset, by looking up external_data (the UserNumber) with
    ''' the id prefix in the users map. A UserNumber missing from the map gives CInt(Nothing), which is 0.
    ''' </summary>
    Private Sub FixBadgeData(ByRef lBData As List(Of BaseData), ByVal htUsers As Hashtable)
        If lBData IsNot Nothing Then
            For i = 0 To lBData.Count - 1
                Dim badgeData As BadgeData = CType(lBData(i), BadgeData)
                If NullToInteger(badgeData.user_id, -1) = -1 Then
                    badgeData.user_id = CInt(htUsers(GetExternalIDPrefix() & badgeData.external_data))
                    lBData(i) = badgeData
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same patch as FixBadgeData for group memberships, keyed by prefix plus external_id, which
    ''' here holds the UserNumber; a user missing from the map gives 0.
    ''' </summary>
    Private Sub FixGroupUserData(ByRef lGUData As List(Of BaseData), ByVal htUsers As Hashtable)
        If lGUData IsNot Nothing Then
            For i = 0 To lGUData.Count - 1
                Dim guData As GroupUserData = CType(lGUData(i), GroupUserData)
                If NullToInteger(guData.user_id, -1) = -1 Then
                    guData.user_id = CInt(htUsers(GetExternalIDPrefix() & guData.external_id))
                    lGUData(i) = guData
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same patch for custom-field rows, but the map is read with external_data as is, with no
    ''' prefix added.
    ''' </summary>
    Private Sub FixUsersUDFsData(ByRef luuData As List(Of BaseData), ByVal htUsers As Hashtable)
        If luuData IsNot Nothing Then
            For i = 0 To luuData.Count - 1
                Dim uuData As UsersUDFsData = CType(luuData(i), UsersUDFsData)
                If NullToInteger(uuData.user_id, -1) = -1 Then
                    uuData.user_id = CInt(htUsers(uuData.external_data))
                    luuData(i) = uuData
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces cdbTeltavio on every call, then opens a test connection and closes it before
    ''' returning. Only the outcome is kept.
    ''' </summary>
    Private Function ConnectToDb(Optional ByRef sErr As String = "") As Boolean
        Dim bSuccess As Boolean = True
        ' System.Data.SqlClient is the provider invariant name that selects the SQL Server client.
        cdbTeltavio = New cDb(m_ConnectionString, "System.Data.SqlClient")
        Dim dbTest As DbConnection = Nothing
        Try
            dbTest = cdbTeltavio.CreateDbConnection
            dbTest.Open()
        Catch ex As Exception
            sErr = "Failed to connect to database: " + vbNewLine + ex.Message
            bSuccess = False
        Finally
            If dbTest IsNot Nothing Then
                If dbTest.State = ConnectionState.Open Then
                    dbTest.Close()
                End If
                dbTest = Nothing
            End If
        End Try
        Return bSuccess
    End Function
End Class
