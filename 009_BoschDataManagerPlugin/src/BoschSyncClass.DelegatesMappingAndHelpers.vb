' Maps Bosch access-control query rows into the plugin's BaseData records for holidays, groups,
' group-user links and group-reader links, and holds the delegate types, a job-parameter parser, a
' lockout row holder, a column dump helper and connection checks. Each Map function reads one
' current row from an ACEQuery through GetRowData. It keys lookup hashtables by m_sIDPrefix joined
' to the Bosch id. MapGroups stores a group's timezone lookup value in external_data, and
' MapGroupsReaders later parses it as the timezone id, so groups must be mapped before their
' reader links.
Imports Ralvaria.Models
Imports System.Net.Http
Imports System.Text.RegularExpressions

Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Data.Common

Partial Public Class BoschSyncClass

#Region "Delegates"
    ''' <summary>
    ''' Callback types let the caller supply table mappings and pick out deleted records; the
    ''' deleted-record callback takes the table name and the currently read records.
    ''' </summary>
    Public Delegate Function GetTableMappingsIntoHashTableDelegate(ByVal sTable As String) As Hashtable
    Public Delegate Function GetDeletedRecordsCallbackDelegate(sTable As String, lBData As List(Of BaseData)) As List(Of BaseData)
    ' Callback to get the deleted child records for a given parent table and foreign key mapping to use
    Public Delegate Function GetChildDeletedRecordsCallbackDelegate(ByVal sTable As String, ByVal lstParentRecords As List(Of BaseData), ByVal lstData As List(Of BaseData), ByVal sParentFieldMapping As String, ByVal bParentFieldQuotes As Boolean) As List(Of BaseData)

    ''' <summary>
    ''' One handler type per entity and change kind, each receiving the batch of affected records as
    ''' a list.
    ''' </summary>
    Public Delegate Sub RaiseBadgesRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseBadgesUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseCompaniesRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseCompaniesUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseDoorsRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseDoorsUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsReadersRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsReadersUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUsersRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseGroupsUsersUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseHolidaysRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseHolidaysUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseReadersRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseReadersUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezoneIntervalsRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezoneIntervalsUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezonesRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseTimezonesUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUDFsRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUDFsUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUsersRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseUsersUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseZonesRemovedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    Public Delegate Sub RaiseZonesUpdatedEventEventHandler(ByVal lBaseData As List(Of BaseData))
    ''' <summary>
    ''' Logging handler carrying a message text and its severity level.
    ''' </summary>
    Public Delegate Sub RaiseloggedEventEventEventHandler(ByVal sMsg As String, ByVal lvl As Logging.LOG_TYPE)
#End Region

#Region "Functions to map records to a list of BaseData"
    ''' <summary>
    ''' Reads sdid, description, sdate and dmid, so sdid becomes the holiday's external id and dmid
    ''' is stored as its description.
    ''' </summary>
    Private Function MapHolidays(ByVal QUERY As ACEQuery) As BaseData
        Dim loHoliday As New HolidayData

        Dim colDateId As New ACEColumnValue
        Dim colDescription As New ACEColumnValue
        Dim colStartDate As New ACEColumnValue
        Dim colDmid As New ACEColumnValue
        QUERY.GetRowData("sdid", colDateId)
        QUERY.GetRowData("description", colDescription)
        QUERY.GetRowData("sdate", colStartDate)
        QUERY.GetRowData("dmid", colDmid)

        loHoliday.name = colDescription.value
        loHoliday.external_id = colDateId.value
        ' The date is read as fixed positions DDMMYYYY, so "25122024" gives day 25, month 12 and
        ' year 2024; the string must hold at least 8 characters or Substring throws.
        If colStartDate.value <> "" Then
            Dim sLen = colStartDate.value.Length
            Dim sYear = colStartDate.value.Substring(4, 4)
            Dim sMonth = colStartDate.value.Substring(2, 2)
            Dim sDay = colStartDate.value.Substring(0, 2)
            ' A "*" anywhere in the date marks a yearly holiday, and its year is replaced by the
            ' current year before the DateTime is built.
            If (colStartDate.value.Contains("*")) Then
                loHoliday.repeat_yearly = True
                sYear = Now.Year.ToString
            Else
                loHoliday.repeat_yearly = False

            End If
            ' The holiday covers one whole day, from 00:00:00 to 23:59:59 of the same date.
            loHoliday.start_date = New DateTime(sYear, sMonth, sDay, 0, 0, 0)
            loHoliday.end_date = New DateTime(sYear, sMonth, sDay, 23, 59, 59)


        End If
        loHoliday.description = colDmid.value


        'if this is set, don't overwrite it
        Dim colDateupdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateupdated)
        loHoliday.external_data = colDateupdated.value
        ' An empty update stamp or the all-zero "00.00.0000 00:00:00" stamp falls back to the
        ' creation stamp, so a record never changed since creation still carries a date.
        If String.IsNullOrEmpty(loHoliday.external_data) OrElse loHoliday.external_data = "00.00.0000 00:00:00" Then
            Dim colCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colCreated)
            loHoliday.external_data = colCreated.value
        End If

        loHoliday.external_data = ParseCrappyDateFormat(loHoliday.external_data)
        Return loHoliday
    End Function
    ''' <summary>
    ''' Builds a group from an authid row, with the display name, its timezone lookup value in
    ''' external_data and its change date in external_data_2.
    ''' </summary>
    Private Function MapGroups(ByVal QUERY As ACEQuery, ByVal tzLookup As Hashtable) As BaseData
        Dim loGroup As New GroupData

        Dim colGroupId As New ACEColumnValue
        Dim colName As New ACEColumnValue
        Dim colShortName As New ACEColumnValue
        Dim colTimezone As New ACEColumnValue
        QUERY.GetRowData("authid", colGroupId)
        QUERY.GetRowData("name", colName)
        QUERY.GetRowData("shortname", colShortName)
        QUERY.GetRowData("tmid", colTimezone)

        loGroup.external_id = colGroupId.value
        loGroup.name = colShortName.value
        ' The short name leads and the full name is appended only when present, so shortname "A"
        ' with name "Main" gives "A: Main", and an empty name leaves "A".
        If colName.value <> "" Then
            loGroup.name &= ": " & colName.value
        End If

        ' Without a matching timezone entry, external_data stays unset, and MapGroupsReaders then
        ' finds no timezone id to parse.
        If tzLookup.ContainsKey(m_sIDPrefix & colTimezone.value) Then
            loGroup.external_data = tzLookup(m_sIDPrefix & colTimezone.value)
        End If

        'if this is set, don't overwrite it
        Dim colDateupdated As New ACEColumnValue
        QUERY.GetRowData("dateupdated", colDateupdated)
        loGroup.external_data_2 = colDateupdated.value
        If String.IsNullOrEmpty(loGroup.external_data_2) OrElse loGroup.external_data_2 = "00.00.0000 00:00:00" Then
            Dim colCreated As New ACEColumnValue
            QUERY.GetRowData("datecreated", colCreated)
            loGroup.external_data_2 = colCreated.value
        End If

        loGroup.external_data_2 = ParseCrappyDateFormat(loGroup.external_data_2)

        Return loGroup
    End Function
    ''' <summary>
    ''' Links a Bosch person to an authorization group; the row id becomes external_id, persid is
    ''' kept in external_data and authid in external_data_2.
    ''' </summary>
    Private Function MapGroupsUsers(ByVal QUERY As ACEQuery, ByVal htUserLookup As Hashtable, ByVal htGroupLookup As Hashtable) As BaseData
        Dim loGroup As New GroupUserData

        Dim colGroupId As New ACEColumnValue
        Dim colUserExtId As New ACEColumnValue
        Dim colGroupExtId As New ACEColumnValue
        QUERY.GetRowData("id", colGroupId)
        QUERY.GetRowData("authid", colGroupExtId)
        QUERY.GetRowData("persid", colUserExtId)

        loGroup.external_data = colUserExtId.value
        loGroup.external_data_2 = colGroupExtId.value


        'lookup the external IDs for group and user in our system
        If htUserLookup.ContainsKey(m_sIDPrefix & colUserExtId.value) Then
            loGroup.user_id = htUserLookup.Item(m_sIDPrefix & colUserExtId.value)
        Else
            loGroup.user_id = g_dbconn.GetIDFromField(m_sIDPrefix & colUserExtId.value, "users", "external_id", 1, False, Nothing, Nothing, False)
        End If
        If htGroupLookup.ContainsKey(m_sIDPrefix & colGroupExtId.value) Then
            loGroup.group_id = htGroupLookup.Item(m_sIDPrefix & colGroupExtId.value)
        Else
            loGroup.group_id = g_dbconn.GetIDFromField(m_sIDPrefix & colGroupExtId.value, "groups", "external_id", 1, False, Nothing, Nothing, False)
        End If

        loGroup.external_id = colGroupId.value

        Return loGroup

    End Function
    ''' <summary>
    ''' Returns Nothing when either the reader or the group cannot be resolved, so callers must skip
    ''' Nothing results.
    ''' </summary>
    Private Function MapGroupsReaders(ByVal QUERY As ACEQuery, _
                                      ByVal htReaderLookup As Hashtable, _
                                      ByVal htGroupLookup As Hashtable) As BaseData
        Dim group As New GroupReaderData
        Dim colDevIo As New ACEColumnValue
        Dim colAuthId As New ACEColumnValue
        Dim colDevId As New ACEColumnValue
        Dim colDirection As New ACEColumnValue
        QUERY.GetRowData("authid", colAuthId)
        QUERY.GetRowData("devgroup", colDevIo)
        QUERY.GetRowData("devid", colDevId)
        QUERY.GetRowData("direction", colDirection)
        ' CInt throws when the direction column is empty or not numeric.
        Dim nDirection As Integer = CInt(colDirection.value)
        'If lookup contains reader ... save ID of BOSCH one
        If htReaderLookup.ContainsKey(m_sIDPrefix & colDevId.value) Then
            Dim reader = CType(htReaderLookup(m_sIDPrefix & colDevId.value), ReaderData)
            ' A reader whose external_data is "I" accepts IN or IO rows; any other reader accepts
            ' OUT or IO rows; a row in the other direction leaves reader_id unset and the link is
            ' dropped.
            Select Case reader.external_data
                Case "I"
                    If nDirection = ACEReaderDirectionType.DIRECTION_IN Or _
                      nDirection = ACEReaderDirectionType.DIRECTION_IO Then
                        group.reader_id = reader.id
                    End If
                Case Else
                    If nDirection = ACEReaderDirectionType.DIRECTION_OUT Or _
                       nDirection = ACEReaderDirectionType.DIRECTION_IO Then
                        group.reader_id = reader.id
                    End If
            End Select
        End If
        ' Do not process if there are no readers
        If group.reader_id < 1 Then Return Nothing
        If htGroupLookup.ContainsKey(m_sIDPrefix & colAuthId.value) Then
            Dim loGroup = CType(htGroupLookup(m_sIDPrefix & colAuthId.value), GroupData)
            group.group_id = loGroup.id
            'get the TImezone
            Dim nTimezoneID As Integer = 0
            ' The group's external_data holds the timezone lookup value stored by MapGroups; a
            ' value that does not parse, or is 0 or less, leaves timezone_id unset.
            Integer.TryParse(loGroup.external_data, nTimezoneID)
            If nTimezoneID > 0 Then
                group.timezone_id = nTimezoneID
            End If
        End If


        ' Do not process if there are no groups
        If group.group_id < 1 Then Return Nothing

        group.external_data = colAuthId.value
        ' The composite key keeps one record per group and device pair, so authid 12 and devid 7
        ' give "12_7".
        group.external_id = colAuthId.value & "_" & colDevId.value

        Return group
    End Function
    ''' <summary>
    ''' Reading bPicture.Length throws when bPicture is Nothing, so callers must pass a byte array;
    ''' the same id fills employee_no and external_id.
    ''' </summary>
    Private Function MapPicture(ByVal bPicture As Byte(), ByVal sId As String) As BaseData
        Dim p As New PictureData()
        p.picture = bPicture
        p.picture_size = bPicture.Length

        p.employee_no = sId

        p.external_id = sId
        Return p
    End Function

#End Region

#Region "Functions to parse the Bosch query and command from the job parameters string"
    ''' <summary>
    ''' Returns the value after "/name=" up to the next "/", with surrounding double quotes trimmed,
    ''' or "" when "/name" is absent; for example, "/query="x" /cmd=y" with searchParam "query" cuts
    ''' to the text before the space and yields x.
    ''' </summary>
    Private Function ParseParameter(ByVal sParamString As String, _
                                    ByVal searchParam As String) As String
        Dim sParam As String = ""
        Dim sParamResult As String = ""
        If sParamString.Contains("/" & searchParam) Then
            sParam = sParamString.Substring(sParamString.IndexOf("/" & searchParam))
            sParam = sParam.Replace("/" & searchParam & "=", "")
            If sParam.Contains("/") Then
                sParam = sParam.Substring(0, sParam.IndexOf("/") - 1)
            End If

            sParamResult = sParam.Trim(""""c)
        End If

        Return sParamResult
    End Function
#End Region
#Region "Lockout class for lockout exports"
    ''' <summary>
    ''' Holds one lockout row, with every null column turned into an empty string.
    ''' </summary>
    Private Class LockoutData
        Public LOCKID As String
        Public PERSID As String
        Public CAUSEOFLOCK As String
        Public Sub New(ByVal query As ACEQuery)
            Dim colLockId As New ACEColumnValue
            Dim colPerson As New ACEColumnValue
            Dim colLockReason As New ACEColumnValue
            query.GetRowData("LOCKID", colLockId)
            query.GetRowData("PERSID", colPerson)
            query.GetRowData("CAUSEOFLOCK", colLockReason)
            Me.LOCKID = NullToString(colLockId.value, "")
            Me.PERSID = NullToString(colPerson.value, "")
            Me.CAUSEOFLOCK = NullToString(colLockReason.value, "")
        End Sub
    End Class
#End Region
#Region "Functions to get values from the Bosch runtime query"
    ''' <summary>
    ''' Produces one line per column in the form "index. name = value", so the first column reads
    ''' "0. LOCKID = 5".
    ''' </summary>
    Private Function GetAllColumnValuesforQuery(ByVal query As ACEQuery) As String
        Dim vCols As String = ""

        For i As Integer = 0 To query.GetNumColumns - 1
            Dim colDesc As New ACEColumnDescription
            Dim colValue As New ACEColumnValue
            query.GetRowDescription(i, colDesc)
            query.GetRowData(i, colValue)
            vCols &= CStr(i) & ". " & colDesc.columnName & " = " & colValue.value & vbNewLine
        Next
        Return vCols
    End Function
#End Region
#Region "Bosch Connection Tests and Management functions"
    ''' <summary>
    ''' Replaces m_BoschConn with a new SqlClient-based cDb built from m_DatabaseConnString, even
    ''' when the test fails, and then opens and closes one connection to prove reachability.
    ''' </summary>
    Public Function TestBoschConnection(Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean = True
        m_BoschConn = New cDb(m_DatabaseConnString, "System.Data.SqlClient")
        Dim loConn As DbConnection = Nothing
        Try
            loConn = m_BoschConn.CreateDbConnection(sErr)
            loConn.Open()
        Catch ex As Exception
            ' On an exception, any message already set by CreateDbConnection is overwritten with
            ' the exception text.
            sErr = "Failed to connect to database: " & vbNewLine & ex.Message
            bReturn = False
        Finally
            ' The connection is closed in Finally, so a successful open is released before the
            ' result is returned.
            If Not loConn Is Nothing Then
                If loConn.State = ConnectionState.Open Then
                    loConn.Close()
                End If
                loConn = Nothing
            End If
        End Try
        Return bReturn
    End Function

#End Region
#Region "Bosch Server Connection Functions(Obsolete)"
    ''' <summary>
    ''' Succeeds only when engine.Login returns API_S_SUCCESS; any other code is written into sErr
    ''' by its enum name.
    ''' </summary>
    Private Function tryLogin(ByRef sErr As String, ByRef engine As AccessEngine) As Boolean
        RaiseloggedEvent("Trying to Login to Bosch Server: " & m_server & " with user " & m_username, Logging.LOG_TYPE.DEBUG)
        Dim nLogin As New API_RETURN_CODES_CS
        nLogin = engine.Login(m_username, m_password, m_server)
        If nLogin = API_RETURN_CODES_CS.API_S_SUCCESS Then
            Return True
        Else
            sErr = "Failed to connect: " & nLogin.ToString
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns True only when the engine was logged in and Logout did not throw; if it was not
    ''' logged in, the function returns False and sErr is left unchanged.
    ''' </summary>
    Private Function tryLogout(ByRef sErr As String, ByRef engine As AccessEngine) As Boolean
        Dim bReturn As Boolean = False
        Try
            If engine.IsLogged() Then
                engine.Logout()
                bReturn = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            bReturn = False

        End Try
        Return bReturn
    End Function
#End Region


End Class
