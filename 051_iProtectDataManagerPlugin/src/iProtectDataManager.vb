' Synchronizes a remote access-control server into the local database by sending SQL text wrapped
' in XML to its xmlsql endpoint and mapping the XML replies into model objects, which are raised
' as update and removal events. XMLSQLQuery is the only path for remote reads: it uses one
' cookie-keeping RestSharp client, logs in through the form-login endpoint when the server answers
' with HTML, retries once, and turns the ROW elements into a DataTable. Each Update* method
' fetches one remote table, maps the rows through its Map* function, raises the models, then
' passes the full fetched list to GetDeletedRecords and raises whatever that returns as removals.
' Order matters because mappers turn remote ids into local ids through maps reloaded after each
' earlier upsert, and UpdateSingleTable keeps those maps and lists in static locals between calls.
' Activities and occupancy run on their own paths, parsing transaction text and per-zone key
' positions against local readers, badges and users.
Imports System.IO
Imports System.Net
Imports System.Data.Common
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports RestSharp

Public Class iProtectDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Base address of the remote API; request paths such as xmlsql and j_security_check are
    ''' relative to it. SetSettings falls back to a built-in demo address when the setting is
    ''' absent, and GetRestClientWithCookies reads it only when it first builds the client.
    ''' </summary>
    Private m_sIPAddress As String = ""
    ''' <summary>
    ''' Credentials that LoginToIProtectAPI posts as j_username and j_password; SetSettings leaves
    ''' them empty when the settings lack them.
    ''' </summary>
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' Rows per page for paged XMLSQLQuery calls, sent as OFFSET page*size LIMIT size; SetSettings
    ''' sets 5 when the setting is absent. UpdateUsers stops paging on an empty page, and
    ''' UpdateBadges stops on a page shorter than this value.
    ''' </summary>
    Private m_iPageSize As Integer = 0
    ''' <summary>
    ''' Highest activity id known to this manager. It is loaded from the "last_activity" entry of
    ''' m_htSettings, and GetActivitiesFromDM writes it back there and raises a table-state event
    ''' when it sees a greater id.
    ''' </summary>
    Private m_iLastActivityID As Integer = 0

    ''' <summary>
    ''' One row per live door, with the external ids, local ids and names of its entry and exit
    ''' readers, plus both zones' ids and names. The left joins keep doors that lack a reader; those
    ''' columns are null. MapActivityData filters this table on exitReaderId and then on entryReaderId.
    ''' </summary>
    Private Const sSQLReadersXPE As String = "select r_exit.external_id as exitReader, r_exit.id as exitReaderId,r_exit.name as exitReaderName," & vbCrLf &
        "      r_entry.external_id as entryReader,r_entry.id as entryReaderId,r_entry.name as entryReaderName," & vbCrLf &
        "      d.id as doorId,d.zone_1_id,d.zone_2_id,(select name from zones where id = d.zone_1_id) as zone_1_name," & vbCrLf &
        "     (select name from zones where id = d.zone_2_id) as zone_2_name from doors d" & vbCrLf &
        "     left join readers r_entry on r_entry.id= d.external_entry_reader_id and r_entry.external_id is not null and r_entry.deleted_at is null" & vbCrLf &
        "     left join readers r_exit on d.external_exit_reader_id = r_exit.id and r_exit.external_id is not null and r_exit.deleted_at is null where d.deleted_at is null"

    Private Const VERSION_SQL As String = "select VERSION from IEDATA"    'Front end Configuration database

    ''' <summary>
    ''' Request body for GetStatus: the configuration database's version query. A readable reply
    ''' shows that login and the xmlsql endpoint both work, and the version text is handed back
    ''' through sErr.
    ''' </summary>
    Private Const GetVersionXML As String = "<?xml version=""1.0"" encoding=""UTF-8""?> " & vbCrLf &
      "<query> " & vbCrLf &
        "<sql> select VERSION from IEDATA" & vbCrLf &
        " " & vbCrLf &
        "</sql> " & vbCrLf &
        "</query> "

    Private Class query

        Public sql As String


    End Class


    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.IPROTECT
    End Function

    ''' <summary>
    ''' Copies connection settings out of the hashtable, giving defaults for missing keys; a Nothing
    ''' table leaves every field as it was.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As Ralvaria.Utilities.cDb)
        If Not ht Is Nothing Then
            MyBase.SetSettings(ht, dbConn)

            If ht.Contains("ip_address") Then
                m_sIPAddress = CType(ht.Item("ip_address"), String)
            Else
                m_sIPAddress = "https://iprotect-demo.example/Webcontrols"
            End If

            If ht.Contains("username") Then
                m_sUserName = CType(ht.Item("username"), String)
            Else
                m_sUserName = ""
            End If

            If ht.Contains("password") Then
                m_sPassword = CType(ht.Item("password"), String)
            Else
                m_sPassword = ""
            End If
            If ht.Contains("pagesize") Then
                ' CType turns a stored string such as "20" into 20; a non-numeric value throws
                ' InvalidCastException out of SetSettings.
                m_iPageSize = CType(ht.Item("pagesize"), Integer)
            Else
                m_iPageSize = 5
            End If
            ' The last activity id is read from m_htSettings rather than from ht, and it changes
            ' only when the key exists, so otherwise the previous value is kept.
            If m_htSettings.ContainsKey("last_activity") Then
                m_iLastActivityID = CType(m_htSettings("last_activity"), Integer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hands m_htSettings and the shared database connection to the setup form and returns that
    ''' form's dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim frm As New frmiProtectDataManager
        Return frm.ShowiProtectDataSetup(m_htSettings, Me.g_dbConn)
    End Function

    ''' <summary>
    ''' Wraps GetActivitiesFromDM between begin and finish log lines and returns True whatever that
    ''' call returns, so a failed fetch shows only in the log.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        Me.RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        GetActivitiesFromDM(m_sLastDMActivity)
        Me.RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        Return True

    End Function

    ''' <summary>
    ''' Pulls granted transactions from the remote TRANSVIEW, builds in-memory lookups from the
    ''' local badges, badge types, readers and doors, maps each transaction through MapActivityData
    ''' and raises the mapped activities in one event. Returns False when the remote query fails or
    ''' any step throws; activities are then not raised.
    ''' </summary>
    Public Function GetActivitiesFromDM(sLastUpdate As String) As Boolean


        Dim bSuccess = True
        Dim sErr As String = ""

        Dim iNumRows As Integer = m_iPageSize + 1
        Dim lsColumns As New List(Of String)({"TRANSID", "TEXT", "TRANSTYPE", "TIME"})
        Dim lstActivities As New List(Of BaseData)
        Dim iLastIdFromDM As Integer = -1

        Dim conn As DbConnection = Nothing

        Try

            ' One unpaged request reads every TRANSVIEW row whose TRANSTYPE is 1 or 2. Nothing
            ' here means the request or the login failed, and sErr holds the reason.
            Dim dtActivities As DataTable = Me.XMLSQLQuery(lsColumns, "TRANSVIEW", Nothing, sErr, "TRANSTYPE IN (1,2)")


            If Not dtActivities Is Nothing Then


                bSuccess = True

                If dtActivities.Rows.Count > 0 Then

                    'Map Badge Numbers to User Ids
                    Dim htBadgeNames As New Hashtable()

                    ' One local connection serves the three lookups below. It is closed before the
                    ' mapping loop because MapActivityData reads only the in-memory tables built
                    ' here.
                    conn = Me.g_dbConn.CreateDbConnection("")
                    conn.Open()
                    ' Badge types and readers are keyed by name, not external_id, because the
                    ' transaction text carries names; MapActivityData looks up the strings it
                    ' parses out of that text.
                    Dim htBadgeTypes As Hashtable = Me.GetTableMappingsIntoHashTable("badge_types", "name", False, conn, Nothing)
                    Dim htReaders As Hashtable = Me.GetTableMappingsIntoHashTable("readers", "name", False, conn, Nothing)


                    ' Only badges that came from the remote system (external_id set) take part.
                    ' The map is keyed by badge number, the value the transaction text shows, and
                    ' a later row with the same badge number replaces the earlier one.
                    Dim sBadgesSql As String = "SELECT external_id,id, badge_no, badge_type_id, user_id " & vbCrLf &
                    "        FROM badges " & vbCrLf &
                    "        WHERE external_id IS NOT NULL "
                    Dim dt As DataTable = Me.g_dbConn.GetDataTableBySQL(sBadgesSql, conn, Nothing, "")

                    If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim ba As New BadgeData
                            ba.id = dr("id")
                            ba.badge_no = dr("badge_no")
                            ba.badge_type_id = dr("badge_type_id")
                            ba.user_id = dr("user_id")
                            htBadgeNames(dr("badge_no")) = ba
                        Next
                    End If

                    ' The door table from sSQLReadersXPE is loaded once and filtered per activity
                    ' by reader id, so each transaction costs no further queries.
                    Dim dtReaders As DataTable = Me.g_dbConn.GetDataTableBySQL(sSQLReadersXPE, conn, Nothing, "")

                    If Not conn Is Nothing Then
                        If conn.State = ConnectionState.Open Then
                            conn.Close()
                            conn.Dispose()
                        End If
                        conn = Nothing
                    End If

                    ' A row whose mapping fails comes back as Nothing and is dropped, so one
                    ' unreadable transaction does not stop the rest.
                    For Each dr As DataRow In dtActivities.Rows
                        Dim ba As BaseData = Me.MapActivityData(dr, htBadgeTypes, htBadgeNames, htReaders, dtReaders)
                        If Not ba Is Nothing Then
                            lstActivities.Add(ba)
                        End If
                    Next
                End If
            Else
                bSuccess = False

            End If

        Catch ex As Exception
            bSuccess = False
            Me.RaiseLoggedEvent("Error in Pacom UpdateActivities:" & ex.Message, LOG_TYPE.ERROR)
        Finally
            ' Closes the connection when an exception left it open before the early close above
            ' ran.
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        ' Activities are raised only when the fetch and lookups succeeded and at least one row
        ' mapped.
        If bSuccess AndAlso lstActivities.Count > 0 Then
            Me.RaiseActivitiesAdded(lstActivities)
            Me.RaiseLoggedEvent("Activities Added", LOG_TYPE.VERBOSE)

            If iLastIdFromDM > m_iLastActivityID Then
                m_iLastActivityID = iLastIdFromDM

                m_htSettings("last_activity") = m_iLastActivityID
                Me.RaiseTableStateChangedFromDataManager("last_activity", m_iLastActivityID)
            End If

        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Turns one TRANSVIEW row into a BadgeActivityData. The TEXT column is split into
    ''' comma-separated fields whose prefixes name the reader, card number, person and card type;
    ''' these are resolved against the lookups built by GetActivitiesFromDM to fill badge, user,
    ''' reader, door and zone movement. Returns Nothing for a Nothing row or when any lookup throws.
    ''' </summary>
    Private Function MapActivityData(dr As DataRow, htBadgeTypes As Hashtable, htBadges As Hashtable, htReaders As Hashtable, dtReaders As DataTable) As BaseData

        Dim bdActivity As ActivityData = Nothing
        Dim sExternalID As String = ""
        Dim sActivityType = ""
        Dim sNotes As String = ""
        Dim iReader As Integer = -1
        Dim dtTimestamp As DateTime = Nothing

        Dim sExitCardReader As String = Nothing
        Dim sUser As String = Nothing
        Dim sBadgeNumber As String = Nothing
        Dim sAuthType As String = Nothing

        If Not dr Is Nothing Then
            sExternalID = NullToString(dr("TRANSID"), "")
            sNotes = NullToString(dr("TEXT"), "")
            sActivityType = NullToString(dr("TRANSTYPE"), "")
            ' The remote time is taken as local time and stored in UTC.
            dtTimestamp = NullToDate(dr("TIME")).ToUniversalTime()

            ' When the second field holds this marker, parsing starts at the third field, so the
            ' first two fields are ignored.
            Dim sNoMatchPattern As String = "#No where match#"

            Dim iSkippedFields = 0
            Dim iWithinPattern = 0
            ' Example trace: TEXT "Granted=> Reader: Gate, Card: 1234, Person: Smith" splits into
            ' three fields; the arrow step below turns the first into "Reader: Gate", and the loop
            ' then sets reader "Gate", badge number "1234" and user "Smith". Text without ", "
            ' yields one field and no values.
            Dim ar As String() = Split(sNotes, ", ")
            Dim arPatterns As String() = {"Reader: ", "Card: ", "Person: ", "Card number presentation: "}


            If ar.Length > 1 Then
                If ar(1).Contains(sNoMatchPattern) Then
                    iSkippedFields = 2

                Else

                    ' The first field may carry a leading part ending in "=> "; only the text
                    ' after the arrow is kept. A field with no arrow, or with more than one, stays
                    ' whole.
                    Dim ar2 As String() = Split(ar(0), "=> ")
                    If ar2.Length = 2 Then
                        ar(0) = ar2(1)
                    End If


                End If

                ' Each field is tested against the four prefixes in order; a field that matches
                ' none leaves every value unchanged.
                For i As Integer = iSkippedFields To ar.Length - 1
                    iSkippedFields += 1
                    iWithinPattern = 0
                    For j As Integer = 0 To arPatterns.Length - 1
                        iWithinPattern += 1
                        Dim sValue As String = Nothing
                        If ar(i).Contains(arPatterns(j)) Then
                            ' Cutting at the pattern length minus one keeps the pattern's trailing
                            ' space, which Trim then removes. This relies on the field beginning
                            ' with the pattern; text before the pattern would stay in the value.
                            sValue = ar(i).Substring(arPatterns(j).Length - 1)
                        End If

                        If Not sValue Is Nothing Then

                            ' Exit For leaves the pattern loop after the first match, so a field
                            ' fills at most one value, and a later field with the same prefix
                            ' overwrites an earlier one.
                            Select Case (j)
                                Case 0
                                    sExitCardReader = sValue.Trim
                                    Exit For
                                Case 1
                                    sBadgeNumber = sValue.Trim
                                    Exit For
                                Case 2
                                    sUser = sValue.Trim
                                    Exit For
                                Case 3
                                    sAuthType = sValue.Trim
                                    Exit For
                            End Select

                        End If

                    Next

                Next
            End If
        End If


        Try

            If Not dr Is Nothing Then

                bdActivity = New BadgeActivityData

                bdActivity.timestamp = dtTimestamp
                bdActivity.notes = sNotes
                bdActivity.external_data = sActivityType
                ' TRANSTYPE "1" and "2" count as granted. GetActivitiesFromDM fetches only those
                ' two types, so every activity from that path gets True.
                Select Case bdActivity.external_data
                    'these are the matching external_ids
                    Case "1", "2"
                        bdActivity.entry_granted = True
                    Case Else
                        bdActivity.entry_granted = False

                End Select
                ' The reader name is looked up in the name-keyed reader map; an unknown name
                ' leaves iReader at -1, and the door filters below then find no row.
                If Not sExitCardReader Is Nothing AndAlso
                    Not htReaders Is Nothing AndAlso htReaders.ContainsKey(sExitCardReader) Then
                    iReader = htReaders(sExitCardReader)
                End If


                'badge no
                Dim iBadgeTypeId As Integer = -1

                ' Hashtable.ContainsKey throws ArgumentNullException on a Nothing key, so a note
                ' with no card-number-presentation field ends in the Catch and the activity is
                ' dropped; the same holds for a missing card number at the next check.
                If Not htBadgeTypes Is Nothing AndAlso htBadgeTypes.ContainsKey(sAuthType) Then
                    iBadgeTypeId = htBadgeTypes(sAuthType)
                End If


                If Not htBadges Is Nothing AndAlso htBadges.ContainsKey(sBadgeNumber) Then
                    Dim ba As New BadgeData
                    ba = htBadges(sBadgeNumber)
                    ' Badge and user fields are filled only when the badge's type equals the type
                    ' named in the note. For example, badge 1234 of type id 3 matches a
                    ' presentation that maps to 3, but not one that maps to 5 or an unknown one
                    ' that leaves -1.
                    If iBadgeTypeId = ba.badge_type_id Then
                        bdActivity.badge_no = ba.badge_no
                        bdActivity.badge_id = ba.id
                        bdActivity.user_id = ba.user_id
                        bdActivity.user_name = sUser
                    End If
                End If


                bdActivity.external_id = sExternalID

                ' The reader is tried first as a door's exit reader and then as its entry reader;
                ' the first matching door row sets the reader, door and direction.
                If Not sExitCardReader Is Nothing AndAlso Not dtReaders Is Nothing Then
                    Dim sFilter As String = "exitReaderId = '" & CType(iReader, String) & "'"
                    Dim ar As DataRow() = dtReaders.Select(sFilter)
                    If ar.Length > 0 Then
                        bdActivity.reader_id = ar(0).Item("exitReaderId")
                        bdActivity.reader_name = ar(0).Item("exitReaderName")
                        bdActivity.door_id = ar(0).Item("doorId")
                        ' As an exit reader the movement runs from zone 2 to zone 1.
                        bdActivity.zone_start_id = ar(0).Item("zone_2_id")
                        bdActivity.zone_end_id = ar(0).Item("zone_1_id")
                        bdActivity.zone_start_name = ar(0).Item("zone_2_name")
                        bdActivity.zone_end_name = ar(0).Item("zone_1_name")
                    Else
                        sFilter = "entryReaderId = '" & CType(iReader, String) & "'"
                        ar = dtReaders.Select(sFilter)

                        If ar.Length > 0 Then
                            bdActivity.reader_id = ar(0).Item("entryReaderId")
                            bdActivity.reader_name = ar(0).Item("entryReaderName")
                            bdActivity.door_id = ar(0).Item("doorId")

                            ' As an entry reader the movement runs from zone 1 to zone 2, the
                            ' reverse of the exit case.
                            bdActivity.zone_start_id = ar(0).Item("zone_1_id")
                            bdActivity.zone_end_id = ar(0).Item("zone_2_id")
                            bdActivity.zone_start_name = ar(0).Item("zone_1_name")
                            bdActivity.zone_end_name = ar(0).Item("zone_2_name")

                        End If

                    End If

                End If


            Else
                Me.RaiseLoggedEvent("Cannot map reader!!", LOG_TYPE.VERBOSE)
            End If

        Catch ex As Exception
            ' Any exception during mapping, including the Hashtable lookups above, yields Nothing,
            ' which the caller skips.
            bdActivity = Nothing
            Me.RaiseLoggedEvent("Error Occured in Activity mapping!!" & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bdActivity
    End Function

    ''' <summary>
    ''' Records where each user was last seen. For every local zone with a remote id it asks the
    ''' remote key view for the keys currently in that area, maps each row through
    ''' MapUserLastZoneData and tags it with the local zone id, then raises all results in one
    ''' event. Always returns True; failed zone queries are only logged.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Me.RaiseLoggedEvent("Occupancy Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Dim sErr As String = ""
        Dim htZones As Hashtable = GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)

        Dim lsColumns As New List(Of String)({"AREANR", "PERSONID", "LASTCARDUSAGE", "AREANRTIME", "R.READERID"})
        ' The clause starts with a space because XMLSQLQuery appends it straight after the table
        ' name. It supplies R.READERID, which the reply names READERID.
        Dim sInnerJoin As String = " inner join READERACCESSKEY R on ACCESSKEYVIEW.ACCESSKEYID = R.ACCESSKEYID" 'added inner join for getting last_seen_reader_id , the badge read reader here is the entry point of the VMS


        Dim lstUserLastZoneValues As New List(Of BaseData)

        ' Only zones that came from the remote system and are not deleted are queried, with one
        ' remote request per zone.
        Dim dr As DataRowCollection = Me.g_dbConn.GetDataRowsBySQL("SELECT id,external_id from zones where zones.external_id IS NOT NULL and zones.deleted_at IS NULL", Nothing, Nothing, "")

        If Not dr Is Nothing AndAlso dr.Count > 0 Then
            For Each row As DataRow In dr
                Dim zone As New ZoneData
                zone.external_id = NullToString(row("external_id"), "")
                ' RemoveDMPrefix turns the local external id back into the remote area number, and
                ' ToSqlLiteral leaves a numeric value unquoted, so zone "42" gives AREANR=42.
                Dim dt As DataTable = Me.XMLSQLQuery(lsColumns, "ACCESSKEYVIEW", Nothing, sErr, "AREANR=" & ToSqlLiteral(RemoveDMPrefix(zone.external_id)), sInnerJoin)

                ' A failed query for one zone is logged and the loop moves on to the next zone.
                If dt Is Nothing Then
                    Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
                Else
                    Me.RaiseLoggedEvent("Success making XMLSQL Query " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
                    For Each drLastZone As DataRow In dt.Rows
                        Dim bd As UserLastZoneData = MapUserLastZoneData(drLastZone)
                        If Not bd Is Nothing Then
                            ' Replaces the remote AREANR that the mapper stored with the local
                            ' zone id of the zone being queried.
                            bd.current_zone_id = CInt(row("id"))
                            lstUserLastZoneValues.Add(bd)
                        End If
                    Next
                End If
            Next
        End If

        ' The list is created above and is never Nothing, so the event is raised even when it is
        ' empty.
        If Not lstUserLastZoneValues Is Nothing Then
            Me.RaiseUsersLastZoneUpdated(lstUserLastZoneValues, False)
            Me.RaiseLoggedEvent("Occupancy Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Order matters. Each upsert is followed by reloading the external_id to local id map that the
    ''' next step needs, so rows created moments earlier can be linked: zones before doors, readers before reader
    ''' groups, groups before both group link tables, zones before zone groups, and time zones
    ''' before their intervals. A failed step stops the steps after it, but the method still returns
    ''' True.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Me.RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Dim htGroups As Hashtable = Nothing
        Dim htZones As Hashtable = Nothing
        Dim htReaders As Hashtable = Nothing

        Dim lstReaders As New List(Of BaseData)
        Dim lstDoors As New List(Of BaseData)
        Dim lstTimeZones As New List(Of BaseData)
        Dim sErr As String = ""

        Dim bSuccess As Boolean = True

        If bSuccess Then bSuccess = UpdateZones(sErr)
        If bSuccess Then bSuccess = UpdateReadersAndDoor(lstReaders, lstDoors, sErr)
        If bSuccess Then
            'get temp reader mapping so keyitems can be mapped correctly.
            htReaders = Me.GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
        End If

        If bSuccess Then bSuccess = UpdateGroups(sErr)

        If bSuccess Then
            'get temp group mapping
            'will be used in the next step
            htGroups = Me.GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        End If
        ' UpdateGroupsReaders loads its own group or reader map when the one passed is Nothing.
        If bSuccess Then bSuccess = UpdateGroupsReaders(sErr, htGroups, htReaders)

        If bSuccess Then
            htZones = Me.GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)
        End If
        If bSuccess Then bSuccess = UpdateGroupsZones(sErr, htGroups, htZones)

        ' UpdateTimeZones fills lstTimeZones, which UpdateTimeZoneIntervals walks; with an empty
        ' list the interval step returns False and holidays are skipped.
        If bSuccess Then bSuccess = UpdateTimeZones(lstTimeZones, sErr)
        If bSuccess Then bSuccess = UpdateTimeZoneIntervals(lstTimeZones, sErr)

        If bSuccess Then bSuccess = UpdateHolidays(sErr)

        Me.RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Return True
    End Function

    ''' <summary>
    ''' Runs the partial update and then users, pictures, badge types and badges. Because
    ''' UpdatePartialTables always returns True, the user steps run even when a partial step failed;
    ''' this method returns True in every case.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean

        Dim sErr As String = ""
        Dim bSuccess As Boolean = True
        Dim lstUsers As New List(Of BaseData)
        Dim lstBadgeTypes As New List(Of BaseData)

        Me.RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        If bSuccess Then bSuccess = UpdatePartialTables(sender)


        ' UpdateUsers fills lstUsers with every user across all pages; UpdatePictures reads each
        ' user's external_data from it and UpdateBadges reads their ids.
        If bSuccess Then bSuccess = UpdateUsers(lstUsers, sErr)
        If bSuccess Then bSuccess = UpdatePictures(lstUsers, sErr)

        ' lstBadgeTypes, filled here, becomes UpdateBadges' remote-to-local badge type map.
        If bSuccess Then bSuccess = UpdateBadgeTypes(lstBadgeTypes, sErr)
        If bSuccess Then bSuccess = UpdateBadges(sErr, lstBadgeTypes, lstUsers)

        Me.RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString(), LOG_TYPE.VERBOSE)

        Return True

    End Function


    ''' <summary>
    ''' Updates one list chosen by name and returns whether it succeeded. The Static locals persist
    ''' per instance between calls, so maps and lists built by one call serve later ones: ZONES,
    ''' GROUPS and READERS refresh the maps that GROUPS_ZONES and GROUPS_READERS use, TIMEZONES
    ''' feeds TIMEZONE_INTERVALS and BADGE_TYPES feeds BADGES.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(ByVal sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bRet As Boolean
        Dim bSuccess As Boolean = False

        Static htGroups As Hashtable = Nothing
        Static htReaders As Hashtable = Nothing
        Static htZones As Hashtable = Nothing

        Static lstBadgeTypes As List(Of BaseData)
        Static lstUsers As List(Of BaseData)
        Static lstTimeZones As List(Of BaseData)
        Static lstReaders As List(Of BaseData)
        Static lstDoors As List(Of BaseData)

        Select Case listName
            Case modDataManagerEnums.LISTS.ZONES
                bSuccess = Me.UpdateZones(sErr)
                If bSuccess Then

                    htZones = Me.GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)

                End If
            Case modDataManagerEnums.LISTS.GROUPS
                bSuccess = Me.UpdateGroups(sErr)
                If bSuccess Then

                    htGroups = Me.GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)

                End If
            Case modDataManagerEnums.LISTS.GROUPS_ZONES
                ' If ZONES or GROUPS has not yet run or failed, the maps are Nothing and
                ' UpdateGroupsZones loads them from the local tables itself.
                bSuccess = Me.UpdateGroupsZones(sErr, htGroups, htZones)
            Case modDataManagerEnums.LISTS.USERS
                ' UpdateUsers appends to the static lstUsers, so each USERS call adds its users to
                ' those kept from earlier calls.
                bSuccess = Me.UpdateUsers(lstUsers, sErr)
            Case modDataManagerEnums.LISTS.BADGES
                bSuccess = True
                ' BADGES with no badge types loaded first calls this method for BADGE_TYPES, which
                ' fills lstBadgeTypes; when lstUsers is still Nothing, UpdateBadges reads the
                ' users map from the local table.
                If (lstBadgeTypes Is Nothing) Then bSuccess = Me.UpdateSingleTable(sender, modDataManagerEnums.LISTS.BADGE_TYPES, False, sErr, Nothing)
                If bSuccess Then bSuccess = Me.UpdateBadges(sErr, lstBadgeTypes, lstUsers)
            Case modDataManagerEnums.LISTS.READERS
                bSuccess = Me.UpdateReadersAndDoor(lstReaders, lstDoors, sErr)
                If bSuccess Then
                    htReaders = Me.GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
                End If
            Case modDataManagerEnums.LISTS.GROUPS_READERS
                bSuccess = Me.UpdateGroupsReaders(sErr, htGroups, htReaders)
            Case modDataManagerEnums.LISTS.TIMEZONES
                bSuccess = Me.UpdateTimeZones(lstTimeZones, sErr)
            Case modDataManagerEnums.LISTS.TIMEZONE_INTERVALS
                ' Called before any TIMEZONES run, lstTimeZones is Nothing and
                ' UpdateTimeZoneIntervals returns False.
                bSuccess = Me.UpdateTimeZoneIntervals(lstTimeZones, sErr)
            Case modDataManagerEnums.LISTS.BADGE_TYPES
                bSuccess = Me.UpdateBadgeTypes(lstBadgeTypes, sErr)
            Case modDataManagerEnums.LISTS.HOLIDAYS
                bSuccess = Me.UpdateHolidays(sErr)
            ' These lists are accepted but nothing is done for them; bSuccess stays False, so they
            ' return False just like unknown lists.
            Case modDataManagerEnums.LISTS.GROUPS_USERS, modDataManagerEnums.LISTS.DOORS, modDataManagerEnums.LISTS.PICTURES,
                 modDataManagerEnums.LISTS.ACTIVITIES, modDataManagerEnums.LISTS.USERS_LAST_ZONE, modDataManagerEnums.LISTS.GROUPS_HOLIDAYS
            Case Else
                bRet = False
                Return bRet
        End Select
        bRet = bSuccess
        Return bRet
    End Function

    ''' <summary>
    ''' Checks that the remote API answers by running the version query; it logs in when needed and
    ''' reports either the version or the error text through sErr. Returns True whenever the server
    ''' sends back an XML reply, including an XML error.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bRet As Boolean
        Dim bSuccess As Boolean = False

        Try

            Dim client As RestClient = GetRestClientWithCookies()
            Dim request As RestRequest = BuildRestRequest("xmlsql")
            request.AddParameter("application/xml", GetVersionXML, ParameterType.RequestBody)
            Dim response As IRestResponse = client.Execute(request)

            ' A successful reply typed text/html is treated as the login page: the method logs in
            ' once and resends on the same client, whose cookie container now holds the session.
            If response.IsSuccessful AndAlso response.ContentType.StartsWith("text/html") Then
                bSuccess = LoginToIProtectAPI(sErr)
                If bSuccess Then
                    response = client.Execute(request)
                Else
                    Return False
                End If
            End If

            If response.IsSuccessful AndAlso response.ContentType.StartsWith("text/xml") Then


                ' The server reports query errors inside the XML; the first ERROR element's
                ' DESCRIPTION goes to sErr, and the method still returns True because the server
                ' did answer.
                If (response.Content.Contains("<ERROR>")) Then

                    Dim dt As New DataTable("ERROR")
                    dt.Columns.Add("DESCRIPTION")

                    Using sr As StringReader = New StringReader(response.Content)
                        dt.ReadXml(sr)
                    End Using
                    sErr = NullToString(dt.Rows(0).Item("DESCRIPTION"), "")

                Else

                    Dim dt As New DataTable("ROW")
                    dt.Columns.Add("VERSION")
                    ' The ROWSET element wraps the ROW elements, read as rows of the "ROW" table.
                    ' If no row is read, Rows(0) throws, and the Catch reports the message.
                    Using sr As StringReader = New StringReader(response.Content)
                        dt.ReadXml(sr)
                    End Using
                    ' On success sErr carries "Version is " followed by the value, so callers read
                    ' the message from sErr in both outcomes.
                    sErr = "Version is " & NullToString(dt.Rows(0).Item("VERSION"), "")

                End If

                bSuccess = True
            Else
                ' Reached on a transport failure or when the reply is neither a readable XML nor a
                ' recoverable HTML page.
                sErr = "Unsuccessful Request:" & response.ErrorMessage
                bSuccess = False
            End If


        Catch ex As Exception


            ' Exceptions, including Rows(0) on an empty reply, come back as False with the
            ' exception message in sErr.
            sErr = ex.Message
            bSuccess = False
        End Try


        bRet = bSuccess

        Return bRet
    End Function

    'Call to validate the connection to iProtect
    Public Function IgnoreSSL() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Reads PERSON page by page and raises each page's users as soon as it arrives, collecting all
    ''' of them in lstMainUsers (created if Nothing) for the picture and badge steps. After paging
    ''' it raises removals for local users absent from the whole fetched set. Always returns True.
    ''' </summary>
    Private Function UpdateUsers(ByRef lstMainUsers As List(Of BaseData), ByRef sErr As String) As Boolean

        If lstMainUsers Is Nothing Then lstMainUsers = New List(Of BaseData)
        Dim lstTempUsers1 As New List(Of BaseData)
        Dim lstUserModels As List(Of BaseData)
        Dim lstColumns As New List(Of String)({"PERSONID", "NAME", "FIRSTNAME", "HOMECITY", "HOMEZIP", "VISITOR", "HOMEADDRESSCOUNTRY", "HOMEADDRESS", "DEPARTMENTID", "BINARYOBJECTID"})
        Dim iCurrentPage As Integer = 0
        Dim iNumRows As Integer = 0
        Do
            lstUserModels = New List(Of BaseData)
            ' ORDER BY PERSONID gives the OFFSET paging a fixed row order, so pages neither
            ' overlap nor skip rows while the data is unchanged.
            Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "PERSON", "PERSONID", sErr, Nothing, Nothing, iCurrentPage)

            If Not dt Is Nothing Then
                Me.RaiseLoggedEvent("Success making XMLSQL Query on PERSON " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
                iNumRows = dt.Rows.Count
                For Each dr As DataRow In dt.Rows
                    Dim ud As UserData = Me.MapUsers(dr)
                    If Not ud Is Nothing Then
                        lstUserModels.Add(ud)
                        lstTempUsers1.Add(ud)
                    End If
                Next
                If lstUserModels.Count > 0 Then
                    Me.RaiseUsersUpdated(lstUserModels, Nothing)
                End If
                lstMainUsers.AddRange(lstUserModels)
                Dim iCount = lstUserModels.Count
                iCurrentPage += 1

            Else
                ' A failed page ends the loop; the removal check below then runs against the users
                ' read up to that point.
                iNumRows = -1
                Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)

            End If

        Loop While iNumRows > 0

        ' The removal check gets every user from every page, not only the last page.
        Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("users", lstTempUsers1, True, Nothing)
        If Not lstDeletedRecords Is Nothing AndAlso lstDeletedRecords.Count > 0 Then Me.RaiseUsersRemoved(lstDeletedRecords)

        Return True
    End Function

    ''' <summary>
    ''' Maps a PERSON row to a UserData. The country goes into address_line_2, and BINARYOBJECTID is
    ''' kept in external_data so that UpdatePictures can tell which users have a picture. Returns
    ''' Nothing only for a Nothing row.
    ''' </summary>
    Private Function MapUsers(dr As DataRow) As UserData

        Dim ud As New UserData
        If Not dr Is Nothing Then
            ud.external_id = NullToString(dr("PERSONID"), "")
            ud.first_name = NullToString(dr("FIRSTNAME"), "")
            ud.last_name = NullToString(dr("NAME"), "")
            ud.address_city = NullToString(dr("HOMECITY"), "")
            ud.address_zip = NullToString(dr("HOMEZIP"), "")
            ud.address_line_1 = NullToString(dr("HOMEADDRESS"), "")
            ud.address_line_2 = NullToString(dr("HOMEADDRESSCOUNTRY"), "")
            ud.is_visitor = NullToBoolean(dr("VISITOR"))
            ud.external_data = NullToString(dr("BINARYOBJECTID"), "")
            Return ud
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads every AREA row in one unpaged request, raises them as zones and then raises removals
    ''' for local zones missing from the reply. Returns False only when the query fails; no removals
    ''' are computed then.
    ''' </summary>
    Private Function UpdateZones(ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"AREAID", "NAME", "AREATYPE"})
        Dim lstModels As New List(Of BaseData)

        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "AREA", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Zones " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim zd As BaseData = Me.MapZoneData(dr)
                If Not zd Is Nothing Then
                    lstModels.Add(zd)
                End If
            Next

            If bSuccess AndAlso lstModels.Count > 0 Then
                Me.RaiseZonesUpdated(lstModels)
            End If

            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("zones", lstModels, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseZonesRemoved(lstDeletedRecords)
            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)

        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps an AREA row; AREATYPE is kept in external_data. Returns Nothing only for a Nothing row.
    ''' </summary>
    Public Function MapZoneData(dr As DataRow) As ZoneData
        Dim zone As New ZoneData
        If Not dr Is Nothing Then
            zone.external_id = NullToString(dr("AREAID"), "")
            zone.name = NullToString(dr("NAME"), "")
            zone.external_data = NullToString(dr("AREATYPE"), "")
            Return zone
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads ACCESSKEY page by page, maps each key to a badge with its local user and badge type,
    ''' and after the last page raises removals and then all badges in one event. When the passed
    ''' lists are Nothing, the user and badge type maps are read from the local tables instead.
    ''' </summary>
    Private Function UpdateBadges(ByRef sErr As String, lstBadgeTypes As List(Of BaseData), lstUsers As List(Of BaseData)) As Boolean

        Dim htUsers As New Hashtable
        Dim htBadgeTypes As New Hashtable

        ' Maps built from the passed lists are keyed by each model's external_id and hold its id,
        ' which MapBadges looks up with PERSONID and CARDCLASSID.
        If Not lstUsers Is Nothing Then
            For Each u As UserData In lstUsers
                htUsers(u.external_id) = u.id
            Next
        Else
            htUsers = Me.GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
        End If


        If Not lstBadgeTypes Is Nothing Then
            For Each b As BadgeTypeData In lstBadgeTypes
                htBadgeTypes(b.external_id) = b.id
            Next
        Else
            htBadgeTypes = Me.GetTableMappingsIntoHashTable("badge_types", "external_id", False, Nothing, Nothing)
        End If

        Dim bSuccess = False

        Dim lstCardsTemp As New List(Of BaseData)
        Dim dt As DataTable
        Dim lstColumns As List(Of String)
        Dim iBadgeCount = 0
        Dim iCurrentPage = 0
        Dim iCardCount As Integer = 0
        Try
            lstColumns = New List(Of String)({"RCN", "PERSONID", "ACCESSKEYID", "STARTDATE", "ENDDATE", "EXPIRATIONDATE", "CARDCLASSID", "VALID"})
            Do

                Dim lstModels = New List(Of BaseData)

                ' ORDER BY ACCESSKEYID gives the OFFSET paging a fixed row order.
                dt = Me.XMLSQLQuery(lstColumns, "ACCESSKEY", "ACCESSKEYID", sErr, Nothing, Nothing, iCurrentPage)
                If Not dt Is Nothing Then
                    iCardCount = dt.Rows.Count
                    For Each dr As DataRow In dt.Rows
                        Dim ba As BaseData = Me.MapBadges(dr, htUsers, htBadgeTypes)
                        If Not ba Is Nothing Then
                            lstModels.Add(ba)
                        End If
                    Next

                    iBadgeCount += lstModels.Count
                    iCurrentPage += 1

                    lstCardsTemp.AddRange(lstModels)
                    lstModels.Clear()
                    bSuccess = True

                Else
                    iCardCount = -1
                    Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
                    ' A failed page sets iCardCount to -1, which ends the loop, and leaves
                    ' bSuccess False, so neither removals nor updates are raised from a partial
                    ' read.
                    bSuccess = False
                End If

            Loop While iCardCount >= m_iPageSize
            Me.RaiseLoggedEvent("Retrieved " & iBadgeCount & " BADGES", LOG_TYPE.VERBOSE)
        Catch ex As Exception
            bSuccess = False
            Me.RaiseLoggedEvent("Failed to Get Badges " & ex.Message, LOG_TYPE.ERROR)
        End Try

        If bSuccess Then

            Dim lstDeletedRecords As List(Of BaseData)
            lstDeletedRecords = Me.GetDeletedRecords("badges", lstCardsTemp, True, Nothing)

            ' Removals are raised before updates here, the reverse of the other tables.
            If Not lstDeletedRecords Is Nothing AndAlso lstDeletedRecords.Count > 0 Then Me.RaiseBadgesRemoved(lstDeletedRecords)

            If lstCardsTemp.Count > 0 Then
                Me.RaiseBadgesUpdated(lstCardsTemp)
            End If

        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps an ACCESSKEY row to a BadgeData, resolving PERSONID and CARDCLASSID through the given
    ''' maps; unmatched ids leave user_id or badge_type_id unset. Keeps the remote ids in
    ''' external_data and external_data_2 and returns Nothing for a Nothing row or on any exception.
    ''' </summary>
    Public Function MapBadges(dr As DataRow, htUsers As Hashtable, Optional htBadgeTypes As Hashtable = Nothing) As BadgeData

        Dim ba As New BadgeData
        Try
            If Not dr Is Nothing Then
                ba.external_id = NullToString(dr("ACCESSKEYID"), "")
                ba.badge_no = NullToString(dr("RCN"), "")
                ' Dates are stored as text in a fixed sortable layout; the F specifiers drop
                ' trailing zero fractions.
                ba.activation_date = NullToDate(dr("STARTDATE")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                ba.expiration_date = NullToDate(dr("ENDDATE")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")

                Dim sExUserId = NullToString(dr("PERSONID"), "")
                ba.external_data = sExUserId
                Dim sExExternalType = NullToString(dr("CARDCLASSID"), "")
                ba.external_data_2 = sExExternalType

                If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(sExUserId) Then
                    ba.user_id = htUsers(sExUserId)
                End If

                If Not htBadgeTypes Is Nothing AndAlso htBadgeTypes.ContainsKey(sExExternalType) Then
                    ba.badge_type_id = htBadgeTypes(sExExternalType)
                End If

                ' An invalid key gets "INACTIVE BADGE" with its expiration date, which is replaced
                ' by "EXPIRATION DATE EXCEEDED" when that date is already past; valid keys leave
                ' invalid unset.
                If Not NullToBoolean(dr("VALID")) Then
                    ba.invalid = "INACTIVE BADGE " & NullToDate(dr("EXPIRATIONDATE")).ToShortDateString
                    If NullToDate(dr("EXPIRATIONDATE")) < Date.Now() Then
                        ba.invalid = "EXPIRATION DATE EXCEEDED: " & NullToDate(dr("EXPIRATIONDATE")).ToShortDateString
                    End If


                End If

            Else
                ba = Nothing
            End If
        Catch ex As Exception
            ba = Nothing
            Me.RaiseLoggedEvent("Error Occured in User Badge mapping!!" & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return ba

    End Function

    ''' <summary>
    ''' Reads every CARDCLASS row, appends the badge types to lstBadgeTypes (created if Nothing) for
    ''' UpdateBadges, raises them and then raises removals for local types missing from the list.
    ''' </summary>
    Private Function UpdateBadgeTypes(ByRef lstBadgeTypes As List(Of BaseData), ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        If lstBadgeTypes Is Nothing Then lstBadgeTypes = New List(Of BaseData)
        Dim lstColumns As New List(Of String)({"CARDCLASSID", "CARDCLASSNAME"})
        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "CARDCLASS", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Badge Types " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim bto As BaseData = Me.MapBadgeTypes(dr)
                If Not bto Is Nothing Then
                    lstBadgeTypes.Add(bto)
                End If
            Next

            If bSuccess AndAlso lstBadgeTypes.Count > 0 Then
                Me.RaiseBadgeTypesUpdated(lstBadgeTypes)
            End If

            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("badge_types", lstBadgeTypes, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseBadgeTypesRemoved(lstDeletedRecords)

            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    Public Function MapBadgeTypes(dr As DataRow) As BadgeTypeData

        Dim bt As New BadgeTypeData
        If Not dr Is Nothing Then
            bt.external_id = NullToString(dr("CARDCLASSID"), "")
            bt.name = NullToString(dr("CARDCLASSNAME"), "")
            Return bt
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads every READER row; each reader yields a reader model and a door model built from the
    ''' same row. Readers are raised before doors, and then removals are raised for both tables. The
    ''' fetched models are appended to the ByRef lists so the caller keeps them.
    ''' </summary>
    Private Function UpdateReadersAndDoor(ByRef lstMainReaders As List(Of BaseData), ByRef lstMainDoors As List(Of BaseData), ByRef sErr As String) As Boolean

        If lstMainReaders Is Nothing Then lstMainReaders = New List(Of BaseData)
        If lstMainDoors Is Nothing Then lstMainDoors = New List(Of BaseData)
        Dim lstReaders As New List(Of BaseData)
        Dim lstDoors As New List(Of BaseData)
        Dim bSuccess As Boolean = False

        Try

            Dim lstColumns As New List(Of String)({"READERID", "NAME", "AREAIN", "AREAOUT", "LASTACCESSTRANSID"})
            Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "READER", Nothing, sErr)

            If Not dt Is Nothing Then
                Me.RaiseLoggedEvent("Success making XMLSQL Query on Readers and Door " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)

                For Each dr As DataRow In dt.Rows

                    Dim rd As ReaderData = Me.MapReaderData(dr)
                    If Not rd Is Nothing Then
                        lstReaders.Add(rd)
                        Dim dora As DoorData = Me.MapDoorFromReader(dr)
                        If Not dora Is Nothing Then
                            lstDoors.Add(dora)
                        End If
                        ' Each reader gets a dependency named external_entry_reader_id that points
                        ' at the door built from the same row.
                        rd.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", dora, ""))

                    End If


                Next

                If lstReaders.Count > 0 Then
                    Me.RaiseReadersUpdated(lstReaders)
                    lstMainReaders.AddRange(lstReaders)
                    lstReaders.Clear()
                End If

                If lstDoors.Count > 0 Then
                    Me.RaiseDoorsUpdated(lstDoors)
                    lstMainDoors.AddRange(lstDoors)
                    lstDoors.Clear()
                End If

                bSuccess = True

            Else
                Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)

                bSuccess = False

            End If

            If bSuccess Then
                ' The removal checks use the ByRef lists, which also hold any entries the caller
                ' passed in.
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("readers", lstMainReaders, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseReadersRemoved(lstDeletedRecords)
            End If

            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("doors", lstMainDoors, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseDoorsRemoved(lstDeletedRecords)
            End If

        Catch ex As Exception

            bSuccess = False

            Me.RaiseLoggedEvent("Failed to Get Readers " & ex.Message, LOG_TYPE.ERROR)
        End Try


        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps a READER row; LASTACCESSTRANSID is kept in external_data. Returns Nothing only for a
    ''' Nothing row.
    ''' </summary>
    Public Function MapReaderData(dr As DataRow) As ReaderData
        Dim rd As ReaderData = New ReaderData
        If Not dr Is Nothing Then

            rd.external_id = NullToString(dr("READERID"), "")
            rd.external_data = NullToString(dr("LASTACCESSTRANSID"), "")

            rd.name = NullToString(dr("NAME"), "")


            Return rd

        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Each reader yields one door with the reader's external id and the name prefixed "dr_".
    ''' The zone whose external id is AREAIN becomes zone 1 and that of AREAOUT zone 2.
    ''' </summary>
    Public Function MapDoorFromReader(dr As DataRow) As DoorData

        Dim do_ As New DoorData
        If Not dr Is Nothing Then

            Dim sExtReaderId As String = NullToString(dr("READERID"), "")
            Dim sExtName As String = NullToString(dr("NAME"), "")

            do_.external_id = sExtReaderId
            do_.name = "dr_" & sExtName

            ' The local zone map is reloaded for every reader row and is keyed by prefixed
            ' external id, so zones must already be stored, as UpdateZones does before this step.
            Dim htZones As Hashtable = GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)
            ' A missing key gives Nothing from the Hashtable, which is passed to NullToInteger
            ' with -1 as its default.
            do_.zone_1_id = NullToInteger(htZones(GetExternalIDPrefix() & NullToString(dr("AREAIN"), "")), -1)
            do_.zone_2_id = NullToInteger(htZones(GetExternalIDPrefix() & NullToString(dr("AREAOUT"), "")), -1)

            Return do_
        Else
            Return Nothing
        End If
    End Function

    Private Function UpdateGroups(ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lsColumnsReader As New List(Of String)({"READERGROUPID", "NAME"})
        Dim lsColumnsZone As New List(Of String)({"KEYGROUPID", "NAME"})
        Dim lsColumnsHoliday As New List(Of String)({"ZONEHOLIDAYID", "HOLIDAYID", "TIMEZONEID"})

        'this is for readers
        Dim lstAllModels As New List(Of BaseData)
        ' Reader groups are read first and key groups second; a failure of the first skips the
        ' second and the removal check.
        If bSuccess Then bSuccess = Me.GetGroups(sErr, lsColumnsReader, "groups_readers", "READERGROUP", lstAllModels)
        If bSuccess Then bSuccess = Me.GetGroups(sErr, lsColumnsZone, "groups_zones", "KEYGROUP", lstAllModels)
        ' Both kinds share the "groups" table, so the removal check runs once with both kinds' models.
        If bSuccess Then
            Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("groups", lstAllModels, True, Nothing)
            If lstDeletedRecords.Count > 0 Then Me.RaiseGroupsRemoved(lstDeletedRecords)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fetches one kind of group, raises it and adds it to lstAllModels.
    ''' </summary>
    Private Function GetGroups(ByRef sErr As String, lsColumns As List(Of String), sTable As String, sDMTable As String, lstAllModels As List(Of BaseData)) As Boolean
        Dim bSuccess As Boolean = False

        Dim lstModels As New List(Of BaseData)

        ' One unpaged request reads all groups of this kind.
        Dim dt As DataTable = Me.XMLSQLQuery(lsColumns, sDMTable, Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on groups " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim rgd As BaseData = Me.MapGroupData(dr, sTable)
                If Not rgd Is Nothing Then
                    lstModels.Add(rgd)
                End If
            Next

            If bSuccess AndAlso lstModels.Count > 0 Then
                Me.RaiseGroupsUpdated(lstModels)
            End If

            lstAllModels.AddRange(lstModels)

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps a group row; sTable chooses the id column, READERGROUPID for groups_readers and
    ''' KEYGROUPID for groups_zones. Returns Nothing only for a Nothing row.
    ''' </summary>
    Public Function MapGroupData(dr As DataRow, sTable As String) As GroupData
        Dim group As New GroupData
        If Not dr Is Nothing Then
            If sTable = "groups_readers" Then
                group.external_id = NullToString(dr("READERGROUPID"), "")
            ElseIf sTable Is "groups_zones" Then
                group.external_id = NullToString(dr("KEYGROUPID"), "")
            End If
            group.name = NullToString(dr("NAME"), "")
            Return group
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads every RDRGROUPRDR link, resolves its group and reader to local ids, raises the links
    ''' and then raises removals for local links missing from the reply. Maps passed as Nothing are
    ''' loaded from the local tables first.
    ''' </summary>
    Private Function UpdateGroupsReaders(ByRef sErr As String, htGroupsMapping As Hashtable, htReaders As Hashtable) As Boolean

        If htGroupsMapping Is Nothing Then
            htGroupsMapping = Me.GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        End If
        If htReaders Is Nothing Then
            htReaders = Me.GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
        End If
        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"RDRGROUPRDRID", "READERID", "READERGROUPID"})

        Dim lstModels As New List(Of BaseData)

        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "RDRGROUPRDR", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Reader groups " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                ' A link whose group or reader is unknown locally is still kept, with that id left
                ' unset.
                Dim gr As BaseData = Me.MapGroupReaderData(dr, htGroupsMapping, htReaders)
                If Not gr Is Nothing Then
                    lstModels.Add(gr)
                End If
            Next

            If bSuccess AndAlso lstModels.Count > 0 Then
                Me.RaiseGroupsReadersUpdated(lstModels)
            End If


            If bSuccess Then

                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("groups_readers", lstModels, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseGroupsReadersRemoved(lstDeletedRecords)
            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps one reader-group link. The remote ids get GetExternalIDPrefix before the lookup because
    ''' the local maps are keyed by prefixed external ids. Both maps must be non-Nothing;
    ''' UpdateGroupsReaders ensures that.
    ''' </summary>
    Public Function MapGroupReaderData(dr As DataRow, htGroups As Hashtable, htReaders As Hashtable) As GroupReaderData

        Dim gr As New GroupReaderData
        If Not dr Is Nothing Then

            gr.external_id = NullToString(dr("RDRGROUPRDRID"), "")
            gr.external_data = NullToString(dr("READERGROUPID"), "")

            Dim sExExternalReaderId = NullToString(dr("READERID"), "")

            If htGroups.ContainsKey(GetExternalIDPrefix() & gr.external_data) Then
                gr.group_id = htGroups(GetExternalIDPrefix() & gr.external_data)
            End If
            If htReaders.ContainsKey(GetExternalIDPrefix() & sExExternalReaderId) Then
                gr.reader_id = htReaders(GetExternalIDPrefix() & sExExternalReaderId)
            End If
            Return gr
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads every AREAKEYGROUP link, resolves its key group and area to local ids, raises the
    ''' links and then raises removals. Maps passed as Nothing are loaded from the local tables
    ''' first.
    ''' </summary>
    Private Function UpdateGroupsZones(ByRef sErr As String, htGroupsMapping As Hashtable, htZones As Hashtable) As Boolean

        If htGroupsMapping Is Nothing Then
            htGroupsMapping = Me.GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
        End If
        If htZones Is Nothing Then
            htZones = Me.GetTableMappingsIntoHashTable("zones", "external_id", False, Nothing, Nothing)
        End If

        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"AREAKEYGROUPID", "AREAID", "KEYGROUPID"})

        Dim lstModels As New List(Of BaseData)

        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "AREAKEYGROUP", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Zone groups " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim gz As BaseData = Me.MapGroupZoneData(dr, htGroupsMapping, htZones)
                If Not gz Is Nothing Then
                    lstModels.Add(gz)
                End If
            Next

            If bSuccess AndAlso lstModels.Count > 0 Then
                Me.RaiseGroupsZonesUpdated(lstModels)
            End If
            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("groups_zones", lstModels, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseGroupsZonesRemoved(lstDeletedRecords)
            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Maps one zone-group link, prefixing the remote KEYGROUPID and AREAID before looking them up.
    ''' Both maps must be non-Nothing; UpdateGroupsZones ensures that.
    ''' </summary>
    Public Function MapGroupZoneData(dr As DataRow, htGroups As Hashtable, htZones As Hashtable) As GroupZoneData

        Dim gz As New GroupZoneData
        If Not dr Is Nothing Then

            gz.external_id = NullToString(dr("AREAKEYGROUPID"), "")
            gz.external_data = NullToString(dr("KEYGROUPID"), "")

            Dim sExExternalZoneId = NullToString(dr("AREAID"), "")

            If htGroups.ContainsKey(GetExternalIDPrefix() & gz.external_data) Then
                gz.group_id = htGroups(GetExternalIDPrefix() & gz.external_data)
            End If
            If htZones.ContainsKey(GetExternalIDPrefix() & sExExternalZoneId) Then
                gz.zone_id = htZones(GetExternalIDPrefix() & sExExternalZoneId)
            End If
            Return gz
        Else
            Return Nothing
        End If
    End Function

    Public Function MapGroupHolidayData(htGroups As Hashtable, htTimeZone As Hashtable, htHolidays As Hashtable) As Boolean

        Dim group_holiday As New GroupHolidayData
        Dim lstModels As New List(Of BaseData)
        Dim bSuccess As Boolean = False

        If Not htGroups Is Nothing Then
            Dim en As IDictionaryEnumerator = htGroups.GetEnumerator()
            While en.MoveNext()
                Dim obj As Object = en.Current
                group_holiday.group_id = obj("id")
                If htHolidays.ContainsKey(obj("external_data")) Then group_holiday.holiday_id = obj("external_data")
                If htHolidays.ContainsKey(obj("external_data2")) Then group_holiday.timezone_id = obj("external_data2")
                lstModels.Add(group_holiday)
            End While
        End If

        Return bSuccess
    End Function

    Private Function UpdateUserLastZones(ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"AREANR", "PERSONID", "LASTCARDUSAGE", "AREANRTIME"})
        Dim lstUserLastZoneValues As New List(Of BaseData)

        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "ACCESSKEYVIEW", Nothing, sErr)

        If Not dt Is Nothing Then

            Me.RaiseLoggedEvent("Success making XMLSQL Query on User Zones " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim lz As BaseData = Me.MapUserLastZoneData(dr)
                If Not lz Is Nothing Then
                    lstUserLastZoneValues.Add(lz)
                End If
            Next
            If bSuccess AndAlso lstUserLastZoneValues.Count > 0 Then Me.RaiseUsersLastZoneUpdated(lstUserLastZoneValues, False)


        Else

            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If


        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns an update only for a user who exists locally and whose LASTCARDUSAGE is later than
    ''' the stored last_seen_timestamp (or who has none). Otherwise it returns Nothing, and the
    ''' caller skips the row. The caller sets the local zone.
    ''' </summary>
    Public Function MapUserLastZoneData(dr As DataRow) As UserLastZoneData
        Dim ul As New UserLastZoneData
        If Not dr Is Nothing Then

            Dim exUser = NullToString(dr("PERSONID"), "")
            ' LASTCARDUSAGE is formatted as text and converted back to DateTime by the assignment.
            Dim currentLastSeenValue As DateTime = NullToDate(dr("LASTCARDUSAGE")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim existingUserLastZoneValue As DateTime = Nothing

            ' One local query per row finds the user by prefixed PERSONID; the LEFT JOIN still
            ' returns a user who has no occupancy row yet, with a null timestamp.
            Dim dr1 As DataRowCollection = Me.g_dbConn.GetDataRowsBySQL("SELECT u.id,u.external_id,o.last_seen_timestamp from users u LEFT JOIN user_occupancy o ON o.id = u.id where u.external_id = " & ToSqlLiteral(GetExternalIDPrefix() & exUser), Nothing, Nothing, "")
            If Not dr1 Is Nothing AndAlso dr1.Count > 0 Then

                existingUserLastZoneValue = NullToDate(dr1(0).Item("last_seen_timestamp"))
                ' A user not seen before (MinValue) is updated too.
                If existingUserLastZoneValue = DateTime.MinValue OrElse currentLastSeenValue > existingUserLastZoneValue Then

                    ul.external_id = GetExternalIDPrefix() & exUser
                    ' The remote AREANR is stored here; UpdateOccupancy replaces it with the local
                    ' zone id.
                    ul.current_zone_id = NullToInteger(dr("AREANR"), -1)
                    ul.current_zone_timestamp = NullToDate(dr("AREANRTIME")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    'Added last seen reader id to match that of Badge activity reader as all activities are from entry point
                    ul.last_seen_reader_id = Me.g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(dr("READERID"), ""), "readers", "external_id")
                    ul.last_seen_timestamp = currentLastSeenValue
                    Return ul
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For each user carrying a picture reference, reads that user's PERSON row again, decodes the
    ''' picture through MapPictureData and raises all pictures in one event, then raises removals
    ''' for local pictures missing from the set.
    ''' </summary>
    Private Function UpdatePictures(ByRef lstUsers As List(Of BaseData), ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = True
        Dim lstNewPictures As New List(Of BaseData)
        Dim conn As DbConnection = Nothing
        Dim htUsers As New Hashtable
        Dim lstPictures As List(Of BaseData)
        Try

            htUsers = Me.GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)
            Dim lstColumns As New List(Of String)({"PERSONID", "BINARYOBJECTID"})

            ' Only users whose external_data (BINARYOBJECTID) is non-empty are queried, with one
            ' remote request each.
            If Not lstUsers Is Nothing AndAlso lstUsers.Count > 0 Then
                For Each user As UserData In lstUsers
                    If Not String.IsNullOrEmpty(user.external_data) Then

                        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "PERSON", Nothing, sErr, "PERSONID = " & ToSqlLiteral(user.external_id))

                        If Not dt Is Nothing Then
                            Me.RaiseLoggedEvent("Success making XMLSQL Query on User picture " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)

                            ' Only the first row is used; an empty result makes Rows(0) throw,
                            ' which the Catch turns into False and which also ends the loop for
                            ' the remaining users.
                            Dim pic As PictureData = Me.MapPictureData(dt.Rows(0), htUsers)
                            If Not pic Is Nothing Then
                                lstNewPictures.Add(pic)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            bSuccess = False
            Me.RaiseLoggedEvent("Failed to Get Pictures Data " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
                conn = Nothing
            End If
        End Try

        ' Pictures collected before an exception are still raised, and the removal check runs
        ' whatever bSuccess is.
        If lstNewPictures.Count > 0 Then
            Me.RaisePicturesUpdated(lstNewPictures)
        End If

        lstPictures = Me.GetDeletedRecords("pictures", lstNewPictures, True, Nothing)

        If Not lstPictures Is Nothing AndAlso lstPictures.Count > 0 Then

            Me.RaisePicturesRemoved(lstPictures)

        End If
        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds a PictureData from a PERSON row: BINARYOBJECTID is read as a hex string and decoded
    ''' two characters per byte, so "4A0F" becomes the bytes 0x4A and 0x0F. Any decoding failure
    ''' returns Nothing, so that user's picture is skipped.
    ''' </summary>
    Public Function MapPictureData(dr As DataRow, Optional htUsers As Hashtable = Nothing) As PictureData
        Dim pd As New PictureData
        pd.external_id = NullToString(dr("PERSONID"), "")
        Dim sHex = NullToString(dr("BINARYOBJECTID"), "")

        ' user_id is set only when the map holds PERSONID exactly as it came from the row.
        If Not htUsers Is Nothing AndAlso htUsers.ContainsKey(pd.external_id) Then
            pd.user_id = htUsers(pd.external_id)
        End If


        Dim bytPic As Byte() = Nothing
        Try
            ' The division yields a Double that is converted to the array bound: length 4 gives
            ' 4/2-1 = 1, which means two bytes. An empty string gives bound -1 and a zero-length
            ' picture.
            Dim bytes = New Byte(sHex.Length / 2 - 1) {}
            For i = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
            Next

            ' The Base64 round trip gives back the same bytes.
            bytPic = Convert.FromBase64String(Convert.ToBase64String(bytes))
        Catch ex As Exception
            bytPic = Nothing
        End Try

        If Not bytPic Is Nothing Then
            pd.picture = bytPic
        Else
            pd = Nothing
        End If

        Return pd

    End Function

    ''' <summary>
    ''' Reads every TIMEZONE row, raises the time zones, appends them to lstTimeZones (created if
    ''' Nothing) for UpdateTimeZoneIntervals and raises removals for local time zones missing from
    ''' the reply.
    ''' </summary>
    Private Function UpdateTimeZones(ByRef lstTimeZones As List(Of BaseData), ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False
        If lstTimeZones Is Nothing Then lstTimeZones = New List(Of BaseData)

        Dim lstColumns As New List(Of String)({"TIMEZONEID", "NAME", "ACTIVE"})
        Dim lstTempTimeZones As New List(Of BaseData)

        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "TIMEZONE", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Time Zones " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim timezone_data As BaseData = Me.MapTimeZoneData(dr)
                If Not timezone_data Is Nothing Then
                    lstTempTimeZones.Add(timezone_data)
                End If
            Next

            If bSuccess AndAlso lstTempTimeZones.Count > 0 Then
                Me.RaiseTimezonesUpdated(lstTempTimeZones)
            End If

            lstTimeZones.AddRange(lstTempTimeZones)

            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("timezones", lstTempTimeZones, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseTimezonesRemoved(lstDeletedRecords)
            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    Public Function MapTimeZoneData(dr As DataRow) As TimezoneData
        Dim tzo As New TimezoneData
        If Not dr Is Nothing Then
            tzo.external_id = NullToString(dr("TIMEZONEID"), "")
            tzo.name = NullToString(dr("NAME"), "")
            tzo.external_data = NullToString(dr("ACTIVE"), "")
            Return tzo
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the 28 START/END pairs of each time zone in lstTimeZones, one request per zone, turns
    ''' them into interval records tied to local time zone ids, raises them and then raises
    ''' removals. Returns True if at least one zone query succeeded.
    ''' </summary>
    Private Function UpdateTimeZoneIntervals(ByRef lstTimeZones As List(Of BaseData), ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"TIMEZONEID"})
        Dim lstTempTZIntervals As New List(Of BaseData)

        ' Builds the column list START1, END1 through START28, END28 after TIMEZONEID.
        For i = 1 To 28
            lstColumns.Add("START" & i)
            lstColumns.Add("END" & i)
        Next

        Dim itZones As Hashtable = New Hashtable()
        ' Local time zone map keyed by external_id; the time zones must already be stored by
        ' UpdateTimeZones for the intervals to get their local ids.
        itZones = GetTableMappingsIntoHashTable("timezones", "external_id", False, Nothing, Nothing)

        If Not lstTimeZones Is Nothing AndAlso lstTimeZones.Count > 0 Then

            For Each tz As TimezoneData In lstTimeZones
                If Not tz Is Nothing Then
                    Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "TIMEZONE", Nothing, sErr, "TIMEZONEID = " & ToSqlLiteral(tz.external_id))
                    If Not dt Is Nothing Then
                        Me.RaiseLoggedEvent("Success making XMLSQL Query on Time Zone Intervals " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
                        ' One successful zone is enough to make the method report success and run
                        ' the removal check over all intervals read.
                        bSuccess = True
                        If Not dt.Rows(0) Is Nothing Then
                            Dim timezone_intervals_data As List(Of BaseData) = Me.MapTimeZoneIntervalData(dt.Rows(0), itZones)
                            If Not timezone_intervals_data Is Nothing Then
                                lstTempTZIntervals.AddRange(timezone_intervals_data)
                            End If
                        End If
                    Else
                        Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
                    End If
                End If
            Next
        End If

        If bSuccess AndAlso lstTempTZIntervals.Count > 0 Then
            Me.RaiseTimezoneIntervalsUpdated(lstTempTZIntervals)
        End If

        If bSuccess Then
            Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("timezone_intervals", lstTempTZIntervals, True, Nothing)

            If lstDeletedRecords.Count > 0 Then Me.RaiseTimezoneIntervalsRemoved(lstDeletedRecords)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Turns one TIMEZONE row into up to 28 interval records, one per pair whose START and END are
    ''' both non-null (NullToInteger gives -1 otherwise). Each gets the id "TIMEZONEID_j", for
    ''' example "12_3", and the local time zone id, or -1 when the zone is unknown. iDay is shared
    ''' by every pair and passed ByRef into weekMinuteToDayAndTimespan.
    ''' </summary>
    Public Function MapTimeZoneIntervalData(dr As DataRow, htTimeZones As Hashtable) As Object
        Dim tziList As List(Of BaseData) = New List(Of BaseData)
        Dim iDay As Integer = 0

        Dim iTZStartDay As Integer = 0
        Dim iTZEndDay As Integer = 0

        Dim iTZID As Integer = -1

        If Not dr Is Nothing Then

            Dim exTZId As String = NullToString(dr("TIMEZONEID"), "")

            'get the internal timezone id
            If Not htTimeZones Is Nothing AndAlso htTimeZones.ContainsKey(exTZId) Then
                iTZID = CType(htTimeZones(exTZId), Integer)
            End If
            For j As Integer = 1 To 28
                Dim tzi As New TimezoneIntervalData

                tzi.external_id = exTZId & "_" & j
                tzi.timezone_id = iTZID

                'GET DAYS
                Dim iStart, iEnd As Integer

                iStart = NullToInteger(dr("START" & j), -1)
                iEnd = NullToInteger(dr("END" & j), -1)

                If iStart <> -1 AndAlso iEnd <> -1 Then
                    ' Start and end are minute offsets added to a midnight base DateTime, so 1500
                    ' lands one day and one hour after the base with day index 1.
                    tzi.start_time = New DateTime(1970, 1, 1) + weekMinuteToDayAndTimespan(iStart, iDay)
                    iTZStartDay = iDay
                    tzi.end_time = New DateTime(1970, 1, 1) + weekMinuteToDayAndTimespan(iEnd, iDay)
                    iTZEndDay = iDay

                    Dim ar As New List(Of Integer)
                    ' An interval that spans days flags only its start day and end day: 1500 to
                    ' 4400 gives days 1 and 3, so Monday and Wednesday are set but not Tuesday.
                    If iTZStartDay <> iTZEndDay Then
                        ar.Add(iTZStartDay)
                        ar.Add(iTZEndDay)
                    Else
                        ar.Add(iTZEndDay)
                    End If

                    For k As Integer = 0 To ar.Count - 1
                        ' Day 0 is Sunday through 6 for Saturday; any other index sets no day.
                        Select Case ar(k)
                            Case 0
                                tzi.sunday = True
                            Case 1
                                tzi.monday = True
                            Case 2
                                tzi.tuesday = True
                            Case 3
                                tzi.wednesday = True
                            Case 4
                                tzi.thursday = True
                            Case 5
                                tzi.friday = True
                            Case 6
                                tzi.saturday = True
                        End Select
                    Next

                    tziList.Add(tzi)
                End If
            Next

            Return tziList

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the minute count as a TimeSpan and, for values over 1440, writes the whole days into
    ''' iDay: 3000 gives iDay 2, since 3000 minus 120 is 2880, which is two days, and a TimeSpan of
    ''' 50 hours. For 1440 or less iDay keeps its incoming value.
    ''' </summary>
    Public Function weekMinuteToDayAndTimespan(weekMinute As Integer, ByRef iDay As Integer) As TimeSpan

        Dim iResult As Integer
        iResult = weekMinute

        If iResult > 1440 Then iDay = ((iResult - (iResult Mod 1440)) / 1440)


        Return New TimeSpan(0, iResult, 0)
    End Function

    ''' <summary>
    ''' Reads every HOLIDAY row with its 20 START/END pairs, expands each row into one record per
    ''' filled pair, raises them and then raises removals against the local holiday table.
    ''' </summary>
    Private Function UpdateHolidays(ByRef sErr As String) As Boolean

        Dim bSuccess As Boolean = False

        Dim lstColumns As New List(Of String)({"HOLIDAYID", "NAME"})
        Dim lstTempHolidays As New List(Of BaseData)
        For i = 1 To 20
            lstColumns.Add("START" & i)
            lstColumns.Add("END" & i)
        Next



        Dim dt As DataTable = Me.XMLSQLQuery(lstColumns, "HOLIDAY", Nothing, sErr)

        If Not dt Is Nothing Then
            Me.RaiseLoggedEvent("Success making XMLSQL Query on Holidays " & CType(dt.Rows.Count, String) & " returned", LOG_TYPE.DEBUG)
            bSuccess = True

            For Each dr As DataRow In dt.Rows
                Dim holidays_data As List(Of BaseData) = Me.MapHolidayData(dr)
                If Not holidays_data Is Nothing Then
                    lstTempHolidays.AddRange(holidays_data)
                End If
            Next

            If bSuccess AndAlso lstTempHolidays.Count > 0 Then
                Me.RaiseHolidaysUpdated(lstTempHolidays)
            End If

            If bSuccess Then
                Dim lstDeletedRecords As List(Of BaseData) = Me.GetDeletedRecords("holiday", lstTempHolidays, True, Nothing)

                If lstDeletedRecords.Count > 0 Then Me.RaiseHolidaysRemoved(lstDeletedRecords)
            End If

        Else
            Me.RaiseLoggedEvent("Error making XMLSQL Query: " & sErr, LOG_TYPE.ERROR)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Expands one HOLIDAY row: every pair j with both ends present becomes a record whose id and
    ''' name get "_j" appended, so holiday 7 pair 2 becomes "7_2". Returns an empty list when no
    ''' pair is filled and Nothing for a Nothing row.
    ''' </summary>
    Public Function MapHolidayData(dr As DataRow) As Object
        Dim holidays_list As List(Of BaseData) = New List(Of BaseData)
        If Not dr Is Nothing Then
            Dim exId As String = NullToString(dr("HOLIDAYID"), "")
            Dim name_ As String = NullToString(dr("NAME"), "")
            For j As Integer = 1 To 20

                If Not String.IsNullOrEmpty(dr("START" & j)) AndAlso Not String.IsNullOrEmpty(dr("END" & j)) Then
                    Dim holidays As New HolidayData
                    holidays.external_id = exId & "_" & j
                    holidays.name = name_ & "_" & j
                    holidays.start_date = NullToDate(dr("START" & j)).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    holidays.end_date = NullToDate(dr("END" & j)).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    holidays_list.Add(holidays)
                End If
            Next
            Return holidays_list
        Else
            Return Nothing
        End If
    End Function


    Private Function BuildBaseAPIRoute() As String

        Return m_sIPAddress

    End Function


    ''' <summary>
    ''' The Static locals make one client per instance, built on the first call with the address
    ''' current at that time. Its cookie container keeps the session cookie set by j_security_check,
    ''' so later xmlsql requests reuse the login.
    ''' </summary>
    Private Function GetRestClientWithCookies() As IRestClient
        Static m_Client As RestClient = Nothing
        Static m_CookieContainer As CookieContainer = New CookieContainer()

        If m_Client Is Nothing Then
            m_Client = New RestClient(Me.BuildBaseAPIRoute())
            m_Client.CookieContainer = m_CookieContainer
            m_Client.Timeout = -1
        End If
        Return m_Client
    End Function


    ''' <summary>
    ''' Every API call is a POST to a path relative to the base address; the no-cache headers go on
    ''' every request, and the caller adds the body.
    ''' </summary>
    Private Function BuildRestRequest(sURL As String) As RestRequest


        Dim request As RestRequest = New RestRequest(sURL, Method.POST)
        request.AddHeader("Connection", "keep-alive")
        request.AddHeader("Pragma", "no-cache")
        request.AddHeader("Cache-Control", "no-cache")
        Return request


    End Function


    ''' <summary>
    ''' Logs in with a form post of j_username and j_password to j_security_check on the shared
    ''' client, so the session cookie lands in its container. Returns True only for a successful XML
    ''' reply.
    ''' </summary>
    Private Function LoginToIProtectAPI(ByRef serr As String) As Boolean

        Dim bsuccess As Boolean = False
        Dim sWatch As New Stopwatch
        sWatch.Start()

        Dim client As RestClient = GetRestClientWithCookies()
        Dim request As RestRequest = New RestRequest("j_security_check", Method.POST)
        request.AddParameter("j_username", m_sUserName)
        request.AddParameter("j_password", m_sPassword)
        Dim response As IRestResponse = client.Execute(request)

        ' A successful reply that is not XML is taken as rejected credentials; a failed reply gets
        ' a message built from the status, the error message and the exception text.
        If response.IsSuccessful AndAlso response.ContentType.StartsWith("text/xml") Then
            bsuccess = True
        Else

            If response.IsSuccessful Then

                serr = "Bad UserName/Password"
            Else

                Dim sErrorMessage As String = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If Not String.IsNullOrEmpty(response.ErrorMessage) Then
                    sErrorMessage &= vbCrLf & response.ErrorMessage
                End If

                If Not response.ErrorException Is Nothing Then
                    sErrorMessage = sErrorMessage & vbCrLf & modGeneral.GetExceptionText(response.ErrorException, 25)
                End If

                serr = sErrorMessage

            End If
            bsuccess = False

        End If
        Return bsuccess

    End Function

    ''' <summary>
    ''' Quotes a value for the remote SQL: text that parses as a Long is written bare in invariant
    ''' form, so "42" stays 42, while anything else is wrapped in single quotes with inner quotes
    ''' doubled, so O'Brien becomes 'O''Brien' and Nothing becomes ''.
    ''' </summary>
    Private Function ToSqlLiteral(sValue As String) As String
        Dim lValue As Long
        If Long.TryParse(sValue, lValue) Then Return lValue.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "'" & If(sValue, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Runs one SQL query on the remote xmlsql endpoint and returns its ROW elements as a DataTable
    ''' whose columns are the requested ones, or Nothing with the reason in sErr on any failure. A
    ''' currentPage of 0 or more appends paging; -1 reads everything. An HTML reply triggers one
    ''' login and a single resend.
    ''' </summary>
    Private Function XMLSQLQuery(lsColumns As List(Of String), sTable As String, sOrderBy As String, ByRef sErr As String, Optional sWhereCondition As String = Nothing, Optional sInnerJoin As String = Nothing, Optional currentPage As Integer = -1, Optional bIsPicture As Boolean = False) As DataTable

        Dim MyData As New DataTable("ROW")

        Try
            Dim client As RestClient = GetRestClientWithCookies()

            Dim request As RestRequest = BuildRestRequest("xmlsql")

            ' For example, columns A and B from table T with condition X=1, order A, page 2 and
            ' size 5 give "SELECT A,B FROM T WHERE X=1 ORDER BY A OFFSET 10 LIMIT 5".
            Dim strsql As String = "SELECT "
            strsql &= String.Join(",", lsColumns)
            strsql &= " FROM " & sTable
            If Not String.IsNullOrEmpty(sInnerJoin) Then
                strsql &= sInnerJoin
            End If
            If Not String.IsNullOrEmpty(sWhereCondition) Then strsql &= " WHERE " & sWhereCondition
            If Not String.IsNullOrEmpty(sOrderBy) Then strsql &= " ORDER BY " & sOrderBy

            'if current page = -1 then no paged query
            If currentPage >= 0 Then
                Dim iOffset As Integer = currentPage * m_iPageSize
                strsql &= " OFFSET " & CType(iOffset, String) & " LIMIT " & CType(m_iPageSize, String)
            End If
            Dim xmlQueryBody As String = Nothing

            If bIsPicture Then
                xmlQueryBody = "<?xml version=""1.0"" encoding=""UTF-8""?> " & vbLf &
                                  "<query BLOBASREFID='false'>" & vbLf &
                                  "<sql>" & strsql & "</sql>" & vbLf &
                                  "</query>"
            Else
                xmlQueryBody = "<?xml version=""1.0"" encoding=""UTF-8""?> " & vbLf &
                                  "<query>" & vbLf &
                                  "<sql>" & strsql & "</sql>" & vbLf &
                                  "</query>"
            End If

            Me.RaiseLoggedEvent("XMLQUERY: " & strsql, LOG_TYPE.DEBUG)

            request.AddParameter("application/xml", xmlQueryBody, ParameterType.RequestBody)
            Dim response As IRestResponse = client.Execute(request)


            ' A successful text/html reply means the session is not logged in; when login fails,
            ' sErr holds its message and Nothing is returned without a resend.
            If response.IsSuccessful AndAlso response.ContentType.StartsWith("text/html") Then
                If Not Me.LoginToIProtectAPI(sErr) Then

                    Return Nothing

                Else
                    response = client.Execute(request)

                End If
            End If

            If response.IsSuccessful AndAlso response.ContentType.StartsWith("text/xml") Then

                ' An XML error reply puts the first DESCRIPTION into sErr and returns Nothing; it
                ' is logged at debug level here, and the callers log it again as an error.
                If (response.Content.Contains("<ERROR>")) Then
                    Dim dt As New DataTable("ERROR")
                    dt.Columns.Add("DESCRIPTION")
                    Using sr As StringReader = New StringReader(response.Content)
                        dt.ReadXml(sr)
                    End Using

                    sErr = NullToString(dt.Rows(0).Item("DESCRIPTION"), "")
                    Me.RaiseLoggedEvent("ERROR making XMLSQL Query on " & sTable & ":" & sErr, LOG_TYPE.DEBUG)



                    MyData = Nothing
                Else
                    ' Every requested column is declared before reading. This makes dr("NAME")
                    ' lookups in the mappers find the column even when a row omits it; the value
                    ' is then DBNull. A qualified name such as "R.READERID" is declared by its
                    ' column name, as the reply names it.
                    For Each column In lsColumns

                        MyData.Columns.Add(column.Substring(column.IndexOf(".") + 1))

                    Next

                    ' ROWSET wraps the ROW elements, read the same way GetStatus does it.
                    Using sr As StringReader = New StringReader(response.Content)
                        MyData.ReadXml(sr)
                    End Using
                    Me.RaiseLoggedEvent("Success making XMLSQL Query on " & sTable & ":" & CType(MyData.Rows.Count, String) & " records returned", LOG_TYPE.DEBUG)

                End If
            Else
                ' A transport failure, or a reply that is still not XML after the retry, returns
                ' Nothing with the client's error message.
                sErr = "Unsuccessful Request:" & response.ErrorMessage
                MyData = Nothing
            End If


        Catch ex As Exception

            ' Any exception, including a malformed reply that ReadXml cannot parse, returns
            ' Nothing with the exception text in sErr and an error log entry.
            sErr = "Exception in XMLSQLQuery: " & modGeneral.GetExceptionText(ex, 25)
            Me.RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
            MyData = Nothing
        End Try

        Return MyData


    End Function


End Class
