' Trims the server_logs table by age in days and by the number of rows to keep, with separate SQL
' for SQLite and for other database types, and logs each pass. Non-SQLite deletes run on their own
' connection with a long timeout, and errors there are logged rather than thrown. Locally created
' users are passed to the data-change callback and the external data manager, and then the cached
' versions are refreshed.
Imports System.ServiceModel
Imports XPressEntry
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports System.Data.Common
Imports Ralvaria.Encryption
Imports Certes
Imports Ralvaria.Models
Imports Ralvaria.Alerts
Imports Humanizer
Imports System.Security.Cryptography.X509Certificates

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryCommonAPI
    Implements XPressEntry.IXPressEntryAPICallbacks

#Region "API Interface"

    ''' <summary>
    ''' iAge is a number of days and iSize is the number of rows to keep. A value of zero or less
    ''' skips that pass, and the age pass always runs before the size pass.
    ''' </summary>
    Public Sub ApplyMaxLogSizes(ByVal iAge As Integer, ByVal iSize As Integer)
        If g_iConnType = DB_TYPES.SQLite Then
            If iAge > 0 Then
                AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge)
                ' SQLite works out the cutoff from its own clock, so iAge 30 deletes rows created
                ' more than 30 days before the current database time.
                Dim sSQL As String = "DELETE from server_logs WHERE created_at < datetime('now', '-" & iAge & " days')"
                ExecuteNonQuery(sSQL)
            End If
            If iSize > 0 Then
                AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize)
                ' Rows are ordered newest first, and OFFSET skips the iSize rows to keep, so 1000
                ' rows with iSize 200 deletes the 800 oldest. SQLite needs a LIMIT before it
                ' accepts OFFSET, which is why the large LIMIT is there.
                Dim sSQL As String = "DELETE FROM server_logs WHERE id IN (select id from server_logs order by created_at DESC LIMIT 999999999 OFFSET " & iSize & ")"
                ExecuteNonQuery(sSQL)
            End If
        Else
            If iAge > 0 Then
                Dim sSql As DbCommand = Nothing
                AddToAppSpecificDatabaseLog("Deleting Server Logs by age = " & iAge)
                Dim cn As DbConnection = NewDBConnection(g_sConn)
                Try
                    cn.Open()
                    ' The cutoff is the application's local clock formatted as text, not the
                    ' server's time, and DATEADD then subtracts iAge days from it.
                    sSql = NewDbCommand("DELETE from server_logs WHERE created_at < DATEADD(day, -" & iAge & ", '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss.FFF") & "')", cn)
                    ' Allows up to 600 seconds, because a large delete can run past the default
                    ' timeout.
                    sSql.CommandTimeout = 600
                    sSql.ExecuteNonQuery()
                Catch ex As Exception
                    AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
                Finally
                    ' Runs whether or not the open or the delete failed, so the connection is
                    ' always closed and released.
                    If cn IsNot Nothing Then
                        If cn.State = ConnectionState.Open Then
                            cn.Close()
                        End If
                        cn.Dispose()
                        cn = Nothing
                    End If
                    If sSql IsNot Nothing Then
                        sSql.Dispose()
                        sSql = Nothing
                    End If
                End Try
                AddToAppSpecificDatabaseLog("Done Deleting Server Logs by age = " & iAge)
            End If
            If iSize > 0 Then
                Dim sSql As DbCommand = Nothing
                AddToAppSpecificDatabaseLog("Deleting Server Logs by size = " & iSize)
                Dim cn As DbConnection = NewDBConnection(g_sConn)
                Try
                    cn.Open()
                    ' Finds the id at position iSize when rows are sorted by id descending, then
                    ' deletes all smaller ids. With ids 1 to 1000 and iSize 200, that position
                    ' holds id 801, so ids 1 to 800 go. With fewer than iSize rows the subquery is
                    ' empty and nothing is deleted.
                    sSql = NewDbCommand("DELETE FROM server_logs where id < (SELECT id FROM (SELECT (ROW_NUMBER() OVER (ORDER BY id DESC)) AS RowNum, id FROM server_logs) as T WHERE T.RowNum=" & iSize & ")", cn)
                    sSql.CommandTimeout = 600
                    sSql.ExecuteNonQuery()
                Catch ex As Exception
                    AddToAppSpecificDatabaseLog("Error  Deleting Server Logs by age = " & iAge & vbCrLf & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
                Finally
                    If cn IsNot Nothing Then
                        If cn.State = ConnectionState.Open Then
                            cn.Close()
                        End If
                        cn.Dispose()
                        cn = Nothing
                    End If
                    If sSql IsNot Nothing Then
                        sSql.Dispose()
                        sSql = Nothing
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failing callback still lets the external manager be told.
    ''' That manager gets a single -1 call however many users were created.
    ''' </summary>
    Private Sub ActivityQueueLocalUsersCreated(ByVal LocalUsersCreated As List(Of BaseData))
        Try
            DataObjectsChangedCallBack(LocalUsersCreated)
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in ActivityQueueLocalUsersCreated: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        End Try

        Try
            If LocalUsersCreated.Count > 0 AndAlso g_ExternalDataManager IsNot Nothing Then g_ExternalDataManager.LocalUserCreated(-1)
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in ExternalDM Raise of ActivityQueueLocalUsersCreated: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.API)
        End Try
        ' This runs outside any Try, so an error while refreshing the cache reaches the caller.
        If LocalUsersCreated.Count > 0 Then
            UpdateCachedVersionsResponse()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' A missing key gives an empty string instead of Nothing, so callers can use the result
    ''' without a null check.
    ''' </summary>
    Public Function ParseHttpObject(ByVal nvc As System.Collections.Specialized.NameValueCollection, ByVal sSection As String) As String
        If nvc(sSection) IsNot Nothing Then
            Return nvc(sSection)
        Else
            Return ""
        End If
    End Function


End Class
