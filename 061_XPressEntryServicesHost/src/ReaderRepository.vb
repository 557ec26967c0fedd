' Loads and saves rows of the reader_status table. GetAllReaderStatus turns every row into a
' ReaderStatusData. BatchUpdateReaderStatusAsync writes a whole batch as upserts on one connection
' under one transaction. It picks the SQL Server or SQLite statement form from the global
' connection type. The caller gets back the readers that were written, or an empty list when any
' write fails, so partial success is never reported.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Threading.Tasks
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Models

Public Class ReaderRepository
    Implements IReaderStatusDBUpdate

    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Function GetAllReaderStatus() As List(Of ReaderStatusData) Implements IReaderStatusDBUpdate.GetAllReaderStatus

        Dim lst As New List(Of ReaderStatusData)

        Dim sSQL As String = "SELECT * from reader_status"
        Dim err As String = ""
        ' When no table comes back, the loop is skipped and the caller receives an empty list
        ' rather than Nothing.
        Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, err)

        If dt IsNot Nothing Then

            For Each dr As DataRow In dt.Rows
                lst.Add(New ReaderStatusData(dr))
            Next

        End If

        Return lst
    End Function
    Public Async Function BatchUpdateReaderStatusAsync(readers As IEnumerable(Of ReaderStatusData)) As Task(Of List(Of ReaderStatusData)) Implements IReaderStatusDBUpdate.BatchUpdateReaderStatusAsync
        Dim iChangeCount As Integer = -1
        Dim errorSQL As String = String.Empty
        Dim lstRet As New List(Of ReaderStatusData)

        ' A Nothing batch returns Nothing, which differs from a failed save, which returns an
        ' empty list.
        If readers Is Nothing Then Return Nothing

        Try
            ' Use a single connection and transaction for the entire batch
            Using conn As DbConnection = NewDBConnection(_connectionString, DB_TYPES.UNSPECIFIED)
                Await conn.OpenAsync()
                ' All statements in the loop share this transaction. Either every reader in the
                ' batch is stored or none is.
                Using transaction = conn.BeginTransaction()
                    ' Process each reader in the batch within the same transaction
                    For Each reader As ReaderStatusData In readers
                        ' updated_at is stamped once per reader when its parameters are built. On
                        ' insert the same value also fills created_at.
                        Dim params As New List(Of DbParameter) From {
                            NewDbParameter("id", DbType.Int32, reader.id, -1),
                            NewDbParameter("last_synced_at", DbType.DateTime2, reader.last_synced_at, -1),
                            NewDbParameter("last_sync_version", DbType.String, reader.last_sync_version, -1),
                            NewDbParameter("last_ip_address", DbType.String, reader.last_ip_address, -1),
                            NewDbParameter("is_online", DbType.Boolean, reader.is_online, -1),
                            NewDbParameter("updated_at", DbType.DateTime2, UtcNowForDBInsert(), -1)
                        }


                        ' The update runs first. Only when it touched no row and a second lookup
                        ' also finds no row with this id does the insert run, so an existing row
                        ' is never duplicated.
                        Dim sSQL As String = "
UPDATE reader_status 
SET last_synced_at=@last_synced_at, 
    [last_sync_version]=@last_sync_version,
    last_ip_address=@last_ip_address,
    is_online=@is_online,
    updated_at=@updated_at 
        WHERE  id=@id;
IF @@ROWCOUNT = 0
BEGIN
  SELECT id from reader_status where id=@id;
  IF @@ROWCOUNT = 0
  BEGIN
    INSERT INTO reader_status (id,last_synced_at,[last_sync_version],last_ip_address,is_online,updated_at, created_at)
              VALUES (@id,@last_synced_at,@last_sync_version,@last_ip_address,@is_online,@updated_at,@updated_at)
  END
END
"
                        If g_iConnType = DB_TYPES.SQLITE Then
                            ' SQLite has no IF/@@ROWCOUNT: the same update, then the insert only where no row has this id.
                            sSQL = "UPDATE reader_status SET last_synced_at=@last_synced_at, last_sync_version=@last_sync_version, last_ip_address=@last_ip_address, is_online=@is_online, updated_at=@updated_at WHERE id=@id;
INSERT INTO reader_status (id,last_synced_at,last_sync_version,last_ip_address,is_online,updated_at,created_at)
    SELECT @id,@last_synced_at,@last_sync_version,@last_ip_address,@is_online,@updated_at,@updated_at WHERE NOT EXISTS (SELECT id FROM reader_status WHERE id=@id)"
                        End If


                        ' The reader is recorded before its statement runs. If this or a later
                        ' statement throws, the catch clears the whole list, so the returned list
                        ' matches what was committed.
                        lstRet.Add(reader)

                        ' Pass the existing transaction to ensure all operations are atomic
                        iChangeCount += Await ExecuteNonQueryAsync(sSQL, params, conn, transaction)
                    Next
                    ' Commit the transaction only if all operations succeed
                    transaction.Commit()
                End Using
                conn.Close()
            End Using

        Catch ex As Exception
            ' On exception, the transaction is automatically rolled back when it is disposed
            Dim err As String = String.Concat("Error Saving Reader Statuses:", Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25))
            ' The exception is logged here and not rethrown. Callers learn of the failure only
            ' through the empty list.
            AddToAppSpecificDatabaseLog(err, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
            ' Nothing was committed, so no reader is reported as saved
            lstRet.Clear()
        End Try


        ' On success this list holds every reader passed in, in input order.
        Return lstRet
    End Function

End Class
