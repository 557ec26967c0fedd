' Copies table data between an external database and the local database reached through cDb,
' driven by the configuration rows in DataRowMappings. RunFullImport walks every mapping row over
' one pair of connections, and RunSelectedImport handles only the row whose id matches. Both hand
' each row to ImportExportGenericTable, which runs pre-SQL, fills the limiting placeholders, reads
' source rows from a query, a data reader or a folder of picture files, and passes each row to
' cSynchronizeGeneric.SynchronizeGeneric. It then runs post-SQL and can optionally soft-delete
' records that are missing from the source. Transactions are committed in Finally blocks only when
' data was changed, and the ImportsRun, RecordsAddedOrUpdated and ImportDone events are raised
' afterwards, in that order.
Imports System.IO
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Each instance is bound to one external connection type and string, given at construction, and to
''' one local cDb. DataRowMappings must be filled with rows shaped like startup_import_tables before
''' either import method runs.
''' </summary>
Public Class cStartupImportData

    ''' <summary>
    ''' Receives a Hashtable keyed by table name, holding the value each table handler passed back
    ''' through its record-count argument.
    ''' </summary>
    Public Delegate Sub ImportsRunEventHandler(ByVal ht As System.Collections.Hashtable)
    ''' <summary>
    ''' Receives BaseData objects whose only set field is external_id, one per source row that
    ''' SynchronizeGeneric reported as changed. A full import raises this once per table that has
    ''' changes.
    ''' </summary>
    Public Delegate Sub RecordsAddedOrUpdatedEventHandler(ByVal lst As List(Of BaseData))
    Public Event RecordsAddedOrUpdated As RecordsAddedOrUpdatedEventHandler
    Public Event ImportsRun As ImportsRunEventHandler

    ''' <summary>
    ''' Every progress, warning and error message goes through RaiseLoggedEvent to this event, and
    ''' connection strings are passed through HideDBPassword before they are logged.
    ''' </summary>
    Public Delegate Sub LoggedEventEventHandler(ByVal sData As String, ByVal level As LOG_TYPE)
    Public Delegate Sub ImportDoneEventHandler(ByVal iImportDBID As Integer, ByVal iImportTable As Integer) 'set iImportTable to -1 if all tables were imported
    Public Event LoggedEvent As LoggedEventEventHandler
    ''' <summary>
    ''' A full import passes the startup_import_id of the first mapping row as the database id. A
    ''' selected import passes -1 as the database id and the chosen table id.
    ''' </summary>
    Public Event ImportDone As ImportDoneEventHandler

    ''' <summary>
    ''' Shared across all instances, so starting a background import on any instance aborts the
    ''' thread that another instance started.
    ''' </summary>
    Private Shared m_tBackgroundThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Optional leading marker on the picture_import_params text, which
    ''' GetPictureImportInfoFromSQLFieldText strips before parsing the key/value pairs.
    ''' </summary>
    Public Shared S_PICTURE_IMPORT_PREFIX As String = "PICTURE IMPORT PARAMETERS: "
    ''' <summary>
    ''' After parsing, every picture parameter dictionary holds each of these keys, because missing
    ''' ones are added with a default chosen by the three-letter prefix ("chk" gives "0", "txt"
    ''' gives ""). ValidatePicturesInfo drops the prefix to form a column alias, so
    ''' txtPictureFilePrefix becomes PictureFilePrefix.
    ''' </summary>
    Public Shared S_PICTURE_IMPORT_REQUIRED_FIELDS As String() = {"txtPictureFileRootFolder", "txtPictureFilePrefix", "txtPictureFileSuffix", "txtPictureFileTypes", "chkRecursePictureSubFolders", "chkForceJPG", "txtPictureUserField", "chkExistingUsersPictures"}
    ''' <summary>
    ''' Local database helper, which supplies local connections, commands, parameters, non-query
    ''' execution and index creation for every table step.
    ''' </summary>
    Private m_LocalDBConn As cDb

    ''' <summary>
    ''' Passed unchanged to SynchronizeGeneric with every row.
    ''' </summary>
    Private m_ThumbnailSize As Integer = 200
    Private m_ThumbnailQuality As Integer = 50

    ''' <summary>
    ''' Carries the chosen table id into RunSelectedImportThread, because a thread started through
    ''' AddressOf with no argument cannot receive it directly.
    ''' </summary>
    Private m_iSelectedImport As Integer = -1
    ''' <summary>
    ''' Set only after a table named "pictures" is processed: True when that run was neither a
    ''' picture file import nor a picture export and it changed at least one record, otherwise
    ''' False.
    ''' </summary>
    Private m_ImportedImagesNeedThumbs As Boolean = False

    ''' <summary>
    ''' When True and the destination is a SQL Server connection, IDENTITY_INSERT is switched on for
    ''' the table around the row loop. The flag is also handed to SynchronizeGeneric for every row.
    ''' </summary>
    Public OverwriteDestinationIDs As Boolean = False

    ''' <summary>
    ''' The type string later selects the provider in CreateConnection, and the string is also what
    ''' HideDBPassword masks in log messages.
    ''' </summary>
    Public Sub New(ByVal sourceConnType As String, ByVal sourceConnString As String, db As cDb)
        SourceConnectionType = sourceConnType
        SourceConnectionString = sourceConnString
        m_LocalDBConn = db
    End Sub

    ''' <summary>
    ''' Does nothing when no thread is recorded. Otherwise it aborts the thread and clears the
    ''' shared reference, so the next start does not abort a finished thread again.
    ''' </summary>
    Public Sub AbortBackgroundImport()
        If m_tBackgroundThread IsNot Nothing Then
            m_tBackgroundThread.Abort()
            m_tBackgroundThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The thread name carries the start time so concurrent logs can tell runs apart; any earlier
    ''' background import is aborted first.
    ''' </summary>
    Public Sub RunFullImportAsThread()
        AbortBackgroundImport()
        m_tBackgroundThread = New System.Threading.Thread(Sub() RunFullImport())
        m_tBackgroundThread.Name = "Full Import: " & Now().ToLongTimeString
        m_tBackgroundThread.Start()
    End Sub

    ''' <summary>
    ''' The id is stored before the old thread is aborted, and RunSelectedImportThread reads it when
    ''' the new thread starts.
    ''' </summary>
    Public Sub RunSelectedImportAsThread(ByVal iSelected As Integer)
        m_iSelectedImport = iSelected
        AbortBackgroundImport()
        m_tBackgroundThread = New System.Threading.Thread(AddressOf RunSelectedImportThread)
        m_tBackgroundThread.Name = "Selected Import: " & Now().ToLongTimeString
        m_tBackgroundThread.Start()
    End Sub

    Private Sub RunSelectedImportThread()
        RunSelectedImport(m_iSelectedImport)
    End Sub

    ''' <summary>
    ''' Registers the DDL column lists for both configuration tables under their table names,
    ''' together with their schema version numbers. Versions are written with Item, so they
    ''' overwrite any existing entry, but the statements use Hashtable.Add, which throws when the
    ''' key is already present. The returned string is always "Hashes Created".
    ''' </summary>
    Public Shared Function AddCreateTableStatement(ByRef htCreateStatement As Hashtable, ByRef htTableVersions As Hashtable) As String
        Dim sErr As String = "Hashes Created"
        htTableVersions.Item("startup_import_databases") = 2
        htCreateStatement.Add("startup_import_databases", "(id INTEGER PRIMARY KEY, name VARCHAR(255) DEFAULT '',enabled BOOLEAN DEFAULT 0 NOT NULL,run_at_startup BOOLEAN DEFAULT 0 NOT NULL,run_as_activity BOOLEAN DEFAULT 0 NOT NULL,sync_order INTEGER DEFAULT 0,run_interval VARCHAR(255) DEFAULT '',connection_type VARCHAR(255) DEFAULT '',connection_string TEXT DEFAULT '',test_query TEXT DEFAULT '',last_run_at TICKS,created_at TICKS,updated_at TICKS,deleted_at TICKS)")
        htTableVersions.Item("startup_import_tables") = 4
        htCreateStatement.Add("startup_import_tables", "(id INTEGER PRIMARY KEY, table_order INTEGER(11) DEFAULT 0,startup_import_id INTEGER(11),table_id_prefix VARCHAR(255) DEFAULT '',table_name VARCHAR(255) DEFAULT '',import_sql TEXT DEFAULT '',limiting_field TEXT DEFAULT '',limiting_sql TEXT DEFAULT '',limiting_default TEXT DEFAULT '',limiting_field_2 TEXT DEFAULT '',limiting_sql_2 TEXT DEFAULT '',limiting_default_2 TEXT DEFAULT '',limiting_field_3 TEXT DEFAULT '',limiting_sql_3 TEXT DEFAULT '',limiting_default_3 TEXT DEFAULT '',picture_import_params TEXT DEFAULT '',mapping TEXT DEFAULT '',post_sql TEXT DEFAULT '',pre_sql TEXT DEFAULT '',query_with_datareader BOOLEAN DEFAULT 0 NOT NULL,check_data_for_updated_at BOOLEAN DEFAULT 1 NOT NULL,is_export BOOLEAN DEFAULT 0 NOT NULL,is_picture BOOLEAN DEFAULT 0 NOT NULL,delete_missing_records BOOLEAN DEFAULT 0 NOT NULL,external_id_field VARCHAR(255) DEFAULT '',created_at TICKS,updated_at TICKS,deleted_at TICKS)")
        Return sErr
    End Function


    Public Property Enabled As Boolean

    'create expected fields
    'load ss data
    Public Property DataRowMappings As DataRowCollection

    Private SourceConnectionType As String = ""
    Private SourceConnectionString As String = ""
    Private ReadOnly htSynchCountCommands As New Hashtable()

    Private Sub RaiseLoggedEvent(ByVal sMsg As String, ByVal lvl As LOG_TYPE)
        RaiseEvent LoggedEvent(sMsg, lvl)
    End Sub

    ''' <summary>
    ''' Fills a DataSet from strSQL on the given connection and transaction. With no connection, it
    ''' opens a new external one through _NewConnection and closes and disposes it in Finally.
    ''' Errors are not thrown: the message goes to sErr and an empty DataSet with no tables is
    ''' returned, which callers detect through Tables.Count = 0. An empty strSQL also yields an
    ''' empty DataSet.
    ''' </summary>
    Public Function GetSelectDataSet(ByVal strSQL As String, ByRef sErr As String, ByVal m_SourceConn As Common.DbConnection, trans As Common.DbTransaction) As DataSet
        Dim ds As New DataSet, bNewConnection As Boolean = True
        Try
            If m_SourceConn Is Nothing Then
                ' False here means this method opened the connection itself and owns it, so
                ' Finally closes it. A connection supplied by the caller is left open.
                bNewConnection = False
                m_SourceConn = _NewConnection()
                m_SourceConn.Open()
            End If

            If strSQL <> "" Then
                CType(GetDBDataAdapter(strSQL, m_SourceConn, trans), Common.DbDataAdapter).Fill(ds)
            End If
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If bNewConnection = False Then
                If m_SourceConn IsNot Nothing AndAlso m_SourceConn.State = ConnectionState.Open Then
                    m_SourceConn.Close()
                End If
                If m_SourceConn IsNot Nothing Then m_SourceConn.Dispose()
            End If
        End Try

        If ds IsNot Nothing Then
            Return ds
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds, but does not execute, a command through the local cDb. When no connection is
    ''' supplied, the connection opened here is closed in Finally before the command is returned, so
    ''' ExecuteReader needs a caller-supplied open connection. Empty SQL or an error returns
    ''' Nothing, with the message in sErr.
    ''' </summary>
    Public Function GetSelectDBCommand(ByVal strSQL As String, ByRef sErr As String, ByVal m_SourceConn As Common.DbConnection, trans As Common.DbTransaction) As Common.DbCommand
        Dim cmd As Common.DbCommand = Nothing, bNewConnection As Boolean = True
        Try
            If m_SourceConn Is Nothing Then
                bNewConnection = False
                m_SourceConn = _NewConnection()
                m_SourceConn.Open()
            End If

            If strSQL <> "" Then
                cmd = m_LocalDBConn.NewDbCommand(strSQL, m_SourceConn, trans)
            End If
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If bNewConnection = False Then
                If m_SourceConn IsNot Nothing AndAlso m_SourceConn.State = ConnectionState.Open Then
                    m_SourceConn.Close()
                End If
                If m_SourceConn IsNot Nothing Then m_SourceConn.Dispose()
            End If
        End Try

        If cmd IsNot Nothing Then
            Return cmd
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Processes every mapping row in order over one external and one local connection. It stops at
    ''' the first table that fails, and in that case the Return inside Try still runs Finally,
    ''' committing what earlier tables changed, but skips all three events. An exception is logged
    ''' and the events are still raised with success False. It returns False without opening
    ''' anything or raising events when there are no mappings.
    ''' </summary>
    Public Function RunFullImport() As Boolean
        Dim success As Boolean = False
        Dim iStartupDB As Integer = -1
        Dim bTransactionCommitted As Boolean = False
        Dim bImportedData As Boolean = False

        Dim sourceConn As Common.DbConnection = Nothing
        Dim sourceTrans As Common.DbTransaction = Nothing
        Dim destConn As Common.DbConnection = Nothing
        Dim destTrans As Common.DbTransaction = Nothing

        If DataRowMappings Is Nothing OrElse DataRowMappings.Count = 0 Then
            Return False
        End If

        Dim htAllTableRecords As New Hashtable()

        ' Changed records are held per table so RecordsAddedOrUpdated can be raised after every
        ' transaction is committed and the connections are closed.
        Dim lstAllUpdatedRecords As New List(Of KeyValuePair(Of String, List(Of BaseData)))

        ' Only the first row is read. A null value becomes -1, and the result identifies the run
        ' in ImportDone.
        iStartupDB = NullToInteger(DataRowMappings.Item(0)("startup_import_id"), -1)

        Try
            'open current db
            destConn = _NewConnection()
            ' destConn is the external database described by SourceConnectionType and
            ' SourceConnectionString.
            destConn.Open()

            'open DatabaseSync db
            sourceConn = m_LocalDBConn.CreateDbConnection("")
            ' sourceConn is the local database, and its transaction is begun before the loop so
            ' that every table's local writes or reads share it.
            sourceConn.Open()
            sourceTrans = sourceConn.BeginTransaction()

            RaiseLoggedEvent("Connection:" & HideDBPassword(Me.SourceConnectionString) & " opened", LOG_TYPE.DEBUG)

            For Each drTable As DataRow In Me.DataRowMappings

                Dim lstUpdatedRecords As New List(Of BaseData)()

                ' The external transaction is begun once, at the first export row, and is then
                ' reused by every later export row. Import rows never write to the external side.
                If CBool(drTable("is_export")) AndAlso destTrans Is Nothing Then
                    destTrans = destConn.BeginTransaction()
                End If

                Dim iTableRecordsChanged As Integer = 0
                ' Naming is reversed here: destConn holds the external connection and sourceConn
                ' the local one. An import reads the external side into the local database, an
                ' export the local side into the external one, as RunSelectedImport passes them.
                ' The local transaction is open from the start for every table.
                Dim bTableImportSucceeded As Boolean = If(CBool(drTable("is_export")),
                    ImportExportGenericTable(drTable, bImportedData, bTransactionCommitted, sourceConn, sourceTrans, destConn, destTrans, iTableRecordsChanged, lstUpdatedRecords),
                    ImportExportGenericTable(drTable, bImportedData, bTransactionCommitted, destConn, destTrans, sourceConn, sourceTrans, iTableRecordsChanged, lstUpdatedRecords))
                ' A failed table ends the whole run at this point, so later tables are not
                ' processed.
                If Not bTableImportSucceeded Then
                    Return False
                Else
                    If lstUpdatedRecords.Count > 0 Then
                        Dim kvp As KeyValuePair(Of String, List(Of BaseData)) = New KeyValuePair(Of String, List(Of BaseData))(drTable("table_name"), lstUpdatedRecords)
                        lstAllUpdatedRecords.Add(kvp)
                    End If
                    ' Keyed by table name, so two mapping rows with the same table name leave only
                    ' the later count.
                    htAllTableRecords.Item(drTable("table_name")) = iTableRecordsChanged
                End If
            Next

            RaiseLoggedEvent("Import Finished" & Now().ToString(), LOG_TYPE.DEBUG)

            success = True
        Catch ex As Exception
            RaiseLoggedEvent("Connection:" & HideDBPassword(Me.SourceConnectionString) & " failed: " & ex.Message, LOG_TYPE.ERROR)
        Finally
            ' The local transaction is committed only when some table reported data as imported.
            ' Otherwise it is left uncommitted when the connection is closed just below.
            If sourceTrans IsNot Nothing AndAlso Not bTransactionCommitted Then
                If bImportedData Then
                    sourceTrans.Commit()
                    sourceTrans.Dispose()
                    sourceTrans = Nothing
                End If
            End If

            If sourceConn IsNot Nothing AndAlso sourceConn.State = ConnectionState.Open Then
                sourceConn.Close()
            End If

            If sourceConn IsNot Nothing Then
                sourceConn.Dispose()
                sourceConn = Nothing
            End If

            If destTrans IsNot Nothing AndAlso Not bTransactionCommitted Then
                ' A transaction that has already completed no longer reports a connection, so this
                ' check keeps Commit from being called on it.
                If bImportedData AndAlso destTrans.Connection IsNot Nothing Then
                    destTrans.Commit()
                    destTrans.Dispose()
                    destTrans = Nothing
                End If
            End If

            If destConn IsNot Nothing AndAlso destConn.State = ConnectionState.Open Then
                destConn.Close()
            End If

            If destConn IsNot Nothing Then
                destConn.Dispose()
                destConn = Nothing
            End If
        End Try


        ' Raised only after both connections are closed, so handlers see committed data.
        RaiseEvent ImportsRun(htAllTableRecords)

        If lstAllUpdatedRecords.Count > 0 Then
            For Each kv As KeyValuePair(Of String, List(Of BaseData)) In lstAllUpdatedRecords
                RaiseEvent RecordsAddedOrUpdated(kv.Value)
            Next
        End If

        RaiseEvent ImportDone(iStartupDB, -1)

        Return success
    End Function

    ''' <summary>
    ''' Matches the type string exactly, including case. Any other value, including an empty one,
    ''' produces an ODBC connection. The connection is returned unopened.
    ''' </summary>
    Public Shared Function CreateConnection(ByVal sType As String, ByVal sConnString As String) As Common.DbConnection
        If sType = "SQLite" Then
            Return New System.Data.SQLite.SQLiteConnection(sConnString)
        ElseIf sType = "OLEDB" Then
            Return New OleDb.OleDbConnection(sConnString)
        ElseIf sType = "SQLServer" Then
            Return New SqlClient.SqlConnection(sConnString)
        Else
            Return New Odbc.OdbcConnection(sConnString)
        End If
    End Function

    Private Function _NewConnection() As Common.DbConnection
        Return CreateConnection(Me.SourceConnectionType, Me.SourceConnectionString)
    End Function

    ''' <summary>
    ''' Runs the single mapping row whose id equals iTableID. For an import, the external side is
    ''' the source and only the local destination gets a transaction. For an export, the local side
    ''' is the source with a transaction, and the external destination has none. An unknown id
    ''' returns False before anything is opened, and because that Return is inside Try, no events
    ''' are raised.
    ''' </summary>
    Public Function RunSelectedImport(ByVal iTableID As Integer) As Boolean
        Dim success As Boolean = False

        Dim sourceConn As Common.DbConnection = Nothing
        Dim sourceTrans As Common.DbTransaction = Nothing

        Dim destConn As Common.DbConnection = Nothing
        Dim destTrans As Common.DbTransaction = Nothing

        Dim bTransactionCommitted As Boolean = False
        Dim bDataImported As Boolean = False

        Dim htTableRecords As Hashtable = New Hashtable()

        Dim lstUpdatedRecords As New List(Of BaseData)()

        Try
            Dim dr As DataRow = Nothing
            For Each drTable As DataRow In Me.DataRowMappings
                ' The id column holds an Object, so this comparison is late-bound.
                If drTable("id") = iTableID Then
                    dr = drTable
                    Exit For
                End If
            Next

            If dr Is Nothing Then
                Return False
            End If

            Dim bTableIsExport As Boolean = NullToBoolean(dr.Item("is_export"), False)

            If Not bTableIsExport Then
                sourceConn = _NewConnection()
                sourceConn.Open()
                destConn = m_LocalDBConn.CreateDbConnection("")
                destConn.Open()
            Else
                'abuse the source variables since a picture import from files cannot occur with an export at the same time
                sourceConn = m_LocalDBConn.CreateDbConnection("")
                sourceConn.Open()
                destConn = _NewConnection()
                destConn.Open()
            End If

            ' Only the local side gets a transaction in a single-table run. The external writes of
            ' an export are not wrapped in one.
            If bTableIsExport Then
                sourceTrans = sourceConn.BeginTransaction()
            Else
                destTrans = destConn.BeginTransaction()
            End If

            Dim iRecordsChanged As Integer = 0

            RaiseLoggedEvent("Connection:" & HideDBPassword(Me.SourceConnectionString) & " opened", LOG_TYPE.INFORMATION)

            'loop through table details
            success = ImportExportGenericTable(dr, bDataImported, bTransactionCommitted, sourceConn, sourceTrans, destConn, destTrans, iRecordsChanged, lstUpdatedRecords)
            htTableRecords.Item(dr("table_name")) = iRecordsChanged

        Catch ex As Exception

            RaiseLoggedEvent("Error during import : " & ex.Message, LOG_TYPE.ERROR)
            success = False
        Finally
            ' The destination is committed and closed before the source. Both commits depend only
            ' on the data-imported flag set by ImportExportGenericTable.
            If bTransactionCommitted = False And bDataImported = True Then
                If destTrans IsNot Nothing Then
                    destTrans.Commit()
                    destTrans.Dispose()
                    destTrans = Nothing
                End If
            End If

            If destConn IsNot Nothing AndAlso destConn.State = ConnectionState.Open Then
                destConn.Close()
            End If

            If destConn IsNot Nothing Then
                destConn.Dispose()
                destConn = Nothing
            End If

            If bTransactionCommitted = False And bDataImported = True Then
                If sourceTrans IsNot Nothing Then
                    sourceTrans.Commit()
                    sourceTrans.Dispose()
                    sourceTrans = Nothing
                End If
            End If

            If sourceConn IsNot Nothing AndAlso sourceConn.State = ConnectionState.Open Then
                sourceConn.Close()
            End If

            If sourceConn IsNot Nothing Then
                sourceConn.Dispose()
                sourceConn = Nothing
            End If

        End Try

        ' Reached both on success and after a caught exception, but not after the early Return for
        ' an unknown id.
        RaiseEvent ImportsRun(htTableRecords)

        If lstUpdatedRecords.Count > 0 Then
            RaiseEvent RecordsAddedOrUpdated(lstUpdatedRecords)
        End If

        RaiseEvent ImportDone(-1, iTableID)

        Return success

    End Function

#Region " Utilities "

    ''' <summary>
    ''' Prepares picture handling. For a picture export, it replaces the select statement (ByRef)
    ''' with a generated query over pictures joined to users, and each picture parameter is added as
    ''' a literal column, so the value "emp" for txtPictureFilePrefix adds ",'emp' as
    ''' PictureFilePrefix". For a picture import from files, it returns False unless the mapping has
    ''' destinations external_id and external_data. Otherwise it returns True.
    ''' </summary>
    Private Function ValidatePicturesInfo(ByVal sTableName As String, ByVal sPictureImportParams As String, ByVal bImportingPicFromFiles As Boolean, ByVal bExportingPicFromFiles As Boolean, tableMap As TableMapping, dicPictureImportInfo As Dictionary(Of String, String), ByRef sSelectStatement As String, ByRef sErr As String, sourceConn As Common.DbConnection) As Boolean
        Dim bContinue As Boolean = True
        If bExportingPicFromFiles Then
            sSelectStatement = ""
            ' Item cannot fail on these keys because GetPictureImportInfoFromSQLFieldText adds
            ' every required field. Single quotes inside values are doubled so each value stays
            ' one SQL literal.
            For Each sParamKey As String In S_PICTURE_IMPORT_REQUIRED_FIELDS
                Dim sFieldName = sParamKey.Substring(3)

                'Using picture import params, build the SQL for the picture selection
                sSelectStatement &= ",'" & Replace(dicPictureImportInfo.Item(sParamKey), "'", "''") & "' as " & sFieldName
            Next
            ' For an export, sourceConn is the local database. A SQL Server local database formats
            ' file_timestamp with CONVERT style 20, and any other provider gets the SQLite
            ' STRFTIME form.
            If TypeOf sourceConn Is SqlClient.SqlConnection Then
                sSelectStatement = "SELECT u.id as user_id,u.employee_no as employee_no,u.external_id as user_external_id,u.external_data as user_external_data,u.external_data_2 as user_external_data_2,p.id,p.external_id,p.external_data, CONVERT(VARCHAR, p.file_timestamp, 20) as file_timestamp,p.file_type,p.picture_size,CAST(p.picture as BLOB) as picture" & sSelectStatement & " FROM pictures p LEFT JOIN users u ON u.picture_id = p.id"
            Else
                sSelectStatement = "SELECT u.id as user_id,u.employee_no as employee_no,u.external_id as user_external_id,u.external_data as user_external_data,u.external_data_2 as user_external_data_2,p.id,p.external_id,p.external_data,STRFTIME('%Y-%m-%d %H:%M:%f',p.file_timestamp) as file_timestamp,p.file_type,p.picture_size,CAST(p.picture as BLOB) as picture" & sSelectStatement & " FROM pictures p LEFT JOIN users u ON u.picture_id = p.id"
            End If

            ' These settings have no effect on an export, so they are only reported in the debug
            ' log.
            If dicPictureImportInfo.Item("txtPictureFileTypes") <> "" Then
                RaiseLoggedEvent("File Type Is taken from table for a picture export. Setting Ignored.", LOG_TYPE.DEBUG)
            End If
            If dicPictureImportInfo.Item("txtPictureFileRootFolder") <> "" Then
                RaiseLoggedEvent("Picture Folder Is taken from external_data for a picture export. Setting Ignored.", LOG_TYPE.DEBUG)
            End If
            If tableMap.getSize() > 0 Then
                RaiseLoggedEvent("Field mapping Not valid for a picture export. Setting Ignored.", LOG_TYPE.DEBUG)
            End If

        ElseIf bImportingPicFromFiles Then
            tableMap.DestinationMappingExists("external_id")
            If Not tableMap.DestinationMappingExists("external_id") Then
                RaiseLoggedEvent("Error on field mapping for " & sTableName & ": external_id (unique id for file naming) field required for picture imports/exports", LOG_TYPE.ERROR)
                Return False
            End If
            If Not tableMap.DestinationMappingExists("external_data") Then
                RaiseLoggedEvent("Error on field mapping for " & sTableName & ": external_data (path for file name) field required for picture imports/exports", LOG_TYPE.ERROR)
                Return False
            End If
        End If


        Return bContinue
    End Function


    ''' <summary>
    ''' Moves one table from the source connection to the destination connection, using the settings
    ''' in drTable. The ByRef bDataImported is set True when pre-SQL succeeds, when any row is read,
    ''' or when records are marked deleted, and callers commit on that flag. It returns True when
    ''' there is no import SQL to run. It returns False when pre-SQL, post-SQL, a row sync or a
    ''' temp_deleted_missing step fails, and otherwise returns the success flag. Exceptions are
    ''' logged rather than thrown.
    ''' </summary>
    Private Function ImportExportGenericTable(drTable As DataRow, ByRef bDataImported As Boolean, ByRef bTransactionCommitted As Boolean, ByRef sourceIncomingConn As Common.DbConnection, ByRef sourceIncomingTrans As Common.DbTransaction, ByRef destIncomingConn As Common.DbConnection, ByRef destIncomingTrans As Common.DbTransaction, ByRef iNumRecordschanged As Integer, ByRef lstActualUpdated As List(Of BaseData)) As Boolean

        Dim success As Boolean = False
        Dim sErr As String = ""
        Dim sTableName As String = drTable("table_name")
        Dim sImportSQL As String = drTable("import_sql")
        Dim sLimitingSQL As String = NullToString(drTable("limiting_sql"), "")
        Dim sLimitingDefault As String = NullToString(drTable("limiting_default"), "")
        Dim sLimitingField As String = NullToString(drTable("limiting_field"), "")
        Dim sLimitingSQL2 As String = NullToString(drTable("limiting_sql_2"), "")
        Dim sLimitingDefault2 As String = NullToString(drTable("limiting_default_2"), "")
        Dim sLimitingField2 As String = NullToString(drTable("limiting_field_2"), "")
        Dim sLimitingSQL3 As String = NullToString(drTable("limiting_sql_3"), "")
        Dim sLimitingDefault3 As String = NullToString(drTable("limiting_default_3"), "")
        Dim sLimitingField3 As String = NullToString(drTable("limiting_field_3"), "")
        Dim sPictureImportParams As String = drTable("picture_import_params")
        Dim sMapping As String = drTable("mapping")
        Dim sPreSQL As String = drTable("pre_sql")
        Dim sPostSQL As String = drTable("post_sql")
        Dim bQueryWithDataReader As Boolean = NullToBoolean(drTable("query_with_datareader"), False)
        Dim bCheckForUpdatedAt As Boolean = NullToBoolean(drTable("check_data_for_updated_at"), True)
        Dim bDeleteMissingRecords As Boolean = NullToBoolean(drTable("delete_missing_records"), False) 'deletes records from central db that aren't in import
        Dim bIsExport As Boolean = NullToBoolean(drTable("is_export"), False)
        Dim bIsPicture As Boolean = NullToBoolean(drTable("is_picture"), False) 'pictures table without extra data
        Dim sExternalID As String = ""
        Dim sTableIDPrefix As String = NullToString(drTable("table_id_prefix"), "")
        ' The external_id_field column is read only when the mapping table has it. An empty or
        ' absent value means the destination key column is "external_id".
        If drTable.Table.Columns.Contains("external_id_field") Then
            sExternalID = NullToString(drTable("external_id_field"), "")
        End If
        If String.IsNullOrEmpty(sExternalID) Then sExternalID = "external_id"
        ' From here on, bIsPicture means importing pictures from files and bIsPictureExport means
        ' exporting the pictures table. A row flagged as both a picture and an export takes only
        ' the second meaning.
        Dim bIsPictureExport As Boolean = bIsPicture And bIsExport
        If bIsPictureExport Then
            bIsPicture = False
        End If

        Dim bContinue As Boolean = True
        Dim dicPictureImportInfo As Dictionary(Of String, String) = Nothing
        If bIsPicture Or bIsPictureExport Then 'get any additional parameters that may exist for picture importing
            dicPictureImportInfo = GetPictureImportInfoFromSQLFieldText(sPictureImportParams, sErr)
        End If

        Dim sourceConnection As Common.DbConnection = Nothing
        Dim sourceTransaction As Common.DbTransaction = Nothing
        Dim destConnection As Common.DbConnection = Nothing
        Dim destTransaction As Common.DbTransaction = Nothing

        ' Both are False for any export and are passed to SynchronizeGeneric with every row.
        Dim bDestAssignable As Boolean = True
        Dim bSourceAssignable As Boolean = True
        Dim dt As System.Data.DataTable = Nothing

        sourceConnection = sourceIncomingConn
        sourceTransaction = sourceIncomingTrans
        destConnection = destIncomingConn
        destTransaction = destIncomingTrans

        If bIsExport Then
            bSourceAssignable = False
            bDestAssignable = False
        End If

        Dim iCreateFieldsResult As Integer = -1
        Dim tableMap As New TableMapping(sMapping)

        Try
            ' Pre-SQL runs on the destination connection and transaction before anything is read.
            ' A negative result aborts the table, and success sets bDataImported so the work is
            ' committed even if no rows follow.
            If sPreSQL <> "" Then
                If bIsPictureExport Then
                    RaiseLoggedEvent("PreSQL is not valid for a picture export. Ignored.", LOG_TYPE.DEBUG)
                Else
                    RaiseLoggedEvent(sTableName & " PreSQL Running . . .", LOG_TYPE.DEBUG)
                    iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery(sPreSQL, sErr, destConnection, destTransaction)
                    If iCreateFieldsResult < 0 Then
                        RaiseLoggedEvent("Error on PreSQL for " & sTableName & vbCrLf & sErr, LOG_TYPE.ERROR)
                        Return False
                    Else
                        bDataImported = True
                        RaiseLoggedEvent(sTableName & " PreSQL Run Successfully. " & iCreateFieldsResult & " records changed", LOG_TYPE.WARNING)
                    End If
                End If
            End If

            ' Returning here skips the limiting replacements, the row loop, post-SQL and the
            ' deletion of missing records, although pre-SQL has already run.
            If String.IsNullOrWhiteSpace(sImportSQL) AndAlso Not (bIsPicture Or bIsPictureExport) Then
                RaiseLoggedEvent("No " & sTableName & " Import SQL Available.  Skipping", LOG_TYPE.DEBUG)
                Return True
            End If
            ' For a picture export, ValidatePicturesInfo overwrites sImportSQL through its ByRef
            ' argument, so the table's own import_sql is not used.
            If bIsPicture Or bIsPictureExport Then
                If Not ValidatePicturesInfo(sTableName, sPictureImportParams, bIsPicture, bIsPictureExport, tableMap, dicPictureImportInfo, sImportSQL, sErr, sourceConnection) Then
                    Return False
                End If
            ElseIf Not tableMap.DestinationMappingExists(sExternalID) Then
                RaiseLoggedEvent("Warning: Without an external_id field in the mapping, future updates will always result in a new record.", LOG_TYPE.DEBUG)
            End If

            Dim reader As Common.DbDataReader = Nothing
            Dim cmd As Common.DbCommand = Nothing

            Try
                ' Up to three placeholder texts are replaced in order. Each limiting query runs on
                ' the destination connection, and its first-column values, joined by commas,
                ' replace every occurrence of the placeholder; for example, "WHERE dept IN (#D#)"
                ' with rows 3 and 7 becomes "WHERE dept IN (3,7)". A failure is only logged: the
                ' default text is substituted and the import continues.
                If Not bIsPicture Then
                    If Not UpdateImportSQLWithLimitingReplacements(sImportSQL, sLimitingSQL, sLimitingDefault, sLimitingField, destConnection, destTransaction, sErr) Then
                        RaiseLoggedEvent("Error when setting replacement text in select statement: " & sErr, LOG_TYPE.ERROR)
                    End If
                    If Not UpdateImportSQLWithLimitingReplacements(sImportSQL, sLimitingSQL2, sLimitingDefault2, sLimitingField2, destConnection, destTransaction, sErr) Then
                        RaiseLoggedEvent("Error when setting replacement text in select statement: " & sErr, LOG_TYPE.ERROR)
                    End If
                    If Not UpdateImportSQLWithLimitingReplacements(sImportSQL, sLimitingSQL3, sLimitingDefault3, sLimitingField3, destConnection, destTransaction, sErr) Then
                        RaiseLoggedEvent("Error when setting replacement text in select statement: " & sErr, LOG_TYPE.ERROR)
                    End If
                End If

                RaiseLoggedEvent("Retrieving External data for " & sTableName, LOG_TYPE.DEBUG)

                Dim ds As DataSet = Nothing
                If Not bIsPicture Then
                    RaiseLoggedEvent("Query for " & sTableName & ":" & vbCrLf & sImportSQL, LOG_TYPE.INFORMATION)
                End If
                ' The rows come from one of three sources: a folder listing for picture file
                ' imports (filtered by users read over the destination connection), a forward-only
                ' reader when query_with_datareader is set, or an in-memory DataSet.
                If bIsPicture Then
                    ds = GetPictureInfoAsDataSet(dicPictureImportInfo, False, True, sErr, destConnection, destTransaction)
                ElseIf bQueryWithDataReader Then
                    cmd = GetSelectDBCommand(sImportSQL, sErr, sourceConnection, sourceTransaction)

                    reader = cmd.ExecuteReader()
                Else
                    ds = GetSelectDataSet(sImportSQL, sErr, sourceConnection, sourceTransaction)
                End If

                ' With neither a table nor a reader, the row loop and the identity switches are
                ' skipped but post-SQL still runs. Because dt stays Nothing, the deleted-marking
                ' step below does nothing.
                If (ds Is Nothing OrElse ds.Tables.Count = 0) Then
                    If reader Is Nothing Then
                        RaiseLoggedEvent(sTableName & " DataSet Fill Failed: " & IIf(sErr = "", "No Data Available.", sErr), LOG_TYPE.ERROR)
                        GoTo RunPostSQL
                    End If
                End If

                If ds IsNot Nothing Then
                    dt = ds.Tables.Item(0)
                End If

                Dim iTotalRecordsImported As Integer = 0
                Dim iTotalRows As Integer = 0

                Dim iEveryXRecords As Integer = 200

                If ds IsNot Nothing Then
                    iTotalRows = dt.Rows.Count - 1
                    ' The progress interval is a tenth of the row count, capped at 200 and raised
                    ' to at least 10 below. For example, 5000 rows give 200, 300 rows give 30, and
                    ' 40 rows give 4, which becomes 10. The reader path keeps 200 because its
                    ' count is unknown.
                    iEveryXRecords = CInt(Math.Min(200, dt.Rows.Count / 10))
                End If

                If iEveryXRecords < 10 Then iEveryXRecords = 10

                ' The matching OFF statement runs after the row loop on the same connection and
                ' transaction.
                If Me.OverwriteDestinationIDs AndAlso TypeOf (destConnection) Is SqlClient.SqlConnection Then
                    m_LocalDBConn.ExecuteNonQuery("SET IDENTITY_INSERT [" & sTableName & "] ON", sErr, destConnection, destTransaction)
                End If

                Dim records_changed As Integer = 0 'this the total number of records changed for each execution
                ' Called once per table, before its first row is synchronized.
                cSynchronizeGeneric.ClearDynamicCommands()

                Dim sActualExternalID As String = ""
                ' A table name with no known application type yields no BaseData objects, so its
                ' changes never reach RecordsAddedOrUpdated.
                Dim eDataType As ApplicationDataTypes = BaseData.GetXPETypeFromTableName(sTableName)

                Dim XPEObjectType As Type = Nothing
                If eDataType <> ApplicationDataTypes.TYPE_UNKNOWN_KEY Then
                    XPEObjectType = BaseData.GetTypeFromApplicationDataType(eDataType)
                End If

                ' With a reader, the total is unknown, so progress is shown as "/UNKNOWN".
                ' iTotalRows records the last logged count so that the final total is logged only
                ' when it was not already.
                If Not bIsPicture And bQueryWithDataReader Then

                    While reader.Read()
                        Dim row_records_changed As Integer = 0
                        Dim iUpdatedRowID As Integer = -1

                        ' The first row that fails ends the table with False, and post-SQL and
                        ' missing-record handling are skipped. sActualExternalID, filled by the
                        ' call, identifies the changed record for the change list.
                        If Not cSynchronizeGeneric.SynchronizeGeneric(reader, sTableName, sExternalID, tableMap, bCheckForUpdatedAt, destConnection, destTransaction, row_records_changed, sErr, bDestAssignable, bSourceAssignable, bIsPicture, bIsPictureExport, bContinue, iUpdatedRowID, bIsExport, Me.OverwriteDestinationIDs, sTableIDPrefix, sActualExternalID, m_ThumbnailSize, m_ThumbnailQuality, m_LocalDBConn, Nothing) Then
                            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
                            Return False
                        End If

                        records_changed += row_records_changed
                        If row_records_changed > 0 Then
                            ' Only a type instance with external_id set is recorded, which is
                            ' enough for handlers to look the record up.
                            If XPEObjectType IsNot Nothing AndAlso Not String.IsNullOrEmpty(sActualExternalID) Then
                                Dim xpeObject As BaseData = Activator.CreateInstance(XPEObjectType)
                                xpeObject.external_id = sActualExternalID
                                lstActualUpdated.Add(xpeObject)
                            End If
                        End If
                        iTotalRecordsImported += 1
                        If iTotalRecordsImported Mod iEveryXRecords = 0 Then
                            RaiseLoggedEvent(sTableName & " " & CStr(iTotalRecordsImported) & "/UNKNOWN imported", LOG_TYPE.DEBUG)
                            iTotalRows = iTotalRecordsImported
                        End If
                    End While

                    ' With an interval of 200, 400 rows are logged at 200 and 400 and no extra
                    ' line is written, while 450 rows add a final "450 imported".
                    If iTotalRows <> iTotalRecordsImported Then
                        RaiseLoggedEvent(sTableName & " " & CStr(iTotalRecordsImported) & " imported", LOG_TYPE.DEBUG)
                    End If

                Else 'regular dataset
                    For Each dr As DataRow In dt.Rows
                        Dim row_records_changed As Integer = 0
                        Dim iUpdatedRowID As Integer = -1

                        If Not cSynchronizeGeneric.SynchronizeGeneric(dr, sTableName, sExternalID, tableMap, bCheckForUpdatedAt, destConnection, destTransaction, row_records_changed, sErr, bDestAssignable, bSourceAssignable, bIsPicture, bIsPictureExport, bContinue, iUpdatedRowID, bIsExport, Me.OverwriteDestinationIDs, sTableIDPrefix, sActualExternalID, m_ThumbnailSize, m_ThumbnailQuality, m_LocalDBConn, Nothing) Then
                            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
                            Return False
                        End If

                        records_changed += row_records_changed
                        If row_records_changed > 0 Then
                            If XPEObjectType IsNot Nothing AndAlso Not String.IsNullOrEmpty(sActualExternalID) Then
                                Dim xpeObject As BaseData = Activator.CreateInstance(XPEObjectType)
                                xpeObject.external_id = sActualExternalID
                                lstActualUpdated.Add(xpeObject)
                            End If
                        End If
                        iTotalRecordsImported += 1
                        ' The last row is always logged, so 25 rows with an interval of 10 are
                        ' reported at 10, 20 and 25.
                        If iTotalRecordsImported Mod iEveryXRecords = 0 Or iTotalRecordsImported = dt.Rows.Count Then
                            RaiseLoggedEvent(sTableName & " " & CStr(iTotalRecordsImported) & "/" & dt.Rows.Count & " imported", LOG_TYPE.DEBUG)
                        End If
                    Next
                End If

                ' Reading any row counts as imported even when nothing changed, which makes the
                ' caller commit.
                If iTotalRecordsImported > 0 Then bDataImported = True
                If records_changed > 0 Then
                    RaiseLoggedEvent(sTableName & "  imported. " & records_changed & " Records Changed", LOG_TYPE.WARNING)
                Else
                    RaiseLoggedEvent(sTableName & "  imported. " & records_changed & " Records Changed", LOG_TYPE.DEBUG)
                End If

                If sTableName = "pictures" Then
                    If Not bIsPicture And Not bIsPictureExport And records_changed > 0 Then
                        m_ImportedImagesNeedThumbs = True
                    Else
                        m_ImportedImagesNeedThumbs = False
                    End If

                End If

                If Me.OverwriteDestinationIDs AndAlso TypeOf (destConnection) Is SqlClient.SqlConnection Then
                    m_LocalDBConn.ExecuteNonQuery("SET IDENTITY_INSERT [" & sTableName & "] OFF", sErr, destConnection, destTransaction)
                End If

' Reached by falling through after the row loop, or by the GoTo when no data was returned.
RunPostSQL:
                ' Post-SQL runs on the destination connection and transaction. A negative result
                ' fails the table after the rows have been written.
                If sPostSQL <> "" Then
                    If bIsPictureExport Then
                        RaiseLoggedEvent("PostSQL is not valid for a picture export. Ignored.", LOG_TYPE.DEBUG)
                    Else
                        RaiseLoggedEvent(sTableName & " PostSQL Running : " & sPostSQL, LOG_TYPE.INFORMATION)

                        iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery(sPostSQL, sErr, destConnection, destTransaction)

                        If iCreateFieldsResult < 0 Then
                            RaiseLoggedEvent("Error on PostSQL for Items. " & vbCrLf & sErr, LOG_TYPE.ERROR)
                            Return False
                        Else
                            RaiseLoggedEvent(sTableName & " PostSQL Run Successfully. " & iCreateFieldsResult & " records changed", LOG_TYPE.DEBUG)
                        End If
                    End If
                End If

                ' Soft-deletes and restores destination records by comparing them with the
                ' imported source keys, and applies only to imports whose mapping has the key
                ' column. The keys are staged in temp_deleted_missing on the destination: the
                ' table is created if needed with SQLite or SQL Server syntax, indexed on
                ' external_id, emptied, then filled with every source key.
                If bDeleteMissingRecords AndAlso Not bIsExport Then
                    If Not tableMap.DestinationMappingExists(sExternalID) Then
                        RaiseLoggedEvent("WARNING: Can't remove deleted records from table if import doesn't have an field named [" & sExternalID & "]", LOG_TYPE.DEBUG)
                    Else
                        Dim sCmd As String = ""
                        If TypeOf (destConnection) Is SQLite.SQLiteConnection Then
                            sCmd = "CREATE TABLE IF NOT EXISTS temp_deleted_missing (id INTEGER PRIMARY KEY, external_id VARCHAR(255))"
                        ElseIf TypeOf (destConnection) Is SqlClient.SqlConnection Then
                            sCmd = "IF NOT EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = N'temp_deleted_missing' )" & vbCrLf &
                                "BEGIN " & vbCrLf &
                                "CREATE TABLE [dbo].[temp_deleted_missing]( " & vbTab & "[id] [int] IDENTITY(1,1) NOT NULL, " & vbTab & "[external_id] [nvarchar](255) NOT NULL,  CONSTRAINT [PK_temp_deleted_missing] PRIMARY KEY CLUSTERED  ( " & vbTab & "[id] ASC )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] ) ON [PRIMARY] " & vbCrLf &
                                " END "
                        End If
                        iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery(sCmd, sErr, destConnection, destTransaction)
                        If iCreateFieldsResult < 0 Then
                            success = False
                            RaiseLoggedEvent("temp_deleted_missing Table Creation Failed: " & sErr, LOG_TYPE.ERROR)
                        Else
                            success = True
                        End If

                        Dim indexinfo As New cDb.DBIndexInfo("temp_deleted_missing_external_id", "temp_deleted_missing", "external_id")
                        ' The result of the index step alone decides whether the remaining steps
                        ' run.
                        success = m_LocalDBConn.RunCreateIndex(indexinfo, destConnection, destTransaction, sErr)

                        If success Then
                            iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery("DELETE FROM temp_deleted_missing", sErr, destConnection, destTransaction)
                            If iCreateFieldsResult < 0 Then
                                RaiseLoggedEvent("Error Clearing temp_deleted_missing during " & sTableName & " : " & sErr, LOG_TYPE.ERROR)
                                Return False
                            End If
                            If TypeOf (destConnection) Is SqlClient.SqlConnection Then
                                ' On SQL Server, the identity counter is reseeded so the emptied
                                ' staging table numbers from 1 again.
                                m_LocalDBConn.ExecuteNonQuery("DBCC CHECKIDENT ('temp_deleted_missing', RESEED, 0)", sErr, destConnection, destTransaction) 'reset the autonum
                            End If
                            If dt IsNot Nothing Then
                                'fill a temp_deleted_missing variable with all external_ids from the import queries
                                Dim delparamcmd As System.Data.Common.DbCommand = m_LocalDBConn.NewDbCommand("INSERT INTO temp_deleted_missing (external_id) VALUES (@external_id)", destConnection, destTransaction)

                                If (TypeOf (destConnection) Is SqlClient.SqlConnection) Then
                                    delparamcmd.Parameters.Add(New SqlClient.SqlParameter("external_id", SqlDbType.NVarChar, 255))
                                Else
                                    delparamcmd.Parameters.Add(m_LocalDBConn.NewDbParameter("external_id", DbType.String, Nothing))
                                End If

                                ' The insert is prepared once and executed per row, with only the
                                ' parameter value changing.
                                delparamcmd.Prepare()

                                For Each dr As DataRow In dt.Rows
                                    ' Finds the source column mapped to the destination key and
                                    ' prefixes its value with table_id_prefix, so the source value
                                    ' 42 with the prefix "HR-" is staged as "HR-42". This matches
                                    ' destination keys stored with the same prefix.
                                    Dim extvalue As Object = dr(tableMap.getSourceFromDestination(sExternalID))
                                    delparamcmd.Parameters(0).Value = IIf(String.IsNullOrEmpty(sTableIDPrefix), "", sTableIDPrefix) & extvalue
                                    iCreateFieldsResult = delparamcmd.ExecuteNonQuery()

                                    If iCreateFieldsResult < 0 Then
                                        RaiseLoggedEvent("Error adding record to temp_deleted_missing during " & sTableName & " : " & sErr, LOG_TYPE.ERROR)
                                        Return False
                                    End If
                                Next

                                'mark all records as deleted where the sync order is deleted (but not if the record is already deleted and the record external id is not in the temp_deleted_missing table)
                                Dim sUpdate As String = "update " & sTableName & " SET deleted_at=NOW(), updated_at=NOW() WHERE (" & sExternalID & " IS NOT NULL AND " & sExternalID & " <> '') AND deleted_at IS NULL AND NOT EXISTS (select id from temp_deleted_missing WHERE temp_deleted_missing.external_id = " & sTableName & "." & sExternalID & ")"
                                ' With a prefix, only records whose key starts with it are
                                ' considered, so records loaded under other prefixes in the same
                                ' table are not marked deleted.
                                If Not String.IsNullOrWhiteSpace(sTableIDPrefix) Then
                                    sUpdate = "update " & sTableName & " SET deleted_at=NOW(), updated_at=NOW() WHERE (" & sExternalID & " IS NOT NULL AND " & sExternalID & " <> '' AND " & sExternalID & " LIKE '" & sTableIDPrefix.Replace("'", "''") & "%') AND deleted_at IS NULL AND NOT EXISTS (select id from temp_deleted_missing WHERE temp_deleted_missing.external_id = " & sTableName & "." & sExternalID & ")"
                                End If

                                iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery(sUpdate, sErr, destConnection, destTransaction)
                                If iCreateFieldsResult < 0 Then
                                    RaiseLoggedEvent("Error Marking " & sTableName & " records as deleted: " & sErr, LOG_TYPE.ERROR)
                                    Return False
                                Else
                                    bDataImported = True
                                    RaiseLoggedEvent(iCreateFieldsResult & " records from " & sTableName & " marked as deleted", LOG_TYPE.WARNING)
                                End If
                            End If


                            'does the reverse.  if a record exists in this table and it does exist in the above temp_deleted_missing table while it's deleted_at is not NULL, set it to null again because it was
                            'removed and then added to the table
                            Dim sUpdate2 As String = "update " & sTableName & " SET deleted_at=NULL, updated_at=NOW() WHERE  (" & sExternalID & " IS NOT NULL AND " & sExternalID & " <> '') " & vbCrLf & "                       AND deleted_at IS NOT NULL AND EXISTS (select id from temp_deleted_missing WHERE temp_deleted_missing.external_id = " & sTableName & "." & sExternalID & ")"
                            If Not String.IsNullOrWhiteSpace(sTableIDPrefix) Then
                                sUpdate2 = "update " & sTableName & " SET deleted_at=NULL, updated_at=NOW() WHERE  (" & sExternalID & " IS NOT NULL AND " & sExternalID & " <> '' AND " & sExternalID & " LIKE '" & sTableIDPrefix.Replace("'", "''") & "%') AND deleted_at IS NOT NULL AND EXISTS (select id from temp_deleted_missing WHERE temp_deleted_missing.external_id = " & sTableName & "." & sExternalID & ")"
                            End If

                            iCreateFieldsResult = m_LocalDBConn.ExecuteNonQuery(sUpdate2, sErr, destConnection, destTransaction)
                            ' A zero or negative count is neither an error nor counted as imported
                            ' data.
                            If iCreateFieldsResult > 0 Then
                                bDataImported = True
                                RaiseLoggedEvent(iCreateFieldsResult & " records from " & sTableName & " marked as undeleted", LOG_TYPE.WARNING)
                            End If
                        End If
                    End If
                End If

                success = True
            Catch ex As Exception
                ' success keeps the value it had when the exception occurred, and the reader and
                ' command are still released in Finally.
                RaiseLoggedEvent(sTableName & " DataSet Fill Failed: " & modGeneral.GetExceptionText(ex, 5), LOG_TYPE.ERROR)
            Finally
                ' Runs on every exit, including the early Returns, and closes the reader before
                ' its command is disposed.
                If reader IsNot Nothing Then
                    If Not reader.IsClosed Then
                        reader.Close()
                    End If
                    reader = Nothing
                End If
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try

        Catch ex As Exception
            RaiseLoggedEvent("ImportExportGenericTable Failed: " & modGeneral.GetExceptionText(ex, 5), LOG_TYPE.ERROR)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Masks the value after "pwd=" and then after "password=", matching case-insensitively, up to
    ''' the next ';' or the end of the string. For example, "Server=s;Password=abc;" becomes
    ''' "Server=s;Password=***;".
    ''' </summary>
    Public Shared Function HideDBPassword(ByVal sConnectionString As String) As String
        Return HideSpecificStringFromValue(HideSpecificStringFromValue(sConnectionString, "pwd="), "password=")
    End Function


    ''' <summary>
    ''' Only the first occurrence of the key is masked. Each masked character is replaced by one
    ''' asterisk, so the string's length and its other parts are unchanged.
    ''' </summary>
    Private Shared Function HideSpecificStringFromValue(ByVal sConnectionString As String, ByVal sPassValue As String) As String
        Dim sReturn As String = sConnectionString
        sPassValue = sPassValue.ToLower
        Dim iPwdOffset As Integer = sConnectionString.ToLower.IndexOf(sPassValue)
        If iPwdOffset >= 0 Then
            Dim iPwdEnd As Integer = sConnectionString.ToLower.IndexOf(";", iPwdOffset + 1)
            Dim sbRetVal As New System.Text.StringBuilder(sReturn)
            If iPwdEnd < 0 Then
                For i As Integer = iPwdOffset + sPassValue.Length To sConnectionString.Length - 1
                    sbRetVal.Chars(i) = "*"
                Next
            Else
                For i As Integer = iPwdOffset + sPassValue.Length To iPwdEnd - 1
                    sbRetVal.Chars(i) = "*"
                Next
            End If
            sReturn = sbRetVal.ToString
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a provider-specific adapter whose select command is bound to the given connection
    ''' and, when given, the transaction. SQL Server text is first passed through
    ''' ReplaceSQLServerSpecificConstructs. The result is typed as Object, and callers cast it to
    ''' DbDataAdapter.
    ''' </summary>
    Public Shared Function GetDBDataAdapter(ByVal sSQL As String, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction) As Object

        If TypeOf conn Is SQLite.SQLiteConnection Then
            Dim cmd As New SQLite.SQLiteCommand(sSQL, conn)
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return New SQLite.SQLiteDataAdapter(cmd)
        ElseIf TypeOf conn Is OleDb.OleDbConnection Then
            Dim cmd As New OleDb.OleDbCommand(sSQL, conn)
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return New OleDb.OleDbDataAdapter(cmd)
        ElseIf TypeOf conn Is SqlClient.SqlConnection Then
            Dim cmd As New SqlClient.SqlCommand(ReplaceSQLServerSpecificConstructs(sSQL, conn), conn)
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return New SqlClient.SqlDataAdapter(cmd)
        Else
            Dim cmd As New Odbc.OdbcCommand(sSQL, conn)
            If trans IsNot Nothing Then cmd.Transaction = trans
            Return New Odbc.OdbcDataAdapter(cmd)
        End If

    End Function

    ''' <summary>
    ''' Returns True without touching the SQL when either the placeholder text or the limiting query
    ''' is empty. When the limiting query fails, the default is substituted and False is returned,
    ''' so the caller logs the failure.
    ''' </summary>
    Public Shared Function UpdateImportSQLWithLimitingReplacements(ByRef sImportSQL As String, ByVal sLimitingSQL As String, ByVal sLimitingDefault As String, ByVal sReplacementText As String, conn As Common.DbConnection, trans As Common.DbTransaction, sErr As String) As Boolean
        Dim success As Boolean = False
        If String.IsNullOrEmpty(sReplacementText) OrElse String.IsNullOrEmpty(sLimitingSQL) Then Return True
        Dim sLimitingOutput As String = BuildLimitingSQLOutput(sLimitingSQL, sLimitingDefault, conn, trans, sErr)
        If sLimitingOutput Is Nothing Then
            success = False
            sLimitingOutput = sLimitingDefault
        Else
            success = True
        End If
        ' String.Replace changes every occurrence of the placeholder and is case-sensitive.
        sImportSQL = sImportSQL.Replace(sReplacementText, sLimitingOutput)

        Return success

    End Function

    ''' <summary>
    ''' Runs the limiting query through a temporary cDb built from the connection's string, using
    ''' the SQLite provider name for SQLite connections and the SqlClient name for everything else.
    ''' It joins the first column of every row with commas and turns nulls into empty strings. Zero
    ''' rows return the default text, while a failed query or an exception returns Nothing.
    ''' </summary>
    Public Shared Function BuildLimitingSQLOutput(ByVal sLimitingSQL As String, ByVal sDefaultOutput As String, ByVal conn As Common.DbConnection, ByVal trans As Common.DbTransaction, ByRef sErr As String) As String

        Dim sReturn As String = ""
        Dim bNewConn As Boolean = True
        Try
            Dim sDBType As String = ""

            If TypeOf conn Is SQLite.SQLiteConnection Then
                sDBType = "System.Data.SQLite"
            Else
                sDBType = "System.Data.SqlClient"
            End If

            Dim db_external As New cDb(conn.ConnectionString, sDBType)

            Dim dataRows As DataRowCollection

            If conn Is Nothing Then
                bNewConn = False
                conn = db_external.CreateDbConnection("")
                conn.Open()
            End If
            dataRows = db_external.GetDataRowsBySQL(sLimitingSQL, conn, trans, sErr)

            If dataRows Is Nothing Then
                sReturn = sDefaultOutput
                Return Nothing
            Else
                If dataRows.Count > 0 Then
                    For Each R As DataRow In dataRows
                        sReturn &= NullToString(R(0), "") & ","
                    Next
                    ' TrimEnd removes every trailing comma, so the rows 3 and NULL give "3,," and
                    ' then "3".
                    sReturn = sReturn.TrimEnd(",")
                Else
                    sReturn = sDefaultOutput
                End If
            End If

        Catch ex As Exception
            sErr = ex.Message
            Return Nothing
        Finally
            If bNewConn = False Then
                If conn IsNot Nothing Then
                    conn.Close()
                    conn.Dispose()
                    conn = Nothing
                End If
            End If
        End Try

        Return sReturn

    End Function


    ''' <summary>
    ''' Lowercases both names and removes underscores and spaces, then treats them as matching when
    ''' they are equal or when the synonym table maps the source name to the destination name. For
    ''' example, "Card_Number" against "badge no" becomes "cardnumber", which maps to "badgeno", so
    ''' they match. The lookup only runs from source to destination.
    ''' </summary>
    Public Shared Function IsCommonFieldSynonymMatch(ByVal sSourceField As String, ByVal sDestField As String) As Boolean

        ' Static locals persist across all calls, so the table is filled once, on the first call.
        Static htSynonynms As New Hashtable
        Static bSetupTable As Boolean = True

        Dim bMatch As Boolean = False
        sSourceField = sSourceField.ToLower.Replace("_", "").Replace(" ", "")
        sDestField = sDestField.ToLower.Replace("_", "").Replace(" ", "")

        'build up synonym table
        If bSetupTable Then
            htSynonynms.Add("cardnumber", "badgeno")
            htSynonynms.Add("cardno", "badgeno")
            htSynonynms.Add("badgenumber", "badgeno")
            htSynonynms.Add("comments", "notes")
            htSynonynms.Add("location", "name")
            htSynonynms.Add("locationname", "name")
            htSynonynms.Add("manufacturer", "name")
            htSynonynms.Add("manufacturername", "name")
            htSynonynms.Add("company", "name")
            htSynonynms.Add("companyname", "name")
            htSynonynms.Add("companyaddress", "address")
            htSynonynms.Add("manufactureraddress", "address")
            htSynonynms.Add("manufacturercity", "city")
            htSynonynms.Add("companycity", "city")
            htSynonynms.Add("manufacturerstate", "state")
            htSynonynms.Add("companystate", "state")
            htSynonynms.Add("manufacturerzip", "zip")
            htSynonynms.Add("companyzip", "zip")
            htSynonynms.Add("companyzipcode", "zip")
            htSynonynms.Add("manufacturerzipcode", "zip")
            htSynonynms.Add("zipcode", "zip")
            htSynonynms.Add("address1", "address_line_1")
            htSynonynms.Add("address2", "address_line_2")
            htSynonynms.Add("companyaddress1", "address_line_1")
            htSynonynms.Add("companyaddress2", "address_line_2")
            htSynonynms.Add("manufactureraddress1", "address_line_1")
            htSynonynms.Add("manufactureraddress2", "address_line_2")
            htSynonynms.Add("companyphone", "telephone")
            htSynonynms.Add("manufacturerphone", "telephone")
            htSynonynms.Add("phone", "telephone")
            htSynonynms.Add("companyfax", "fax")
            htSynonynms.Add("manufacturerfax", "fax")
            htSynonynms.Add("companycountry", "country")
            htSynonynms.Add("manufacturercountry", "country")
            htSynonynms.Add("doorname", "name")
            htSynonynms.Add("doorno", "name")
            htSynonynms.Add("doornumber", "name")
            htSynonynms.Add("roomname", "name")
            htSynonynms.Add("roomno", "name")
            htSynonynms.Add("roomnumber", "name")
            htSynonynms.Add("zonename", "name")
            htSynonynms.Add("zoneno", "name")
            htSynonynms.Add("zonenumber", "name")
            htSynonynms.Add("area", "name")
            htSynonynms.Add("areaname", "name")
            htSynonynms.Add("areano", "name")
            htSynonynms.Add("areanumber", "name")
            htSynonynms.Add("groupname", "name")
            htSynonynms.Add("groupno", "name")
            htSynonynms.Add("groupnumber", "name")
            htSynonynms.Add("middle", "mi")
            htSynonynms.Add("middleinitial", "mi")
            htSynonynms.Add("middlename", "mi")
            htSynonynms.Add("username", "login")
            htSynonynms.Add("loginname", "login")
            htSynonynms.Add("filesizebytes", "picturesize")
            htSynonynms.Add("filepath", "externaldata")
            bSetupTable = False
        End If

        If sSourceField = sDestField Then
            bMatch = True
        Else
            If htSynonynms.Item(sSourceField) = sDestField Then
                bMatch = True
            Else
                bMatch = False
            End If
        End If
        Return bMatch
    End Function


    ''' <summary>
    ''' Parses text of the form "{key=value},{key=value}", optionally preceded by
    ''' S_PICTURE_IMPORT_PREFIX. A pair that does not split into exactly two parts on "=" (such as a
    ''' value containing "="), or that repeats a key already read, is skipped with a warning, and
    ''' the first value for a key is kept. It always returns a dictionary, and any problems are
    ''' reported only as warnings in sErr.
    ''' </summary>
    Public Shared Function GetPictureImportInfoFromSQLFieldText(ByVal sSQLFieldContents As String, ByRef sErr As String) As Dictionary(Of String, String)
        sErr = ""
        Dim dicPictureImportInfo As New Dictionary(Of String, String)
        If sSQLFieldContents.StartsWith(S_PICTURE_IMPORT_PREFIX) Then sSQLFieldContents = sSQLFieldContents.Trim.Substring(Len(S_PICTURE_IMPORT_PREFIX))

        If sSQLFieldContents <> "" Then
            ' Splitting on "},{" leaves a brace only on the first and last pieces, which the trims
            ' below remove.
            Dim sArray() As String = Split(sSQLFieldContents, "},{")
            For vi As Integer = 0 To UBound(sArray)
                Dim sParamArray() As String = Split(sArray(vi).TrimEnd("}").TrimStart("{"), "=")
                If UBound(sParamArray) = 1 AndAlso Not dicPictureImportInfo.ContainsKey(sParamArray(0)) Then
                    dicPictureImportInfo.Add(sParamArray(0), sParamArray(1))
                Else
                    sErr &= vbCrLf & "Invalid key value pair (" & sArray(vi) & ") in Picture Import Parameters.  Check for duplicate keys and placement of brackets and equals signs.  Ignoring for now."
                End If
            Next vi
        End If

        ' For example, text that sets only txtPictureFilePrefix and chkForceJPG gets the other six
        ' required keys added with defaults, and one warning is added for each of them.
        For Each sRequiredField As String In S_PICTURE_IMPORT_REQUIRED_FIELDS
            If Not dicPictureImportInfo.ContainsKey(sRequiredField) Then
                Select Case sRequiredField.Substring(0, 3)
                    Case "chk"
                        dicPictureImportInfo.Add(sRequiredField, "0")
                    Case "txt", "rtb"
                        dicPictureImportInfo.Add(sRequiredField, "")
                End Select
                sErr &= vbCrLf & "Required parameter missing (" & sRequiredField & ") in Picture Import Parameters.  Check spelling and placement of brackets and equals signs.  Default value will be used."
            End If
        Next sRequiredField

        If sErr <> "" Then
            sErr = "Warning(s): " & sErr
        End If

        Return dicPictureImportInfo
    End Function

    ''' <summary>
    ''' Lists picture files from the configured folder into a DataTable named "pictures", with one
    ''' row per file and its path, name, size, extension, UTC write time and derived external id.
    ''' With bPartialData set, it stops after 21 rows, because the counter check happens before each
    ''' increment. When reading fails, sErr is set and the DataSet comes back with no table.
    ''' </summary>
    Public Shared Function GetPictureInfoAsDataSet(dicPictureImportInfo As Dictionary(Of String, String), bPartialData As Boolean, bMakeThumbnails As Boolean, ByRef sErr As String, conn As Common.DbConnection, trans As Common.DbTransaction) As DataSet
        sErr = ""

        Dim ds As New DataSet
        Dim dt As New DataTable
        dt.TableName = "pictures"

        Try
            Dim sDbType As String = ""

            If TypeOf conn Is SQLite.SQLiteConnection Then
                sDbType = "System.Data.SQLite"
            Else
                sDbType = "System.Data.SqlClient"
            End If
            Dim db_external As New cDb(conn.ConnectionString, sDbType)
            Dim bOnlyTheseUsers As Boolean = False
            Dim hsTheseUsers As New HashSet(Of String)


            ' When chkExistingUsersPictures is "1" and a user field is named, only files whose
            ' derived id appears in that column of undeleted users are kept. The column name is
            ' bracket-quoted, with ']' doubled. If the query returns Nothing, no filter is
            ' applied.
            If dicPictureImportInfo.ContainsKey("chkExistingUsersPictures") AndAlso dicPictureImportInfo.ContainsKey("txtPictureUserField") Then
                Dim sSetting As String = dicPictureImportInfo.Item("chkExistingUsersPictures")
                Dim sField = dicPictureImportInfo.Item("txtPictureUserField").Trim
                If sSetting = "1" AndAlso Not String.IsNullOrWhiteSpace(sField) Then
                    Dim data_rows As DataRowCollection = Nothing
                    data_rows = db_external.GetDataRowsBySQL("SELECT [" & sField.Replace("]", "]]") & "] FROM users where deleted_at IS NULL", conn, trans, sErr)
                    If data_rows IsNot Nothing Then
                        For Each dr As DataRow In data_rows
                            If Not String.IsNullOrWhiteSpace(NullToString(dr(0), "")) Then hsTheseUsers.Add(dr(0))
                        Next
                        bOnlyTheseUsers = True
                    End If
                End If
            End If

            ' The types are comma-separated, and an empty entry becomes "*". For example,
            ' "jpg,png" with the prefix "emp" searches "emp*.jpg" and then "emp*.png", while an
            ' empty type list searches "emp*.*".
            Dim sArrFiletypes() As String = Split(dicPictureImportInfo.Item("txtPictureFileTypes"), ",")

            Dim RootFolder As New DirectoryInfo(dicPictureImportInfo.Item("txtPictureFileRootFolder"))

            dt.Columns.Add("FilePath", GetType(String))
            dt.Columns.Add("FileName", GetType(String))
            dt.Columns.Add("FileSizeBytes", GetType(Integer))
            dt.Columns.Add("FileType", GetType(String))
            dt.Columns.Add("FileTimeStamp", GetType(Date))
            dt.Columns.Add("External_ID", GetType(String))

            Dim iCounter As Integer = 0

            dt.BeginLoadData()
            For iFType As Integer = 0 To UBound(sArrFiletypes)
                If sArrFiletypes(iFType) = "" Then sArrFiletypes(iFType) = "*"
                Dim sFileSearch As String = dicPictureImportInfo.Item("txtPictureFilePrefix") & "*" & dicPictureImportInfo.Item("txtPictureFileSuffix") & "."
                sFileSearch &= sArrFiletypes(iFType)
                ' Val turns "0" or non-numeric text into 0, which limits the search to the top
                ' folder. Any other number searches all subfolders.
                Dim soSearchOption As SearchOption = IIf((Val(dicPictureImportInfo.Item("chkRecursePictureSubFolders")) = 0), SearchOption.TopDirectoryOnly, SearchOption.AllDirectories)
                For Each finfo As FileInfo In RootFolder.GetFiles(sFileSearch, soSearchOption)
                    Dim sFileName As String = finfo.Name

                    dt.NewRow()

                    Dim mydr(dt.Columns.Count - 1) As Object

                    mydr(dt.Columns.IndexOf("FilePath")) = finfo.DirectoryName
                    mydr(dt.Columns.IndexOf("FileName")) = finfo.Name
                    mydr(dt.Columns.IndexOf("FileSizeBytes")) = finfo.Length
                    ' The file type is the text after the last dot of the name.
                    mydr(dt.Columns.IndexOf("FileType")) = finfo.Name.Substring(finfo.Name.LastIndexOf(".") + 1)
                    ' The UTC write time is stored as a general-date string, which the DataTable
                    ' converts back into its Date column.
                    mydr(dt.Columns.IndexOf("FileTimeStamp")) = FormatDateTime(finfo.LastWriteTimeUtc, DateFormat.GeneralDate)
                    Dim sFileExternalID As String = finfo.Name
                    ' Derives the external id by removing the extension, then the prefix, then the
                    ' suffix. With the prefix "emp" and the suffix "_s", the file "emp1234_s.jpg"
                    ' becomes "emp1234_s", then "1234_s", then "1234".
                    If InStrRev(sFileExternalID, ".") Then sFileExternalID = sFileExternalID.Substring(0, InStrRev(sFileExternalID, ".") - 1)
                    If dicPictureImportInfo.Item("txtPictureFilePrefix") <> "" AndAlso sFileExternalID.StartsWith(dicPictureImportInfo.Item("txtPictureFilePrefix")) Then sFileExternalID = sFileExternalID.Substring(Len(dicPictureImportInfo.Item("txtPictureFilePrefix")))
                    If dicPictureImportInfo.Item("txtPictureFileSuffix") <> "" AndAlso sFileExternalID.EndsWith(dicPictureImportInfo.Item("txtPictureFileSuffix")) Then sFileExternalID = sFileExternalID.Substring(0, Len(sFileExternalID) - Len(dicPictureImportInfo.Item("txtPictureFileSuffix")))

                    If Not bOnlyTheseUsers OrElse hsTheseUsers.Contains(sFileExternalID) Then
                        mydr(dt.Columns.IndexOf("External_ID")) = sFileExternalID
                        dt.LoadDataRow(mydr, True)

                        ' The check runs before the counter is incremented, so the loop exits on
                        ' the 21st loaded row. The outer check below then stops the remaining file
                        ' types.
                        If bPartialData And iCounter >= 20 Then

                            Exit For
                        End If
                        iCounter += 1
                    End If
                Next
                If bPartialData And iCounter >= 20 Then Exit For
            Next iFType
            dt.EndLoadData()
        Catch ex As Exception
            sErr = "Could not read files from " & dicPictureImportInfo.Item("txtPictureFileRootFolder") & " folder: " & ex.Message
            dt = Nothing
        End Try

        If dt IsNot Nothing Then ds.Tables.Add(dt)
        Return ds
    End Function

#End Region

End Class
