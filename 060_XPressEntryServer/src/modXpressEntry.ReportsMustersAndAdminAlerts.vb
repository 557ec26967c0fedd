' Server-side helpers for the reporting engine, muster reports and administrator alerts. Report
' setup resolves default report SQL file paths from the executable folder, the database type and
' optional setting overrides. It then hands them, with the shared connection string, to the global
' report engine g_xpr, which EmailFinishedMuster later uses to load, render and mail a muster
' report. Several functions assemble SQL text, either returned to callers (muster activity queries
' and zone filter lists) or run at once through GetDataTableBySQL. Alert helpers find non-deleted
' logins whose per-alert flag is set and collect their cell numbers or e-mail addresses, and SMS
' alerts go out through a Twilio client built from settings. Many methods read the shared globals
' g_Settings, g_iConnType and g_xpr instead of taking them as parameters.
Imports XPressReports
Imports Ralvaria.Alerts.modAlerts
Imports System.Net.Mail
Imports System.Data.Common
Imports Twilio
Imports Ralvaria.Email
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modByteFunctions
Imports Ralvaria.Utilities.Logging
Imports System
Imports System.Text

Partial Module modXpressEntry

    ''' <summary>
    ''' Builds a single SELECT whose list is the concatenation of one fragment per table from
    ''' GetLastUpdatedCondensedSQL, so one round trip covers every listed table. The table, column,
    ''' label and ordering arguments go through unchanged, and sErr is handed to GetDataTableBySQL
    ''' for any query error.
    ''' </summary>
    Public Function GetUpdatedAtForAllTables(ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As DataTable
        Dim sSQL As String = ""
        sSQL = "SELECT "
        'Loop through each table in DB and get updated at
        sSQL = sSQL & GetLastUpdatedCondensedSQL("readers", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("reader_profiles", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("user_profiles", "updated_at", "roles", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("doors", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("companies", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("fingerprints", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("groups", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("groups_zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("users_zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("users", "updated_at", "", "")
        ' The users table is passed a second time with the id column, the users_offset label and
        ' an "updated_at DESC, id" ordering argument, separate from the plain updated_at call
        ' above.
        sSQL = sSQL & GetLastUpdatedCondensedSQL("users", "id", "users_offset", "updated_at DESC, id")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("user_occupancy", "updated_at", "users_last_zone", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("messages", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("muster_activities", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("musters", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("muster_sites", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("muster_sites_muster_to_zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("muster_sites_monitored_zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("badges", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("groups_users", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("timezones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("timezone_intervals", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("timezones_users", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("groups_readers", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("badge_types", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("events", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("events_users", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("events_groups", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("events_companies", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("events_zones", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("event_activities", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("holidays", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("groups_holidays", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("timezone_dates", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("activity_form_fields", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("watch_lists", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("udfs", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("users_udfs", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("badge_layouts", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("maps", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("map_views", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("map_view_objects", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("map_view_summaries", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("reader_locations", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("logins", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("logins_ntids", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("client_settings", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("user_access_count", "updated_at", "", "")
        sSQL = sSQL & GetLastUpdatedCondensedSQL("validation_messages", "updated_at", "", "")
        ' Vehicle tables join the query only when vehicles are enabled, so the shape of the result
        ' depends on that setting.
        If g_Settings.EnableVehicles Then
            sSQL = sSQL & GetLastUpdatedCondensedSQL("vehicles", "updated_at", "", "")
            sSQL = sSQL & GetLastUpdatedCondensedSQL("vehicle_types", "updated_at", "", "")
            sSQL = sSQL & GetLastUpdatedCondensedSQL("users_vehicle_types", "updated_at", "", "")
        End If
        ' Removes any commas left at the end of the concatenated select list before the query
        ' runs.
        sSQL = sSQL.TrimEnd(","c)
        Return GetDataTableBySQL(sSQL, conn, trans, sErr)
    End Function

    ''' <summary>
    ''' Decodes form-style URL text in one left-to-right pass over 1-based positions. A '+' becomes
    ''' a space, a '%' consumes the next two characters as a hex code, and anything else is copied.
    ''' Example: "a+b%41" gives "a bA".
    ''' </summary>
    Public Function URLDecode(ByVal StringToDecode As String) As String
        Dim CurChr As Integer

        CurChr = 1
        Dim sb As New StringBuilder

        Do Until CurChr > Len(StringToDecode)
            Select Case Mid(StringToDecode, CurChr, 1)
                Case "+"
                    sb.Append(" ")
                Case "%"
                    ' Val with the &h prefix reads the two characters as hexadecimal, and Chr
                    ' turns the code into a character. The extra step of 2, plus the loop's own
                    ' step of 1, skips the whole three-character escape.
                    sb.Append(Chr(CInt(Val("&h" & Mid(StringToDecode, CurChr + 1, 2)))))
                    CurChr = CurChr + 2
                Case Else
                    sb.Append(Mid(StringToDecode, CurChr, 1))
            End Select
            CurChr = CurChr + 1
        Loop

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Shuts down the global report engine only if it was created. Any exception from shutdown is
    ''' swallowed, so it never reaches the caller.
    ''' </summary>
    Public Sub StopXPressReportsServers()
        If g_xpr Is Nothing = False Then
            Try
                g_xpr.ShutdownXPressReports()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resolves the two SQL files the report engine seeds from, both under a Reports folder beside
    ''' the executable: the per-database default reports file and the report files list. A non-blank
    ''' setting replaces each path wholesale. bUpdateDefaultReportFile is not assigned here, so it
    ''' keeps whatever the caller passed.
    ''' </summary>
    Public Sub GetDefaultReportsSettings(ByRef sDefRepFileName As String, ByRef sDefReportsFilesFileName As String, ByRef bUpdateDefaultReportFile As Boolean)
        Dim sDefaultFilePath As String = ""

        ' The executable path is concatenated with no separator of its own, so "Reports\" lands
        ' directly after whatever the path helper returns.
        sDefaultFilePath = GetApplicationExecutablePath() & "Reports\"

        Dim sDefaultsReportsFile As String = "DefaultXPEReportsSQLite.sql"
        ' SQL Server gets its own defaults file; every other connection type uses the SQLite one.
        If g_iConnType = DB_TYPES.SQLSERVER Then
            sDefaultsReportsFile = "DefaultXPEReportsSQLServer.sql"
        End If

        sDefReportsFilesFileName = sDefaultFilePath & "DefaultXPEReportFiles.sql"
        If String.IsNullOrWhiteSpace(g_Settings.UpdatedDefaultReportFilesLocation) = False Then
            sDefReportsFilesFileName = g_Settings.UpdatedDefaultReportFilesLocation
        End If

        sDefaultFilePath = sDefaultFilePath & sDefaultsReportsFile
        sDefRepFileName = sDefaultFilePath

        If String.IsNullOrWhiteSpace(g_Settings.UpdatedDefaultReportLocation) = False Then
            sDefRepFileName = g_Settings.UpdatedDefaultReportLocation
        End If

    End Sub

    ''' <summary>
    ''' Configures g_xpr against the application's own database, with the provider name chosen by
    ''' g_iConnType. Failures, whether returned as False or thrown, are only logged, so the caller
    ''' carries on without a working report engine.
    ''' </summary>
    Public Sub InitializeXPressReportsForXPE(bClient As Boolean)
        ' Pre-set so that a failed initialization which leaves sErr untouched still logs a reason.
        Dim sErr As String = "Not Supported"
        Dim sConnString As String = g_sConn

        Dim sDataProviderName As String = "System.Data.SQLite"
        If g_iConnType = DB_TYPES.SQLSERVER Then
            sDataProviderName = "System.Data.SqlClient"
        End If

        Dim bUpdateDefaultReportFile As Boolean = False

        Dim sDefRepFileName As String = ""
        Dim sDefReportsFilesFileName As String = ""

        ' bUpdateDefaultReportFile is still False after this call, because the settings helper
        ' does not assign it.
        GetDefaultReportsSettings(sDefRepFileName, sDefReportsFilesFileName, bUpdateDefaultReportFile)

        ' A client passes empty file names, so the default report files are not applied from
        ' there.
        If bClient Then
            sDefRepFileName = "" 'Don't update default report file from client
            sDefReportsFilesFileName = ""
        End If

        Try
            ' The same connection string and provider name fill both connection slots of the
            ' engine.
            If g_xpr.InitializeXPressReports(g_sConn, sDataProviderName, g_sConn, sDataProviderName, _
                                                False, bUpdateDefaultReportFile, sDefRepFileName,
                                                sDefReportsFilesFileName, My.Settings.SelectedAppCulture, sErr) = False Then
                AddToAppSpecificDatabaseLog("Error setting up XPressReports:" & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error setting up XPressReports:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Mails the finished-muster report for one muster. Recipients are the global muster list (only
    ''' when muster emails are enabled) plus the site's admin_emails, joined by a comma: global list
    ''' G and site list S give "G,S". If both are blank, nothing is generated. The report is
    ''' rendered to PDF bytes, written to a temp file named from the engine's default stamp, sent as
    ''' an attachment and deleted. Failures are logged and never thrown.
    ''' </summary>
    Public Sub EmailFinishedMuster(iMusterID As Integer, iMusterSiteID As Integer)
        Dim sErr As String = ""
        Dim sEmails As String = g_Settings.MusterEmails
        If g_Settings.EnableMusterEmails = False Then
            sEmails = ""
        End If

        Try
            Dim sMusterSiteEmails As String = GetFieldFromID(iMusterSiteID, "muster_sites", "admin_emails", "", Nothing, Nothing, "id", "", True)
            If String.IsNullOrWhiteSpace(sMusterSiteEmails) = False Then
                If String.IsNullOrWhiteSpace(sEmails) = False Then
                    sEmails = sEmails & ","
                End If
                sEmails = sEmails & sMusterSiteEmails
            End If

            If String.IsNullOrWhiteSpace(sEmails) = False Then
                ' An empty configured name falls back to the "Past Muster" report.
                Dim sReportName As String = g_Settings.MusterReportName
                If String.IsNullOrEmpty(sReportName) Then
                    sReportName = "Past Muster"
                End If

                ' A report that cannot be found is logged, and the sub ends without mailing.
                Dim xprReport As XPressReports.ReportInformation = g_xpr.LoadReportByName(sReportName)
                If xprReport Is Nothing Then
                    AddToAppSpecificDatabaseLog("Error Generating Muster Report: " & vbNewLine & "Muster ID: " & vbNewLine & iMusterID & "COULD NOT FIND MUSTER REPORT", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    Exit Sub
                End If

                Dim xprReportValues As XPRReportValues = xprReport.BuildDefaultReportValues

                ' Only the first filter whose name contains "muster", in any case, receives the
                ' muster ID. Other filters keep the report's default values.
                For Each filterData As XPRReportFilterValue In xprReportValues.lstFilterDatas
                    If filterData.name.ToLower.Contains("muster") Then
                        filterData.sValue = CStr(iMusterID)
                        Exit For
                    End If
                Next

                If g_xpr Is Nothing Then
                    Exit Sub
                End If

                ' The stamp serves both as the temp file name and as the email subject passed to
                ' SendEmailReport.
                Dim sNameStamp As String = g_xpr.BuildDefaultReportName("Finished Muster")
                Dim sOutputfile As String = System.IO.Path.GetTempPath & sNameStamp & ".pdf"

                Dim bData As Byte() = Nothing
                If g_xpr.GenerateReport(xprReport, xprReportValues, modXPressReportsEnums.GenerationModes.PDF, bData, "", False, sErr) Then
                    ' Removes a leftover file with the same name, so the bytes are written to a
                    ' fresh file.
                    If IO.File.Exists(sOutputfile) Then
                        IO.File.Delete(sOutputfile)
                    End If
                    ByteArrayToFile(sOutputfile, bData, False, 0L)

                    If g_xpr.SendEmailReport(sEmails, sNameStamp, "A Muster Event has finished. See attached report.", sOutputfile, False, sErr) = False Then
                        AddToAppSpecificDatabaseLog("Error Sending Finishing Muster Email: " & sErr & " Muster ID: " & iMusterID, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    End If

                    ' The temp file is removed whether or not the email was sent.
                    System.IO.File.Delete(sOutputfile)
                Else
                    AddToAppSpecificDatabaseLog("Error Generating Finished Muster Report: " & sErr & " Muster ID: " & iMusterID, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                End If
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error Generating Muster Report: " & vbNewLine & "Muster ID: " & vbNewLine & iMusterID & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the site's set_to_original_zone_on_finish flag. It returns False for a site id of 0
    ''' or less, for a site with no row, and when the query yields no table.
    ''' </summary>
    Public Function GetMusterSiteResetToOriginalZone(iMusterSite As Integer,
                                                     conn As DbConnection,
                                                     trans As DbTransaction,
                                                     ByRef sErr As String) As Boolean
        GetMusterSiteResetToOriginalZone = False

        If iMusterSite > 0 Then
            Dim dtZones As DataTable = GetDataTableBySQL("SELECT set_to_original_zone_on_finish from muster_sites where id=" & iMusterSite, conn, trans, sErr)
            If dtZones Is Nothing = False AndAlso dtZones.Rows.Count > 0 Then
                GetMusterSiteResetToOriginalZone = NullToBoolean(dtZones.Rows.Item(0).Item("set_to_original_zone_on_finish"))
            End If
        End If
        Return GetMusterSiteResetToOriginalZone
    End Function

    ''' <summary>
    ''' Returns zone ids as text for an SQL IN filter. It returns "-1" (no parentheses) when bAll is
    ''' set, the site id is below 1, or the query yields no table. Otherwise it returns the site's
    ''' non-deleted monitored zones in parentheses: rows 3 and 7 give "(3,7)". A site with no
    ''' monitored zones gives "(-1)".
    ''' </summary>
    Public Function GetMusterFilterZones(bAll As Boolean, iMusterSite As Integer, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As String
        GetMusterFilterZones = ""
        Dim dtZones As DataTable = Nothing
        If iMusterSite > 0 Then
            dtZones = GetDataTableBySQL("SELECT zone_id FROM muster_sites_monitored_zones WHERE deleted_at IS NULL AND muster_site_id =" & iMusterSite, conn, trans, sErr)
        End If

        ' The site id is checked here as well, because dtZones stays Nothing when no query was
        ' run.
        If iMusterSite < 1 OrElse bAll OrElse dtZones Is Nothing Then
            GetMusterFilterZones = "-1"
        Else
            Dim sZones As New System.Text.StringBuilder
            If dtZones.Rows.Count > 0 Then
                sZones.Append("(")
                For Each drv As DataRow In dtZones.Rows
                    sZones.Append(NullToString(drv("zone_id"), "")).Append(",")
                Next
                ' Drops the comma after the last id before the list is closed.
                sZones.Remove(sZones.Length - 1, 1)
                sZones.Append(")")
            End If
            GetMusterFilterZones = sZones.ToString()
        End If
        If GetMusterFilterZones = "" Then
            GetMusterFilterZones = "(-1)"
        End If
    End Function

    ''' <summary>
    ''' Builds, without running it, a newest-first query of muster activity joined to user, picture,
    ''' reader, start zone, end zone and company. It is limited to iRecordLimit rows at or after
    ''' dMoreRecentThan, plus the site filter when iMusterSiteID is positive. A non-empty sWhere
    ''' must be a complete WHERE clause, since AND is appended to it. Other database types get an
    ''' empty string.
    ''' </summary>
    Public Function GetMusterActivitySQL(sWhere As String, dMoreRecentThan As Date, iRecordLimit As Integer, iMusterSiteID As Integer, Optional bShowImages As Boolean = False) As String

        Dim sFilter As String = " ma.deleted_at IS NULL "
        If iMusterSiteID > 0 Then
            sFilter = sFilter & String.Format(" AND ma.muster_site_id = {0} ", iMusterSiteID)
        End If
        Dim sSQL As String = ""
        If g_iConnType = DB_TYPES.SQLITE Then
            ' The display name is "last, first", with " mi" added only when a middle initial
            ' exists. The user and zone column aliases take their wording from the configurable
            ' names in settings. On SQLite, rows are capped with LIMIT 0,n, and the time is
            ' compared through datetime() on a seconds-precision string.
            sSQL = "SELECT ma.id as ba_id, ma.badge_no, CAST(pictures.tiny AS BLOB) as tiny, u.id, last_name  || ', ' || first_name || CASE " &
                        "WHEN (mi='' or mi IS NULL) THEN '' " &
                        "WHEN mi != '' THEN ' ' || mi " &
                        "END AS '" & g_Settings.NCUser & "', readers.name as Reader, zs.name as 'Start " & g_Settings.NCZone & "', ze.name as 'End " & g_Settings.NCZone & "', c.name as 'Company', ma.timestamp as timestamp " &
                        "FROM muster_activities ma " &
                        "LEFT JOIN users u ON ma.user_id=u.id " &
                        "LEFT JOIN pictures ON u.picture_id=pictures.id " &
                        "LEFT JOIN readers ON ma.reader_id=readers.id " &
                        "LEFT JOIN zones zs ON ma.zone_start_id=zs.id " &
                        "LEFT JOIN zones ze ON ma.zone_end_id=ze.id " &
                        "LEFT JOIN companies c ON u.company_id=c.id " & IIf(Len(sWhere) = 0, "WHERE", sWhere & " AND") &
                        sFilter & " AND" &
                        " timestamp >= datetime('" &
                        dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss") & "')" &
                        " ORDER BY timestamp DESC" &
                        " LIMIT 0," & iRecordLimit
        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            ' SQL Server concatenates with +, caps the rows with TOP n, and compares against a
            ' millisecond-precision literal.
            sSQL = "SELECT TOP " & iRecordLimit & " ma.id as ba_id, ma.badge_no, pictures.tiny as tiny, u.id, last_name  + ', ' + first_name + CASE " &
                        "WHEN (mi='' or mi IS NULL) THEN '' " &
                        "WHEN mi != '' THEN ' ' + mi " &
                        "END AS '" & g_Settings.NCUser & "', readers.name as Reader, zs.name as 'Start " & g_Settings.NCZone & "', ze.name as 'End " & g_Settings.NCZone & "', c.name as 'Company', ma.timestamp as timestamp  " &
                        "FROM muster_activities ma " &
                        "LEFT JOIN users u ON ma.user_id=u.id " &
                        "LEFT JOIN pictures ON u.picture_id=pictures.id " &
                        "LEFT JOIN readers ON ma.reader_id=readers.id " &
                        "LEFT JOIN zones zs ON ma.zone_start_id=zs.id " &
                        "LEFT JOIN zones ze ON ma.zone_end_id=ze.id " &
                        "LEFT JOIN companies c ON u.company_id=c.id " & IIf(Len(sWhere) = 0, " WHERE", sWhere & " AND") &
                        sFilter & " AND " &
                        " ma.timestamp >= '" & dMoreRecentThan.ToString("yyyy-MM-dd HH:mm:ss.fff").ToString() & "' " &
                        " ORDER BY timestamp DESC"
        End If
        Return sSQL
    End Function

    ''' <summary>
    ''' Collects the cell numbers of users linked to non-deleted logins whose flag for the given
    ''' alert type is set, skipping blank numbers. It returns Nothing, not an empty list, both for
    ''' ALERT_SOURCE_TYPES.NONE and when no rows match.
    ''' </summary>
    Public Function GetAdminPhoneNumbers(iAlertType As ALERT_SOURCE_TYPES) As List(Of String)
        GetAdminPhoneNumbers = Nothing
        If iAlertType = ALERT_SOURCE_TYPES.NONE Then Exit Function
        Dim sAlertColumn As String = ""
        If iAlertType = ALERT_SOURCE_TYPES.DATAMANAGER_ERROR Then
            sAlertColumn = "alerts_on_data_manager <> 0"
        ElseIf iAlertType = ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT Then
            sAlertColumn = "alerts_on_muster <> 0"
        ElseIf iAlertType = ALERT_SOURCE_TYPES.RFID_ERROR Then
            sAlertColumn = "alerts_on_rfid <> 0"
        ElseIf iAlertType = ALERT_SOURCE_TYPES.PANIC_ALERT Then
            sAlertColumn = "alerts_on_panic <> 0"
        End If
        ' Numbers come from users joined through logins.user_id, while the deletion and alert-flag
        ' conditions are tested in the same WHERE.
        Dim sSQL As String = "SELECT telephone_cell FROM logins inner join users on logins.user_id=users.id WHERE (logins.deleted_at Is NULL) And (TRIM(telephone_cell) <> '') AND (telephone_cell IS NOT NULL) AND " & sAlertColumn
        Dim lsNumbers As List(Of String) = Nothing
        Dim sErr As String = ""
        Dim dtNumbers As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dtNumbers Is Nothing = False AndAlso dtNumbers.Rows.Count > 0 Then
            lsNumbers = New List(Of String)
            For Each drv As DataRow In dtNumbers.Rows
                Dim sValue As String = NullToString(drv("telephone_cell"), "")
                lsNumbers.Add(sValue)
            Next
        End If
        GetAdminPhoneNumbers = lsNumbers
    End Function

    ''' <summary>
    ''' Texts the alert's name and description, on two lines, to each number through one Twilio
    ''' client built from settings. A Nothing list fails at once with sErr set. Each failed send is
    ''' logged, and the loop moves on to the next number. The return value reflects only the last
    ''' number attempted, so an empty list returns False.
    ''' </summary>
    Private Function SendSMSAlertToGroup(lsUsers As List(Of String),
                                         aData As AlertData, ByRef sErr As String) As Boolean
        Dim bRetVal As Boolean = False

        If lsUsers Is Nothing Then
            sErr = "No Users set to alert"
            Return False
        End If

        ' One client is shared by every send in the loop.
        Dim oTwilioClient As TwilioRestClient = New TwilioRestClient(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, g_Settings.TwilioUrl)

        For Each sAdmin As String In lsUsers
            bRetVal = SendTextMessage(sAdmin, aData.name & vbCrLf & aData.description, g_Settings.TwilioPhoneNumber, oTwilioClient, sErr)
            If Not bRetVal Then
                AddToAppSpecificDatabaseLog("Failed To Send Alert. " & vbNewLine &
                                           "Admin Phone Number: " & sAdmin & vbNewLine &
                                           "Message: " & aData.name & ": " & aData.description & vbNewLine & "Error: " & sErr,
                                           LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
            End If
        Next

        Return bRetVal
    End Function

    ''' <summary>
    ''' Appends a (login id, email) pair to the caller's list for each non-deleted login whose
    ''' address passes MailBeeLists.EmailAddressCheck. A null id becomes -1. NONE, or a type without
    ''' a mapped flag, adds no flag condition, so every such login with an email is included.
    ''' Existing entries are kept, and a Nothing list collects nothing.
    ''' </summary>
    Public Sub GetAdminEmails(iAlertType As ALERT_SOURCE_TYPES, ByRef liLoginsToEmail As List(Of KeyValuePair(Of Integer, String)))
        Dim sAlertColumn As String = ""
        If iAlertType <> ALERT_SOURCE_TYPES.NONE Then
            If iAlertType = ALERT_SOURCE_TYPES.DATAMANAGER_ERROR Then
                sAlertColumn = "(alerts_on_data_manager <> 0)"
            ElseIf iAlertType = ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT Then
                sAlertColumn = "(alerts_on_muster <> 0)"
            ElseIf iAlertType = ALERT_SOURCE_TYPES.RFID_ERROR Then
                sAlertColumn = "(alerts_on_rfid <> 0)"
            ElseIf iAlertType = ALERT_SOURCE_TYPES.PANIC_ALERT Then
                sAlertColumn = "(alerts_on_panic <> 0)"
            End If
        End If
        Dim sSQL As String = "SELECT email, id FROM logins WHERE email is not null AND (TRIM(email) <> '') AND (deleted_at IS NULL)" & If(sAlertColumn = "", "", " AND " & sAlertColumn)
        Dim sErr As String = ""
        Dim dtEmails As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dtEmails Is Nothing = False AndAlso dtEmails.Rows.Count > 0 Then
            For Each drv As DataRow In dtEmails.Rows
                Dim sValue As String = NullToString(drv("email"), "")
                ' Addresses that fail the check are skipped silently, not logged.
                If MailBeeLists.EmailAddressCheck(sValue) Then
                    Dim liEmail As New KeyValuePair(Of Integer, String)(NullToInteger(drv("id"), -1), sValue)
                    If liLoginsToEmail Is Nothing = False Then
                        liLoginsToEmail.Add(liEmail)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Puts the alert text and a failure reason into sErr and returns False, so callers see this
    ''' channel as failed on every call.
    ''' </summary>
    Private Function SendPopUpAlertsToUI(aData As AlertData, ByRef sErr As String) As Boolean
        Dim sMsg As String = aData.name & ": " & aData.description

        sErr = "Failed To Send Pop Up Alert. " & vbNewLine &
               "Message: " & sMsg & vbNewLine &
               "Error: Pop up Alerts not implemented"
        Return False
    End Function

End Module
