' Pulls timezone intervals, holidays, pictures and recent area occupancy from an external
' access-control source, and provides the row mappers for readers, doors, users and badges. Each
' Update method follows the same path: on a partial sync it builds a WHERE clause from
' GetTableLastUpdated, runs the query, reads rows with FetchNextRow, maps each row with a Map
' helper, and hands the results on through the Raise... events. On a full sync, the collected
' records also go to GetDeletedRecords so removals can be raised. Local lookups (timezones,
' timezone_intervals, zones) are loaded from g_dbconn into hashtables keyed by external_id before
' the row loop, so mappers can turn external ids into local ids. The Map functions read named
' columns from the current ACEQuery row, so they belong after a successful FetchNextRow. The
' Update methods log failures and return False instead of throwing.
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Imports System.Data.Common

Partial Public Class Bosch5SyncClass

#Region "Private Variables - ACE Database Parameters"
    ' XPE Badge Activity occupancy parameters
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True whenever the source query succeeds, even if it yields no rows. It returns False
    ''' if the query reports an error code or any exception escapes the loop, and in that case no
    ''' removal or update events are raised.
    ''' </summary>
    Private Function UpdateTimeZoneIntervals(ByVal engine As AccessEngine,
                                             ByVal bPartial As Boolean,
                                             ByVal lTimezones As List(Of BaseData)) As Boolean

        Dim fSuccess As Boolean = False
        Dim nResult As API_RETURN_CODES_CS
        RaiseloggedEvent("Begin Update TimeZone Intervals", Logging.LOG_TYPE.DEBUG)

        Dim objTran As DbTransaction = Nothing
        Dim objConn As DbConnection = Nothing
        Try
            Using QUERY As ACEQuery = New ACEQuery(engine)
                'Timezone Engine
                Dim sWhere As String = ""
                ' On a partial sync, only rows changed or created after the stored stamp for the
                ' "timezones" table are requested. On a full sync sWhere stays empty and every row
                ' is selected.
                If (bPartial) Then
                    Dim sLastUpdatedTime = GetTableLastUpdated("timezones", "external_data")
                    sWhere = "DATEUPDATED > '" & sLastUpdatedTime & "' OR DATECREATED > '" & sLastUpdatedTime & "'"
                End If
                ' The LEFT JOIN keeps each DMPERTM row even when no DAYMODELSAC row matches, so
                ' the day-model columns can be empty for such rows. Each row carries up to three
                ' begin/end interval pairs.
                nResult = QUERY.Select("DMPERTM.TMID,DAYMODELSAC.DMID,DAYMODELSAC.NAME,DAYMODELSAC.DESCRIPTION,DAYMODELSAC.INTERVAL1B,DAYMODELSAC.INTERVAL1E,DAYMODELSAC.INTERVAL2B,DAYMODELSAC.INTERVAL2E,DAYMODELSAC.INTERVAL3B,DAYMODELSAC.INTERVAL3E", "DMPERTM LEFT JOIN DAYMODELSAC ON DAYMODELSAC.DMID = DMPERTM.DMID", sWhere)

                If (nResult = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    RaiseloggedEvent("Timezone Interval Query Success", Logging.LOG_TYPE.DEBUG)
                    ' Existing local intervals are indexed by external_id so the mapper can match
                    ' incoming rows to stored records. If two rows share an external_id, the later
                    ' one overwrites the earlier in the table.
                    Dim htTimezonesIntervals As New Hashtable

                    Dim sSql As String = "SELECT * FROM timezone_intervals WHERE external_id IS NOT NULL"
                    Dim dt As DataTable = Me.g_dbconn.GetDataTableBySQL(sSql, Nothing, Nothing, "")

                    If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                        For Each dr As DataRow In dt.Rows
                            Dim zn As New TimezoneIntervalData
                            zn.Fill(dr)
                            htTimezonesIntervals(zn.external_id) = zn
                        Next
                    End If

                    ' Maps a timezone's external_id to its local id, so mapped intervals can be
                    ' attached to the local parent timezone.
                    Dim htTimezones As New Hashtable
                    sSql = "SELECT id, external_id FROM timezones WHERE external_id IS NOT NULL"
                    dt = Me.g_dbconn.GetDataTableBySQL(sSql, Nothing, Nothing, "")

                    If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                        For Each dr As DataRow In dt.Rows
                            htTimezones(dr("external_id")) = dr("id")
                        Next
                    End If

                    Dim lTimezoneIntervals As New List(Of BaseData)
                    Dim iCount As Integer = 0

                    Do While (QUERY.FetchNextRow)
                        iCount += 1

                        ' The mapper returns a list, so one source row may produce several
                        ' intervals. A null or empty result adds nothing.
                        Dim lTimezoneIntervalsTemp = MapTimezonesIntervals(QUERY, htTimezones, htTimezonesIntervals)

                        If Not lTimezoneIntervalsTemp Is Nothing AndAlso lTimezoneIntervalsTemp.Count > 0 Then
                            lTimezoneIntervals.AddRange(lTimezoneIntervalsTemp)
                        End If

                        ' Progress is logged once per hundred rows, for example at row 100 and row
                        ' 200, and not for the remainder.
                        If (iCount Mod 100 = 0) Then
                            RaiseloggedEvent("Downloaded " & iCount & " timezones", Logging.LOG_TYPE.INFORMATION)
                        End If
                    Loop

                    ' Deletion detection runs only on a full sync. A partial result holds just the
                    ' changed rows, so it is not a complete picture to compare against local
                    ' records.
                    If bPartial = False Then
                        Dim lDeletedTimezonesIntervals = GetDeletedRecords("timezone_intervals", lTimezoneIntervals)

                        If lDeletedTimezonesIntervals.Count > 0 Then RaiseTimezoneIntervalsRemoved(lDeletedTimezonesIntervals)
                    End If

                    If (lTimezoneIntervals.Count > 0) Then
                        RaiseTimezoneIntervalsUpdated(lTimezoneIntervals)
                    End If

                    ' Success means the query ran and was processed. It is set even when no
                    ' intervals were found or raised.
                    fSuccess = True
                Else
                    fSuccess = False
                    RaiseloggedEvent("Failed to query timezones intervals. Error message: " & nResult.ToString(), Logging.LOG_TYPE.ERROR)
                End If

            End Using

        Catch ex As Exception
            RaiseloggedEvent("Failed to update timezones intervals: " & ex.Message, Logging.LOG_TYPE.ERROR)

            fSuccess = False

        Finally
            If objConn IsNot Nothing Then
                If Not objConn.State = ConnectionState.Closed Then
                    objConn.Close()
                End If
                objConn.Dispose()
                objConn = Nothing
            End If
        End Try

        Return fSuccess

    End Function

    ''' <summary>
    ''' lHolidays is supplied by the caller and appended to, so it must already exist. Anything it
    ''' held beforehand is passed to GetDeletedRecords and RaiseHolidaysUpdated along with the new
    ''' rows. After return the caller sees the full collected list.
    ''' </summary>
    Private Function UpdateHolidays(ByVal engine As AccessEngine,
                                    ByVal bPartial As Boolean,
                                    ByRef lHolidays As List(Of BaseData)) As Boolean

        Dim fSuccess As Boolean = False
        Dim nResult As API_RETURN_CODES_CS
        RaiseloggedEvent("Begin Update Holidays", Logging.LOG_TYPE.DEBUG)
        Dim nDate As DateTime = Now

        Dim objTran As DbTransaction = Nothing
        Dim objConn As DbConnection = Nothing
        Try
            Using QUERY As ACEQuery = New ACEQuery(engine)
                'Holidays Engine
                Dim strWhere As String = ""
                Dim sLastUpdatedTime As String
                ' The partial filter uses the same changed-or-created test as the other syncs,
                ' keyed on the stored stamp for "holidays".
                If (bPartial) Then
                    sLastUpdatedTime = GetTableLastUpdated("holidays", "external_data")
                    strWhere = "DATEUPDATED > '" & sLastUpdatedTime & "' OR DATECREATED > '" & sLastUpdatedTime & "'"
                End If
                ' Every column of specialdays is selected so MapHolidays can read whatever it
                ' needs from the row.
                nResult = QUERY.Select("*", "specialdays", strWhere)

                If (nResult = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    RaiseloggedEvent("Special Day Query Success", Logging.LOG_TYPE.DEBUG)
                    Dim iCount As Integer = 0
                    Do While (QUERY.FetchNextRow)
                        iCount += 1

                        ' Rows for which MapHolidays returns Nothing are neither raised nor
                        ' included in the list given to GetDeletedRecords.
                        Dim Holiday = MapHolidays(QUERY)
                        If (Holiday IsNot Nothing) Then
                            lHolidays.Add(Holiday)
                        End If

                        If (iCount Mod 100 = 0) Then
                            RaiseloggedEvent("Downloaded " & iCount & " holidays", Logging.LOG_TYPE.INFORMATION)
                        End If

                    Loop

                    ' As with intervals, removals are computed only when the whole table was read.
                    If bPartial = False Then
                        Dim lDeletedHolidays = GetDeletedRecords("holidays", lHolidays)

                        If lDeletedHolidays.Count > 0 Then RaiseHolidaysRemoved(lDeletedHolidays)
                    End If

                    If (lHolidays.Count > 0) Then
                        RaiseHolidaysUpdated(lHolidays)
                    End If

                    fSuccess = True
                Else
                    fSuccess = False
                    RaiseloggedEvent("Failed to query holidays. Error message: " & nResult.ToString(), Logging.LOG_TYPE.ERROR)
                End If

            End Using

        Catch ex As Exception
            RaiseloggedEvent("Failed to update holidays: " & ex.Message, Logging.LOG_TYPE.ERROR)

            fSuccess = False

        Finally
            If objConn IsNot Nothing Then
                If Not objConn.State = ConnectionState.Closed Then
                    objConn.Close()
                End If
                objConn.Dispose()
                objConn = Nothing
            End If
        End Try

        Return fSuccess

    End Function

    ''' <summary>
    ''' Reads photos joined to their persons straight from the source SQL database, page by page.
    ''' Each page is raised as soon as it is mapped, and only the picture keys are kept for deletion
    ''' detection at the end. Returns True without doing anything when picture download is turned
    ''' off.
    ''' </summary>
    Private Function UpdatePictures(ByVal engine As AccessEngine, ByVal bPartial As Boolean) As Boolean

        If Not m_bDownloadPictures Then
            Me.RaiseloggedEvent("Pictures sync disabled... skipping.", Logging.LOG_TYPE.DEBUG)
            Return True
        End If

        Dim bRet As Boolean = True

        ' Holds pictures to update
        Dim lPictures As New List(Of BaseData)
        Dim lPictureKeys As New List(Of BaseData)

        Dim sError As String = ""
        Dim strWhere As String = ""
        ' The direct source connection is created on first use through TestBoschConnection. If
        ' that fails, the method returns False before any query runs.
        If (m_BoschConn Is Nothing) Then
            bRet = TestBoschConnection(sError)

            ' Abort if we can't create a new connection to Bosch5 DB
            If Not bRet Then
                RaiseloggedEvent("Bosch DB not connected. Aborting Pictures Download.", Logging.LOG_TYPE.ERROR)
                Return False
            End If
        End If

        Try

            RaiseloggedEvent("Begin Update Pictures", Logging.LOG_TYPE.DEBUG)
            ' The partial condition is wrapped in parentheses so the DATEDELETED test appended
            ' below applies to both OR branches.
            If (bPartial) Then
                Dim sLastUpdatedTime = GetTableLastUpdated("pictures", "external_data")
                strWhere = "(p.DATEUPDATED > '" & sLastUpdatedTime & "' OR p.DATECREATED > '" & sLastUpdatedTime & "')"
            End If
            Dim nDate As DateTime = Now

            ' Only photos of persons without a DATEDELETED value are pulled. For example, a
            ' partial sync yields "(p.DATEUPDATED > 'x' OR p.DATECREATED > 'x') AND c.DATEDELETED
            ' IS NULL ".
            If (String.IsNullOrEmpty(strWhere)) Then
                strWhere = "c.DATEDELETED IS NULL "
            Else
                strWhere += " AND c.DATEDELETED IS NULL "
            End If

            Dim iPage As Integer = 1
            Dim iCount As Integer = 0
            Dim Continue_Loop As Boolean = True

            While Continue_Loop

                Dim sQuery As String = ""

                ' With a positive page size, OFFSET/FETCH paging ordered by PERSID keeps the pages
                ' from overlapping. For example, a size of 50 on page 3 skips 100 rows and fetches
                ' rows 101 to 150.
                If m_iPicturesPageSize > 0 Then
                    Dim skip_count As Integer = (iPage - 1) * m_iPicturesPageSize
                    sQuery = "SELECT p.PERSID, p.IMAGE, p.DATECREATED, p.DATEUPDATED " & _
                    "FROM acedb.bsuser.photos p " & _
                    "INNER JOIN acedb.bsuser.persons c " & _
                    "ON p.persid = c.persid " & _
                    "WHERE " & strWhere & " ORDER BY p.PERSID OFFSET " & _
                         skip_count & " ROWS FETCH NEXT " & m_iPicturesPageSize & " ROWS ONLY"
                Else
                    ' With a page size of zero or less, everything is fetched in one query and the
                    ' loop stops after this pass.
                    sQuery = "SELECT p.PERSID, p.IMAGE, p.DATECREATED, p.DATEUPDATED " & _
                    "FROM acedb.bsuser.photos p " & _
                    "INNER JOIN acedb.bsuser.persons c " & _
                    "ON p.persid = c.persid " & _
                    "WHERE " & strWhere & " ORDER BY p.PERSID "

                    Continue_Loop = False
                End If

                RaiseloggedEvent("Pulling pictures with query: " & sQuery, Logging.LOG_TYPE.VERBOSE)

                Dim dt = m_BoschConn.GetDataTableBySQL(sQuery, Nothing, Nothing, sError)

                ' A failed query stops paging. Pictures raised on earlier pages stay raised, but
                ' the method returns False and skips deletion detection.
                If dt Is Nothing Then
                    bRet = False
                    RaiseloggedEvent("Failed to pull pictures with error: " & sError, Logging.LOG_TYPE.ERROR)
                    Exit While
                End If

                ' An empty page ends the loop, because Continue While re-tests the now-False
                ' condition. This covers a total that is an exact multiple of the page size: 100
                ' rows at size 50 end on an empty page 3.
                If dt.Rows.Count < 1 Then
                    Continue_Loop = False
                    Continue While
                End If

                RaiseloggedEvent("Picture Query Success for page " & iPage, Logging.LOG_TYPE.DEBUG)

                ' A page shorter than the page size must be the last one. For example, 30 rows at
                ' size 50 end the loop after this pass.
                If dt.Rows.Count < m_iPicturesPageSize Then
                    Continue_Loop = False
                End If

                For Each dr As DataRow In dt.Rows

                    ' This is the actual picture record
                    Dim pic = MapPictureFromDB(dr)

                    ' lPictures is cleared after every page, so the key-only PictureData list,
                    ' holding just external_id, is what carries every picture through to
                    ' GetDeletedRecords.
                    If pic IsNot Nothing Then

                        ' This used for to remove old pictures that already have been processed
                        lPictureKeys.Add(New PictureData With {
                                         .external_id = pic.external_id})

                        ' This used for to update uploaded or modified user pictures
                        lPictures.Add(pic)
                        iCount += 1
                    End If

                Next dr

                ' Raising and clearing per page keeps at most one page of image data in lPictures
                ' at a time.
                If lPictures.Count > 0 Then
                    RaisePicturesUpdated(lPictures)
                    lPictures.Clear()
                End If


                iPage += 1

            End While

            ' Raise whatever is left being processed
            If lPictures.Count > 0 Then
                RaisePicturesUpdated(lPictures)
                lPictures.Clear()
            End If

            RaiseloggedEvent("All pictures downloaded. Total: " & iCount, Logging.LOG_TYPE.INFORMATION)

            ' Removals use the keys from every page. They run only on a full sync that completed
            ' without a query failure or exception.
            If bPartial = False Then
                Dim lDeletedPictures = GetDeletedRecords("pictures", lPictureKeys)

                If lDeletedPictures.Count > 0 Then RaisePicturesRemoved(lDeletedPictures)
            End If

        Catch ex As Exception
            RaiseloggedEvent("Failed to update pictures: " & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)

            bRet = False

        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' UpdateOccupancy is used to update the people counting as the eviewer states "recently" in the last 60 min
    '''  RaiseUsersLastZoneUpdated updates the lastzonedetected to now for these people and region_datapoint is calculated in DETTimestampService
    ''' </summary>
    Private Function UpdateOccupancy(ByRef engine As AccessEngine) As Boolean

        Dim bRet As Boolean = False

        RaiseloggedEvent("Begin Update XPE Badge Activity:", Logging.LOG_TYPE.DEBUG)

        Dim objConn As DbConnection = Nothing

        ' The look-back start is never more than one day old. If the last sync was three days ago,
        ' dtSince becomes now minus one day and the stored value is updated to match.
        If (Me.m_dtLastOccupancySync < DateTime.Now.AddDays(-1)) Then
            Me.m_dtLastOccupancySync = DateTime.Now.AddDays(-1)
        End If

        ' Holds the time frame bounderies
        Dim dtSince As Date = Me.m_dtLastOccupancySync

        ' A positive minimum widens the window to at least that many hours. With 2 hours and a
        ' last sync 10 minutes ago, dtSince becomes now minus 2 hours. With a last sync 5 hours
        ' ago, it stays at 5 hours ago.
        If (Me.m_iMinOccupancyHours > 0) Then
            Dim dtTemp As Date = DateTime.Now.AddHours(-Me.m_iMinOccupancyHours)
            If (dtSince >= dtTemp) Then
                dtSince = dtTemp
            End If
        End If

        Try

            Using QUERY As ACEQuery = New ACEQuery(engine)
                ' dtSince is converted to UTC before formatting with m_sLastTimestampFormat, so
                ' the comparison assumes accesstime is held in UTC.
                Dim sWhere As String = "accesstime > '" & Format(dtSince.ToUniversalTime(), m_sLastTimestampFormat) & "'"

                ' Current time (before query) will be used to save last sync time
                Dim dtQueryTime As Date = Date.Now

                ' dtQueryTime is taken before the query, so rows written while the query runs fall
                ' into the next window instead of being missed. Each row supplies the person, area
                ' and formatted access time.
                Dim nResult As API_RETURN_CODES_CS = QUERY.Select("persid,areaid,FORMAT(accesstime, 'yyyy-MM-dd HH:mm:ss') as accesstime,parkingareaid,accesstimep", "currentaccessstate", sWhere)

                If (nResult = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    RaiseloggedEvent("Current Zone Query Success", Logging.LOG_TYPE.DEBUG)

                    ' Holds the zones to be updated
                    Dim lUserZones As New List(Of BaseData)
                    ' Maps a zone's external_id to its local id. Deleted zones are excluded, so
                    ' activity in them finds no local zone.
                    Dim htZones As New Hashtable

                    ' Creates a hash-table to look up zone ids by external number
                    Dim sSqlQuery As String = "SELECT id, external_id FROM zones WHERE deleted_at IS NULL AND external_id IS NOT NULL"
                    Dim dt = Me.g_dbconn.GetDataTableBySQL(sSqlQuery, Nothing, Nothing, "")

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            htZones(dr("external_id")) = dr("id")
                        Next
                    End If

                    Dim iCount As Integer = 0
                    Do While (QUERY.FetchNextRow)
                        iCount += 1
                        ' The ID prefix is passed so the mapper can build the same prefixed keys
                        ' that the zones table uses.
                        Dim userLastZone = MapUserLastZone(QUERY, htZones, m_sIDPrefix)
                        If (userLastZone IsNot Nothing) Then
                            lUserZones.Add(userLastZone)
                        End If
                        If (iCount Mod 100 = 0) Then
                            RaiseloggedEvent("Downloaded " & iCount & " XPE Badge Activity ", Logging.LOG_TYPE.INFORMATION)
                        End If
                    Loop

                    If (lUserZones.Count > 0) Then
                        RaiseUsersLastZoneUpdated(lUserZones)
                    End If

                    ' The last-sync time advances only on success and is reported through
                    ' RaiseTableStateChangedFromDataManager. On failure the next run starts again
                    ' from the old dtSince.
                    bRet = True
                    m_dtLastOccupancySync = dtQueryTime
                    RaiseTableStateChangedFromDataManager("occupancy_sync_last_run", dtQueryTime.ToString)
                Else
                    bRet = False
                    RaiseloggedEvent("Failed to query User Last Zone:. Error message: " & nResult.ToString(), Logging.LOG_TYPE.ERROR)
                End If

                QUERY.Reset()

            End Using
        Catch ex As Exception
            RaiseloggedEvent("Failed to update User Last Zone: " & modGeneral.GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)

            bRet = False

        Finally
            If objConn IsNot Nothing Then
                If Not objConn.State = ConnectionState.Closed Then
                    objConn.Close()
                End If
                objConn.Dispose()
                objConn = Nothing
            End If
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Returns a ReaderData only when the DEVDIRCT parameter is non-empty and the orderno ends in a
    ''' segment starting with "R" followed by digits; otherwise it returns Nothing. For example,
    ''' "AB-R12" gives "R12" and a reader, "RD5" gives "D5" and no reader, and "123" or "" finds no
    ''' letter at all.
    ''' </summary>
    Private Function MapReader(ByVal QUERY As ACEQuery) As BaseData

        Dim reader As ReaderData = Nothing
        Dim cv_id As New ACEColumnValue
        Dim cv_description As New ACEColumnValue
        Dim cv_displaytext As New ACEColumnValue
        Dim cv_systemtype As New ACEColumnValue
        Dim cv_orderno As New ACEColumnValue
        Dim cv_parameters As New ACEColumnValue
        Dim cv_devgroupid As New ACEColumnValue

        QUERY.GetRowData("description", cv_description)
        QUERY.GetRowData("displaytext", cv_displaytext)
        QUERY.GetRowData("id", cv_id)
        QUERY.GetRowData("systemtype", cv_systemtype)
        QUERY.GetRowData("orderno", cv_orderno)
        QUERY.GetRowData("parameters", cv_parameters)
        QUERY.GetRowData("devgroupid", cv_devgroupid)

        Dim parameters = Me.ParseParameter(cv_parameters.value, "DEVDIRCT")

        If parameters <> "" Then

            Dim sOrderNo As String = cv_orderno.value
            ' i stays -1 when every character is a digit or the string is empty. Otherwise it
            ' holds the index of the last non-digit, which is where the trailing segment starts.
            Dim i = -1

            ' We need to strip out the number from letter from orderno field. This is needed for elevators.
            For w = sOrderNo.Length - 1 To 0 Step -1
                If Not IsNumeric(sOrderNo.Chars(w)) Then
                    i = w
                    Exit For
                End If
            Next

            If (i > -1 AndAlso sOrderNo.Substring(i, sOrderNo.Length - i).StartsWith("R")) Then

                reader = New ReaderData
                reader.name = cv_displaytext.value
                reader.external_id = cv_id.value
                ' Packs the device group id and the DEVDIRCT value into one field, separated by
                ' "|". For example, group 12 gives "12|" followed by that value.
                reader.external_data_2 = cv_devgroupid.value & "|" & parameters
                ' The source's updated-or-created stamp goes into external_data, as it does for
                ' badges.
                reader.external_data = CStr(Me.getExternalUpdatedOrCreatedAt(QUERY))

            End If

        End If

        Return reader

    End Function

    ''' <summary>
    ''' Builds the door records for one device-group row. The zones come from the AREASRC and
    ''' AREADEST parameters, and the readers come from htReaders under the row's devgroupid. It
    ''' returns the original door, preceded by a "_2" duplicate when either reader list holds more
    ''' than one entry.
    ''' </summary>
    Private Function MapDoors(ByVal QUERY As ACEQuery,
                              ByVal htZones As Hashtable,
                              ByVal htReaders As Hashtable) As List(Of BaseData)

        Dim lDoors As New List(Of BaseData)

        Dim cv_devgroupid As New ACEColumnValue
        Dim cv_devgroup As New ACEColumnValue
        Dim cv_type As New ACEColumnValue
        Dim cv_description As New ACEColumnValue
        Dim cv_displaytext As New ACEColumnValue
        Dim cv_parameters As New ACEColumnValue
        Dim cv_areasrc As New ACEColumnValue
        Dim cv_areadest As New ACEColumnValue
        Dim cv_direction As New ACEColumnValue
        Dim cv_orderno As New ACEColumnValue

        QUERY.GetRowData("devgroupid", cv_devgroupid)
        QUERY.GetRowData("devgroup", cv_devgroup)
        QUERY.GetRowData("type", cv_type)
        QUERY.GetRowData("description", cv_description)
        QUERY.GetRowData("displaytext", cv_displaytext)
        QUERY.GetRowData("parameters", cv_parameters)
        QUERY.GetRowData("direction", cv_direction)
        QUERY.GetRowData("orderno", cv_orderno)

        Dim sParameters = cv_parameters.value

        Dim areasrc = Me.ParseParameter(sParameters, "AREASRC")
        Dim areadest = Me.ParseParameter(sParameters, "AREADEST")

        ' -1 marks a zone that was not found. Lookups use the prefixed external id: with prefix
        ' "X" and AREASRC "5", the key is "X5".
        Dim iAreaSrc As Integer = -1
        If htZones.ContainsKey(m_sIDPrefix & areasrc) Then
            iAreaSrc = htZones(m_sIDPrefix & areasrc)
        End If

        Dim iAreaDest As Integer = -1
        If htZones.ContainsKey(m_sIDPrefix & areadest) Then
            iAreaDest = htZones(m_sIDPrefix & areadest)
        End If

        Dim door As New DoorData
        door.external_id = cv_devgroupid.value
        door.zone_1_id = iAreaSrc
        door.zone_2_id = iAreaDest
        door.name = cv_displaytext.value

        Dim lEntryReaders As New List(Of ReaderData)
        Dim lExitReaders As New List(Of ReaderData)

        ' In the ACE database table devlink, we map each device to a "door" by using the devlink column (devlink == devgroupid).
        ' Each "door", if configured correctly, should have an entry reader and an exit reader.
        ' Here, in the call to GetZonesAndReaders (above), we have build a Hashtable mapping devgroupid to a List of Import ReaderData
        ' (plural because multiple readers can be mapped to a single door). The hash key here (the first dimension) is devlink.  Each
        ' ReaderData object will have a "direction" property (stored in the ExternalData) which indicates if this reader is an
        ' entry ("I") or exit ("O) reader.  Generally, each device/door should have 1 entry and 1 exit reader, so our common path should
        ' be the if statements, where we find reader data for our door, then find an entry and exit reader in the Reader Data list.
        ' When we find a list of multiple readers for a door, if both the entry and exit list have more than one entry, we'll create a
        ' "fake" door (named the same, but end in _2) so we have 2 entries and 2 exits, so in the Eviewer they can be swiped correctly.
        Dim readers As List(Of ReaderData) = htReaders(cv_devgroupid.value)

        ' Readers whose external_data is neither "I" nor "O" are ignored. If the devgroupid has no
        ' entry, both lists stay empty and the door gets no reader ids.
        If readers IsNot Nothing Then
            For Each reader As ReaderData In readers
                If reader.external_data = "I" Then
                    lEntryReaders.Add(reader)
                ElseIf reader.external_data = "O" Then
                    lExitReaders.Add(reader)
                End If
            Next
        End If

        If lEntryReaders.Count > 0 Then
            door.external_entry_reader_id = lEntryReaders(0).id
        End If

        If lExitReaders.Count > 0 Then
            door.external_exit_reader_id = lExitReaders(0).id
        End If

        ' The duplicate is created when either side has a second reader. With entries [A,B] and
        ' exits [C], the door gets A/C and the "_2" door gets B with no exit reader. A third
        ' reader on any side is not used.
        If lEntryReaders.Count > 1 Or lExitReaders.Count > 1 Then
            Dim dupDoor As New DoorData
            dupDoor.external_id = door.external_id & "_2"
            dupDoor.zone_1_id = iAreaSrc
            dupDoor.zone_2_id = iAreaDest
            dupDoor.name = cv_displaytext.value & " 2"

            If lEntryReaders.Count > 1 Then
                dupDoor.external_entry_reader_id = lEntryReaders(1).id
            End If

            If lExitReaders.Count > 1 Then
                dupDoor.external_exit_reader_id = lExitReaders(1).id
            End If

            ' The duplicate is added before the original, so callers receive it first in the list.
            lDoors.Add(dupDoor)
        End If

        lDoors.Add(door)

        Dim dtUpdatedAt As DateTime = Me.getExternalUpdatedOrCreatedAt(QUERY)

        ' Irregardless if we've created "fake" doors or not (above), in the calling method, various data entities
        ' from the "ace" db (types FloorData, ReaderData, and even UserDoorAccessData) are cached. (Revocation of
        ' door access and deletion of users/readers/etc are tracked by the external_data field being set to a special
        ' value (we use the date/time stamp to ensure dupes are properly removed).  We need to ensure that Entry and
        ' Exit duplicate doors have the same external_data value as the original door. Otherwise, deleted or revoked
        ' doors will not be properly pulled from the "bosch5" db.
        For Each oDoor As DoorData In lDoors
            ' Every door from this row, duplicate included, gets the same stamp.
            oDoor.external_data = dtUpdatedAt
        Next oDoor

        Return lDoors

    End Function

    ''' <summary>
    ''' Maps a person row to a UserData. Start and end dates are set only when parsing does not
    ''' return Date.MinValue. Company and department are filled only when they are present or can be
    ''' looked up.
    ''' </summary>
    Private Function MapUser(ByVal QUERY As ACEQuery,
                             ByVal htCompaniesLookup As Hashtable) As BaseData
        Dim xUser As New UserData
        Dim cv_firstname As New ACEColumnValue
        Dim cv_lastname As New ACEColumnValue
        Dim cv_persid As New ACEColumnValue
        Dim cv_persno As New ACEColumnValue
        Dim cv_companyid As New ACEColumnValue
        Dim cv_department As New ACEColumnValue
        Dim cv_visid As New ACEColumnValue
        Dim cv_authfrom As New ACEColumnValue
        Dim cv_authuntil As New ACEColumnValue
        Dim cv_attendantid As New ACEColumnValue
        Dim cv_visitedpid As New ACEColumnValue

        QUERY.GetRowData("firstname", cv_firstname)
        QUERY.GetRowData("lastname", cv_lastname)
        QUERY.GetRowData("persid", cv_persid)
        QUERY.GetRowData("persno", cv_persno)
        QUERY.GetRowData("companyid", cv_companyid)
        QUERY.GetRowData("department", cv_department)
        QUERY.GetRowData("visid", cv_visid)
        QUERY.GetRowData("AUTHFROM", cv_authfrom)
        QUERY.GetRowData("AUTHUNTIL", cv_authuntil)
        QUERY.GetRowData("ATTENDANTID", cv_attendantid)
        QUERY.GetRowData("VISITEDPID", cv_visitedpid)


        xUser.first_name = cv_firstname.value
        xUser.last_name = cv_lastname.value
        xUser.external_id = cv_persid.value
        xUser.employee_no = cv_persno.value
        Dim sAuthfrom As String = cv_authfrom.value

        Dim dtStart = ParseCrappyDateFormat(cv_authfrom.value)
        If (dtStart <> Date.MinValue) Then
            xUser.start_date = dtStart
        End If

        Dim sAuthUntil As String = cv_authuntil.value
        Dim dtEnd = ParseCrappyDateFormat(cv_authuntil.value)
        If (dtEnd <> Date.MinValue) Then
            xUser.end_date = dtEnd
        End If

        ' Here the change stamp goes into external_data_2, because external_data is filled below
        ' with the host person id for visitors.
        xUser.external_data_2 = CStr(Me.getExternalUpdatedOrCreatedAt(QUERY))
        ' A non-empty visid marks a visitor. The host id is VISITEDPID when present, otherwise
        ' ATTENDANTID.
        If modGeneral.NullToString(cv_visid.value, "") <> "" Then
            xUser.is_visitor = True
            'If system uses attendant, use this, otherwise use visited person
            xUser.external_data = IIf(String.IsNullOrEmpty(cv_visitedpid.value),
                                      cv_attendantid.value,
                                      cv_visitedpid.value)
        Else
            xUser.is_visitor = False
        End If

        ' Company ids are looked up with the same prefix used for zones. If no match is found,
        ' company_id is left unset.
        If (htCompaniesLookup.ContainsKey(m_sIDPrefix & cv_companyid.value)) Then
            xUser.company_id = htCompaniesLookup(m_sIDPrefix & cv_companyid.value)
        End If

        ' The department is stored as a custom field keyed by the entry for "department" in
        ' htUDFs. An empty department leaves htCustomFields unset.
        If (Not String.IsNullOrEmpty(cv_department.value)) Then
            Dim htCustomFields As New Hashtable
            htCustomFields(htUDFs("department")) = cv_department.value
            xUser.htCustomFields = htCustomFields
        End If

        Return xUser

    End Function

    Private Function MapBadge(ByVal QUERY As ACEQuery) As BaseData
        'Name`ACE_Card_Holder`ID`ID`CardID`Number`PersonalID`ID~~ID`CardID`Number`PersonalID`CardCode`Remark`LockedOut`DateDeleted`ID~~ID`PersonalNumber`Department`DateDeleted~0`

        Dim xCard As New BadgeData
        Dim cv_cardid As New ACEColumnValue
        Dim cv_cardno As New ACEColumnValue
        Dim cv_persid As New ACEColumnValue
        Dim cv_codedata As New ACEColumnValue
        Dim cv_remarks As New ACEColumnValue
        Dim cv_lockedout As New ACEColumnValue
        Dim cv_datedeleted As New ACEColumnValue

        QUERY.GetRowData("cardid", cv_cardid)
        QUERY.GetRowData("cardno", cv_cardno)
        QUERY.GetRowData("persid", cv_persid)
        QUERY.GetRowData("codedata", cv_codedata)
        QUERY.GetRowData("remarks", cv_remarks)
        QUERY.GetRowData("LOCKEDOUT", cv_lockedout)
        QUERY.GetRowData("DATEDELETED", cv_datedeleted)


        ' The code value is split at its midpoint and both halves are read as hex. For example,
        ' "00FF1234" gives facility "00FF" = 255 and card "1234" = 4660. For an odd length such as
        ' 7, Length / 2 is 3.5, which VB rounds to 4.
        If (m_bUseCardCode) Then
            ' First half is facility, last half card number
            Dim r_cardNum As String = cv_codedata.value.Substring(cv_codedata.value.Length / 2)
            Dim r_fac As String = cv_codedata.value.Substring(0, cv_codedata.value.Length / 2)
            ' If either half is not valid hex, both raw halves are kept as they are and the
            ' failure is logged.
            Try
                xCard.badge_no = System.Convert.ToInt32(r_cardNum, 16)
                xCard.facility_code = System.Convert.ToInt32(r_fac, 16)
            Catch ex As Exception
                RaiseloggedEvent("Failed to convert hex card number to decimal. Employee Number-" & r_cardNum & ". Facility Code-" & r_fac, Logging.LOG_TYPE.ERROR)
                xCard.badge_no = r_cardNum
                xCard.facility_code = r_fac
            End Try

        Else
            xCard.badge_no = cv_cardno.value
        End If

        'Remove leading zeros of the badge number and facility code
        If (Me.m_bTrimCard) Then
            If xCard.badge_no IsNot Nothing Then
                If (xCard.badge_no.StartsWith("0")) Then
                    xCard.badge_no = xCard.badge_no.TrimStart(New Char() {"0"c})
                End If
            End If

            If xCard.facility_code IsNot Nothing Then
                If (xCard.facility_code.StartsWith("0")) Then
                    xCard.facility_code = xCard.facility_code.TrimStart(New Char() {"0"c})
                End If
            End If
        End If


        xCard.external_id = cv_cardid.value
        ' Remarks take precedence as the invalid reason. Only when remarks are empty does a
        ' non-empty LOCKEDOUT value produce "LOCKOUT:" followed by that value.
        xCard.invalid = modGeneral.NullToString(cv_remarks.value, "")
        If String.IsNullOrEmpty(xCard.invalid) AndAlso String.IsNullOrEmpty(cv_lockedout.value) = False Then
            xCard.invalid = "LOCKOUT:" + modGeneral.NullToString(cv_lockedout.value, "")
        End If
        ' The person id links the badge to its user through external_data_2.
        xCard.external_data_2 = cv_persid.value

        xCard.external_data = CStr(Me.getExternalUpdatedOrCreatedAt(QUERY))

        ' deleted_at is set only when DATEDELETED parses to something other than Date.MinValue,
        ' and it is formatted with DATETIME_FORMAT.
        Dim dtDeleted = ParseCrappyDateFormat(cv_datedeleted.value)
        If (dtDeleted <> Date.MinValue) Then
            xCard.deleted_at = dtDeleted.ToString(DATETIME_FORMAT)
        End If

        Return xCard

    End Function

#End Region

End Class
