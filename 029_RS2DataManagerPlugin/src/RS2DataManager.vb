' Runs imports whose definitions are stored in the startup_import_databases and
' startup_import_tables tables, and hands them to cStartupImportData to execute. UpdateTables runs
' the full import and then, only if it succeeds, the partial import. UpdateActivities runs the
' activity import. Before each run, RunImportByID appends site and company filters to the SQL of
' certain tables. Those filters come from the settings read in SetSettings, so SetSettings must
' run before any update. The helper methods report failures through a ByRef string and return
' Nothing or -1 rather than throwing.
Imports System.Windows.Forms
Imports SQLImportDataManagerPlugin
Imports DataManagerBase
Imports Ralvaria.DatabaseSync
Imports System.Data.Common
Imports Ralvaria.Utilities

Public Class RS2DataManager
    Inherits SQLImportDataManager


    Private m_sServerName As String = "(local)"
    ''' <summary>
    ''' Comma-separated site IDs. When this is not empty, RunImportByID limits the readers, zones
    ''' and users_last_zone queries to these sites.
    ''' </summary>
    Private m_sSitesList As String = ""
    ''' <summary>
    ''' Comma-separated company IDs. When this is not empty, RunImportByID limits the users, badges,
    ''' groups_users and companies queries to these companies.
    ''' </summary>
    Private m_sCompanyList As String = ""
    Private m_bSendReader As Boolean = True
    Private m_bSendActivitiesViaCOM As Boolean = True
    Private m_bSendActivitiesViaStoredProcedure As Boolean = False
    Private m_bUpdateWithCard_Usage As Boolean = True


    ''' <summary>
    ''' Returns False only when no activity import ID is set. Otherwise it returns True whatever the
    ''' import's own result was.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        If String.IsNullOrEmpty(m_iActivityImportID) Then Return False

        RaiseLoggedEvent(String.Concat("Activity Update Begin: ", CStr(m_iActivityImportID), " ", Now.ToLongTimeString), Logging.LOG_TYPE.INFORMATION)

        If Not String.IsNullOrEmpty(m_iActivityImportID) Then RunImportByID(m_iActivityImportID)

        RaiseLoggedEvent(String.Concat("Activity Update Finish: ", CStr(m_iActivityImportID), " ", Now.ToLongTimeString), Logging.LOG_TYPE.INFORMATION)

        Return True

    End Function

    ''' <summary>
    ''' The result is that of the last import that ran. If the full import ID is empty, ret stays
    ''' False and the partial import is skipped as well.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean

        Dim ret As Boolean = False

        RaiseLoggedEvent(String.Concat("Full Table Update Begin: ", CStr(m_iFullImportID), " ", Now.ToLongTimeString), Logging.LOG_TYPE.INFORMATION)
        If Not String.IsNullOrEmpty(m_iFullImportID) Then ret = RunImportByID(m_iFullImportID)
        If ret AndAlso Not String.IsNullOrEmpty(m_iPartialImportID) AndAlso m_iPartialImportID <> -1 Then ret = RunImportByID(m_iPartialImportID)
        RaiseLoggedEvent(String.Concat("Full Table Update Finish: ", CStr(m_iFullImportID), " ", Now.ToLongTimeString), Logging.LOG_TYPE.INFORMATION)

        Return ret

    End Function


    Protected Overrides Function RunImportByID(iID As Integer, Optional sAdditionalConnectionStringArguments As String = "") As Boolean

        ' IDs 0 and -1 are treated as "no import configured" and are never looked up.
        If iID = 0 OrElse iID = -1 Then

            RaiseLoggedEvent(String.Concat("Import Not Found.  ID: ", iID, Now.ToLongTimeString), Logging.LOG_TYPE.ERROR)
            Return False

        End If

        Dim conn As DbConnection = g_dbConn.CreateDbConnection()
        ' The definition row gives the source connection type and connection string, and its id
        ' keys the table mappings.
        Dim dbCmd As DbCommand = g_dbConn.NewDbCommand("SELECT * from startup_import_databases WHERE id=@id", conn)
        dbCmd.Parameters.Add(g_dbConn.NewDbParameter("id", DbType.Int32, iID))

        Dim drColl As DataRowCollection = GetDataRowsByCommand(dbCmd)

        If drColl Is Nothing OrElse drColl.Count = 0 Then

            RaiseLoggedEvent(String.Concat("Import Not Found. ID: ", iID, Now.ToLongTimeString), Logging.LOG_TYPE.ERROR)
            Return False

        End If


        ' Mappings are ordered by table_order, and cStartup receives them in that order.
        Dim drCollTables As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from startup_import_tables where startup_import_id=" & drColl(0)("id") & " ORDER BY table_order ASC")
        Dim cStartup As cStartupImportData = New cStartupImportData(drColl(0)("connection_type"), drColl(0)("connection_string"), g_dbConn)
        ' Events from cStartup are forwarded so that import progress appears in this manager's own
        ' log and record counts.
        AddHandler cStartup.LoggedEvent, AddressOf RaiseLoggedEvent
        AddHandler cStartup.RecordsAddedOrUpdated, AddressOf RaiseRecordsAddedOrUpdated

        If Not drCollTables Is Nothing AndAlso drCollTables.Count > 0 Then

            If Not String.IsNullOrEmpty(m_sSitesList) Then

                ' This turns the list into a quoted IN list. For example, A,B becomes 'A','B'.
                ' Existing quotes are doubled first so that the delimiter quotes added afterwards
                ' are not doubled too.
                Dim sSites = m_sSitesList
                sSites = sSites.Replace("'", "''")
                sSites = sSites.Replace(",", "','")
                sSites = "'" & sSites & "'"

                For Each dr As DataRow In drCollTables

                    Dim sSQL As String = CStr(dr("import_sql"))

                    If NullToString(dr("table_name"), "").ToLower() = "readers" Then

                        sSQL = sSQL & " WHERE SiteID IN (" & sSites & ")"
                        dr("import_sql") = sSQL

                    ElseIf NullToString(dr("table_name"), "").ToLower() = "zones" OrElse NullToString(dr("table_name"), "").ToLower() = "users_last_zone" Then

                        ' The join and filter are appended to the end of the stored SQL. That
                        ' stored SQL must therefore select from AREAS and must not already contain
                        ' a WHERE clause.
                        sSQL = sSQL & " LEFT JOIN SCPs ON SCPs.SCPID=AREAS.SCPID WHERE SiteID IN (" & sSites & ")"
                        dr("import_sql") = sSQL

                    End If

                Next

            End If


            ' Company filters go onto the same rows after the site filters, so a table named in
            ' both would have both appended.
            If Not String.IsNullOrEmpty(m_sCompanyList) Then

                Dim sCompanies = m_sCompanyList
                sCompanies = sCompanies.Replace("'", "''")
                sCompanies = sCompanies.Replace(",", "','")
                sCompanies = "'" & sCompanies & "'"

                For Each dr As DataRow In drCollTables

                    Dim sSQL As String = CStr(dr("import_sql"))

                    If NullToString(dr("table_name"), "").ToLower() = "users" Then

                        sSQL = sSQL & " WHERE CompanyID IN (" & sCompanies & ")"
                        dr("import_sql") = sSQL

                    End If

                    If NullToString(dr("table_name"), "").ToLower() = "badges" Then

                        sSQL = sSQL & " LEFT JOIN Cardholders ON Cards.CardholderID = Cardholders.CardholderID WHERE Cardholders.CompanyID IN (" & sCompanies & ")"
                        dr("import_sql") = sSQL

                    End If

                    If NullToString(dr("table_name"), "").ToLower() = "groups_users" Then

                        ' groups_users is wrapped as a subquery, so the COMPANYID filter applies
                        ' to its output columns whatever shape the inner query has.
                        sSQL = "SELECT * FROM (" & sSQL & ") AS query WHERE COMPANYID IN (" & sCompanies & ")"
                        dr("import_sql") = sSQL

                    End If

                    If NullToString(dr("table_name"), "").ToLower() = "companies" Then

                        sSQL = sSQL & " WHERE CompanyID IN (" & sCompanies & ")"
                        dr("import_sql") = sSQL

                    End If


                Next

            End If


            ' This is assigned only when mapping rows exist. Otherwise DataRowMappings is not set
            ' here.
            cStartup.DataRowMappings = drCollTables

        End If

        ' Enabled is set before RunFullImport is called.
        cStartup.Enabled = True
        Dim ret As Boolean = cStartup.RunFullImport()

        If ret Then
            RaiseLoggedEvent("Import Success", Logging.LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("Import Failed", Logging.LOG_TYPE.ERROR)
        End If

        Return ret


    End Function


    ''' <summary>
    ''' The base call fills m_htSettings first. The three import IDs are read without a key check.
    ''' The other fields keep their field defaults when their key is missing.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbconn As cDb)

        MyBase.SetSettings(ht, dbconn)


        m_iFullImportID = m_htSettings("full_import_name")
        m_iPartialImportID = m_htSettings("partial_import_name")
        m_iActivityImportID = m_htSettings("activity_import_name")

        If m_htSettings.ContainsKey("server") Then m_sServerName = m_htSettings("server")
        If m_htSettings.ContainsKey("sites") Then m_sSitesList = m_htSettings("sites")
        If m_htSettings.ContainsKey("companies") Then m_sCompanyList = m_htSettings("companies")

        If m_htSettings.ContainsKey("send_reader") Then m_bSendReader = m_htSettings("send_reader")
        If m_htSettings.ContainsKey("send_events_via_com") Then m_bSendActivitiesViaCOM = m_htSettings("send_events_via_com")
        If m_htSettings.ContainsKey("send_events_via_stored_procedure") Then m_bSendActivitiesViaStoredProcedure = m_htSettings("send_events_via_stored_procedure")
        If m_htSettings.ContainsKey("update_with_card_usage") Then m_bUpdateWithCard_Usage = m_htSettings("update_with_card_usage")

    End Sub

    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult

        Dim frm As New frmRS2DataManager
        Return frm.ShowRS2DataSetup(m_htSettings, g_dbConn, Nothing)

    End Function

    ''' <summary>
    ''' Builds a SQL Server parameter. On failure it puts the message in sErrorInfo and returns
    ''' Nothing.
    ''' </summary>
    Public Function CreateDBParameter(name As String, val As Object, ByRef sErrorInfo As String) As DbParameter
        Try
            Return New SqlClient.SqlParameter(name, val)
        Catch ex As Exception
            sErrorInfo = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns ExecuteNonQuery's affected-row count, or -1 on an exception. ExecuteNonQuery can
    ''' itself return -1 when no rows are counted, so check sErrorInfo to tell failure apart from
    ''' that.
    ''' </summary>
    Public Function ExecuteStoredProcedure(sProcName As String, paramColl As List(Of DbParameter), conn As DbConnection, ByRef sErrorInfo As String) As Integer
        Try
            Using sproc = New SqlClient.SqlCommand(sProcName, conn)
                sproc.CommandType = CommandType.StoredProcedure

                For Each para In paramColl
                    sproc.Parameters.Add(para)
                Next

                Return sproc.ExecuteNonQuery
            End Using

        Catch ex As Exception
            sErrorInfo = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills a new DataTable and returns its rows, or Nothing on error with the message in sErr.
    ''' When conn is omitted, the method creates its own connection and closes and disposes it
    ''' afterwards. A connection the caller supplies is left as it was.
    ''' </summary>
    Public Function GetDataRowsByCommand(cmd As DbCommand, Optional conn As DbConnection = Nothing, Optional ByRef sErr As String = "") As DataRowCollection

        Dim bIsOpen As Boolean = True
        Dim da As DbDataAdapter = Nothing

        Try

            If conn Is Nothing Then
                bIsOpen = False
                conn = g_dbConn.CreateDbConnection
            End If

            ' A connection already on the command takes precedence, as in RunImportByID, where the
            ' command was created with its own connection.
            If cmd.Connection Is Nothing Then cmd.Connection = conn

            da = g_dbConn.NewDbDataAdapter(cmd)

            Dim dt As DataTable = New DataTable

            ' Fill opens a closed connection itself and closes it again, so the caller does not
            ' have to open it first.
            da.Fill(dt)

            Return dt.Rows


        Catch ex As Exception
            sErr = ex.Message
            Return Nothing
        Finally
            If bIsOpen = False AndAlso conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
            End If
            If da IsNot Nothing Then da.Dispose()
        End Try


    End Function

    Public Function GetDataRowFromTable(iID As Integer, sTable As String, Optional sSQL As String = "", Optional ByRef sErr As String = "", Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow

        ' The default query selects by id. For example, iID 5 and table X give SELECT * from X
        ' WHERE id=5.
        If sSQL = "" Then sSQL = "SELECT * from " & sTable & " WHERE id=" & iID

        Dim dataColl As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)

        ' A Nothing result means the query failed, and sErr is left as GetDataRowsBySQL set it. An
        ' empty result instead sets sErr to "No Data Returned".
        If dataColl Is Nothing Then
            Return Nothing
        ElseIf dataColl.Count <= 0 Then
            sErr = "No Data Returned"
            Return Nothing
        Else
            Return dataColl(0)
        End If

    End Function

End Class
