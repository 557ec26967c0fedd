' Supports the reporting, muster and admin-alert side of the entry service: it builds one SELECT
' of per-table change markers for sync, decodes URL-encoded text, starts and stops the
' XPressReports engine held in g_xpr, emails a PDF report when a muster finishes, and builds
' muster filters and activity SQL for the current database type. Database choice comes from
' g_iConnType and most options come from g_Settings, both shared with the rest of the module.
' InitializeXPressReportsForXPE gets its script paths from GetDefaultReportsSettings and has to
' run before EmailFinishedMuster uses g_xpr. For alerts, admin phone numbers or login emails are
' picked by the alert type's flag column, and SMS messages go out through one Twilio client per
' call.
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports Ralvaria.Models
Imports Ralvaria.Alerts.modAlerts
Imports Ralvaria.Email.MailBeeLists
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modByteFunctions
Imports Ralvaria.DatabaseSync.modDatabase
Imports XPressReports

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Returns one row whose columns come from one GetLastUpdatedCondensedSQL fragment per table,
    ''' so callers can compare the values with earlier ones to spot tables that changed; on failure
    ''' the table comes back from GetDataTableBySQL with the reason in sErr.
    ''' </summary>
    Public Function GetUpdatedAtForAllTables(
    conn As Common.DbConnection,
    trans As Common.DbTransaction,
    ByRef sErr As String) As DataTable
        Dim sSQL = "SELECT " &
            GetLastUpdatedCondensedSQL("readers", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("reader_profiles", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("user_profiles", "updated_at", "roles", "") &
            GetLastUpdatedCondensedSQL("doors", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("companies", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("fingerprints", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("groups", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("groups_zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("users_zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("users", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("users", "id", "users_offset", "updated_at DESC, id") &
            GetLastUpdatedCondensedSQL("user_occupancy", "updated_at", "users_last_zone", "") &
            GetLastUpdatedCondensedSQL("messages", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("muster_activities", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("musters", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("muster_sites", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("muster_sites_muster_to_zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("muster_sites_monitored_zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("badges", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("groups_users", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("timezones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("timezone_intervals", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("timezones_users", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("groups_readers", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("badge_types", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("events", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("events_users", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("events_groups", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("events_companies", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("events_zones", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("event_activities", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("holidays", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("groups_holidays", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("timezone_dates", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("activity_form_fields", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("watch_lists", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("udfs", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("users_udfs", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("badge_layouts", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("maps", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("map_views", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("map_view_objects", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("map_view_summaries", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("reader_locations", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("logins", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("logins_ntids", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("client_settings", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("user_access_count", "updated_at", "", "") &
            GetLastUpdatedCondensedSQL("validation_messages", "updated_at", "", "")
        ' The three vehicle columns exist only while vehicles are enabled, so code that reads the
        ' result cannot rely on them always being there.
        If g_Settings.EnableVehicles Then
            sSQL &=
                GetLastUpdatedCondensedSQL("vehicles", "updated_at", "", "") &
                GetLastUpdatedCondensedSQL("vehicle_types", "updated_at", "", "") &
                GetLastUpdatedCondensedSQL("users_vehicle_types", "updated_at", "", "")
        End If
        ' Fragments are joined with no separator of their own, and the trim strips any trailing
        ' comma from the last one so the SELECT list ends cleanly.
        sSQL = sSQL.TrimEnd(","c)
        Return GetDataTableBySQL(sSQL, conn, trans, sErr)
    End Function

    ''' <summary>
    ''' Walks the string with 1-based Mid, turning "+" into a space and "%XX" into the character
    ''' with that hex code, and copies everything else unchanged. For example, "a+b%41" becomes "a
    ''' bA", because Val("&amp;h41") = 65 = "A".
    ''' </summary>
    Public Function URLDecode(ByVal StringToDecode As String) As String
        Dim Builder As New System.Text.StringBuilder()
        Dim i As Integer = 1
        Dim Char_Renamed As String
        While i <= Len(StringToDecode)
            Char_Renamed = Mid(StringToDecode, i, 1)
            Select Case Char_Renamed
                Case "+"
                    Builder.Append(" ")
                Case "%"
                    ' Get the hex value and covert it to character.
                    Builder.Append(Chr(CInt(Val("&h" & Mid(StringToDecode, i + 1, 2)))))
                    ' Skips the two hex digits just used; together with the step below, i moves
                    ' three places past the "%".
                    i = i + 2
                Case Else
                    Builder.Append(Mid(StringToDecode, i, 1))
            End Select
            i = i + 1
        End While
        Return Builder.ToString()
    End Function

    ''' <summary>
    ''' Any exception from the shutdown is swallowed so stopping the service never fails here, and
    ''' nothing happens when the engine was never created.
    ''' </summary>
    Public Sub StopXPressReportsServers()
        If g_xpr IsNot Nothing Then
            Try
                g_xpr.ShutdownXPressReports()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works out the default report SQL script, picking the SQLite or SQL Server file name from the
    ''' connection type, and the report-files script, both in the Reports folder next to the
    ''' executable. A non-blank path in settings replaces either default.
    ''' </summary>
    Public Sub GetDefaultReportsSettings(
        ByRef sDefRepFileName As String,
        ByRef sDefReportsFilesFileName As String,
        ByRef bUpdateDefaultReportFile As Boolean)
        Dim sDefRepFolder As String = ""
        ' The folder is joined directly to "Reports\", so the executable path it returns has to
        ' end in a directory separator.
        sDefRepFolder = GetApplicationExecutablePath() & "Reports\"
        Dim sDefRepFileNameNode = "DefaultXPEReportsSQLite.sql"
        If g_iConnType = DB_TYPES.SQLSERVER Then sDefRepFileNameNode = "DefaultXPEReportsSQLServer.sql"
        sDefReportsFilesFileName = sDefRepFolder & "DefaultXPEReportFiles.sql"
        ' The report-files path override is applied before the report script name is added to the
        ' folder, so the two overrides work on their own and one does not affect the other.
        If Not String.IsNullOrWhiteSpace(g_Settings.UpdatedDefaultReportFilesLocation) Then
            sDefReportsFilesFileName = g_Settings.UpdatedDefaultReportFilesLocation
        End If
        sDefRepFolder &= sDefRepFileNameNode
        sDefRepFileName = sDefRepFolder

        If Not String.IsNullOrWhiteSpace(g_Settings.UpdatedDefaultReportLocation) Then
            sDefRepFileName = g_Settings.UpdatedDefaultReportLocation
        End If
    End Sub

    ''' <summary>
    ''' Starts the reporting engine on the application's own connection, passing the same connection
    ''' string and provider name for both connection pairs it takes. The provider invariant name
    ''' follows g_iConnType.
    ''' </summary>
    Public Sub InitializeXPressReportsForXPE(bClient As Boolean)
        ' This text stays in sErr only if InitializeXPressReports returns False without setting
        ' its own message.
        Dim sErr As String = "Not Supported"
        Dim sConn As String = g_sConn
        Dim sDBType = "System.Data.SQLite"
        If g_iConnType = DB_TYPES.SQLSERVER Then sDBType = "System.Data.SqlClient"
        Dim bUpdateDefaultReportFile As Boolean = False
        Dim sDefRepFileName As String = ""
        Dim sDefReportsFilesFileName As String = ""
        GetDefaultReportsSettings(sDefRepFileName, sDefReportsFilesFileName, bUpdateDefaultReportFile)
        ' A client instance passes empty file names, so no default report scripts are given to the
        ' engine from a client.
        If bClient Then
            sDefRepFileName = ""
            sDefReportsFilesFileName = ""
        End If
        ' Both a False return and an exception are logged rather than raised, so startup goes on
        ' without reports when this fails.
        Try
            If Not g_xpr.InitializeXPressReports(g_sConn, sDBType, g_sConn, sDBType, False, bUpdateDefaultReportFile, sDefRepFileName, sDefReportsFilesFileName, My.Settings.SelectedAppCulture, sErr) Then
                AddToAppSpecificDatabaseLog("Error setting up XPressReports:" + sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error setting up XPressReports:" + GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Emails the finished-muster report as a PDF. Recipients are the global muster list, used only
    ''' while muster emails are enabled, plus the muster site's admin_emails, joined by a comma.
    ''' With "a@x" enabled and site admins "b@y", sEmails is "a@x,b@y"; with muster emails disabled
    ''' it is just "b@y"; if both are blank nothing is generated.
    ''' </summary>
    Public Sub EmailFinishedMuster(iMusterID As Integer, iMusterSiteID As Integer)
        Dim sErr As String = ""
        Dim sEmails As String = g_Settings.MusterEmails
        If Not g_Settings.EnableMusterEmails Then sEmails = ""

        Try
            Dim sAdminEmail = GetFieldFromID(iMusterSiteID, "muster_sites", "admin_emails", "", Nothing, Nothing, "id", "", True)
            If Not String.IsNullOrWhiteSpace(sAdminEmail) Then
                ' The comma is added only when both parts are present, so the list never starts
                ' with a separator.
                If Not String.IsNullOrWhiteSpace(sEmails) Then sEmails &= ","

                sEmails &= sAdminEmail
            End If
            If Not String.IsNullOrWhiteSpace(sEmails) Then
                Dim sReportName = g_Settings.MusterReportName
                ' Falls back to the report named "Past Muster" when no name is set.
                If String.IsNullOrEmpty(sReportName) Then sReportName = "Past Muster"

                Dim _report = g_xpr.LoadReportByName(sReportName, "")
                If _report Is Nothing Then
                    AddToAppSpecificDatabaseLog("Error Generating Muster Report: " & vbCrLf & "Muster ID: " & vbCrLf & CStr(iMusterID) & "COULD NOT FIND MUSTER REPORT", Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
                    Exit Sub
                End If
                Dim _reportValues = _report.BuildDefaultReportValues()
                ' Only the first filter whose name contains "muster" (case-insensitive) gets the
                ' muster ID; every other filter keeps its default value.
                For Each rfv In _reportValues.lstFilterDatas
                    If rfv.name.ToLower.Contains("muster") Then
                        rfv.sValue = CStr(iMusterID)
                        Exit For
                    End If
                Next

                If g_xpr Is Nothing Then Exit Sub

                Dim sTitle = g_xpr.BuildDefaultReportName("Finished Muster")
                ' The temp file is named after the generated title, so an earlier file with that
                ' name is deleted before the new bytes are written.
                Dim sFileName = System.IO.Path.GetTempPath & sTitle & ".pdf"
                Dim sBody As Byte() = Nothing
                ' GenerationModes.Run fills sBody with the report bytes, which are written to the
                ' PDF file that the email sends as an attachment.
                If g_xpr.GenerateReport(_report, _reportValues, GenerationModes.Run, sBody, "", False, sErr) Then
                    If IO.File.Exists(sFileName) Then
                        IO.File.Delete(sFileName)
                    End If
                    Ralvaria.Utilities.ByteArrayToFile(sFileName, sBody, False, 0L)

                    If Not g_xpr.SendEmailReport(sEmails, sTitle, "A Muster Event has finished. See attached report.", sFileName, False, sErr) Then
                        AddToAppSpecificDatabaseLog("Error Sending Finishing Muster Email: " & sErr & " Muster ID: " & CStr(iMusterID), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
                    End If
                    ' The temp PDF is removed whether or not the email went out; only the failure
                    ' is logged.
                    IO.File.Delete(sFileName)
                Else
                    AddToAppSpecificDatabaseLog("Error Generating Finished Muster Report: " & sErr & " Muster ID: " & CStr(iMusterID), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
                End If
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Generating Muster Report: " & vbCrLf & "Muster ID: " & vbCrLf & CStr(iMusterID) & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.REPORTING_SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the site's set_to_original_zone_on_finish flag. It returns False when the site ID is 0
    ''' or negative, when the query fails, or when no row matches; a NULL flag is handled by
    ''' NullToBoolean.
    ''' </summary>
    Public Function GetMusterSiteResetToOriginalZone(iMusterSite As Integer,
                                                     conn As Common.DbConnection,
                                                     trans As Common.DbTransaction,
                                                     ByRef sErr As String) As Boolean
        Dim sOriginalZoneField = "set_to_original_zone_on_finish"
        Dim bSetToOriginalZone = False
        If iMusterSite > 0 Then
            Dim dt = GetDataTableBySQL("SELECT " & sOriginalZoneField & " from muster_sites where id=" & iMusterSite, conn, trans, sErr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                bSetToOriginalZone = NullToBoolean(dt.Rows(0).Item(sOriginalZoneField))
            End If
        End If

        Return bSetToOriginalZone
    End Function
    ''' <summary>
    ''' Builds the zone filter for a muster site as SQL list text. It returns "-1" with no
    ''' parentheses when the site ID is below 1, when bAll is set, or when the query returned no
    ''' table. It returns a list such as "(4,7)" for monitored zones 4 and 7, and "(-1)" when the
    ''' site has no live monitored zones, so callers have to tell these forms apart.
    ''' </summary>
    Public Function GetMusterFilterZones(bAll As Boolean,
                                         iMusterSite As Integer,
                                         Optional conn As Common.DbConnection = Nothing,
                                         Optional trans As Common.DbTransaction = Nothing,
                                         Optional ByRef sErr As String = "") As String
        Dim sZones As String = ""
        Dim dt As DataTable = Nothing
        ' The site ID is joined into the SQL text as an integer; only rows not soft-deleted count.
        If iMusterSite > 0 Then
            dt = GetDataTableBySQL("SELECT zone_id FROM muster_sites_monitored_zones WHERE deleted_at IS NULL AND muster_site_id =" & iMusterSite, conn, trans, sErr)
        End If
        If iMusterSite < 1 OrElse bAll OrElse dt Is Nothing Then
            sZones = "-1"
        Else
            Dim sb As New System.Text.StringBuilder
            If dt.Rows.Count > 0 Then
                sb.Append("(")
                For Each dr As DataRow In dt.Rows
                    sb.Append(NullToString(dr.Item("zone_id"))).Append(",")
                Next
                ' Drops the trailing comma left by the loop before the closing parenthesis is
                ' added.
                sb.Remove(sb.Length - 1, 1)
                sb.Append(")")
            End If
            sZones = sb.ToString
        End If
        If sZones = "" Then
            sZones = "(-1)"
        End If
        Return sZones
    End Function
    ''' <summary>
    ''' Builds the muster activity listing for the current database, joining users, pictures,
    ''' readers, start and end zones and companies, newest first. sWhere must be empty or a full
    ''' clause starting with WHERE, because " AND" is added after it. Any other connection type
    ''' returns an empty string.
    ''' </summary>
    Public Function GetMusterActivitySQL(sWhere As String,
                        dMoreRecentThan As Date,
                        iRecordLimit As Integer,
                        iMusterSiteID As Integer,
                        Optional bShowImages As Boolean = False) As String
        Dim sWherePart1 = " ma.deleted_at IS NULL "


        If iMusterSiteID > 0 Then
            ' With site 3, sWherePart1 becomes " ma.deleted_at IS NULL  AND ma.muster_site_id = 3
            ' "; a site ID of 0 or less lists every site.
            sWherePart1 &= String.Format(" AND ma.muster_site_id = {0} ", iMusterSiteID)
        End If

        Dim sSQL = ""
        If g_iConnType = DB_TYPES.SQLITE Then
            ' The person and zone column aliases come from the NCUser and NCZone settings, so the
            ' column names in the result change with those settings.
            sSQL = "SELECT ma.id as ba_id, ma.badge_no, CAST(pictures.tiny AS BLOB) as tiny, u.id, " &
                "last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi " &
                     "END AS '" & g_Settings.NCUser & "', " &
                 "readers.name as Reader, " &
                 "zs.name as '" & "Start " & g_Settings.NCZone & "', " &
                 "ze.name as '" & "End " & g_Settings.NCZone & "', " &
                 "c.name as 'Company', " &
                 "ma.timestamp as timestamp " &
                 "FROM muster_activities ma " &
                 "LEFT JOIN users u ON ma.user_id=u.id " &
                 "LEFT JOIN pictures ON u.picture_id=pictures.id " &
                 "LEFT JOIN readers ON ma.reader_id=readers.id " &
                 "LEFT JOIN zones zs ON ma.zone_start_id=zs.id " &
                 "LEFT JOIN zones ze ON ma.zone_end_id=ze.id " &
                 "LEFT JOIN companies c ON u.company_id=c.id " &
             IIf(Len(sWhere) = 0, "WHERE", sWhere & " AND") &
               sWherePart1 &
             " AND" &
            " timestamp >= datetime('" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
                          " ORDER BY timestamp DESC LIMIT 0," & iRecordLimit
        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            ' SQL Server limits rows with TOP and compares timestamps to milliseconds, while the
            ' SQLite branch uses LIMIT 0,n and datetime() to whole seconds.
            sSQL = "SELECT TOP " & iRecordLimit & " ma.id as ba_id, ma.badge_no, " &
                     "pictures.tiny as tiny, u.id, " &
                     "last_name  + ', ' + first_name + CASE " &
                             "WHEN (mi='' or mi IS NULL) THEN '' " &
                             "WHEN mi != '' THEN ' ' + mi " &
                     "END AS '" & g_Settings.NCUser & "', " &
                     "readers.name as Reader, " &
                      "zs.name as '" & "Start " & g_Settings.NCZone & "', " &
                      "ze.name as '" & "End " & g_Settings.NCZone & "', " &
                     "c.name as 'Company', " &
                     "ma.timestamp as timestamp  " &
                     "FROM muster_activities ma " &
                     "LEFT JOIN users u ON ma.user_id=u.id " &
                     "LEFT JOIN pictures ON u.picture_id=pictures.id " &
                     "LEFT JOIN readers ON ma.reader_id=readers.id " &
                     "LEFT JOIN zones zs ON ma.zone_start_id=zs.id " &
                     "LEFT JOIN zones ze ON ma.zone_end_id=ze.id " &
                     "LEFT JOIN companies c ON u.company_id=c.id " &
                 IIf(Len(sWhere) = 0, " WHERE", sWhere & " AND") &
                sWherePart1 &
                 " AND " &
                 " ma.timestamp >= '" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss.fff").ToString & "' " &
                     " ORDER BY timestamp DESC"
        End If

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns cell numbers of live logins whose user has the alert flag for this type set and a
    ''' non-blank telephone_cell. Types other than the four listed return Nothing, and so does a
    ''' query with no rows or an error, never an empty list.
    ''' </summary>
    Public Function GetAdminPhoneNumbers(iAlertType As ALERT_SOURCE_TYPES) As List(Of String)
        Dim sActivityFilter = ""
        Select Case iAlertType
            Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                sActivityFilter = "alerts_on_data_manager <> 0"
            Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                sActivityFilter = "alerts_on_muster <> 0"
            Case ALERT_SOURCE_TYPES.RFID_ERROR
                sActivityFilter = "alerts_on_rfid <> 0"
            Case ALERT_SOURCE_TYPES.PANIC_ALERT
                sActivityFilter = "alerts_on_panic <> 0"
            Case Else
                Return Nothing
        End Select

        Dim sSQL = "SELECT telephone_cell FROM logins inner join users on logins.user_id=users.id " &
            "WHERE (logins.deleted_at Is NULL) And (" &
            "TRIM(telephone_cell) <> '') AND (telephone_cell IS NOT NULL) AND " & sActivityFilter
        Dim lsToReturn As List(Of String) = Nothing
        Dim sErr = ""
        Dim dt = GetDataTableBySQL(sSQL, sErr:=sErr)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            lsToReturn = New List(Of String)
            For Each dr As DataRow In dt.Rows
                lsToReturn.Add(NullToString(dr.Item("telephone_cell")))
            Next
        End If

        Return lsToReturn
    End Function
    ''' <summary>
    ''' Texts the alert name and description to each number with one shared Twilio client. Each
    ''' failure is logged, but the result is only that of the last number sent. An empty list
    ''' returns False with sErr unchanged.
    ''' </summary>
    Private Function SendSMSAlertToGroup(lsUsers As List(Of String), aData As AlertData, ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = False
        If lsUsers Is Nothing Then
            sErr = "No Users set to alert"
            Return False
        End If
        Dim twilioClient = New Twilio.TwilioRestClient(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, g_Settings.TwilioUrl)
        For Each sNumber In lsUsers
            bSuccess = modTwilio.SendTextMessage(sNumber, aData.name & vbCrLf & aData.description, g_Settings.TwilioPhoneNumber, twilioClient, sErr)
            If Not bSuccess Then
                AddToAppSpecificDatabaseLog("Failed To Send Alert. " & vbCrLf & "Admin Phone Number: " & sNumber & vbCrLf & "Message: " & aData.name & ": " & aData.description & vbCrLf & "Error: " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.UNKNOWN)
            End If
        Next
        Return bSuccess
    End Function
    ''' <summary>
    ''' Appends (login id, email) pairs to the caller's list; it does not clear the list, and adds
    ''' nothing when the list is Nothing. NONE or an unlisted type adds no flag filter, so every
    ''' live login with an email qualifies.
    ''' </summary>
    Public Sub GetAdminEmails(iAlertType As ALERT_SOURCE_TYPES, ByRef liLoginsToEmail As List(Of KeyValuePair(Of Integer, String)))
        Dim sActivityFilter = ""
        If iAlertType <> ALERT_SOURCE_TYPES.NONE Then
            Select Case iAlertType
                Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                    sActivityFilter = "(alerts_on_data_manager <> 0)"
                Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                    sActivityFilter = "(alerts_on_muster <> 0)"
                Case ALERT_SOURCE_TYPES.RFID_ERROR
                    sActivityFilter = "(alerts_on_rfid <> 0)"
                Case ALERT_SOURCE_TYPES.PANIC_ALERT
                    sActivityFilter = "(alerts_on_panic <> 0)"
                Case Else
            End Select
        End If

        Dim sSQL = "SELECT email, id FROM logins WHERE email is not null AND (TRIM(email) <> '') AND (deleted_at IS NULL)" & If(sActivityFilter = "", "", " AND " & sActivityFilter)
        Dim sErr = ""
        Dim dt = GetDataTableBySQL(sSQL, sErr:=sErr)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Dim sEmail = NullToString(dr.Item("email"))
                ' Addresses that fail EmailAddressCheck are skipped; a NULL id is stored as -1.
                If EmailAddressCheck(sEmail) Then
                    Dim kvpLogin = New KeyValuePair(Of Integer, String)(NullToInteger(dr.Item("id"), -1), sEmail)
                    liLoginsToEmail?.Add(kvpLogin)
                End If
            Next
        End If

    End Sub
    Private Function SendPopUpAlertsToUI(aData As AlertData, ByRef sErr As String) As Boolean
        sErr = "Failed To Send Pop Up Alert. " & vbCrLf & "Message: " & aData.name & ": " & aData.description & vbCrLf &
            "Error: " & "Pop up Alerts not implemented"
        Return False
    End Function

End Module
