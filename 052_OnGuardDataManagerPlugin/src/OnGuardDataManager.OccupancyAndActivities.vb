' Pulls OnGuard badge last-location records and logged events, either through OpenAccess via
' GetOpenAccessData or through WMI queries, and turns them into user zone data and activities that
' are passed on through Raise events. BuildSegmentIDList and BuildPanelIDList turn
' m_lstOccupancySegments into a PANELID filter that UpdateOccupancy and DownloadOnGuardActivities
' append to their query text. Each sync method first copies every fetched record into a list, then
' opens its own DbConnection and builds Hashtables that map a reader to a local zone id from the
' zones and LNL_READER*AREA tables. The connection is closed in a Finally block.
' DownloadOnGuardActivities also moves m_sLastDMActivity forward and stores it in m_htSettings,
' and GetCardholderFields reads the property names of the Lnl_Cardholder WMI class.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager


#Region "  Private Data Storage"


#End Region


#Region " Util "

    ''' <summary>
    ''' Builds text from m_lstOccupancySegments in one of two forms. With bOrSeperator it builds an
    ''' OR chain such as "SEGMENTID = 3 OR SEGMENTID = 5", or PRIMARYSEGMENTID when bPrimarySegment
    ''' is set. Otherwise it builds a comma list such as "3,5" for use inside an SQL IN clause. An
    ''' empty list gives "".
    ''' </summary>
    Private Function BuildSegmentIDList(Optional ByVal bOrSeperator As Boolean = False, Optional bPrimarySegment As Boolean = False, Optional bIgnoreAllSegmentID As Boolean = False) As String

        Dim sOut As String = ""

        If (bOrSeperator) Then 'Query List
            'Not Too worry about this for now.   So not rewriting.. The All Segments should not be in the array

            If m_lstOccupancySegments.Count > 0 Then

                'Builds a list of OnGuard Areas into where I have my conditions
                Dim sSegment As String

                If bPrimarySegment Then
                    sSegment = "PRIMARYSEGMENTID = "
                Else
                    sSegment = "SEGMENTID = "
                End If
                For Each iArea As Integer In m_lstOccupancySegments

                    ' With bIgnoreAllSegmentID the -1 entry is skipped, so {3,-1,5} gives
                    ' "SEGMENTID = 3 OR SEGMENTID = 5". Without the flag, -1 is written like any
                    ' other id.
                    If Not bIgnoreAllSegmentID OrElse Not iArea = -1 Then
                        sOut &= sSegment & CStr(iArea) & " OR "
                    End If

                Next
                If Not String.IsNullOrEmpty(sOut) Then
                    ' Cuts the trailing " OR " (4 characters). This runs only when at least one
                    ' segment was written, so Substring never gets a negative length.
                    sOut = sOut.Substring(0, sOut.Length - 4)
                End If

            End If

        Else
            For Each iArea As Integer In m_lstOccupancySegments
                sOut &= iArea & ","
            Next
            ' Drops the trailing comma, so {3,5} goes from "3,5," to "3,5".
            sOut = sOut.TrimEnd(","c)

        End If

        Return sOut

    End Function


    ''' <summary>
    ''' Looks up the LNL_PANEL ids that belong to the configured segments and joins them as
    ''' "(PANELID=7) OR (PANELID=9)". Both sync methods wrap this text in parentheses and append it
    ''' to their OnGuard query.
    ''' </summary>
    Private Function BuildPanelIDList(Optional ByVal bIgnoreAllSegment As Boolean = False) As String
        Dim sOut As String = ""
        If Not m_lstOccupancySegments Is Nothing AndAlso m_lstOccupancySegments.Count > 0 Then

            ' Calls with all flags False, so this is the comma form and any -1 entry goes into the
            ' IN list unchanged.
            Dim sSegmentList As String = BuildSegmentIDList(False, False, False)

            If Not String.IsNullOrEmpty(sSegmentList) Then

                Dim idrc As DataRowCollection = Me.g_dbConn.GetDataRowsBySQL("SELECT ID FROM LNL_PANEL WHERE SEGMENTID IN (" & sSegmentList & ")", Nothing, Nothing, "")

                If Not idrc Is Nothing Then


                    For Each idr As DataRow In idrc
                        ' A NULL panel id is written as an empty value, giving "(PANELID=) OR ".
                        sOut &= "(PANELID=" & NullToString(idr("ID"), "") & ") OR "
                    Next

                End If

                ' Strips the last "OR " (3 characters) and leaves a trailing space. For example,
                ' one row with ID 7 gives "(PANELID=7) OR ", which becomes "(PANELID=7) ". When no
                ' rows come back, sOut stays "" and the callers add no panel filter.
                If sOut.Length > 5 Then
                    sOut = sOut.Substring(0, sOut.Length - 3)
                End If
            End If

        End If
        Return sOut
    End Function

#End Region


#Region " AECK Communication / Synchronization "


    ''' <summary>
    ''' Updates the occupancy for all persons.   
    ''' </summary>
    ''' <param name="sender">Either Cloud or the Dm Itself</param>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean

        ' When occupancy is switched off or not pulled, the method returns True, so the caller
        ' sees success without any data being fetched.
        If Not m_bOnGuardOccupancies Then
            Return True
        End If
        If m_bPullOccupancy = False Then
            Return True 'not neeed as occupy is used for next is pulled or this is the dm.
        End If
        Dim bOut As Boolean = True

        'pulls the persons last zone and then assigns it in the DB.
        Dim mc As Object = Nothing
        Dim mclstLnl_BadgeLastLocation As New List(Of Object)
        ' Base filter: only badges with access granted and a real person, meaning PersonID 0 is
        ' excluded.
        Dim strWQL_OccupancyfromLnl_BadgeLastLocation As String = "AccessFlag=1 AND PersonID != 0 "
        Dim conn As System.Data.Common.DbConnection = Nothing
        Dim dbTrans As System.Data.Common.DbTransaction = Nothing
        Dim lstZoneData As New List(Of BaseData)
        Dim sWmiError As String = ""


        ' A -1 in the segment list stands for all segments here, so in that case no panel
        ' restriction is added and every panel's last locations are pulled.
        If m_lstOccupancySegments IsNot Nothing AndAlso m_lstOccupancySegments.Count > 0 AndAlso Not m_lstOccupancySegments.Contains(-1) Then
            ' The comma list is used only to test that some segment exists before building the
            ' panel filter.
            Dim lstrPanels As String = BuildSegmentIDList()

            Dim sPanelFilter As String = ""
            If Not String.IsNullOrEmpty(lstrPanels) Then
                sPanelFilter = BuildPanelIDList(True)
                If Not String.IsNullOrEmpty(sPanelFilter) Then
                    strWQL_OccupancyfromLnl_BadgeLastLocation &= " AND (" & sPanelFilter & ")"
                End If
            End If


        End If

        Try

            If m_bUseOpenAccess Then
                ' The loop below enumerates mc, so it expects this call to have left the
                ' Lnl_BadgeLastLocation records in it.
                GetOpenAccessData("Lnl_BadgeLastLocation", True, mc, 1, m_iPageSize, "", -1, strWQL_OccupancyfromLnl_BadgeLastLocation, "1.0")
            Else

                Dim sWMIQuery As String = "SELECT * FROM Lnl_BadgeLastLocation WHERE " & strWQL_OccupancyfromLnl_BadgeLastLocation
                RaiseLoggedEvent("Management Query:  " & sWMIQuery, LOG_TYPE.VERBOSE)

                ' A Nothing scope is treated as a failed connection. The method returns False
                ' before any database work, and no occupancy event is raised.
                Dim scope As System.Management.ManagementScope = TestScopeConnect(sWmiError)

                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sWmiError, LOG_TYPE.ERROR)
                    Return False
                End If

                Dim searcher As New System.Management.ManagementObjectSearcher(scope, New System.Management.ObjectQuery(sWMIQuery))
                mc = searcher.Get()

            End If
            Dim i As Integer = 0

            ' Every record is copied into a list before the database connection opens. Progress is
            ' logged at records 1, 101, 201 and so on.
            For Each mo In mc
                mclstLnl_BadgeLastLocation.Add(mo)
                i += 1
                If (i Mod 100 = 1) Then
                    RaiseLoggedEvent("Lnl_BadgeLastLocation " & i, LOG_TYPE.VERBOSE)
                End If
            Next

            Try
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()


                'BEGIN Step 1.  Build a map of Each Lnl_Reader that enters or exists an area.  .

                'Reader is the Key and the Area is the Value
                Dim htLnl_Reader_Entering As New Hashtable 'Table.  ID, External_ID, LNL_READERENTERSAREA.READER
                ' Zone external ids carry the DM prefix, so REPLACE strips it to match the OnGuard
                ' AREA. Lookups below use a "PanelID:ReaderID" string key, so entries only match
                ' when READER holds text in that form.
                Dim dtZones As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, external_id, LNL_READERENTERSAREA.READER from zones INNER JOIN LNL_READERENTERSAREA ON LNL_READERENTERSAREA.AREA = REPLACE(zones.external_id, @prefix, '') ", New List(Of System.Data.Common.DbParameter) From {g_dbConn.NewDbParameter("prefix", DbType.String, GetExternalIDPrefix())}, conn, dbTrans, sWmiError)
                For Each dr As DataRow In dtZones.Rows
                    ' If a reader appears in several rows, the last row wins. A NULL zone id is
                    ' stored as -1.
                    htLnl_Reader_Entering(dr("READER")) = NullToInteger(dr("id"), -1)
                Next
                'Reader is the Key and the Area is the Value
                Dim htLnl_Reader_Exits As New Hashtable 'Table.  ID, External_ID, LNL_READEREXITSAREA.READER

                dtZones = g_dbConn.GetDataTableBySQL("SELECT id, external_id, LNL_READEREXITSAREA.READER from zones INNER JOIN LNL_READEREXITSAREA ON LNL_READEREXITSAREA.AREA = REPLACE(zones.external_id, @prefix, '') ", New List(Of System.Data.Common.DbParameter) From {g_dbConn.NewDbParameter("prefix", DbType.String, GetExternalIDPrefix())}, conn, dbTrans, sWmiError)
                For Each dr As DataRow In dtZones.Rows
                    htLnl_Reader_Exits(dr("READER")) = NullToInteger(dr("id"), -1)
                Next
                'Need to determine which are Invalid badges.  Keep track of them. 
                'BadgeNo, invalid
                Dim dtInvalidBadgesToDeviceCodes As New Hashtable
                ' Collects badges whose invalid column is set. The key has the DM prefix removed
                ' so it compares directly with the raw BADGEID coming from OnGuard.
                dtZones = g_dbConn.GetDataTableBySQL("SELECT badge_no, invalid from badges where deleted_at IS NULL AND external_id IS NOT NULL and invalid IS NOT NULL and invalid <> ''", conn, dbTrans, sWmiError)
                For Each dr As DataRow In dtZones.Rows
                    dtInvalidBadgesToDeviceCodes(RemoveDMPrefix(CStr(dr("badge_no")))) = NullToInteger(dr("invalid"), -1)
                Next

                'END Step 1.  Build a map of Each Lnl_Reader that enters or exists an area.  

                Dim iCount As Integer = 0
                For Each oILBL As Object In mclstLnl_BadgeLastLocation
                    ' Records with no event time cannot be placed in a zone, so they are skipped.
                    If Not oILBL("EventTime") Is Nothing Then ' No time. Can not place them

                        Dim user As New UserLastZoneData

                        Dim sEventTime As Date

                        If m_bUseOpenAccess Then
                            ' OpenAccess can return an empty string for EventTime, which would
                            ' make CDate fail, so those records are skipped too.
                            If (oILBL("EventTime") Is Nothing OrElse oILBL("EventTime") = "") Then
                                Continue For
                            End If
                            sEventTime = CDate(oILBL("EventTime"))

                        Else
                            ' WMI returns EventTime as a DMTF string, which this converter parses
                            ' into a local DateTime.
                            sEventTime = Management.ManagementDateTimeConverter.ToDateTime(CStr(oILBL("EventTime")))
                        End If


                        sEventTime = sEventTime.ToUniversalTime
                        Dim bIsInvalidatedBadge As Boolean = False
                        Dim strBadgeNo As String = NullToString(oILBL("BADGEID"), "")
                        If Not String.IsNullOrEmpty(strBadgeNo) AndAlso dtInvalidBadgesToDeviceCodes.ContainsKey(strBadgeNo) Then

                            ' An invalidated badge whose last event is more than 24 hours old is
                            ' forced out of every zone later on. The extra second makes this
                            ' record newer than the stored one. For example, an event from 30
                            ' hours ago is stamped at +1s and gets zone -1. If the event is under
                            ' 24 hours old, the badge is handled like any other.
                            If sEventTime < Now.ToUniversalTime.AddHours(-24) Then
                                'Artificially Adding a second to make the event
                                sEventTime = sEventTime.AddSeconds(1)
                                bIsInvalidatedBadge = True
                            End If
                        End If
                        ' The value is already UTC. Marking it Unspecified keeps later code from
                        ' treating it as local time and shifting it again.
                        sEventTime = DateTime.SpecifyKind(sEventTime, DateTimeKind.Unspecified)


                        user.current_zone_timestamp = CDate(sEventTime)
                        user.last_seen_timestamp = CDate(sEventTime)
                        user.external_id = GetExternalIDPrefix() & oILBL("PersonID")
                        'now see if the Reader Enters or Exists are in the Hash Tables above and do something about that.
                        Dim sReaderID As String = NullToString(oILBL("ReaderID"), "")
                        ' Builds the composite key used by both reader maps, for example PanelID
                        ' 12 and ReaderID 3 give "12:3".
                        Dim sPanelReaderID As String = oILBL("PanelID") & ":" & sReaderID


                        'Does this reader enter an area
                        Dim bEnters As Boolean = htLnl_Reader_Entering.ContainsKey(sPanelReaderID)
                        Dim bExit As Boolean = htLnl_Reader_Exits.ContainsKey(sPanelReaderID)
                        'No Area change. 
                        If bEnters OrElse bExit OrElse bIsInvalidatedBadge Then
                            If bIsInvalidatedBadge Then
                                user.current_zone_id = -1


                            ElseIf String.IsNullOrEmpty(sReaderID) Then
                                'This should set out of facility and last zone is unknown.
                            Else
                                Dim iIDOFZone As Integer = -1
                                ' When a reader appears in both maps, entering takes precedence. A
                                ' zone id of 0 is turned into -1, meaning no zone.
                                If bEnters Then
                                    iIDOFZone = CInt(htLnl_Reader_Entering(sPanelReaderID))
                                    If iIDOFZone = 0 Then
                                        iIDOFZone = -1
                                    End If
                                ElseIf bExit Then
                                    ' Passing through an exit reader leaves the person outside any
                                    ' zone, so the zone is -1.
                                    iIDOFZone = -1
                                End If

                                user.current_zone_id = iIDOFZone
                            End If
                            lstZoneData.Add(user)
                            iCount += 1
                            If iCount Mod 100 = 1 Then
                                RaiseLoggedEvent("Mapping Users/Areas for Lnl_BadgeLastLocation " & iCount, LOG_TYPE.VERBOSE)
                            End If

                        End If

                    End If


                Next

            Catch ex As Exception
                ' An error while mapping sets bOut to False, so even users who were already mapped
                ' are not sent (see the check after the outer Try).
                RaiseLoggedEvent("Error when mapping Lnl_BadgeLastLocation " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                bOut = False
            Finally
                ' The connection is closed and disposed whether mapping succeeded or failed.
                If Not conn Is Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If

            End Try
        Catch ex As Exception
            ' Catches errors from the fetch stage: the OpenAccess call, the WMI query, or
            ' enumerating its results.
            RaiseLoggedEvent("Error in OnGuard UpdateOccupancy:  " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bOut = False

        End Try
        ' The zone update is raised only when both stages succeeded and at least one user was
        ' mapped.
        If bOut AndAlso lstZoneData.Count > 0 Then
            RaiseUsersLastZoneUpdated(lstZoneData, False)
        End If

        Return bOut

    End Function




    ''' <summary>
    ''' Builds a time window and panel filter, fetches Lnl_LoggedEvent records, maps each one
    ''' through OnGuardMapActivity, and raises them as activities. Along the way it moves the stored
    ''' last-activity time forward. sLastUpdate is expected to be a DMTF string or "".
    ''' </summary>
    Private Sub DownloadOnGuardActivities(ByVal sLastUpdate As String)
        If m_bOnGuardActivities = False Then Exit Sub

        Dim sError As String = ""

        'OnGuard data uses the last update time.    If this is a DM DB it should use the last update time stored in the registry


        Dim bOut As Boolean = True

        'lnl_activity does not have an ID field.  So there is no way to ensure it is not duplicated.   
        'I'll go with 1 week of live data and just add it every time.. Just to avoid loosing data

        'So there may need to be a "Don't delete old Activities" setting,  when resyncing the table on the server.
        'Otherwise we will need to disable Autoclear and Resync the Lnl_LoggedEvent table.    If you want to.

        Dim strWQL_Activites As String = "PERSONID != '0'"
        ' The OpenAccess filter compares PERSONID as a number, while the WMI filter compares it as
        ' a quoted string.
        If m_bUseOpenAccess Then
            strWQL_Activites = "PERSONID != 0"
        End If

        ' With no last update, or when m_bIngoreDMLastHours is set, the window is the last
        ' m_iDownloadAcitivtyTimer hours. For example, a timer of 168 gives events from the past
        ' week.
        If sLastUpdate = "" Or m_bIngoreDMLastHours Then
            If m_bUseOpenAccess Then
                ' OpenAccess expects an ISO 8601 time in double quotes, with the local offset
                ' added from the "zzz" format.
                Dim sLastUpdateISO = (Now.AddHours(-1 * m_iDownloadAcitivtyTimer))
                ' The local UTC offset is appended as +hh:mm or -hh:mm.
                strWQL_Activites &= String.Format(" AND TIME > ""{0}{1}""", sLastUpdateISO.ToString(ISO_8601_FORMAT), sLastUpdateISO.ToString("zzz"))
            Else
                ' WMI compares TIME against a DMTF string in single quotes.
                strWQL_Activites &= " AND TIME > '" & Management.ManagementDateTimeConverter.ToDmtfDateTime(Now.AddHours(-1 * m_iDownloadAcitivtyTimer)) & "'"
            End If

        Else
            Dim dtLastUpdate As DateTime

            Try
                ' If sLastUpdate cannot be parsed as DMTF, the catch only logs at verbose level.
                ' The filter then has no TIME condition.
                dtLastUpdate = Management.ManagementDateTimeConverter.ToDateTime(sLastUpdate)
                Dim dtStartTime As DateTime = Now.AddHours(-1 * m_iDownloadAcitivtyTimer)
                If dtStartTime > dtLastUpdate Then
                    If m_bUseOpenAccess Then
                        sLastUpdate = Now.AddHours(-1 * m_iDownloadAcitivtyTimer).ToString
                        sLastUpdate = dtLastUpdate.ToString(ISO_8601_FORMAT & "zzz")
                        strWQL_Activites &= String.Format(" AND TIME > ""{0}""", sLastUpdate)


                    Else
                        ' The WMI start is clamped to the window. For example, with a 24-hour
                        ' timer and a last update three days ago, the query starts 24 hours ago.
                        sLastUpdate = Management.ManagementDateTimeConverter.ToDmtfDateTime(Now.AddHours(-1 * m_iDownloadAcitivtyTimer))
                        strWQL_Activites &= " AND TIME> '" & sLastUpdate & "'"
                    End If


                Else
                    If m_bUseOpenAccess Then
                        sLastUpdate = dtLastUpdate.ToString(ISO_8601_FORMAT & "zzz")


                        strWQL_Activites &= String.Format(" AND TIME > ""{0}""", sLastUpdate)
                    Else
                        ' When the last update lies inside the window, the original DMTF string is
                        ' used unchanged as the start.
                        strWQL_Activites &= " AND TIME> '" & sLastUpdate & "'"
                    End If

                End If


            Catch ex As Exception
                RaiseLoggedEvent("DownloadOnGuardActivities Error:  " & ex.ToString, LOG_TYPE.VERBOSE)
            End Try

        End If
        ' Same panel filter as occupancy, but without the -1 check, so a -1 entry goes into the
        ' segment IN list.
        Dim sSegmentList As String = BuildSegmentIDList(False, False, False)
        Dim sPanelFilter As String = ""
        If Not String.IsNullOrEmpty(sSegmentList) Then
            sPanelFilter = BuildPanelIDList(True)
            If Not String.IsNullOrEmpty(sPanelFilter) Then
                strWQL_Activites &= " AND (" & sPanelFilter & ")"
            End If
        End If


        Dim lstActivities As New List(Of Ralvaria.Models.BaseData)

        Dim conn As System.Data.Common.DbConnection = Nothing
        Dim dbTrans As System.Data.Common.DbTransaction = Nothing

        Dim mc As Object = Nothing
        Dim mclstLnl_LoggedEvent As New List(Of Object)

        Dim iCount As Integer = 0

        Try

            If m_bUseOpenAccess Then
                GetOpenAccessData("lnl_loggedEvent", True, mc, 1, m_iPageSize, "", -1, strWQL_Activites, "1.0")
            Else
                Dim sWMIQuery As String = "SELECT * FROM Lnl_LoggedEvent WHERE " & strWQL_Activites
                RaiseLoggedEvent("Management Query:  " & sWMIQuery, LOG_TYPE.VERBOSE)

                Dim scope As System.Management.ManagementScope = TestScopeConnect(sError)

                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.ERROR)
                    bOut = False
                    Exit Sub
                End If

                Dim searcher As New Management.ManagementObjectSearcher(scope, New Management.ObjectQuery(sWMIQuery))
                mc = searcher.Get() ' this takes a way too long time.

            End If
            ' Nothing returned means nothing to sync. Leaving here still runs the Finally block.
            If mc Is Nothing Then
                RaiseLoggedEvent("Lnl_LoggedEvent " & iCount, LOG_TYPE.VERBOSE)
                RaiseLoggedEvent("No Activities to Sync", LOG_TYPE.DEBUG)

                Exit Sub
            End If


            For Each mo In mc
                mclstLnl_LoggedEvent.Add(mo)
                iCount += 1
                ' Progress is logged at events 1, 51, 101 and so on.
                If iCount Mod 50 = 1 Then
                    RaiseLoggedEvent("Lnl_LoggedEvent " & iCount, LOG_TYPE.VERBOSE)
                End If
            Next
            ' With no events, the method leaves before opening a database connection and before
            ' touching the stored last-activity time.
            If iCount = 0 Then
                Exit Sub
            End If
            RaiseLoggedEvent("Lnl_LoggedEvent " & iCount, LOG_TYPE.VERBOSE)
            conn = g_dbConn.CreateDbConnection("")
            conn.Open()


            'BEGIN Step 1.  Build a map of Each Lnl_Reader that enters or exists an area.  

            Dim htLnl_Reader_Entering As New Hashtable 'Table.  ID, External_ID, LNL_READERENTERSAREA.READER

            'Reader is the Key and the Area is the Value
            Dim dtZones As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, external_id, LNL_READERENTERSAREA.READER from zones INNER JOIN LNL_READERENTERSAREA ON LNL_READERENTERSAREA.AREA = REPLACE(zones.external_id, @prefix, '') ", New List(Of System.Data.Common.DbParameter) From {g_dbConn.NewDbParameter("prefix", DbType.String, GetExternalIDPrefix())}, conn, dbTrans, sError)
            ' Only the entering-reader map is built here. It is passed to OnGuardMapActivity
            ' together with the open connection.
            For Each dr As DataRow In dtZones.Rows
                htLnl_Reader_Entering(dr("READER")) = NullToInteger(dr("id"), -1)
            Next


            Dim bWriteNewActivityDate As Boolean = False
            For Each objLnl_LoggedEvent As Object In mclstLnl_LoggedEvent
                Dim activity As ActivityData = OnGuardMapActivity(objLnl_LoggedEvent, htLnl_Reader_Entering, conn, dbTrans)
                ' .Value throws when the record has no timestamp. The outer catch then sets bOut
                ' to False, and no activities are raised for this run.
                Dim timestamp As DateTime = GetTimestampFromQueryObject(objLnl_LoggedEvent).Value

                ' A record the mapper rejects still counts toward the latest activity time below.
                If Not activity Is Nothing Then lstActivities.Add(activity)
                'this is a feature to let the DM have the last Activity time in case an older Activity is synced and missed.
                If m_sLastDMActivity = "" OrElse timestamp > Management.ManagementDateTimeConverter.ToDateTime(m_sLastDMActivity) Then
                    m_sLastDMActivity = Management.ManagementDateTimeConverter.ToDmtfDateTime(timestamp)
                    bWriteNewActivityDate = True
                End If

            Next

            If bWriteNewActivityDate Then
                ' The new time is saved in the settings table and announced through
                ' RaiseTableStateChangedFromDataManager.
                m_htSettings("dm_last_activity") = m_sLastDMActivity
                RaiseTableStateChangedFromDataManager("dm_last_activity", m_sLastDMActivity)
            End If

        Catch ex As Exception
            bOut = False
            RaiseLoggedEvent("Error in OnGuard UpdateActivities:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)

        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If

        End Try
        ' Activities are raised only when the whole run succeeded, at least one was mapped, and
        ' m_bActivitiesFromDM is set.
        If bOut And lstActivities.Count > 0 Then
            If m_bActivitiesFromDM Then


                RaiseActivitiesAdded(lstActivities)
            End If
        End If


    End Sub

#End Region


#Region " AECK Communication "


    ''' <summary>
    ''' Returns the property names of the Lnl_Cardholder WMI class. This always goes through WMI,
    ''' whatever m_bUseOpenAccess is set to. When the scope cannot be created, the list comes back
    ''' empty.
    ''' </summary>
    Public Function GetCardholderFields() As List(Of String)
        Dim iOut As New List(Of String)

        Dim sError As String = ""

        Dim scope As System.Management.ManagementScope = TestScopeConnect(sError)

        If scope Is Nothing Then
            RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sError, LOG_TYPE.ERROR)

            Return iOut
        End If

        Dim mc As System.Management.ManagementClass


        ' Binds to the class definition rather than querying instances, so the names come from the
        ' schema even when no cardholders exist.
        mc = New Management.ManagementClass(scope, New Management.ManagementPath("Lnl_Cardholder"), Nothing)

        For Each prop As System.Management.PropertyData In mc.Properties
            iOut.Add(prop.Name)
        Next


        Return iOut

    End Function


#End Region

End Class
