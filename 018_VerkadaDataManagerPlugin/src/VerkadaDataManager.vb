' Synchronizes a cloud access-control API into the local database. It downloads doors, readers,
' access levels, users, cards, group memberships, profile photos and access events, maps each to a
' model object, and hands lists to the base class's Raise* events. SetSettings supplies the host,
' API key, page size and verbosity. GetStatus then POSTs for a token that the object and picture
' GETs send, and a timer keeps renewing it. UpdateTables runs doors and groups, then users, then
' badges and group memberships, then pictures, because each stage reads mappings that earlier
' stages fed to the database. UpdateActivities pages through events starting from a stored
' high-water mark, and every stage raises removals only after its own download succeeded.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports <xmlns:ns="json.org/xmlns/mjson">
Imports System.Web
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities.Logging
Imports Newtonsoft.Json.Linq
Imports System.Security.Authentication
Imports RestSharp


Public Class VerkadaDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Constant-like defaults. The value of PAGE_SIZE seeds m_iPicturesPerUpdate below, so changing
    ''' it changes the picture batch size, not the events page size.
    ''' </summary>
    Dim PICTURES_PER_UPDATE As Integer = 100
    Dim PAGE_SIZE As Integer = 100

    Const HDR_APACS_AUTH As String = "Apacs.Auth"
    Const HDR_USER_AGENT As String = "User-Agent"
    Const HDR_APACS_SESSION As String = "Apacs.Session"

    ''' <summary>
    ''' Replaced by the "full_import" setting in SetSettings. Nothing else in this class reads it.
    ''' </summary>
    Dim m_sFullImportName As String = "DEFAULT"
    Dim m_sPartialImportName As String = ""
    Dim m_sActivityImportName As String = ""

    Dim m_sServer As String = ""

    Dim m_bIgnoreSSLErrors As Boolean = True
    ''' <summary>
    ''' When set from "verbose_api_data", requests log their route and elapsed milliseconds at DEBUG
    ''' level, and successful GETs also log the full response body.
    ''' </summary>
    Dim m_bOverlyVerboseAPIData As Boolean = False

    ''' <summary>
    ''' Sent as the x-api-key header on the token POST and as the PublicKey header in
    ''' GetAPIDataAsArray. The object and picture GETs send the session token instead.
    ''' </summary>
    Dim m_sAPILegacyKey As String = ""

    Dim m_sOrganizationID As String = ""
    Dim m_sUserAgent As String = "XPressEntry/1.0"
    ''' <summary>
    ''' Session length in minutes. GetAPIToken starts a renewal timer at one third of it, so the
    ''' default of 30 renews every 10 minutes, and a value of 0 or less disables renewal.
    ''' </summary>
    Dim m_timeoutSession As Integer = 30


    ''' <summary>
    ''' Empty until GetAPIToken stores the "token" field of a successful login. The Update* methods
    ''' call GetStatus first whenever it is still empty, and RenewSession overwrites it on each
    ''' timer tick.
    ''' </summary>
    Dim m_sAPIToken As String = ""
    ''' <summary>
    ''' Created only once, by the first successful login, so later logins reuse the same schedule
    ''' instead of stacking timers.
    ''' </summary>
    Dim tmr_APISessionRenew As Threading.Timer = Nothing

    ''' <summary>
    ''' Untyped, so it holds whatever object the "page_size" setting supplies. It is interpolated
    ''' into the events query string as page_size.
    ''' </summary>
    Dim m_iPageSize = 100
    Dim m_iPicturesPerUpdate As Integer = PAGE_SIZE

    ''' <summary>
    ''' Lookback limit in hours for activity downloads. With the default 16 and a current time of
    ''' 12:00, events older than 20:00 the previous day are never requested, whatever the stored
    ''' last activity says.
    ''' </summary>
    Dim m_iDownloadActivityTimer As Integer = 16
    Dim m_iMinNumHours As Integer = 4



    ''' <summary>
    ''' A comma-and-space separated list that the "event_types" setting replaces as one string.
    ''' </summary>
    Dim m_event_types As String = "door_keycard_entered_accepted, door_keycard_entered_rejected, door_code_entered_accepted, door_code_entered_rejected, door_remote_unlock_accepted, door_remote_unlock_rejected, all_access_granted, all_access_rejected"

    ''' <summary>
    ''' One row per non-deleted door, with its entry and exit readers left-joined only when they
    ''' have an external_id and are not deleted, plus both zone names. A reader that failed the join
    ''' leaves its columns null, so MapActivityData can search the exitReader and entryReader
    ''' columns by external id.
    ''' </summary>
    Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName,
      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName,
      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name,
     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d
     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null
     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"


    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.VERKADA
    End Function

    ''' <summary>
    ''' The base call runs first so base state is filled before the plugin-specific keys. Each key
    ''' is optional, and an absent key keeps the field's default or the value from an earlier call.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.Contains("full_import") Then
            m_sFullImportName = ht.Item("full_import")
        End If
        If ht.Contains("api_host") Then
                m_sServer = ht.Item("api_host")
            End If


            If ht.Contains("page_size") Then
                m_iPageSize = ht.Item("page_size")

            End If
            If ht.Contains("api_key") Then
                m_sAPILegacyKey = ht.Item("api_key")

            End If

            If ht.Contains("organization_id") Then
                m_sOrganizationID = ht.Item("organization_id")
            End If

            If ht.Contains("verbose_api_data") Then

                m_bOverlyVerboseAPIData = ht.Item("verbose_api_data")

            End If

            If ht.Contains("event_types") Then
                m_event_types = ht.Item("event_types")
            End If

    End Sub

    ''' <summary>
    ''' Hands the shared settings table and global connection to the setup form and returns the
    ''' form's dialog result unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmVerkadaDataManager
        Return frm.ShowVerkadaDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Only the download direction does any work. It resumes from m_sLastDMActivity, which
    ''' GetActivitiesFromDM advances and persists as it goes.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        If (m_bActivitiesToDM = True) Then ' Activities to We Dont Collect the Activities From Verkada Cloud. No activity add in verkada.
        End If

        If (m_bActivitiesFromDM = True) Then
            GetActivitiesFromDM(m_sLastDMActivity)
        End If

        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return True


    End Function

    ''' <summary>
    ''' GetStatus runs first to obtain a token. Doors run before groups because UpdateGroups
    ''' resolves reader ids from the readers table, which UpdateDoors feeds through
    ''' RaiseReadersUpdated; a failed step stops the ones after it.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = GetStatus("")
        Dim lstDoors As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)
        If bRet = True Then
            bRet = UpdateDoors(lstDoors)
        End If
        If bRet = True Then
            bRet = UpdateGroups(lstGroups)
        End If

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Stages run in dependency order: badges and group memberships read user ids and group
    ''' external_data from the database, and pictures read the external_data_2 flag that UpdateUsers
    ''' writes. Each stage runs only if the previous one returned True.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True
        Dim lstPartialData As New List(Of Ralvaria.Models.BaseData)

        bRet = UpdatePartialTables(sender)
        If bRet = True Then
            bRet = UpdateUsers()
        End If
        If bRet = True Then
            bRet = UpdateBadgesAndUserGroups()
        End If
        If bRet = True Then
            bRet = UpdatePictures()
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return True


    End Function

    ''' <summary>
    ''' Works in two phases: it first loads users, badges and the door/reader table from the
    ''' database into lookups, then pages through the events API. A database failure sets rtn to
    ''' False but the API phase still runs with whatever lookups were filled, and a successful page
    ''' sets rtn back to True.
    ''' </summary>
    Function GetActivitiesFromDM(sLastUpdate As String) As Boolean

        Dim rtn As Boolean = True

        Dim dbConn As Common.DbConnection = Nothing
        Dim dtBadge As DataTable = Nothing

        Dim htUsers As New Hashtable
        Dim htBadges As New Hashtable
        Dim dt As New DataTable
        Dim sIteratorNumber As String = ""

        Try

            Dim sErr As String = ""
            dbConn = g_dbConn.CreateDbConnection(sErr)
            dbConn.Open()

            ' Keys are the stored external_id values, which carry the prefix that MapUsers adds.
            ' MapActivityData looks users up as the prefix followed by the event's userId.
            Dim sSQL As String = "Select external_id, id, last_name, first_name FROM users WHERE external_id Is Not NULL "
            Dim dtUsers As DataTable = g_dbConn.GetDataTableBySQL(sSQL, dbConn, Nothing)
            If dtUsers IsNot Nothing Then
                If dtUsers.Rows.Count > 0 Then
                    For Each dr As DataRow In dtUsers.Rows
                        Dim usr As New UserData
                        usr.id = NullToInteger(dr("id"))
                        usr.first_name = NullToString(dr("first_name"))
                        usr.last_name = NullToString(dr("last_name"))
                        usr.external_id = NullToString(dr("external_id"))
                        htUsers.Item(dr.Item("external_id")) = usr
                    Next
                End If
            End If

            ' Keyed by external_id, but MapActivityData ignores the keys and scans the values for
            ' a matching badge_no and facility_code.
            Dim sSQLBadge = "Select external_id, id, badge_no, user_id, facility_code FROM badges WHERE external_id Is Not NULL "


            dtBadge = g_dbConn.GetDataTableBySQL(sSQLBadge, dbConn, Nothing)
            If dtBadge IsNot Nothing Then
                If dtBadge.Rows.Count > 0 Then
                    For Each dr As DataRow In dtBadge.Rows
                        Dim bdg As New BadgeData
                        bdg.id = NullToInteger(dr("id"))
                        bdg.badge_no = NullToString(dr("badge_no"))
                        bdg.external_id = NullToString(dr("external_id"))
                        bdg.user_id = NullToInteger(dr("user_id"))
                        bdg.facility_code = NullToInteger(dr("facility_code"))
                        htBadges.Item(dr.Item("external_id")) = bdg
                    Next
                End If
            End If

            dt = g_dbConn.GetDataTableBySQL(sSQLReadersXPE, dbConn, Nothing)

        Catch ex As Exception
            rtn = False
            RaiseLoggedEvent("Error In Verkada UpdateActivities:" & ex.Message, LOG_TYPE.CRITICAL)
        Finally

            ' The connection is closed and disposed only when it is not already closed, and then
            ' the reference is always dropped. The API phase below needs no connection.
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then

                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing

            End If
        End Try

        Try
            ' With no stored high-water mark, the start is the lookback limit, formatted with its
            ' UTC offset so that DateTimeOffset.Parse reads it back exactly.
            If String.IsNullOrEmpty(sLastUpdate) Then
                sLastUpdate = DateTimeOffset.Now.AddHours(-1 * m_iDownloadActivityTimer).ToString("yyyy-MM-ddTHH:mm:sszzz")
            Else
                ' A stored value older than the lookback limit is raised to the limit. For
                ' example, a value three days old becomes now minus 16 hours, while a value from
                ' one hour ago is kept. If parsing fails here, it is only logged, and the parse
                ' after this block throws into the outer Catch.
                Try
                    Dim downldtime As DateTimeOffset = DateTimeOffset.Parse(sLastUpdate)
                    Dim dtLimitOffset As DateTimeOffset = DateTimeOffset.Now.AddHours(-1 * m_iDownloadActivityTimer)
                    If dtLimitOffset > downldtime Then

                        sLastUpdate = dtLimitOffset.ToString("yyyy-MM-ddTHH:mm:sszzz")
                    End If
                Catch ex As Exception
                    RaiseLoggedEvent("Error in update activities: " & ex.ToString, LOG_TYPE.DEBUG)
                End Try
            End If

            Dim dtLastUpdate As DateTimeOffset = DateTimeOffset.Parse(sLastUpdate)

            ' The API takes the start as Unix seconds. This value is fixed for the whole run, so
            ' advancing m_sLastDMActivity inside the loop does not move the query window.
            Dim lEpochTime As Long = dtLastUpdate.ToUnixTimeSeconds()

            ' Each page's next_page_token feeds the next request. The loop ends when the token is
            ' missing or empty, or when a page returns Nothing, which also clears the token.
            Do

                Dim sEventsAPIRoute As String = $"events/v1/access?start_time={lEpochTime}&page_size={m_iPageSize}"

                If Not String.IsNullOrEmpty(sIteratorNumber) Then
                    sEventsAPIRoute = sEventsAPIRoute & "&page_token=" & sIteratorNumber
                End If

                Dim jsonData As JObject = GetAPIDataAsObject(sEventsAPIRoute)

                Dim lstActivities As New List(Of BaseData)
                If jsonData IsNot Nothing Then
                    rtn = True
                    Dim jArray As JArray = jsonData("events")
                    sIteratorNumber = NullToString(jsonData("next_page_token"), "")
                    Dim bActivitiesAdded As Boolean = False
                    For Each jobj As JObject In jArray
                        ' Events that map to Nothing are skipped and do not touch the high-water
                        ' mark.
                        Dim act As Ralvaria.Models.ActivityData = MapActivityData(jobj, htUsers, htBadges, dt)
                        If act IsNot Nothing Then
                            lstActivities.Add(act)
                        Else
                            Continue For
                        End If

                        ' The event time is put into the same offset format as the stored mark so
                        ' that the two parse comparably. The mark only ever moves forward, and
                        ' ties do not count as new.
                        Dim downlddate = New DateTimeOffset(act.timestamp)
                        Dim dOffSet As String = downlddate.ToString("yyyy-MM-ddTHH:mm:sszzz")
                        If String.IsNullOrEmpty(m_sLastDMActivity) OrElse DateTimeOffset.Parse(dOffSet) > DateTimeOffset.Parse(m_sLastDMActivity) Then
                            m_sLastDMActivity = dOffSet
                            bActivitiesAdded = True

                        End If
                    Next

                    ' Each page is raised as its own batch, so a failure on a later page does not
                    ' hold back activities already delivered.
                    If rtn AndAlso lstActivities.Count > 0 AndAlso m_bActivitiesFromDM = True Then
                        RaiseActivitiesAdded(lstActivities)
                        RaiseLoggedEvent("Activities Added", LOG_TYPE.INFORMATION)
                    End If

                    ' The advanced mark is written to the settings and announced after every page
                    ' in which it moved, so progress from earlier pages is kept even if a later
                    ' page fails.
                    If bActivitiesAdded Then
                        m_htSettings("dm_last_activity") = m_sLastDMActivity
                        RaiseTableStateChangedFromDataManager("dm_last_activity", m_sLastDMActivity)
                    End If

                    lstActivities.Clear()
                Else
                    RaiseLoggedEvent("Error in get activities from Verkada : Empty Response from API", LOG_TYPE.CRITICAL)
                    sIteratorNumber = ""
                    rtn = False

                End If
            Loop Until String.IsNullOrEmpty(sIteratorNumber)
        Catch ex As Exception
            rtn = False
            RaiseLoggedEvent("Error in get activities from Verkada : " & ex.Message, LOG_TYPE.CRITICAL)
        End Try


        Return rtn
    End Function

    ''' <summary>
    ''' sErr is never written. The route "token" is relative to the https base, and any exception
    ''' from the login, including a JSON parse failure, is reported as False. The renewal timer also
    ''' reaches this method through RenewSession.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim restClient As IRestClient = BuildRestClient()

        Try
            bRet = GetAPIToken("token")
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    'Function to get groups from the API and call the EventHandler to map groups into the database
    Private Function UpdateGroups(ByRef lstGroups As List(Of BaseData)) As Boolean
        ' Access levels become groups. Each door id listed under a level becomes a group-reader
        ' row, linked to its group through a "group_id" dependency.
        Dim bRet As Boolean = True
        Dim lstgroupReader As New List(Of BaseData)
        Dim htDoors As New Hashtable
        Dim jsonBodyObj As JObject
        Try
            ' Maps reader external_id to local id. MapGroupReaders looks doors up here with the
            ' external-id prefix added.
            htDoors = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
            Dim strObjectName = "access_levels"
            jsonBodyObj = GetAPIDataAsObject("/access/v1/door/access_level")
            ' A Nothing response or a missing access_levels key sets bRet to False. That skips
            ' removal detection, but the update events below still fire for whatever was
            ' collected, which in that case is nothing.
            If jsonBodyObj IsNot Nothing AndAlso jsonBodyObj.ContainsKey(strObjectName) Then
                Dim jsonResponseObj As JArray = jsonBodyObj(strObjectName)
                If jsonResponseObj.Count > 0 Then
                    For Each jlevel As JObject In jsonResponseObj
                        Dim data As GroupData = MapGroups(jlevel)
                        If data IsNot Nothing Then
                            lstGroups.Add(data)
                        End If

                        If jlevel.ContainsKey("doors") Then
                            Dim jresp As JArray = jlevel.Item("doors")
                            If jresp.Count > 0 Then
                                For Each dr As String In jresp

                                    Dim dooridEx As String = NullToString(dr, "")
                                    Dim d As GroupReaderData = MapGroupReaders(jlevel, htDoors, dooridEx)

                                    If d IsNot Nothing Then
                                        ' The same group-reader object is both attached to its
                                        ' group and added to the flat list that is raised below.
                                        data.lstDependencies.Add(New BaseDataDependency("group_id", d, ""))

                                        lstgroupReader.Add(d)
                                    End If
                                Next
                            End If
                        End If

                    Next
                End If

            Else

                bRet = False
            End If

            If bRet Then
                ' Removals are computed only after a complete download, against the full lists
                ' collected above. Here they are raised before the updates, which is the reverse
                ' of the order in UpdateDoors.
                Dim lstRemovedGroups As List(Of BaseData) = GetDeletedRecords("groups", lstGroups, True, Nothing)
                If lstRemovedGroups.Count > 0 Then
                    RaiseGroupsRemoved(lstRemovedGroups)
                End If

                Dim lstRemovedGroupReaders As List(Of BaseData) = GetDeletedRecords("groups_readers", lstgroupReader, True, Nothing)

                If lstRemovedGroupReaders.Count > 0 Then
                    RaiseGroupsReadersRemoved(lstRemovedGroupReaders)
                End If
            End If

            If lstGroups.Count > 0 Then RaiseGroupsUpdated(lstGroups)
            If lstgroupReader.Count > 0 Then RaiseGroupsReadersUpdated(lstgroupReader)

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in fetching groups:  " & ex.Message, LOG_TYPE.INFORMATION)
        End Try

        Return bRet

    End Function

    'Function to get doors and readers from the API and call the EventHandler to map them into the database
    Private Function UpdateDoors(lstDoors As List(Of BaseData)) As Boolean
        'doors and readers calls each getStatus, if you have ASCO and Verkada plugins on the the same DB, only one converter service can run, 
        'so one of them always getting "too many live connections. Please terminate one or more services to free up a converter."
        Dim bRet As Boolean = True
        ' Gets a token only when none is held yet, so a run that already logged in does not open
        ' another session.
        Dim iNumDoors As Integer = 0

        Dim jsonBodyObj As JObject
        Dim lstReaders As New List(Of BaseData)
        Dim sErr As String = ""
        Try
            If String.IsNullOrEmpty(m_sAPIToken) Then
                bRet = GetStatus(sErr)
            End If
            If bRet Then
                jsonBodyObj = GetAPIDataAsObject("access/v1/doors")
                If jsonBodyObj IsNot Nothing Then
                    Dim jResp As JArray = jsonBodyObj("doors")
                    If jResp.Count > 0 Then
                        Dim iCountObjects As Integer = jResp.Count
                        iNumDoors += 1
                        ' Each door yields both a door and a reader that share the door's door_id
                        ' as external_id. The reader is tied to the door through the door's
                        ' external_entry_reader_id field.
                        For Each curJSONDoor As JObject In jResp
                            If curJSONDoor IsNot Nothing Then
                                Dim door As DoorData = MapDoors(curJSONDoor)
                                If door IsNot Nothing Then
                                    lstDoors.Add(door)
                                End If

                                Dim reader As ReaderData = MapReaderFromDoor(curJSONDoor)
                                If reader IsNot Nothing Then
                                    lstReaders.Add(reader)
                                End If
                                reader.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id",
                                                                                door,
                                                                                ""))
                            End If
                        Next

                        ' Readers are raised before doors, so readers exist when the doors that
                        ' reference them arrive.
                        If lstReaders.Count > 0 Then
                            RaiseReadersUpdated(lstReaders)
                        End If

                        ' Zone and exit-reader column names are passed to RaiseDoorsUpdated
                        ' together with the doors.
                        Dim strHardwareFields As List(Of String) = New List(Of String) From {"zone_1_id", "zone_2_id", "external_exit_reader_id"}
                        If lstDoors.Count > 0 Then
                            RaiseDoorsUpdated(lstDoors, strHardwareFields)
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Doors and Readers.", LOG_TYPE.CRITICAL)
                    bRet = False
                End If

            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Download Doors and Readers." & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        End Try

        ' Runs only after a successful download. It compares the full door and reader lists from
        ' this call, so an API failure never produces removals.
        If bRet Then
            Dim lstRemovedDoors As List(Of BaseData) = GetDeletedRecords("doors", lstDoors)
            If lstRemovedDoors.Count > 0 Then
                RaiseDoorsRemoved(lstRemovedDoors)
            End If
            Dim lstRemovedReaders As List(Of BaseData) = GetDeletedRecords("readers", lstReaders)
            If lstRemovedReaders.Count > 0 Then
                RaiseReadersRemoved(lstRemovedReaders)
            End If
        End If

        Return bRet

    End Function

    'Functions for synchronizing users, badges and groups

    'Function to get users from the API and call the EventHandler to map users into the database
    Private Function UpdateUsers(Optional bSingleTableSync As Boolean = False) As Boolean
        ' Function Updated for defects 43514 & 43296
        Dim bRet As Boolean = True
        Dim jsonBodyObj As JObject
        Dim lstUsers As New List(Of BaseData)
        Dim lstRemovedUserData As New List(Of BaseData)
        Dim sErr As String = ""
        Try
            If String.IsNullOrEmpty(m_sAPIToken) Then
                bRet = GetStatus(sErr)
            End If
            If bRet Then
                ' The response is expected to hold all users in a single access_members array; no
                ' paging parameters are sent.
                jsonBodyObj = GetAPIDataAsObject($"access/v1/access_users")
                If jsonBodyObj IsNot Nothing AndAlso jsonBodyObj.ContainsKey("access_members") Then
                    Dim jResp As JArray = jsonBodyObj("access_members")
                    If jResp.Count > 0 Then
                        For Each user As JObject In jResp
                            If user IsNot Nothing Then
                                Dim usr As UserData = MapUsers(user)
                                If usr IsNot Nothing Then
                                    lstUsers.Add(usr)
                                End If
                            End If
                        Next

                        If lstUsers.Count > 0 Then
                            RaiseUsersUpdated(lstUsers, Nothing)
                            ' After the update is raised, lstUsers is cleared. Only the external
                            ' ids are copied into a separate list, which is all that removal
                            ' detection is given.
                            For Each user As UserData In lstUsers
                                Dim removedUser As UserData = New UserData
                                removedUser.external_id = user.external_id
                                lstRemovedUserData.Add(removedUser)
                            Next
                            lstUsers.Clear()
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Failed to Download Users.", LOG_TYPE.CRITICAL)
                    bRet = False
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to Download Users. Message- " & ex.Message, LOG_TYPE.CRITICAL)
            bRet = False
        End Try

        ' An empty access_members array still reaches this step, with an empty list.
        If bRet Then
            Dim lstRemovedUsers As List(Of BaseData) = GetDeletedRecords("users", lstRemovedUserData)
            If lstRemovedUsers.Count > 0 Then
                RaiseUsersRemoved(lstRemovedUsers)
            End If
        End If

        Return bRet
    End Function

    'Get Badges and Group_user data
    Private Function UpdateBadgesAndUserGroups() As Boolean

        Dim bRet As Boolean = True
        Dim htUsers As New Hashtable
        Dim htGroups As New Hashtable
        Dim lstBadges As New List(Of BaseData)
        Dim lstGroupUsers As New List(Of BaseData)
        Dim sErr As String = ""

        Dim dbConn As Common.DbConnection = Nothing
        Try

            'Get Uuserid,External_id from Database
            Dim sErrMsg As String = ""
            ' The database phase builds two lookups. The first maps user external_id to local id.
            ' The second maps group external_id to a GroupData whose external_data holds the
            ' comma-joined access-group ids that MapGroups stored.
            dbConn = g_dbConn.CreateDbConnection(sErrMsg)
            dbConn.Open()
            htUsers = GetTableMappingsIntoHashTable("users", "external_id", False, dbConn)

            'get groupid ,external_data from database
            Dim sSQLgroupid As String = "Select external_id, id, external_data FROM groups WHERE external_id Is Not NULL "
            Dim dtGroups As DataTable = g_dbConn.GetDataTableBySQL(sSQLgroupid, dbConn, Nothing)
            If dtGroups IsNot Nothing AndAlso dtGroups.Rows.Count > 0 Then
                For Each dr As DataRow In dtGroups.Rows
                    Dim grp As New GroupData
                    grp.id = NullToInteger(dr("id"))
                    grp.external_data = NullToString(dr("external_data"))
                    grp.external_id = NullToString(dr("external_id"))

                    htGroups(dr.Item("external_id")) = grp
                Next
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get User or Groups mappings: " & ex.Message, LOG_TYPE.CRITICAL)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then

                    dbConn.Close()
                    dbConn.Dispose()
                End If

                dbConn = Nothing
            End If

        End Try

        ' If the mapping load failed, bRet is False and the per-user calls are skipped. The only
        ' exception is when no token was held yet, because then a successful GetStatus sets bRet
        ' back to True.
        Try
            If String.IsNullOrEmpty(m_sAPIToken) Then
                bRet = GetStatus(sErr)
            End If
            If bRet Then
                ' Makes one API request per stored user. Each response supplies both that user's
                ' cards and their access-group memberships.
                For Each kvp As DictionaryEntry In htUsers
                    Dim userIdExternal As String = NullToString(kvp.Key, "")
                    Dim userId As Integer = kvp.Value

                    ' RemoveDMPrefix turns the stored, prefixed external_id back into the user id
                    ' the API expects.
                    Dim jsonBodyObj As JObject = GetAPIDataAsObject($"access/v1/access_users/user?user_id={RemoveDMPrefix(userIdExternal)}")

                    If jsonBodyObj IsNot Nothing AndAlso jsonBodyObj.ContainsKey("cards") Then
                        Dim jCardArray As JArray = jsonBodyObj("cards")
                        If Not String.IsNullOrEmpty(userIdExternal) AndAlso jCardArray.Count > 0 Then
                            Try

                                ' A failure inside one user's card list is logged and skips only
                                ' the rest of that user's cards.
                                For Each jObjectBadge As JObject In jCardArray

                                    Dim bdg As BadgeData = MapBadges(jObjectBadge, userId)
                                    If bdg IsNot Nothing Then
                                        lstBadges.Add(bdg)
                                    End If


                                Next

                            Catch ex As Exception
                                RaiseLoggedEvent("Failed to Get badge for " & userIdExternal & ex.Message, LOG_TYPE.CRITICAL)
                            End Try
                        End If
                    End If

                    If jsonBodyObj IsNot Nothing AndAlso jsonBodyObj.ContainsKey("access_groups") Then

                        Dim jngroupArray As JArray = jsonBodyObj("access_groups")

                        If Not String.IsNullOrEmpty(userIdExternal) AndAlso jngroupArray.Count > 0 Then
                            Try

                                For Each jgroupsObject As JObject In jngroupArray
                                    ' Group membership is resolved through the groups lookup,
                                    ' because the response names access groups, not the access
                                    ' levels stored as groups.
                                    Dim gu As GroupUserData = MapGroupsUsers(jgroupsObject, userIdExternal, userId, htGroups)
                                    If gu IsNot Nothing Then
                                        lstGroupUsers.Add(gu)
                                    End If

                                Next

                            Catch ex As Exception
                                RaiseLoggedEvent("Failed to Get badge for " & userIdExternal & ex.Message, LOG_TYPE.CRITICAL)
                            End Try
                        End If
                    End If

                Next

                ' Badges and memberships for all users are raised once, after the whole loop.
                If lstBadges.Count > 0 Then
                    RaiseBadgesUpdated(lstBadges)
                End If

                If lstGroupUsers.Count > 0 Then
                    RaiseGroupsUsersUpdated(lstGroupUsers)
                End If

            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Badges and UserGroup Data " & ex.Message, LOG_TYPE.CRITICAL)
        End Try

        'Get the Removed records and sent it to DME converter

        If bRet Then
            ' The removal checks use the full lists gathered for every user. The lists are cleared
            ' only when removals were found.
            Dim lstRemovedBadges As List(Of BaseData) = GetDeletedRecords("badges", lstBadges)

            If lstRemovedBadges IsNot Nothing AndAlso lstRemovedBadges.Count > 0 Then

                RaiseBadgesRemoved(lstRemovedBadges)
                lstBadges.Clear()

            End If

            Dim lstRemovedGroupUsers As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupUsers)
            If lstRemovedGroupUsers IsNot Nothing AndAlso lstRemovedGroupUsers.Count > 0 Then

                RaiseGroupsUsersRemoved(lstRemovedGroupUsers)
                lstGroupUsers.Clear()

            End If

        End If

        Return bRet

    End Function


    'Get Pictures for each user and send to DMe converter
    Private Function UpdatePictures() As Boolean

        Dim bRet As Boolean = True
        Dim lstRemovedPictures As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim dt As DataTable = Nothing

        Try
            'Query to get external_id from Database (External_Id is updated as Part of Users Sync API) 
            Dim sSQL As String = "Select external_id, id, external_data_2 FROM users WHERE ISNULL(external_data_2,'') =" & "'true' "
            Dim sErr As String = ""
            dt = g_dbConn.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get user Mapping " & ex.Message, LOG_TYPE.CRITICAL)
        End Try

        ' A failed query leaves dt as Nothing, so the loop is skipped. Removal detection is also
        ' skipped, because bRet is already False.
        Try
            Dim iProcessed As Integer = 0
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim usrIdEx As String = NullToString(dr("external_id"), "")


                    If Not String.IsNullOrEmpty(usrIdEx) Then
                        iProcessed += 1

                        RaiseLoggedEvent("Downloading picture " & iProcessed.ToString & "/" & dt.Rows.Count.ToString, LOG_TYPE.DEBUG)
                        Try
                            ' Photos are downloaded one user at a time with original=false. Any
                            ' exception for one user is caught below, so the loop moves on to the
                            ' next user.
                            Dim bytepict As Byte() = GetPictureData("/access/v1/access_users/user/profile_photo?user_id=" & RemoveDMPrefix(usrIdEx) & "&original=false")

                            Dim pict As PictureData = MapPicture(bytepict, CStr(dr("id")), CStr(dr("external_id")))
                            If pict IsNot Nothing Then
                                lstPictures.Add(pict)

                                ' Only the external id is kept for removal detection. Users whose
                                ' download failed are therefore absent from that list.
                                Dim data As New PictureData
                                data.external_id = pict.external_id

                                lstRemovedPictures.Add(data)
                            Else
                                RaiseLoggedEvent("Requested picture not found", LOG_TYPE.DEBUG)
                            End If
                        Catch ex As Exception

                            RaiseLoggedEvent("Failed to Get Picture for " & usrIdEx & ex.Message, LOG_TYPE.CRITICAL)
                        End Try

                        ' Pictures are flushed in batches of m_iPicturesPerUpdate. With 250 photos
                        ' and a batch size of 100, batches go out after the 100th and 200th
                        ' photos, and the last 50 go out after the loop.
                        If lstPictures.Count >= m_iPicturesPerUpdate Then
                            RaisePicturesUpdated(lstPictures)
                            lstPictures.Clear()
                        End If
                    End If

                Next
                If lstPictures.Count > 0 Then
                    RaisePicturesUpdated(lstPictures)
                    lstPictures.Clear()
                End If
            End If
        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Failed to Get Pictures Data " & ex.Message, LOG_TYPE.CRITICAL)
        End Try

        ' Sends a partial batch that is left over when an exception stopped the loop before its
        ' final flush.
        If (lstPictures.Count > 0) Then
            RaisePicturesUpdated(lstPictures)
            lstPictures.Clear()
        End If

        If bRet Then
            'GetDeleletedrecords

            Dim lstRemovedsPicts As List(Of BaseData) = GetDeletedRecords("pictures", lstRemovedPictures)
            'Sentit to DME
            If lstRemovedsPicts IsNot Nothing AndAlso lstRemovedsPicts.Count > 0 Then

                RaisePicturesRemoved(lstRemovedsPicts)
            End If
        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Stores access_level_id as the external id and joins the level's access_groups ids with
    ''' commas into external_data, so ["a","b"] becomes "a,b". MapGroupsUsers splits that string
    ''' back apart. An empty or missing array leaves external_data unset.
    ''' </summary>
    Private Function MapGroups(groupJsonObject As JObject) As BaseData

        Dim grp As New GroupData
        Dim data As BaseData

        If groupJsonObject IsNot Nothing Then
            grp.name = groupJsonObject("name")
            grp.external_id = groupJsonObject("access_level_id")

            Dim strExternal_data As String = ""
            If groupJsonObject.ContainsKey("access_groups") Then 'Access groups contains the Id of the groups
                Dim jaDoors As JArray = groupJsonObject("access_groups")
                If jaDoors IsNot Nothing AndAlso jaDoors.Count > 0 Then
                    strExternal_data = String.Join(",", jaDoors.Select(Function(x) x.ToString()))
                End If

                If Not String.IsNullOrEmpty(strExternal_data) Then
                    grp.external_data = strExternal_data
                End If

            End If
            data = grp
        Else
            data = Nothing
        End If

        Return data
    End Function

    ''' <summary>
    ''' The external id joins the level and door ids, so level L1 with door D9 gives "L1_D9". The
    ''' reader id comes from the readers lookup with the prefix added, and CInt of a missing entry
    ''' gives 0.
    ''' </summary>
    Private Function MapGroupReaders(groupJsonObject As JObject, htDoors As Hashtable, dooridEx As String) As BaseData

        Dim g As New GroupReaderData
        Dim data As BaseData

        If groupJsonObject IsNot Nothing Then

            g.external_id = NullToString(groupJsonObject("access_level_id"), "") & "_" & dooridEx
            'get reader id from intid from hashtable
            g.reader_id = CInt(htDoors(GetExternalIDPrefix() & dooridEx))
            data = g

        Else

            data = Nothing
        End If
        Return data
    End Function

    ''' <summary>
    ''' The door's external id is its door_id, and acu_id is kept in external_data.
    ''' </summary>
    Private Function MapDoors(doorJsonObject As JObject) As BaseData
        Dim door As New DoorData

        If doorJsonObject IsNot Nothing Then
            door.name = CStr(doorJsonObject("name"))
            door.external_id = doorJsonObject("door_id")
            door.external_data = doorJsonObject("acu_id")
        Else
            door = Nothing
        End If
        Return door
    End Function

    ''' <summary>
    ''' The reader reuses the door's door_id as its external id, and its name is "rdr_" followed by
    ''' acu_name, so "Lobby" gives "rdr_Lobby".
    ''' </summary>
    Public Function MapReaderFromDoor(jsonObject As JObject) As ReaderData
        Dim reader As New ReaderData
        Dim rdrExternal As String
        Dim rdrName As String
        If jsonObject IsNot Nothing Then
            rdrExternal = CStr(jsonObject("door_id"))
            rdrName = CStr(jsonObject("acu_name"))
            reader.external_id = rdrExternal
            reader.name = "rdr_" & rdrName

        Else
            reader = Nothing
        End If
        Return reader

    End Function

    ''' <summary>
    ''' full_name is split on single spaces. "Ana Maria Lopez" gives first name "Ana" and last name
    ''' "Lopez" and drops the middle part. A single word becomes only the last name, and a trailing
    ''' space gives an empty last name.
    ''' </summary>
    Private Function MapUsers(userJsonObject As JObject) As BaseData

        Dim userData As New UserData
        Dim data As BaseData

        If userJsonObject IsNot Nothing Then

            Dim FullName As String = NullToString(userJsonObject.Item("full_name"), "") ' returns full_name
            Dim getArray As String() = FullName.Split({" "c})

            If getArray.Count > 0 Then
                If getArray.Count > 1 Then
                    userData.first_name = getArray(0)
                    userData.last_name = getArray(getArray.Length - 1)
                Else
                    userData.last_name = getArray(0)
                End If

            End If

            Dim dataSourceTypePrefix = GetExternalIDPrefix()

            ' The prefix makes this match the lookups that add GetExternalIDPrefix and the calls
            ' that strip it with RemoveDMPrefix.
            userData.external_id = dataSourceTypePrefix & NullToString(userJsonObject.Item("user_id")) 'returns Access_user_id
            userData.email = NullToString(userJsonObject.Item("email"))
            userData.employee_no = NullToString(userJsonObject.Item("employee_id"))

            If userJsonObject.ContainsKey("has_profile_photo") Then
                Dim hasProfilePhoto As Boolean = userJsonObject.Item("has_profile_photo")
                ' Lower-cased because UpdatePictures selects on the exact string 'true', while
                ' Boolean.ToString gives "True".
                userData.external_data_2 = hasProfilePhoto.ToString.ToLower()
            End If
            data = userData
        Else
            data = Nothing
        End If

        Return data
    End Function

    ''' <summary>
    ''' userId arrives as a String and is converted back with CInt. card_id is the external id, and
    ''' any active value that NullToBoolean reads as False marks the badge "Invalid".
    ''' </summary>
    Private Function MapBadges(badgeJsonObject As JObject, userId As String) As BaseData

        Dim badgeData As New BadgeData
        Dim data As BaseData

        If badgeJsonObject IsNot Nothing Then

            badgeData.user_id = CInt(userId)
            badgeData.badge_no = NullToString(badgeJsonObject("card_number"))
            badgeData.facility_code = NullToString(badgeJsonObject("facility_code"))
            badgeData.external_id = NullToString(badgeJsonObject("card_id"))
            If NullToBoolean(badgeJsonObject("active")) = False Then
                badgeData.invalid = "Invalid"
            Else
                badgeData.invalid = ""
            End If
            badgeData.external_data = NullToString(badgeJsonObject("Standard 26-bit Wiegand"), "")
            data = badgeData
        Else
            data = Nothing
        End If

        Return data
    End Function

    Private Function MapGroupsUsers(groupJsonObject As JObject, userIdExternal As String, userId As Integer, htgroups As Hashtable) As BaseData
        Dim groupUser As New GroupUserData
        Dim data As BaseData

        If groupJsonObject IsNot Nothing Then
            ' The first group whose comma-split external_data contains the access group id
            ' supplies group_id. Hashtable value order is unspecified, so an id listed under
            ' several groups may match any of them. With no match, group_id keeps its default.
            If groupJsonObject.ContainsKey("group_id") Then ' group contains the accessuser_id
                Dim accessGroupID As String = NullToString(groupJsonObject("group_id"), "") 'Access_grp_id
                groupUser.user_id = userId
                For Each group As GroupData In htgroups.Values
                    Dim allgroups As String() = group.external_data.Split(",")   'External_data contains list of Id
                    If allgroups.Contains(accessGroupID) Then
                        groupUser.group_id = group.id
                        Exit For

                    End If
                Next
                ' The external id joins the local ids, so group 7 and user 42 give "7_42". This
                ' key stays stable across runs for removal detection.
                groupUser.external_id = groupUser.group_id & "_" & groupUser.user_id
            Else
                groupUser = Nothing

            End If
            data = groupUser
        Else
            data = Nothing
        End If


        Return data
    End Function

    Private Function MapPicture(pictureBytes() As Byte, userId As String, userExternalId As String) As BaseData
        Dim data As BaseData
        Dim picture As New PictureData
        ' A zero-length array maps to Nothing, and the caller logs that the picture was not found.
        If pictureBytes.Count > 0 Then
            picture.user_id = userId
            picture.picture = pictureBytes
            picture.external_id = userExternalId
            data = picture
        Else
            data = Nothing
        End If

        Return data
    End Function

    Public Function MapActivityData(jsonObject As JObject, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable) As BaseData
        Dim data As ActivityData = Nothing

        Try

            ' The ids default to "-1" as strings, and facilityCode defaults to -1. Those values
            ' stay in place when the event lacks the matching keys.
            Dim entityId As String = -1
            Dim entityName As String = ""
            Dim userName As String = ""
            Dim userID As String = -1
            Dim badge_no As String = ""
            Dim facilityCode As Integer = -1
            Dim bAccepted As Boolean = False

            Dim eventNotes As String = ""
            If Not (jsonObject Is Nothing) Then
                Dim jsonEventInfoObject As JObject = Nothing
                If jsonObject.ContainsKey("event_info") Then
                    jsonEventInfoObject = CType(jsonObject("event_info"), JObject)
                    If Not (jsonEventInfoObject Is Nothing) Then
                        If jsonEventInfoObject.ContainsKey("entityId") Then
                            entityId = NullToString(jsonEventInfoObject("entityId"), "")
                        End If
                        If jsonEventInfoObject.ContainsKey("entityName") Then
                            entityName = NullToString(jsonEventInfoObject("entityName"), "")
                        End If
                        If jsonEventInfoObject.ContainsKey("userId") Then
                            userID = NullToString(jsonEventInfoObject("userId"), "")
                        End If
                        If jsonEventInfoObject.ContainsKey("accepted") Then
                            bAccepted = NullToBoolean(jsonEventInfoObject("accepted"))
                        End If
                        If jsonEventInfoObject.ContainsKey("userName") Then
                            userName = NullToString(jsonEventInfoObject("userName"), "")
                        End If
                        If jsonEventInfoObject.ContainsKey("inputValue") Then
                            ' Splits inputValue as "facility|card", so "35|12345" gives facility
                            ' 35 and badge "12345". A value without a pipe gives only the badge
                            ' number and leaves facility -1.
                            Dim arrInputValue = NullToString(jsonEventInfoObject("inputValue"), "").Split("|"c)
                            If arrInputValue IsNot Nothing AndAlso arrInputValue.Count > 1 Then
                                badge_no = arrInputValue(1)
                                facilityCode = CInt(arrInputValue(0))
                            Else
                                badge_no = arrInputValue(0)
                            End If

                        End If

                    End If
                End If
                If jsonObject.ContainsKey("event_type") Then
                    eventNotes = CStr(jsonObject("event_type"))
                End If
                data = New BadgeActivityData

                Dim user As UserData
                If htUsers IsNot Nothing Then
                    ' The event's userId is looked up with the prefix added, because stored user
                    ' external ids carry that prefix.
                    If htUsers.ContainsKey(GetExternalIDPrefix() & userID) Then
                        user = New UserData
                        user = DirectCast(htUsers(GetExternalIDPrefix() & userID), UserData)
                        If user IsNot Nothing Then
                            data.user_id = user.id
                            data.user_name = userName
                        End If
                    End If
                End If

                ' The exit reader is searched first, and for it the start and end zones are taken
                ' as zone_2 then zone_1. The entry-reader search below takes them in the opposite
                ' order. Single quotes are doubled so the DataTable filter stays valid.
                If dtReaders IsNot Nothing Then
                    'Find row by exit reader external id
                    Dim sFilter As String = "exitReader = '" & (GetExternalIDPrefix() & entityId).Replace("'", "''") & "'"
                    Dim dRows As DataRow() = dtReaders.Select(sFilter)
                    If dRows.Length > 0 Then
                        data.reader_id = NullToInteger(dRows(0).Item("exitReaderId"), -1)
                        data.reader_name = NullToString(dRows(0).Item("exitReaderName"), "")
                        data.door_id = NullToInteger(dRows(0).Item("doorId"), -1)
                        data.zone_start_id = NullToInteger(dRows(0).Item("zone_2_id"), -1)
                        data.zone_end_id = NullToInteger(dRows(0).Item("zone_1_id"), -1)
                        data.zone_start_name = NullToString(dRows(0).Item("zone_2_name"), "")
                        data.zone_end_name = NullToString(dRows(0).Item("zone_1_name"), "")
                    Else
                        'const sSQLReadersXPE select also the readers which is not exit reader of a door
                        ' find the respective entry reader in DB
                        sFilter = "entryReader = '" & (GetExternalIDPrefix() & entityId).Replace("'", "''") & "'"
                        dRows = dtReaders.Select(sFilter)
                        If dRows.Length > 0 Then
                            data.reader_id = NullToInteger(dRows(0).Item("entryReaderId"), -1)
                            data.reader_name = NullToString(dRows(0).Item("entryReaderName"), "")
                            data.door_id = NullToInteger(dRows(0).Item("doorId"), -1)
                            data.zone_start_id = NullToInteger(dRows(0).Item("zone_1_id"), -1)
                            data.zone_end_id = NullToInteger(dRows(0).Item("zone_2_id"), -1)
                            data.zone_start_name = NullToString(dRows(0).Item("zone_1_name"), "")
                            data.zone_end_name = NullToString(dRows(0).Item("zone_2_name"), "")
                        End If
                    End If
                Else
                    RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.INFORMATION)
                End If

                ' Scans every badge for a matching number and facility code. A plain input value
                ' with no facility therefore only matches a badge whose facility_code is -1.
                If data.badge_id < 1 Then
                    For Each bdg As BadgeData In htBadges.Values
                        If bdg.badge_no = badge_no And bdg.facility_code = facilityCode Then
                            data.badge_no = badge_no
                            data.badge_id = bdg.id
                            Exit For
                        End If
                    Next
                End If

                data.notes = eventNotes

                Dim dtDateTime As DateTime? = CType(jsonObject("timestamp"), DateTime?)
                If dtDateTime.HasValue Then
                    Dim dTime As Date = NullToDate(dtDateTime)

                    data.timestamp = dTime

                End If

                ' Built from the user id, the timestamp ticks and the entity id, so the same event
                ' downloaded again in an overlapping window gets the same key.
                data.external_id = userID & "_" & data.timestamp.Ticks & "_" & entityId

                If bAccepted Then
                    data.entry_granted = True
                Else
                    data.entry_granted = False
                End If
            Else
                data = Nothing
            End If

        Catch ex As Exception
            ' Any exception is logged, and data is returned as it stood at that point, which may
            ' be Nothing or partly filled.
            RaiseLoggedEvent("Error in parsing events " & ex.Message, LOG_TYPE.CRITICAL)
        End Try
        Return data
    End Function

    Private Function BuildBaseAPIRoute() As String
        Return "https://" & m_sServer
    End Function

    ''' <summary>
    ''' A new client is built for every request. Construction errors are logged and give Nothing.
    ''' </summary>
    Private Function BuildRestClient() As IRestClient
        Try
            Return New RestClient(BuildBaseAPIRoute())
        Catch
            RaiseLoggedEvent("Error in BuildestClient", LOG_TYPE.CRITICAL)
            Return Nothing
        End Try
    End Function

    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Timer callback. A fresh login replaces m_sAPIToken, and since the timer already exists no
    ''' new one is started.
    ''' </summary>
    Private Function RenewSession() As Boolean
        Dim status = ""
        Return GetStatus(status)
    End Function

    ''' <summary>
    ''' POSTs to the route with the user agent and API key headers. On success it stores the
    ''' returned token and starts the renewal timer the first time. A non-success is logged and
    ''' gives False, while a body that fails to parse throws to the caller.
    ''' </summary>
    Private Function GetAPIToken(sAPIRoute As String) As Boolean
        Dim bRet As Boolean = False
        Dim sw As New Stopwatch
        sw.Start()
        Dim restClient As RestClient = BuildRestClient()


        Dim request As New RestRequest(sAPIRoute, Method.POST)
        Dim USER_AGENT As String = "User-Agent"
        Dim APIKEY As String = "x-api-key"
        request.AddHeader(USER_AGENT, m_sUserAgent)
        request.AddHeader(APIKEY, m_sAPILegacyKey)

        If (m_bOverlyVerboseAPIData) Then
            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If

        Dim response As RestResponse = restClient.Execute(request)


        If response.IsSuccessful Then
            Dim jsonBody As String = response.Content
            bRet = True
            Dim jsonOBj As JObject = JObject.Parse(jsonBody)
            If jsonOBj IsNot Nothing Then
                If jsonOBj.ContainsKey("token") Then
                    m_sAPIToken = NullToString(jsonOBj("token"), "")
                End If

            End If
            If m_bOverlyVerboseAPIData = True Then
                RaiseLoggedEvent("Logged in (" & sw.ElapsedMilliseconds & "ms)", LOG_TYPE.DEBUG)
            End If
            If tmr_APISessionRenew Is Nothing AndAlso m_timeoutSession > 0 Then
                ' The timeout is converted from minutes to milliseconds and divided by 3. For 30
                ' minutes that is 1,800,000 / 3 = 600,000 ms, used both as the first delay and as
                ' the period.
                Dim time As Integer = (m_timeoutSession * 60 * 1000) / 3 ' Heartbeat every 1/3 the timeout
                tmr_APISessionRenew = New Threading.Timer(Sub(o) RenewSession(), Nothing, time, time)
            End If

        Else
            Dim errorString As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                errorString &= vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                errorString &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If

            RaiseLoggedEvent(errorString, LOG_TYPE.CRITICAL)
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Optional paging is sent as pgsize and offset headers, and only when they are positive. The
    ''' PublicKey header is sent instead of the session token. A non-success gives Nothing, and
    ''' parse errors propagate.
    ''' </summary>
    Private Function GetAPIDataAsArray(sAPIRoute As String, Optional pagesize As Integer = 0, Optional offset As Integer = 0) As JArray
        Console.WriteLine("sAPIRoute: " + sAPIRoute)
        Dim rtn As JArray
        Dim sw As New Stopwatch
        sw.Start()
        Dim restClient As RestClient = BuildRestClient()

        'Apparently this is necessary, but I have no idea why ....
        If m_bIgnoreSSLErrors Then
            restClient.RemoteCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) IgnoreSSL()
        End If
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
        request.AddHeader("PublicKey", m_sAPILegacyKey)
        request.AddHeader("Accept", "Application/json")
        If pagesize > 0 Then
            request.AddHeader("pgsize", pagesize)
        End If
        If offset > 0 Then
            request.AddHeader("offset", offset)
        End If

        If m_bOverlyVerboseAPIData Then

            RaiseLoggedEvent("API Query for " & sAPIRoute, LOG_TYPE.DEBUG)
        End If

        Dim response As RestResponse = restClient.Execute(request)


        If response.IsSuccessful Then

            Dim jsonBody As String = response.Content
            If m_bOverlyVerboseAPIData = True Then
                RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
            rtn = JArray.Parse(jsonBody)
        Else
            Dim errorString As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                errorString &= vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                errorString &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If

            RaiseLoggedEvent(errorString, LOG_TYPE.CRITICAL)
            rtn = Nothing
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Authenticates with the session token header. A non-success response is logged and gives
    ''' Nothing, which callers treat as a failed download. A body that is not a JSON object throws
    ''' into the caller's Catch.
    ''' </summary>
    Private Function GetAPIDataAsObject(sAPIRoute As String) As JObject
        Console.WriteLine("sAPIRoute: " + sAPIRoute)
        Dim rtn As JObject
        Dim sw As New Stopwatch
        sw.Start()
        Dim restClient As RestClient = BuildRestClient()
        Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
        request.AddHeader("accept", "application/json")
        request.AddHeader("x-verkada-auth", m_sAPIToken)


        Dim response As RestResponse = restClient.Execute(request)
        If response.IsSuccessful Then
            If m_bOverlyVerboseAPIData = True Then
                RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & response.Content, LOG_TYPE.DEBUG)
            End If
            Dim jsonBody As String = response.Content
            rtn = JObject.Parse(jsonBody)
        Else
            Dim errorString As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                errorString &= vbCrLf & response.ErrorMessage
            End If
            If response.ErrorException IsNot Nothing Then
                errorString &= vbCrLf & GetExceptionText(response.ErrorException, 25)
            End If

            RaiseLoggedEvent(errorString, LOG_TYPE.CRITICAL)
            rtn = Nothing
        End If

        Return rtn
    End Function

    ''' <summary>
    ''' Returns the raw response bytes, or Nothing after logging any failure. Every exception is
    ''' caught here, so UpdatePictures only ever sees a result.
    ''' </summary>
    Private Function GetPictureData(sAPIRoute As String) As Byte()
        Try
            Console.WriteLine("sAPIRoute: " + sAPIRoute)
            Dim sw As New Stopwatch
            sw.Start()
            Dim restClient As RestClient = BuildRestClient()

            Dim request As RestRequest = New RestRequest(sAPIRoute, Method.GET)
            request.AddHeader("accept", "application/json")
            request.AddHeader("x-verkada-auth", m_sAPIToken)

            Dim response As RestResponse = restClient.Execute(request)

            If response.IsSuccessful And response.RawBytes IsNot Nothing Then
                Return response.RawBytes
            Else
                Dim errorString As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    errorString &= vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    errorString &= vbCrLf & GetExceptionText(response.ErrorException, 25)
                End If

                RaiseLoggedEvent(errorString, LOG_TYPE.CRITICAL)
                Return Nothing
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in calling Picture API", LOG_TYPE.CRITICAL)
        End Try
        Return Nothing
    End Function

End Class
