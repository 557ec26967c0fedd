' Turns rows read through ACEQuery into the program's BaseData records (time models, their up to
' three daily intervals, holidays, groups, group members and group readers), and holds the helpers
' those mappers and the sync code share. Each Map function reads one current row by column name
' and parses text dates and times by fixed character positions. MapGroups keeps a group's time
' model id in external_data, which MapGroupsReaders later reads back as an integer. Most mappers
' finish with getExternalUpdatedOrCreatedAt, which prefers dateupdated over datecreated. Other
' helpers test the SQL connection, log in to and out of the AccessEngine, parse command-line style
' parameters and download pictures over one shared HttpClient.
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Data.Common
Imports System.Net.Http
Imports System.IO

Partial Public Class Bosch5SyncClass

    Private n As String

    ''' <summary>
    ''' One HttpClient for the whole process, reused by every GetPicture call instead of a new
    ''' client per download.
    ''' </summary>
    Private Shared ReadOnly s_pictureClient As New HttpClient()

    ''' <summary>
    ''' Callback and event handler signatures; the Raise... handlers each take the list of mapped
    ''' records a sync pass produced for one table.
    ''' </summary>
    Public Delegate Function GetChildDeletedRecordsCallbackDelegate(sTable As String, lstParentRecords As List(Of BaseData), lstData As List(Of BaseData), sParentFieldMapping As String, bParentFieldQuotes As Boolean) As List(Of BaseData)
    Public Delegate Function GetDeletedRecordsCallbackDelegate(sTable As String, lBData As List(Of BaseData)) As List(Of BaseData)
    Public Delegate Function GetTableMappingsIntoHashTableDelegate(sTable As String) As Hashtable
    Public Delegate Sub RaiseActivitiesAddedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseBadgesRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseBadgesUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsReadersRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsReadersUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUsersRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUsersUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseHolidaysRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseHolidaysUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaisePicturesRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaisePicturesUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseSendActivitiesdEventEventHandler(sender As Object)
    Public Delegate Sub RaiseTableStateChangedFromDataManagerEventEventHandler(sKey As String, sValue As String)
    Public Delegate Sub RaiseTimezoneIntervalsRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezoneIntervalsUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezonesRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezonesUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUsersLastZoneUpdatedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUsersRemovedEventEventHandler(lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUsersUpdatedEventEventHandler(lBaseData As List(Of BaseData))

    ''' <summary>
    ''' Holds one row's LOCKID, PERSID and CAUSEOFLOCK as strings.
    ''' </summary>
    Private Class LockoutData
        Public LOCKID As String
        Public PERSID As String
        Public CAUSEOFLOCK As String

        Public Sub New(query As ACEQuery)
            Dim cvLockId As New ACEColumnValue
            Dim cvPersId As New ACEColumnValue
            Dim cvCauseOfLock As New ACEColumnValue

            query.GetRowData("LOCKID", cvLockId)
            query.GetRowData("PERSID", cvPersId)
            query.GetRowData("CAUSEOFLOCK", cvCauseOfLock)

            ' Each value goes through modGeneral.NullToString with "" as its default, so the
            ' fields hold text rather than the raw column values.
            Me.LOCKID = modGeneral.NullToString(cvLockId.value, "")
            Me.PERSID = modGeneral.NullToString(cvPersId.value, "")
            Me.CAUSEOFLOCK = modGeneral.NullToString(cvCauseOfLock.value, "")
        End Sub
    End Class

    ''' <summary>
    ''' Maps the current time model row: tmid becomes external_id, name stays name, and the
    ''' reference date is parsed into description.
    ''' </summary>
    Private Function MapTimezones(QUERY As ACEQuery) As BaseData
        Dim results As New TimezoneData

        Dim tmid As New ACEColumnValue
        Dim name As New ACEColumnValue
        Dim refdate As New ACEColumnValue

        QUERY.GetRowData("tmid", tmid)
        QUERY.GetRowData("name", name)
        QUERY.GetRowData("refdate", refdate)


        results.name = name.value
        results.external_id = tmid.value
        'Scheduling Reference Date: 
        'This setting refers to the first day of the week. If Month for example, is selected as the "Reference Date" and 05/01/2016 is selected as the "Start Date", the time model will be valid for Monday of the first week in May, and for every Monday in May thereafter, because 05/01/2016 is the first day of 
        'the week.
        If refdate.value <> "" Then
            ' Parsed by position, so refdate must look like dd?mm?yyyy: day from characters 0-1,
            ' month from 3-4, year from 6-9. The strings are converted implicitly by the DateTime
            ' constructor, and a shorter or non-numeric value throws.
            Dim iYear As String = refdate.value.Substring(6, 4)
            Dim iMonth As String = refdate.value.Substring(3, 2)
            Dim iDay As String = refdate.value.Substring(0, 2)

            results.description = New DateTime(iYear, iMonth, iDay)
        End If
        results.external_data = getExternalUpdatedOrCreatedAt(QUERY)
        Return results
    End Function

    ''' <summary>
    ''' Builds up to three TimezoneIntervalData from one row, one for each interval slot whose begin
    ''' column is non-empty, so the list can be empty. htTimeZones maps the raw tmid (no
    ''' m_sIDPrefix) to a timezone id, and htExistingTimeZoneIntervals maps interval external_ids to
    ''' intervals already stored.
    ''' </summary>
    Private Function MapTimezonesIntervals(QUERY As ACEQuery, htTimeZones As Hashtable, htExistingTimeZoneIntervals As Hashtable) As List(Of BaseData)
        Dim results As New List(Of BaseData)

        Dim dmid As New ACEColumnValue
        Dim tmid As New ACEColumnValue
        Dim interval1b As New ACEColumnValue
        Dim interval1e As New ACEColumnValue
        Dim interval2b As New ACEColumnValue
        Dim interval2e As New ACEColumnValue
        Dim interval3b As New ACEColumnValue
        Dim interval3e As New ACEColumnValue

        QUERY.GetRowData("dmid", dmid)
        QUERY.GetRowData("tmid", tmid)
        QUERY.GetRowData("interval1b", interval1b)
        QUERY.GetRowData("interval1e", interval1e)
        QUERY.GetRowData("interval2b", interval2b)
        QUERY.GetRowData("interval2e", interval2e)
        QUERY.GetRowData("interval3b", interval3b)
        QUERY.GetRowData("interval3e", interval3e)

        ' this is the time that represents 12 AM to 11:59pm
        ' when a "t1" field is set to 00:00 to 23:59, it actually is stored
        ' in the DB with a "t2" value such as 00:00 to 00:00
        ' this into account.
        Dim beginningOfDay1970 As DateTime = New DateTime(1970, 1, 1, 0, 0, 1)

        ' The begin check covers both Nothing and "", but the matching end column is still parsed
        ' unchecked.
        If Not interval1b.value Is Nothing AndAlso interval1b.value <> "" Then
            Dim sStart As String = interval1b.value
            Dim sEnd As String = interval1e.value
            Dim tzInterval As New TimezoneIntervalData
            ' The id joins dmid, tmid and the slot number, e.g. dmid "4", tmid "7" in slot 1 gives
            ' "4_7_1", so each slot of each row has its own id.
            tzInterval.external_id = dmid.value + "_" + tmid.value + "_1"
            ' Times are read as HH:mm (hours at 0-1, minutes at 3-4) and placed on 1970-01-01, so
            ' only the time of day is meaningful.
            tzInterval.start_time = New DateTime(1970, 1, 1, sStart.Substring(0, 2), sStart.Substring(3, 2), 0)
            tzInterval.end_time = New DateTime(1970, 1, 1, sEnd.Substring(0, 2), sEnd.Substring(3, 2), 0)
            ' Only an end of exactly 00:00 falls before 00:00:01; adding 86399 seconds turns it
            ' into 23:59:59 on the same day, so 00:00-00:00 means the whole day.
            If (tzInterval.end_time < beginningOfDay1970) Then
                tzInterval.end_time = tzInterval.end_time.AddSeconds(86399)
            End If
            tzInterval.timezone_id = htTimeZones(tmid.value)
            ' A Hashtable returns Nothing for a missing key, so a new interval gets all seven days
            ' set, while one already stored keeps its weekday flags on every later sync.
            Dim match As TimezoneIntervalData = htExistingTimeZoneIntervals(tzInterval.external_id)
            If match IsNot Nothing Then
                tzInterval.monday = match.monday
                tzInterval.tuesday = match.tuesday
                tzInterval.wednesday = match.wednesday
                tzInterval.thursday = match.thursday
                tzInterval.friday = match.friday
                tzInterval.saturday = match.saturday
                tzInterval.sunday = match.sunday
            Else
                tzInterval.monday = True
                tzInterval.tuesday = True
                tzInterval.wednesday = True
                tzInterval.thursday = True
                tzInterval.friday = True
                tzInterval.saturday = True
                tzInterval.sunday = True
            End If
            results.Add(tzInterval)
        End If

        If Not interval2b.value Is Nothing AndAlso interval2b.value <> "" Then
            Dim sStart As String = interval2b.value
            Dim sEnd As String = interval2e.value
            Dim tzInterval As New TimezoneIntervalData
            tzInterval.external_id = dmid.value + "_" + tmid.value + "_2"
            tzInterval.start_time = New DateTime(1970, 1, 1, sStart.Substring(0, 2), sStart.Substring(3, 2), 0)
            tzInterval.end_time = New DateTime(1970, 1, 1, sEnd.Substring(0, 2), sEnd.Substring(3, 2), 0)
            ' Here the timezone id is set before the end time is adjusted; the order has no effect
            ' because the two steps touch different fields.
            tzInterval.timezone_id = htTimeZones(tmid.value)
            If (tzInterval.end_time < beginningOfDay1970) Then
                tzInterval.end_time = tzInterval.end_time.AddSeconds(86399)
            End If
            Dim match As TimezoneIntervalData = htExistingTimeZoneIntervals(tzInterval.external_id)
            If match IsNot Nothing Then
                tzInterval.monday = match.monday
                tzInterval.tuesday = match.tuesday
                tzInterval.wednesday = match.wednesday
                tzInterval.thursday = match.thursday
                tzInterval.friday = match.friday
                tzInterval.saturday = match.saturday
                tzInterval.sunday = match.sunday
            Else
                tzInterval.monday = True
                tzInterval.tuesday = True
                tzInterval.wednesday = True
                tzInterval.thursday = True
                tzInterval.friday = True
                tzInterval.saturday = True
                tzInterval.sunday = True
            End If
            results.Add(tzInterval)
        End If

        If Not interval3b.value Is Nothing AndAlso interval3b.value <> "" Then
            Dim sStart As String = interval3b.value
            Dim sEnd As String = interval3e.value
            Dim tzInterval As New TimezoneIntervalData
            tzInterval.external_id = dmid.value + "_" + tmid.value + "_3"
            tzInterval.start_time = New DateTime(1970, 1, 1, sStart.Substring(0, 2), sStart.Substring(3, 2), 0)
            tzInterval.end_time = New DateTime(1970, 1, 1, sEnd.Substring(0, 2), sEnd.Substring(3, 2), 0)
            tzInterval.timezone_id = htTimeZones(tmid.value)
            If (tzInterval.end_time < beginningOfDay1970) Then
                tzInterval.end_time = tzInterval.end_time.AddSeconds(86399)
            End If
            Dim match As TimezoneIntervalData = htExistingTimeZoneIntervals(tzInterval.external_id)
            If match IsNot Nothing Then
                tzInterval.monday = match.monday
                tzInterval.tuesday = match.tuesday
                tzInterval.wednesday = match.wednesday
                tzInterval.thursday = match.thursday
                tzInterval.friday = match.friday
                tzInterval.saturday = match.saturday
                tzInterval.sunday = match.sunday
            Else
                tzInterval.monday = True
                tzInterval.tuesday = True
                tzInterval.wednesday = True
                tzInterval.thursday = True
                tzInterval.friday = True
                tzInterval.saturday = True
                tzInterval.sunday = True
            End If
            results.Add(tzInterval)
        End If


        Return results
    End Function

    ''' <summary>
    ''' Maps one holiday row: sdid is external_id, the description text becomes name, and dmid is
    ''' stored in description.
    ''' </summary>
    Private Function MapHolidays(QUERY As ACEQuery) As BaseData
        Dim results As New HolidayData

        Dim SDID As New ACEColumnValue
        Dim description As New ACEColumnValue
        Dim sDate As New ACEColumnValue
        Dim dmid As New ACEColumnValue

        QUERY.GetRowData("sdid", SDID)
        QUERY.GetRowData("description", description)
        QUERY.GetRowData("sdate", sDate)
        QUERY.GetRowData("dmid", dmid)

        results.name = description.value  'The name of the holiday...
        results.external_id = SDID.value

        'The sdate is in the format ddmmYYYY OR ddmm****.  The **** is repeating yearly.
        If (sDate.value <> "") Then
            Dim dateLength As Integer = sDate.value.Length
            Dim sHolYear As String = sDate.value.Substring(4, 4)
            Dim sHolMonth As String = sDate.value.Substring(2, 2)
            Dim sHolDay As String = sDate.value.Substring(0, 2)
            ' A "*" anywhere marks a yearly holiday, and the year is replaced by the current year,
            ' e.g. "2512****" gives the 25th of month 12 this year with repeat_yearly True.
            If sDate.value.Contains("*") Then
                results.repeat_yearly = True
                sHolYear = Now.Year.ToString
            Else
                results.repeat_yearly = False
            End If
            ' The holiday covers its whole day, from 00:00:00 to 23:59:59.
            results.start_date = New DateTime(sHolYear, sHolMonth, sHolDay, 0, 0, 0)
            results.end_date = New DateTime(sHolYear, sHolMonth, sHolDay, 23, 59, 59)
        End If

        results.description = dmid.value
        results.external_data = getExternalUpdatedOrCreatedAt(QUERY)
        Return results
    End Function

    ''' <summary>
    ''' Maps one authorization group row; tzLookup is keyed by m_sIDPrefix plus tmid.
    ''' </summary>
    Private Function MapGroups(QUERY As ACEQuery, tzLookup As Hashtable) As BaseData
        Dim results As New GroupData

        Dim authId As New ACEColumnValue
        Dim sName As New ACEColumnValue
        Dim sShortName As New ACEColumnValue
        Dim tmid As New ACEColumnValue

        QUERY.GetRowData("authid", authId)
        QUERY.GetRowData("name", sName)
        QUERY.GetRowData("shortname", sShortName)
        QUERY.GetRowData("tmid", tmid)

        results.external_id = authId.value
        ' The name is the short name, followed by ": " and the long name when there is one, e.g.
        ' "A1" and "Lobby" give "A1: Lobby".
        results.name = sShortName.value
        If sName.value <> "" Then
            results.name = results.name + ": " + sName.value
        End If

        ' The time model id is stored in external_data for MapGroupsReaders to parse. Without a
        ' match external_data is not set here, and the timestamp goes to external_data_2.
        If tzLookup.ContainsKey(m_sIDPrefix & tmid.value) Then
            results.external_data = tzLookup(m_sIDPrefix & tmid.value)
        End If

        results.external_data_2 = getExternalUpdatedOrCreatedAt(QUERY)
        Return results
    End Function

    ''' <summary>
    ''' Maps one group membership row, keeping the raw PERSID and AUTHID in external_data and
    ''' external_data_2 and the row id as external_id.
    ''' </summary>
    Private Function MapGroupsUsers(QUERY As ACEQuery, htUserLookup As Hashtable, htGroupLookup As Hashtable) As BaseData
        Dim results As New GroupUserData

        Dim ID As New ACEColumnValue
        Dim PersID As New ACEColumnValue
        Dim AuthID As New ACEColumnValue

        QUERY.GetRowData("id", ID)
        QUERY.GetRowData("authid", AuthID)
        QUERY.GetRowData("persid", PersID)

        results.external_data = PersID.value
        results.external_data_2 = AuthID.value
        'The rows include: AUTHID (Authorization ID of the group) and PERSID (User which is in that group)

        If htUserLookup.ContainsKey(m_sIDPrefix & PersID.value) Then
            results.user_id = htUserLookup(m_sIDPrefix & PersID.value)
        Else
            results.user_id = g_dbconn.GetIDFromField(m_sIDPrefix & PersID.value, "users", "external_id", 1, False, Nothing, Nothing, False)
        End If
        If htGroupLookup.ContainsKey(m_sIDPrefix & AuthID.value) Then
            results.group_id = htGroupLookup(m_sIDPrefix & AuthID.value)
        Else
            results.group_id = g_dbconn.GetIDFromField(m_sIDPrefix & AuthID.value, "groups", "external_id", 1, False, Nothing, Nothing, False)
        End If


        results.external_id = ID.value
        Return results
    End Function

    ''' <summary>
    ''' Maps a group-to-reader row, or returns Nothing when the reader or group can't be resolved,
    ''' so callers must skip Nothing results.
    ''' </summary>
    Private Function MapGroupsReaders(QUERY As ACEQuery, htReaderLookup As Hashtable, htGroupLookup As Hashtable) As BaseData
        Dim results As New GroupReaderData

        Dim AuthId As New ACEColumnValue
        Dim DevId As New ACEColumnValue
        Dim Direction As New ACEColumnValue
        QUERY.GetRowData("authid", AuthId)
        QUERY.GetRowData("devid", DevId)
        QUERY.GetRowData("direction", Direction)
        ' CInt throws if the direction column is empty or not numeric.
        Dim iDirection = CInt(Direction.value)

        If htReaderLookup.ContainsKey(m_sIDPrefix & DevId.value) Then
            Dim reader As ReaderData = htReaderLookup(m_sIDPrefix & DevId.value)
            ' A reader whose external_data is "I" takes direction 1 or 3; any other reader takes 2
            ' or 3. For example, an "I" reader with direction 2 leaves reader_id unassigned and
            ' the row is dropped below.
            Dim reader_is_in As Boolean = reader.external_data = "I"
            If reader_is_in AndAlso (iDirection = 1 Or iDirection = 3) Then
                results.reader_id = reader.id
            ElseIf reader_is_in = False AndAlso (iDirection = 2 Or iDirection = 3) Then
                results.reader_id = reader.id
            End If
        End If

        If (results.reader_id < 1) Then
            Return Nothing
        End If

        If htGroupLookup.ContainsKey(m_sIDPrefix & AuthId.value) Then
            Dim grp As GroupData = htGroupLookup(m_sIDPrefix & AuthId.value)
            results.group_id = grp.id
            Dim temp_tzid = 0
            ' The group's external_data holds the time model id set by MapGroups; text that
            ' doesn't parse or isn't positive leaves timezone_id unset.
            Integer.TryParse(grp.external_data, temp_tzid)
            If temp_tzid > 0 Then
                results.timezone_id = temp_tzid
            End If
        End If

        If results.group_id < 1 Then
            Return Nothing
        End If

        results.external_data = AuthId.value
        ' The id joins authid and devid, e.g. "12" and "30" give "12_30".
        results.external_id = AuthId.value & "_" & DevId.value


        Return results

    End Function

    Private Function ParseParameter(ByVal sParamString As String, ByVal searchParam As String) As String
        'This function takes a command line parameter string and parses out the requested parameter.
        'The parameter is beginning with a "/" followed by the param name and the value that it's set to
        'Enclosed in quotes is the value itself...example  /PATH="c:\Program Files"
        'So, in this case, passing searchParam = "PATH" would return the value "c:\Program Files"

        Dim retStr As String = ""
        Dim sValue As String = ""
        ' Trace for "/PATH=\"c:\x\" /B=1": the text from "/PATH" on loses "/PATH=", is cut at the
        ' next "/" minus one character (dropping the space), and the surrounding quotes are
        ' trimmed, giving c:\x. A missing parameter returns "".
        If sParamString.Contains("/" & searchParam) Then
            sValue = sParamString.Substring(sParamString.IndexOf("/" & searchParam))
            sValue = sValue.Replace("/" & searchParam & "=", "")
            If sValue.Contains("/") Then
                sValue = sValue.Substring(0, sValue.IndexOf("/") - 1)
            End If
            retStr = sValue.Trim(Chr(34))
        End If
        Return retStr
    End Function

    ''' <summary>
    ''' Lists every column of the current row as "index. name = value" lines separated by CRLF, e.g.
    ''' "0. tmid = 5".
    ''' </summary>
    Private Function GetAllColumnValuesforQuery(query As ACEQuery) As String
        Dim res As String = ""
        For i As Integer = 0 To query.GetNumColumns - 1
            Dim columnDescription As New ACEColumnDescription()
            Dim columnValue As New ACEColumnValue()
            query.GetRowDescription(i, columnDescription)
            query.GetRowData(i, columnValue)
            res = res & CStr(i) & ". " & columnDescription.columnName & " = " & columnValue.value & vbCrLf
        Next
        Return res
    End Function

    ''' <summary>
    ''' TestBoschConnection does a simple connect/check of the Bosch database.
    ''' This should be called before the connection settings are used by the
    ''' sync thread to make sure that there isn't an error during the initial
    ''' hookup with SQL.
    ''' </summary>
    ''' <param name="sErr">On Error return, sets this to the Err.Description</param>
    ''' <returns>Returns True if Successful-False on Error</returns>
    ''' <remarks></remarks>
    Public Function TestBoschConnection(Optional ByRef sErr As String = "") As Boolean

        ' The result starts as True and becomes False only in the Catch.
        TestBoschConnection = True

        ' Each call replaces m_BoschConn with a new cDb for the SqlClient provider using
        ' m_DatabaseConnString, so this also sets up the connection object later code uses.
        m_BoschConn = New Ralvaria.Utilities.cDb(m_DatabaseConnString, "System.Data.SqlClient")
        Dim oConn As DbConnection = Nothing

        Try
            oConn = m_BoschConn.CreateDbConnection(sErr)
            oConn.Open()
        Catch ex As Exception
            ' Replaces any message CreateDbConnection may have put in sErr.
            sErr = "Failed to connect to database: " & vbCrLf & ex.Message
            TestBoschConnection = False
            Exit Function
        Finally
            ' Finally runs on both paths, including after Exit Function in the Catch, so the test
            ' connection is always closed.
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                End If
                oConn = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Logs the attempt, then succeeds only when Login returns API_S_SUCCESS; any other code is
    ''' written into sErr by its enum name. Exceptions from Login are not caught here.
    ''' </summary>
    Private Function tryLogin(ByRef sErr As String, ByRef engine As AccessEngine) As Boolean
        RaiseloggedEvent($"Trying to Login to Bosch Server: {m_server} with user {m_username}", LOG_TYPE.INFORMATION)
        Dim ret As API_RETURN_CODES_CS = engine.Login(m_username, m_password, m_server)
        If ret = API_RETURN_CODES_CS.API_S_SUCCESS Then
            RaiseloggedEvent("Successfully logged into Bosch API!", LOG_TYPE.INFORMATION)
            Return True
        Else
            sErr = $"Failed to connect: {ret.ToString}"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only if the engine was logged in and Logout did not throw; when not logged in
    ''' it returns False and leaves sErr unchanged.
    ''' </summary>
    Private Function tryLogout(ByRef sErr As String, ByRef engine As AccessEngine) As Boolean
        Dim bRet = False
        Try
            If engine.IsLogged Then
                engine.Logout()
                bRet = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the default DateTime (Nothing) for null or unparseable input, which
    ''' getExternalUpdatedOrCreatedAt treats as "no date".
    ''' </summary>
    Private Function ParseCrappyDateFormat(m_date As String) As DateTime
        Dim parsed As DateTime = Nothing
        If m_date Is Nothing Then
            Return parsed
        End If
        If m_date.Contains("/") Then
            ' Text with "/" is parsed by DateTime.TryParse with the current culture's rules.
            DateTime.TryParse(m_date, parsed)
        Else
            ' Otherwise the text must be "dd.mm.yyyy time": it is split at the space and the dots
            ' and rebuilt as "yyyy-mm-dd time" before parsing, so other shapes leave the default.
            Dim x() = m_date.Split(" ")
            If (x.Length > 1) Then
                Dim y() = x(0).Split(".")
                If (y.Length > 2) Then
                    DateTime.TryParse(y(2) & "-" & y(1) & "-" & y(0) & " " & x(1), parsed)
                End If
            End If
        End If
        Return parsed
    End Function

    ''' <summary>
    ''' Prefers dateupdated; only when it is missing or unparseable does datecreated apply, and if
    ''' both fail the default DateTime is returned.
    ''' </summary>
    Private Function getExternalUpdatedOrCreatedAt(Query As ACEQuery) As DateTime

        Dim updated As DateTime = Nothing
        Dim cvUpdated As New ACEColumnValue
        Query.GetRowData("dateupdated", cvUpdated)

        updated = ParseCrappyDateFormat(cvUpdated.value)

        If updated = Nothing Then
            Dim cvCreated As New ACEColumnValue
            Query.GetRowData("datecreated", cvCreated)
            updated = ParseCrappyDateFormat(cvCreated.value)
        End If

        Return updated
    End Function

    ''' <summary>
    ''' Downloads sURL with the shared client and returns the body bytes. Exceptions from GetAsync
    ''' pass to the caller.
    ''' </summary>
    Private Async Function GetPicture(sURL As String) As Task(Of Byte())
        ' Stays a one-byte array when the response succeeds with an empty body, so callers get
        ' Nothing on a failed status, one byte on an empty body, or the full content.
        Dim bytes As Byte() = New Byte(0) {}
        Dim client As HttpClient = s_pictureClient
        Using response As HttpResponseMessage = Await client.GetAsync(sURL)
            If response.IsSuccessStatusCode Then
                Using content As HttpContent = response.Content
                    Dim stream As Stream = Await content.ReadAsStreamAsync()
                    If stream IsNot Nothing And stream.Length > 0 Then
                        ' The array is replaced by ms.ToArray() a few lines later, so its size has
                        ' no effect on the result.
                        bytes = New Byte(CInt(stream.Length)) {}
                        Dim ms As New MemoryStream()
                        stream.CopyTo(ms)
                        bytes = ms.ToArray()
                    End If
                End Using
            Else
                bytes = Nothing
            End If
        End Using
        Return bytes
    End Function

End Class
