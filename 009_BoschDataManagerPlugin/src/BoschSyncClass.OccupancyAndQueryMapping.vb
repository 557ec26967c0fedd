' Pulls rows from the access-control engine through ACEQuery and turns each row into the plugin's
' transfer objects: companies, readers, doors, zones, users, badges, time zones and time-zone
' intervals. UpdateOccupancy runs one query on current access state over a bounded time window. It
' resolves zone external ids to local ids from the zones table and hands the mapped rows on
' through RaiseUsersLastZoneUpdated. Each Map function reads only the query's current row, so the
' caller must have advanced it with FetchNextRow first; several also need lookup tables (zones,
' readers, companies, time zones, existing intervals) filled beforehand. Every mapper except the
' interval one stamps the row's update date, falling back to its creation date when the update
' date is blank or the all-zero text.
Imports DataManagerBase.cDataManagerBase
Imports Ralvaria.Utilities
Imports Ralvaria.Models.DataTransferObjects
Imports Ralvaria.Models
Imports System.Net.Http
Imports System
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Linq
Imports System.Math
Imports System.Data.Common

Partial Public Class BoschSyncClass

#Region "Update User last zone"

    ''' <summary>
    ''' Returns True whenever the engine query succeeds, even if it yields no rows. Returns False on
    ''' a failed query or any exception; errors are logged rather than thrown, so callers only see
    ''' the flag.
    ''' </summary>
    Private Function UpdateOccupancy(ByRef engine As AccessEngine) As Boolean

        Dim success = False

        RaiseloggedEvent("Begin Update XPE Badge Activity:", Logging.LOG_TYPE.INFORMATION)

        Dim objConn As DbConnection = Nothing

        'Only get last 24 hours or latest activity
        If m_dtLastActivitySync < DateTime.UtcNow.AddDays(-1) Then
            ' The clamp rewrites the shared field itself, so later runs also start no earlier than
            ' one day back, however old the last sync was.
            m_dtLastActivitySync = DateTime.UtcNow.AddDays(-1)
        End If

        'Take earliest from m_iMinNumHours
        Dim dt = m_dtLastActivitySync
        ' A second lower bound that guarantees at least m_iMinNumHours of history is re-read on
        ' every run.
        Dim dt2 = DateTime.UtcNow.AddHours(0 - m_iMinNumHours)

        ' Keeps the earlier of the two bounds. With m_iMinNumHours = 2 and a last sync 30 minutes
        ' ago, dt becomes now minus 2 hours. With a last sync three days ago, dt was clamped to
        ' now minus 24 hours; that is earlier than now minus 2 hours, so it stays.
        If dt >= dt2 Then
            dt = dt2
        End If

        Try
            Using QUERY As New ACEQuery(engine)

                ' The cutoff is formatted with m_sLastTimestampFormat and inlined as a quoted
                ' literal, so that format decides how the engine compares it with accesstime.
                Dim sCondizione As String = "accesstime > '" & Format(dt.ToUniversalTime, m_sLastTimestampFormat) & "'"

                Dim now = DateTime.Now

                ' accesstime comes back already rendered as yyyy-MM-dd HH:mm:ss text, next to the
                ' person, area and parking-area columns the mapper reads.
                Dim res As API_RETURN_CODES_CS = QUERY.Select("persid,areaid,FORMAT(accesstime, 'yyyy-MM-dd HH:mm:ss') as accesstime,parkingareaid,accesstimep", "currentaccessstate", sCondizione)

                If res = API_RETURN_CODES_CS.API_S_SUCCESS Then
                    RaiseloggedEvent("Current Zone Query Success", Logging.LOG_TYPE.INFORMATION)

                    Dim userLastZoneItems As New List(Of BaseData)

                    Dim htZones As New Hashtable

                    ' Builds a lookup from each live zone's external_id to its local id. If this
                    ' query fails or returns nothing, htZones stays empty and rows are still
                    ' mapped against it; duplicate external ids keep the last id read.
                    Dim sQuery As String = "SELECT id, external_id FROM zones WHERE deleted_at IS NULL AND external_id IS NOT NULL"

                    Dim sError As String = ""
                    Dim dtZones = g_dbconn.GetDataTableBySQL(sQuery, Nothing, Nothing, sError)
                    If dtZones IsNot Nothing AndAlso dtZones.Rows.Count > 0 Then
                        For Each dr As DataRow In dtZones.Rows
                            htZones(dr("external_id")) = dr("id")
                        Next
                    End If

                    Dim i = 0
                    ' Each FetchNextRow moves the cursor; MapUserLastZone reads the row it now
                    ' points at.
                    While QUERY.FetchNextRow

                        i += 1

                        ' Rows the mapper returns as Nothing are dropped, so the event may carry
                        ' fewer items than rows fetched.
                        Dim obj As BaseData = Me.MapUserLastZone(QUERY, htZones)

                        If obj IsNot Nothing Then
                            userLastZoneItems.Add(obj)
                        End If

                        ' Progress is logged once per 100 rows fetched, counting dropped rows too.
                        If i Mod 100 = 0 Then
                            RaiseloggedEvent("Downloaded " & i & " XPE Badge Activity ", Logging.LOG_TYPE.DEBUG)
                        End If
                    End While

                    ' The event fires only with a non-empty list; a window with no usable rows
                    ' raises nothing but still reports success.
                    If userLastZoneItems.Count > 0 Then

                        RaiseUsersLastZoneUpdated(userLastZoneItems)

                    End If

                    success = True

                Else
                    success = False
                    RaiseloggedEvent("Failed to query User Last Zone:. Error message: " & res.ToString, Logging.LOG_TYPE.ERROR)
                End If
            End Using

        Catch ex As Exception
            RaiseloggedEvent("Failed to update User Last Zone: " & ex.Message, Logging.LOG_TYPE.ERROR)
            success = False
        Finally

            If objConn IsNot Nothing Then

                If objConn.State <> ConnectionState.Closed Then
                    objConn.Close()
                End If
                objConn.Dispose()
                objConn = Nothing
            End If

        End Try

        Return success

    End Function

#End Region


#Region "Query Mapping"

    ''' <summary>
    ''' external_id is the raw companyid. name comes from the name column, and the date stamp goes
    ''' into external_data.
    ''' </summary>
    Private Function MapCompany(ByVal QUERY As ACEQuery) As BaseData
        'Companies

        Dim objCompany As New CompanyData
        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        QUERY.GetRowData("name", data2)
        QUERY.GetRowData("companyid", data1)

        Dim colDateUpdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateUpdated)
        objCompany.external_data = colDateUpdated.value
        ' An empty update date or the literal all-zero date text counts as "never updated", so the
        ' creation date is used instead. The chosen text then goes through ParseCrappyDateFormat.
        ' The same fallback recurs in the other mappers.
        If String.IsNullOrEmpty(objCompany.external_data) OrElse objCompany.external_data = "00.00.0000 00:00:00" Then
            Dim colDateCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colDateCreated)
            objCompany.external_data = colDateCreated.value
        End If
        objCompany.external_data = ParseCrappyDateFormat(objCompany.external_data)

        objCompany.name = data2.value
        objCompany.external_id = data1.value

        Return objCompany
    End Function

    ''' <summary>
    ''' Returns a ReaderData only for directional readers whose order number qualifies, and Nothing
    ''' for every other row, so callers must skip Nothing results.
    ''' </summary>
    Private Function MapReader(ByVal QUERY As ACEQuery) As BaseData

        'description - displaytext - id - systemtype - orderno - parameters(contains DEVDIRCT) - devgroupid(CONTROLLER)

        Dim objReader As ReaderData
        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim nameData As New ACEColumnValue
        Dim data4 As New ACEColumnValue
        Dim OrderNo As New ACEColumnValue
        Dim parameters As New ACEColumnValue
        Dim devgroupid As New ACEColumnValue

        QUERY.GetRowData("description", data2)
        QUERY.GetRowData("displaytext", nameData)
        QUERY.GetRowData("id", data1)
        QUERY.GetRowData("systemtype", data4)
        QUERY.GetRowData("orderno", OrderNo)
        QUERY.GetRowData("parameters", parameters)
        QUERY.GetRowData("devgroupid", devgroupid)

        ' ParseParameter pulls the DEVDIRCT entry from the parameters text. An empty result means
        ' no direction, and the row is rejected without checking the order number.
        Dim readerdirection = ParseParameter(parameters.value, "DEVDIRCT")
        If readerdirection <> "" Then

            ' Find the last non-numeric character of the order number
            Dim orderNoValue As String = OrderNo.value
            Dim lastNonNumeric As Integer = -1
            ' Scans backwards for the last non-digit. An empty order number never enters the loop
            ' and leaves lastNonNumeric at -1, which rejects the row.
            For idx As Integer = orderNoValue.Length - 1 To 0 Step -1
                If Not IsNumeric(orderNoValue(idx)) Then
                    lastNonNumeric = idx
                    Exit For
                End If
            Next

            ' Takes the tail from the last non-digit to the end and requires it to start with "R".
            ' "AR12" gives tail "R12" and is kept. "R1X3" gives tail "X3" and is rejected. An
            ' all-digit order number is rejected because lastNonNumeric stays -1.
            If lastNonNumeric > -1 AndAlso orderNoValue.Substring(lastNonNumeric, orderNoValue.Length - lastNonNumeric).StartsWith("R") Then

                objReader = New ReaderData
                objReader.name = nameData.value
                objReader.external_id = data1.value
                ' Packs the device group id and the direction into one field as
                ' "devgroupid|direction".
                objReader.external_data_2 = devgroupid.value & "|" & readerdirection

                Dim colDateUpdated As New ACEColumnValue
                QUERY.GetRowData("dateupdated", colDateUpdated)
                objReader.external_data = colDateUpdated.value
                If String.IsNullOrEmpty(objReader.external_data) OrElse objReader.external_data = "00.00.0000 00:00:00" Then
                    Dim colDateCreated As New ACEColumnValue
                    QUERY.GetRowData("datecreated", colDateCreated)
                    objReader.external_data = colDateCreated.value
                End If
                objReader.external_data = ParseCrappyDateFormat(objReader.external_data)

                Return objReader
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Can return two doors for one device group: a primary and, when there are extra readers, a
    ''' second one. Both get the same zones and date stamp.
    ''' </summary>
    Private Function MapDoors(ByVal QUERY As ACEQuery, ByVal htZones As Hashtable, ByVal htReaders As Hashtable) As List(Of BaseData)

        Dim retList As New List(Of BaseData)
        'areaid - DESCRIPTION - name

        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue
        Dim data4 As New ACEColumnValue
        Dim data5 As New ACEColumnValue
        Dim data6 As New ACEColumnValue
        Dim timezone_external_id As New ACEColumnValue
        Dim timezone_desc As New ACEColumnValue
        Dim direction As New ACEColumnValue
        Dim orderno As New ACEColumnValue

        QUERY.GetRowData("devgroupid", data1)
        QUERY.GetRowData("devgroup", data2)
        QUERY.GetRowData("type", data3)
        QUERY.GetRowData("description", data4)
        QUERY.GetRowData("displaytext", data5)
        QUERY.GetRowData("parameters", data6)
        QUERY.GetRowData("direction", direction)
        QUERY.GetRowData("orderno", orderno)

        Dim Parameters = data6.value
        Dim areasrc = ParseParameter(Parameters, "AREASRC")
        Dim areadest = ParseParameter(Parameters, "AREADEST")

        Dim zone_in_id As Integer = -1
        ' Zone keys carry m_sIDPrefix before the AREASRC/AREADEST value. A missing source or
        ' destination area leaves the zone id at -1.
        If htZones.ContainsKey(m_sIDPrefix & areasrc) Then
            zone_in_id = htZones(m_sIDPrefix & areasrc)
        End If

        Dim zone_out_id As Integer = -1
        If htZones.ContainsKey(m_sIDPrefix & areadest) Then
            zone_out_id = htZones(m_sIDPrefix & areadest)
        End If

        Dim objDoor As New DoorData
        objDoor.external_id = data1.value
        objDoor.zone_1_id = zone_in_id
        objDoor.zone_2_id = zone_out_id
        objDoor.name = data5.value

        Dim Readers_I As New List(Of ReaderData)
        Dim Readers_O As New List(Of ReaderData)

        ' htReaders holds a List(Of ReaderData) per device group id. A missing key gives Nothing,
        ' so the door is built with no reader ids.
        If htReaders(data1.value) IsNot Nothing Then

            For Each Rdr As ReaderData In CType(htReaders(data1.value), List(Of ReaderData))

                ' Readers are split by external_data "I" (entry) or "O" (exit). Any other value is
                ' ignored.
                If Rdr.external_data = "I" Then
                    Readers_I.Add(Rdr)
                ElseIf Rdr.external_data = "O" Then
                    Readers_O.Add(Rdr)
                End If

            Next

        End If

        If Readers_I.Count > 0 Then
            objDoor.external_entry_reader_id = Readers_I(0).id
        End If

        If Readers_O.Count > 0 Then
            objDoor.external_exit_reader_id = Readers_O(0).id
        End If

        ' Extra readers spill onto a second door. With three entry readers and one exit reader,
        ' the primary gets I(0) and O(0), the second door gets I(1) and no exit reader, and I(2)
        ' is not used. A third reader of either kind is never mapped.
        If Readers_I.Count > 1 Or Readers_O.Count > 1 Then
            Dim objDoor2 = New DoorData
            ' The second door's id and name are the primary's with "_2" and " 2" appended. They
            ' stay stable across runs as long as the primary's devgroupid does.
            objDoor2.external_id = objDoor.external_id & "_2"
            objDoor2.zone_1_id = zone_in_id
            objDoor2.zone_2_id = zone_out_id
            objDoor2.name = data5.value & " 2"

            If Readers_I.Count > 1 Then
                objDoor2.external_entry_reader_id = Readers_I(1).id
            End If

            If Readers_O.Count > 1 Then
                objDoor2.external_exit_reader_id = Readers_O(1).id
            End If

            ' The second door is added first, so the list order is second door then primary.
            retList.Add(objDoor2)

        End If

        retList.Add(objDoor)

        Dim colDateUpdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateUpdated)
        Dim dateValue = colDateUpdated.value
        If String.IsNullOrEmpty(dateValue) OrElse dateValue = "00.00.0000 00:00:00" Then
            Dim colDateCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colDateCreated)
            dateValue = colDateCreated.value
        End If
        dateValue = ParseCrappyDateFormat(dateValue)

        ' One date stamp is computed for the row and copied to every door in the list.
        For Each it As DoorData In retList
            it.external_data = dateValue
        Next

        Return retList
    End Function

    ''' <summary>
    ''' Maps areaid, name and description onto a ZoneData. external_id is the raw areaid, with no
    ''' prefix.
    ''' </summary>
    Private Function MapZone(ByVal QUERY As ACEQuery) As BaseData
        'areaid - name - description

        Dim objZone As New ZoneData
        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue
        Dim data4 As New ACEColumnValue

        QUERY.GetRowData("areaid", data1)
        QUERY.GetRowData("name", data2)
        QUERY.GetRowData("description", data3)
        QUERY.GetRowData("parentarea", data4)

        Dim colDateUpdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateUpdated)
        objZone.external_data = colDateUpdated.value
        If String.IsNullOrEmpty(objZone.external_data) OrElse objZone.external_data = "00.00.0000 00:00:00" Then
            Dim colDateCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colDateCreated)
            objZone.external_data = colDateCreated.value
        End If
        objZone.external_data = ParseCrappyDateFormat(objZone.external_data)

        objZone.name = data2.value
        objZone.description = data3.value
        objZone.external_id = data1.value

        Return objZone
    End Function

    ''' <summary>
    ''' Builds one UserData from a person row. Validity dates, visitor status, company link and
    ''' department all come from optional columns that may be blank.
    ''' </summary>
    Private Function MapUser(ByVal QUERY As ACEQuery, ByVal htCompaniesLookup As Hashtable) As BaseData
        'persid - surname - firstname - persno - companyid - department (from UDFs) - visid!=NULL = visitor and is_visitor = true : visid==NULL = user - is_visitor = false

        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue
        Dim data4 As New ACEColumnValue
        Dim data5 As New ACEColumnValue
        Dim data6 As New ACEColumnValue
        Dim data7 As New ACEColumnValue
        Dim data8 As New ACEColumnValue
        Dim data9 As New ACEColumnValue
        Dim data10 As New ACEColumnValue
        Dim data11 As New ACEColumnValue

        QUERY.GetRowData("firstname", data1)
        QUERY.GetRowData("lastname", data2)
        QUERY.GetRowData("persid", data3)
        QUERY.GetRowData("persno", data4)
        QUERY.GetRowData("companyid", data5)
        QUERY.GetRowData("department", data6)
        QUERY.GetRowData("visid", data7)
        QUERY.GetRowData("AUTHFROM", data8)
        QUERY.GetRowData("AUTHUNTIL", data9)
        QUERY.GetRowData("ATTENDANTID", data10)
        QUERY.GetRowData("VISITEDPID", data11)

        Dim objUser As New UserData
        objUser.first_name = data1.value
        objUser.last_name = data2.value
        objUser.external_id = data3.value

        objUser.employee_no = data4.value

        ' AUTHFROM and AUTHUNTIL become start_date and end_date. When blank or the all-zero date
        ' text, they are set to Nothing rather than parsed.
        If String.IsNullOrEmpty(data8.value) OrElse data8.value = "00.00.0000 00:00:00" Then
            objUser.start_date = Nothing
        Else
            objUser.start_date = ParseCrappyDateFormat(data8.value)
        End If

        If String.IsNullOrEmpty(data9.value) OrElse data9.value = "00.00.0000 00:00:00" Then
            objUser.end_date = Nothing
        Else
            objUser.end_date = ParseCrappyDateFormat(data9.value)
        End If

        Dim colDateUpdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateUpdated)
        ' For users the update/creation stamp goes into external_data_2, because external_data is
        ' used for the visitor's host below.
        objUser.external_data_2 = colDateUpdated.value
        If String.IsNullOrEmpty(objUser.external_data_2) OrElse objUser.external_data_2 = "00.00.0000 00:00:00" Then
            Dim colDateCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colDateCreated)
            objUser.external_data_2 = colDateCreated.value
        End If
        objUser.external_data_2 = ParseCrappyDateFormat(objUser.external_data_2)

        ' A non-empty visid marks the person as a visitor. Otherwise is_visitor is False and
        ' external_data is left untouched.
        If NullToString(data7.value, "") <> "" Then
            objUser.is_visitor = True
            ' Uses VISITEDPID when present and ATTENDANTID otherwise. For example, a blank
            ' VISITEDPID with ATTENDANTID "42" stores "42".
            objUser.external_data = IIf(String.IsNullOrEmpty(data11.value), data10.value, data11.value)
        Else
            objUser.is_visitor = False
        End If

        ' Company keys are m_sIDPrefix plus the raw companyid. When no match is found, company_id
        ' keeps whatever UserData starts with.
        If htCompaniesLookup.ContainsKey(m_sIDPrefix & data5.value) Then
            objUser.company_id = htCompaniesLookup(m_sIDPrefix & data5.value)
        End If

        ' The department is stored under the custom-field key that htUDFs maps "department" to. A
        ' blank department leaves htCustomFields unset.
        If Not String.IsNullOrEmpty(data6.value) Then
            Dim htCustomFields As New Hashtable

            htCustomFields(htUDFs.Item("department")) = data6.value

            objUser.htCustomFields = htCustomFields

        End If

        Return objUser
    End Function


    ''' <summary>
    ''' Builds one BadgeData. The badge number comes either from the card's hex code data or from
    ''' cardno, depending on m_bUseCardCode.
    ''' </summary>
    Private Function MapBadge(ByVal QUERY As ACEQuery) As BaseData

        'cardid (external_id) - cardno - persid (external_data_2) - codedata - remarks

        Dim objbadge As New BadgeData
        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue
        Dim data4 As New ACEColumnValue
        Dim data5 As New ACEColumnValue
        Dim data6 As New ACEColumnValue
        Dim data7 As New ACEColumnValue
        QUERY.GetRowData("cardid", data1)
        QUERY.GetRowData("cardno", data2)
        QUERY.GetRowData("persid", data3)
        QUERY.GetRowData("codedata", data4)
        QUERY.GetRowData("remarks", data5)
        QUERY.GetRowData("LOCKEDOUT", data6)
        QUERY.GetRowData("DATEDELETED", data7)

        ' codedata is split in half: the first half is the facility code and the second half the
        ' badge number. "00120345" gives facility "0012" → 18 and badge "0345" → 837. Length / 2
        ' is a Double rounded to even when passed to Substring, so a 7-character code puts 4
        ' characters in the facility code and 3 in the badge.
        If m_bUseCardCode Then
            Dim empnum As String = data4.value.Substring(data4.value.Length / 2)
            Dim faccode As String = data4.value.Substring(0, data4.value.Length / 2)

            Try
                ' Each half is read as base 16. If either conversion fails (non-hex text or
                ' overflow), both fields keep the raw hex halves and the failure is logged.
                objbadge.badge_no = Convert.ToInt32(empnum, 16).ToString
                objbadge.facility_code = Convert.ToInt32(faccode, 16).ToString
            Catch ex As Exception
                RaiseloggedEvent("Failed to convert hex card number to decimal. Employee Number-" & empnum & ". Facility Code-" & faccode, Logging.LOG_TYPE.ERROR)
                objbadge.badge_no = empnum
                objbadge.facility_code = faccode
            End Try

        Else
            objbadge.badge_no = data2.value
        End If

        ' Strips leading zeros, so "007" becomes "7" and an all-zero value becomes an empty
        ' string.
        If m_bTrimCard Then
            If objbadge.badge_no.StartsWith("0") Then
                objbadge.badge_no = objbadge.badge_no.TrimStart("0"c)
            End If
            If objbadge.facility_code.StartsWith("0") Then
                objbadge.facility_code = objbadge.facility_code.TrimStart("0"c)
            End If
        End If

        objbadge.external_id = data1.value
        ' remarks becomes the invalid text. Only when remarks is empty and LOCKEDOUT has a value
        ' is it replaced by "LOCKOUT:" plus that value.
        objbadge.invalid = NullToString(data5.value, "")
        If String.IsNullOrEmpty(objbadge.invalid) AndAlso Not String.IsNullOrEmpty(data6.value) Then
            objbadge.invalid = "LOCKOUT:" & NullToString(data6.value, "")
        End If

        objbadge.external_data_2 = data3.value

        Dim colDateUpdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateUpdated)
        objbadge.external_data = colDateUpdated.value
        If String.IsNullOrEmpty(objbadge.external_data) OrElse objbadge.external_data = "00.00.0000 00:00:00" Then
            Dim colDateCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colDateCreated)
            objbadge.external_data = colDateCreated.value
        End If
        objbadge.external_data = ParseCrappyDateFormat(objbadge.external_data)

        ' deleted_at is set only for a real deletion date on a badge with no invalid text. The raw
        ' DATEDELETED text is stored without going through ParseCrappyDateFormat.
        If NullToString(data7.value, "") <> "" AndAlso data7.value <> "00.00.0000 00:00:00" AndAlso String.IsNullOrEmpty(objbadge.invalid) Then
            objbadge.deleted_at = data7.value
        End If

        Return objbadge
    End Function

    ''' <summary>
    ''' Maps tmid and name onto a TimezoneData and puts refdate, turned into a Date, into
    ''' description.
    ''' </summary>
    Private Function MapTimezones(ByVal QUERY As ACEQuery) As BaseData

        'tmid (external_id) - name - refdate

        Dim objtimezone As New TimezoneData
        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue

        QUERY.GetRowData("tmid", data1)
        QUERY.GetRowData("name", data2)
        QUERY.GetRowData("refdate", data3)

        objtimezone.name = data2.value
        objtimezone.external_id = data1.value
        ' refdate is read by fixed positions as dd?MM?yyyy: day at 0–1, month at 3–4, year at 6–9.
        ' A shorter non-empty value throws here.
        If data3.value <> "" Then

            Dim year = data3.value.Substring(6, 4)
            Dim month = data3.value.Substring(3, 2)
            Dim day = data3.value.Substring(0, 2)

            objtimezone.description = New Date(year, month, day)
        End If

        Dim obj1 As New ACEColumnValue
        QUERY.GetRowData("dateupdated", obj1)
        objtimezone.external_data = obj1.value
        If String.IsNullOrEmpty(objtimezone.external_data) OrElse objtimezone.external_data = "00.00.0000 00:00:00" Then
            Dim obj2 As New ACEColumnValue
            QUERY.GetRowData("datecreated", obj2)
            objtimezone.external_data = obj2.value
        End If
        objtimezone.external_data = ParseCrappyDateFormat(objtimezone.external_data)

        Return objtimezone
    End Function

    ''' <summary>
    ''' Turns one row into zero to three TimezoneIntervalData items, one per interval slot whose
    ''' start time is filled. Weekday flags come from matching stored intervals when one exists.
    ''' </summary>
    Private Function MapTimezonesIntervals(ByVal QUERY As ACEQuery, ByVal htTimeZones As Hashtable, ByVal htExistingTimeZoneIntervals As Hashtable) As List(Of BaseData)

        'dmid (external_id) - tmid (used to link to hw_timezones - parent - external_id) - interval1b (start_time HH:MM) - interval1e (end_time HH:MM) - interval2b (start_time2 HH:MM) - interval2e (end_time2 HH:MM) - interval3b (start_time3 HH:MM) - interval3e (end_time3 HH:MM)

        Dim output As New List(Of BaseData)

        Dim data1 As New ACEColumnValue
        Dim data2 As New ACEColumnValue
        Dim data3 As New ACEColumnValue
        Dim data4 As New ACEColumnValue
        Dim data5 As New ACEColumnValue
        Dim data6 As New ACEColumnValue
        Dim data7 As New ACEColumnValue
        Dim data8 As New ACEColumnValue

        QUERY.GetRowData("dmid", data1)
        QUERY.GetRowData("tmid", data2)
        QUERY.GetRowData("interval1b", data3)
        QUERY.GetRowData("interval1e", data4)
        QUERY.GetRowData("interval2b", data5)
        QUERY.GetRowData("interval2e", data6)
        QUERY.GetRowData("interval3b", data7)
        QUERY.GetRowData("interval3e", data8)

        ' One second past midnight on the 1970 base date. Only an end time of exactly 00:00 falls
        ' below it.
        Dim defdt As DateTime = New DateTime(1970, 1, 1, 0, 0, 1)

        ' A slot is emitted only when its start time is non-empty. Start and end are both read as
        ' HH:MM from positions 0–1 and 3–4.
        If data3.value IsNot Nothing AndAlso data3.value <> "" Then

            Dim start_time1 = data3.value
            Dim end_time1 = data4.value

            Dim objtimezone_interval1 As New TimezoneIntervalData
            ' The id is dmid, tmid and slot number joined by underscores, such as "5_7_1". Weekday
            ' flags are matched on this id across runs.
            objtimezone_interval1.external_id = data1.value & "_" & data2.value & "_1"
            objtimezone_interval1.start_time = New DateTime(1970, 1, 1, start_time1.Substring(0, 2), start_time1.Substring(3, 2), 0)
            objtimezone_interval1.end_time = New DateTime(1970, 1, 1, end_time1.Substring(0, 2), end_time1.Substring(3, 2), 0)

            ' An end time of 00:00 is moved to 23:59:59 by adding 86399 seconds, so the slot runs
            ' to the end of the day instead of ending before it starts.
            If objtimezone_interval1.end_time < defdt Then
                objtimezone_interval1.end_time = objtimezone_interval1.end_time.AddSeconds(86399)
            End If

            ' The parent time zone is looked up by raw tmid; an unknown tmid gives Nothing.
            objtimezone_interval1.timezone_id = htTimeZones(data2.value)

            ' When an interval with the same external id was already stored, its seven weekday
            ' flags are carried over. A new interval gets all seven days enabled.
            Dim existing1 As TimezoneIntervalData = htExistingTimeZoneIntervals(objtimezone_interval1.external_id)

            If existing1 IsNot Nothing Then
                objtimezone_interval1.monday = existing1.monday
                objtimezone_interval1.tuesday = existing1.tuesday
                objtimezone_interval1.wednesday = existing1.wednesday
                objtimezone_interval1.thursday = existing1.thursday
                objtimezone_interval1.friday = existing1.friday
                objtimezone_interval1.saturday = existing1.saturday
                objtimezone_interval1.sunday = existing1.sunday
            Else
                objtimezone_interval1.monday = True
                objtimezone_interval1.tuesday = True
                objtimezone_interval1.wednesday = True
                objtimezone_interval1.thursday = True
                objtimezone_interval1.friday = True
                objtimezone_interval1.saturday = True
                objtimezone_interval1.sunday = True
            End If

            output.Add(objtimezone_interval1)
        End If

        ' Second slot: same rules as the first, with the suffix "_2".
        If data5.value IsNot Nothing AndAlso data5.value <> "" Then

            Dim start_time2 = data5.value
            Dim end_time2 = data6.value

            Dim objtimezone_interval2 As New TimezoneIntervalData
            objtimezone_interval2.external_id = data1.value & "_" & data2.value & "_2"
            objtimezone_interval2.start_time = New DateTime(1970, 1, 1, start_time2.Substring(0, 2), start_time2.Substring(3, 2), 0)
            objtimezone_interval2.end_time = New DateTime(1970, 1, 1, end_time2.Substring(0, 2), end_time2.Substring(3, 2), 0)
            objtimezone_interval2.timezone_id = htTimeZones(data2.value)

            If objtimezone_interval2.end_time < defdt Then
                objtimezone_interval2.end_time = objtimezone_interval2.end_time.AddSeconds(86399)
            End If

            Dim existing2 As TimezoneIntervalData = htExistingTimeZoneIntervals(objtimezone_interval2.external_id)

            If existing2 IsNot Nothing Then
                objtimezone_interval2.monday = existing2.monday
                objtimezone_interval2.tuesday = existing2.tuesday
                objtimezone_interval2.wednesday = existing2.wednesday
                objtimezone_interval2.thursday = existing2.thursday
                objtimezone_interval2.friday = existing2.friday
                objtimezone_interval2.saturday = existing2.saturday
                objtimezone_interval2.sunday = existing2.sunday
            Else
                objtimezone_interval2.monday = True
                objtimezone_interval2.tuesday = True
                objtimezone_interval2.wednesday = True
                objtimezone_interval2.thursday = True
                objtimezone_interval2.friday = True
                objtimezone_interval2.saturday = True
                objtimezone_interval2.sunday = True
            End If

            output.Add(objtimezone_interval2)
        End If

        ' Third slot: same rules, with the suffix "_3".
        If data7.value IsNot Nothing AndAlso data7.value <> "" Then

            Dim start_time3 = data7.value
            Dim end_time3 = data8.value

            Dim objtimezone_interval3 As New TimezoneIntervalData
            objtimezone_interval3.external_id = data1.value & "_" & data2.value & "_3"
            objtimezone_interval3.start_time = New DateTime(1970, 1, 1, start_time3.Substring(0, 2), start_time3.Substring(3, 2), 0)
            objtimezone_interval3.end_time = New DateTime(1970, 1, 1, end_time3.Substring(0, 2), end_time3.Substring(3, 2), 0)
            objtimezone_interval3.timezone_id = htTimeZones(data2.value)

            If objtimezone_interval3.end_time < defdt Then
                objtimezone_interval3.end_time = objtimezone_interval3.end_time.AddSeconds(86399)
            End If

            Dim existing3 As TimezoneIntervalData = htExistingTimeZoneIntervals(objtimezone_interval3.external_id)

            If existing3 IsNot Nothing Then
                objtimezone_interval3.monday = existing3.monday
                objtimezone_interval3.tuesday = existing3.tuesday
                objtimezone_interval3.wednesday = existing3.wednesday
                objtimezone_interval3.thursday = existing3.thursday
                objtimezone_interval3.friday = existing3.friday
                objtimezone_interval3.saturday = existing3.saturday
                objtimezone_interval3.sunday = existing3.sunday
            Else
                objtimezone_interval3.monday = True
                objtimezone_interval3.tuesday = True
                objtimezone_interval3.wednesday = True
                objtimezone_interval3.thursday = True
                objtimezone_interval3.friday = True
                objtimezone_interval3.saturday = True
                objtimezone_interval3.sunday = True
            End If

            output.Add(objtimezone_interval3)
        End If

        ' An empty list means the row had no filled start times.
        Return output
    End Function

#End Region

End Class
