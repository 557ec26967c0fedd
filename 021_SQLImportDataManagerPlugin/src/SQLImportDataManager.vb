' Runs database imports whose source connection and table mappings are stored in the
' startup_import_databases and startup_import_tables tables, picking the import row by IDs read
' from the manager's settings hashtable. SetSettings loads the full, partial and activity import
' IDs. The three Update methods each hand one of those IDs to RunImportByID, while GetStatus uses
' RunTestConnect to check the full import's connection. Each import or test is done by a fresh
' cStartupImportData whose log and record events are forwarded to this manager's own events.
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Public Class SQLImportDataManager
    Inherits DataManagerBase.cBaseDataManager

    ' below are settings needed for data manager
    Protected m_iFullImportID As Integer = -1
    Protected m_iPartialImportID As Integer = -1
    Protected m_iActivityImportID As Integer = -1

    Public Sub New()
    End Sub
    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.SQL_IMPORT
    End Function

    ''' <summary>
    ''' Rereads the full import ID from settings before testing, so the test follows the current
    ''' setting rather than the value loaded by SetSettings.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean

        Try
            m_iFullImportID = m_htSettings("full_import_name")

            Return RunTestConnect(m_iFullImportID)

        Catch ex As Exception
            sErr = "Error Connecting to Import: " & sErr
        End Try
    End Function

    ''' <summary>
    ''' The base call runs first, and then the three IDs are read from m_htSettings, converted to
    ''' Integer on assignment.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        m_iFullImportID = m_htSettings("full_import_name")
        m_iPartialImportID = m_htSettings("partial_import_name")
        m_iActivityImportID = m_htSettings("activity_import_name")
    End Sub

    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim frm As New frmSQLImportDataManager
        Return frm.ShowSQLImportDataSetup(m_htSettings, g_dbConn, Nothing)
    End Function

    ''' <summary>
    ''' Activity, partial and full updates share one pattern: log the start, run the import for
    ''' their ID, log the finish and return the import's result.
    ''' </summary>
    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        If String.IsNullOrEmpty(m_iActivityImportID) Then Return False
        RaiseLoggedEvent("Activity Update Begin: " & m_iActivityImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Dim bSuccess = RunImportByID(m_iActivityImportID)
        RaiseLoggedEvent("Activity Update Finish: " & m_iActivityImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Return bSuccess
    End Function

    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        If String.IsNullOrEmpty(m_iPartialImportID) Then Return False
        RaiseLoggedEvent("Partial Table Update Begin: " & m_iPartialImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Dim bSuccess = RunImportByID(m_iPartialImportID)
        RaiseLoggedEvent("Partial Table Update Finish: " & m_iPartialImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Return bSuccess
    End Function

    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        ' full table import if settings say
        If String.IsNullOrEmpty(m_iFullImportID) Then Return False
        RaiseLoggedEvent("Full Table Update Begin: " & m_iFullImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Dim bSuccess = RunImportByID(m_iFullImportID)
        RaiseLoggedEvent("Full Table Update Finish: " & m_iFullImportID & " " & Now().ToLongTimeString, Logging.LOG_TYPE.WARNING)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads the import row by ID and its table mappings over a short-lived connection, then closes
    ''' that connection before the import itself runs. Failures are logged and returned as False
    ''' rather than thrown.
    ''' </summary>
    Protected Overridable Function RunImportByID(iID As Integer, Optional sAdditionalConnectionStringArguments As String = "") As Boolean
        ' 0 and -1 are rejected before any query, so an unset ID never reaches the database.
        If iID = 0 OrElse iID = -1 Then
            RaiseLoggedEvent("Import Not Found.  ID: " & iID & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)
            Return False
        End If
        Dim sErrorMessage As String = ""
        Dim dc As DataRowCollection
        Dim dcTables As DataRowCollection

        Dim conn = g_dbConn.CreateDbConnection(sErrorMessage)
        Try
            conn.Open()
            Dim SQLParams As New List(Of System.Data.Common.DbParameter)
            g_dbConn.NewDbCommand("SELECT * from startup_import_databases WHERE id=@id", conn)
            SQLParams.Add(g_dbConn.NewDbParameter("id", DbType.Int32, iID))
            sErrorMessage = ""
            dc = g_dbConn.GetDataTableBySQL("SELECT * from startup_import_databases WHERE id=@id", SQLParams, conn, Nothing, sErrorMessage).Rows
            If dc Is Nothing OrElse dc.Count = 0 Then
                RaiseLoggedEvent("Import Not Found. ID: " & iID & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)
                Return False
            End If
            sErrorMessage = ""
            ' Mappings come back in ascending table_order, so for table_order values 1, 2, 3 the
            ' tables are handed over in that order.
            dcTables = g_dbConn.GetDataRowsBySQL("SELECT * from startup_import_tables where startup_import_id=" & dc.Item(0)("id") & " ORDER BY table_order ASC", conn, Nothing, sErrorMessage)
            ' The extra arguments are appended with no separator. For a connection_string of
            ' "A=1;" and arguments of "B=2", the import gets "A=1;B=2", so the caller must supply
            ' any separator needed.
            Dim imp = New cStartupImportData(CStr(dc.Item(0)("connection_type")), dc.Item(0)("connection_string") & sAdditionalConnectionStringArguments, g_dbConn)
            ' Forwarding both events lets the import's log lines and record counts reach whoever
            ' listens to this manager.
            AddHandler imp.LoggedEvent, AddressOf RaiseLoggedEvent
            AddHandler imp.RecordsAddedOrUpdated, AddressOf RaiseRecordsAddedOrUpdated
            ' With no mapping rows, DataRowMappings is simply left unassigned.
            If dcTables.Count > 0 Then
                imp.DataRowMappings = dcTables
            End If
            imp.Enabled = True
            conn.Close()
            conn.Dispose()
            ' Setting conn to Nothing keeps the Finally block from closing the connection a second
            ' time.
            conn = Nothing
            ' All three import kinds call RunFullImport; which tables are touched depends only on
            ' the mapping rows of the chosen ID.
            Dim bSuccess = imp.RunFullImport
            If bSuccess Then
                RaiseLoggedEvent("Import Success", Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Import Failed", Logging.LOG_TYPE.ERROR)
            End If
            Return bSuccess
        Catch ex As Exception
            RaiseLoggedEvent("Error in RunImportByID: " & GetExceptionText(ex, 25), Logging.LOG_TYPE.ERROR)
            Return False
        Finally
            ' Still open only when the import was not found or an exception came before the close above.
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Repeats the lookup and event wiring of RunImportByID, but without its own connection or
    ''' extra arguments, and runs the row's test_query instead of an import.
    ''' </summary>
    Protected Overridable Function RunTestConnect(iID As Integer) As Boolean
        If iID = 0 OrElse iID = -1 Then
            RaiseLoggedEvent("Import Not Found.  ID: " & iID & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)
            Return False
        End If

        Dim dr = g_dbConn.GetDataRowsBySQL("SELECT * from startup_import_databases WHERE id=" & iID, Nothing, Nothing, "")

        If dr Is Nothing OrElse dr.Count = 0 Then
            RaiseLoggedEvent("Import Not Found. ID: " & iID & Now.ToLongTimeString, Logging.LOG_TYPE.WARNING)
            Return False
        End If

        Dim imp = New cStartupImportData(CStr(dr.Item(0)("connection_type")), CStr(dr.Item(0)("connection_string")), g_dbConn)
        AddHandler imp.LoggedEvent, AddressOf RaiseLoggedEvent
        AddHandler imp.RecordsAddedOrUpdated, AddressOf RaiseRecordsAddedOrUpdated


        Dim errText As String = ""
        Dim result As Boolean
        ' A dataset filled without error counts as success, even with no rows. errText is not reported.
        If imp.GetSelectDataSet(CStr(dr.Item(0)("test_query")), errText, Nothing, Nothing) IsNot Nothing AndAlso errText = "" Then
            result = True
        Else
            result = False
        End If


        If result Then
            RaiseLoggedEvent("Connection Success", Logging.LOG_TYPE.INFORMATION)
        Else
            ' Both outcomes are logged at INFORMATION level; only the Boolean result tells the
            ' caller which one happened.
            RaiseLoggedEvent("Connection Failed", Logging.LOG_TYPE.INFORMATION)
        End If
        Return result
    End Function
End Class
