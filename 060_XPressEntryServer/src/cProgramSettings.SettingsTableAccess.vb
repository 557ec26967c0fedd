' Reads and writes named rows of a settings table and builds the server's base URL. LoadSetting
' looks a name up in a DataTable that has already been loaded and falls back to a caller default.
' SaveSettingToDB counts rows with the name and then runs a cached insert or update command under
' a shared lock, opening its own connection only when the caller passes none. SQL_NOW swaps a
' NOW() token for the current UTC time in the connection's SQL dialect. BuildDefaultHTTPString
' joins the host name with either the SSL or the plain port.
Imports System.Data.Common
Imports Ralvaria.Utilities
Imports XPressEntry
Imports Ralvaria.DatabaseSync

Partial Public Class cProgramSettings



    ''' <summary>
    ''' A missing row returns objDefault and sets m_AtLeastOneSettingMissingWhenLoading. A stored
    ''' NULL returns Nothing rather than the default, and string values are trimmed. Any exception
    ''' also returns objDefault but leaves the missing flag untouched.
    ''' </summary>
    Private Function LoadSetting(ByVal field As String, ByVal objDefault As Object, ByRef dt As DataTable) As Object
        Try
            Dim dr() = dt.Select("name='" + field + "'")
            If dr Is Nothing OrElse dr.Length = 0 Then
                m_AtLeastOneSettingMissingWhenLoading = True
                Return objDefault
            End If

            If dr(0)("value") Is DBNull.Value Then Return Nothing

            Dim obj As Object = dr(0)("value")
            If TypeOf obj Is String Then
                Return obj.Trim()
            End If
            Return obj

        Catch ex As Exception
            Return objDefault
        End Try
    End Function

    Private Function SaveSettingToDB(ByVal sName As String, ByVal sValue As String,
                                     Optional ByRef sErr As String = "",
                                     Optional ByRef conn As DbConnection = Nothing,
                                     Optional ByRef trans As DbTransaction = Nothing) As Boolean
        ' While m_bWaitToUpdateDB is set, nothing is written and the call reports success.
        If m_bWaitToUpdateDB Then Return True
        Dim bRes As Boolean

        ' "CREATE TABLE settings (updated_at DATETIME, value TEXT NOT NULL, name VARCHAR(255) NOT NULL, PRIMARY KEY(name))"

        Dim sSQL As String = ""


        Dim bLocalConnGiven As Boolean
        bRes = False

        Dim cmdIn As DbCommand
        Dim nRes As Integer
        ' The lock serializes use of the cached insert and update commands, whose parameter values
        ' are overwritten on every call.
        SyncLock objSettingsSyncLockVariable
            Try
                ' Starts True so that Finally closes and disposes only a connection this method
                ' opened itself. A connection passed in by the caller stays open.
                bLocalConnGiven = True
                If (conn Is Nothing) Then
                    ' must create connection ...
                    bLocalConnGiven = False
                    conn = m_db.CreateDbConnection(sErr)
                    conn.Open()
                End If
                Dim param2 As DbParameter = m_db.NewDbParameter("name", DbType.String, sName)
                Dim paramsDel As New List(Of System.Data.Common.DbParameter)
                paramsDel.Add(param2)
                ' The row count picks insert (0) or update (more than 0). A negative count from
                ' the helper returns False, and Finally still runs.
                nRes = m_db.ExecuteScalarQuery("SELECT COUNT(*) FROM settings WHERE name=@name", paramsDel, "", conn, trans, sErr)
                If (nRes < 0) Then
                    Return False
                End If
                If nRes = 0 Then
                    ' insert command ...
                    sSQL = "INSERT INTO settings (updated_at,value,name) VALUES (@now_dt,@setting_value,@setting_name)"
                    ' Each command is built once and then reused. SQL_NOW returns this text
                    ' unchanged because it contains no NOW() token. Prepare is skipped for
                    ' SqlConnection.
                    If (m_settingsInsertCmd Is Nothing) Then
                        Dim paramValue As DbParameter = m_db.NewDbParameter("setting_value", DbType.String, Nothing)
                        Dim paramName As DbParameter = m_db.NewDbParameter("setting_name", DbType.String, Nothing)
                        sSQL = SQL_NOW(sSQL, conn)
                        m_settingsInsertCmd = m_db.NewDbCommand(sSQL, conn)
                        m_settingsInsertCmd.Parameters.Add(m_db.NewDbParameter("now_dt", DbType.DateTime2, Nothing))
                        m_settingsInsertCmd.Parameters.Add(paramValue)
                        m_settingsInsertCmd.Parameters.Add(paramName)
                        If (trans IsNot Nothing) Then
                            m_settingsInsertCmd.Transaction = trans
                        End If
                        If (TypeOf conn Is SqlClient.SqlConnection) = False Then
                            m_settingsInsertCmd.Prepare()
                        End If
                    End If
                    cmdIn = m_settingsInsertCmd

                ElseIf nRes > 0 Then
                    ' update command ...
                    sSQL = "UPDATE settings SET updated_at=@now_dt, value=@setting_value WHERE name=@setting_name "
                    If (m_settingsUpdateCmd Is Nothing) Then
                        Dim paramValue As DbParameter = m_db.NewDbParameter("setting_value", DbType.String, Nothing)
                        Dim paramName As DbParameter = m_db.NewDbParameter("setting_name", DbType.String, Nothing)
                        sSQL = SQL_NOW(sSQL, conn)
                        m_settingsUpdateCmd = m_db.NewDbCommand(sSQL, conn)
                        m_settingsUpdateCmd.Parameters.Add(m_db.NewDbParameter("now_dt", DbType.DateTime2, Nothing))
                        m_settingsUpdateCmd.Parameters.Add(paramValue)
                        m_settingsUpdateCmd.Parameters.Add(paramName)
                        If (trans IsNot Nothing) Then
                            m_settingsUpdateCmd.Transaction = trans
                        End If
                        If (TypeOf conn Is SqlClient.SqlConnection) = False Then
                            m_settingsUpdateCmd.Prepare()
                        End If
                    End If
                    cmdIn = m_settingsUpdateCmd
                End If

                ' Parameters are set by position, so they rely on the order they were added above:
                ' now_dt, setting_value, setting_name.
                cmdIn.Parameters(0).Value = UtcNowForDBInsert()

                cmdIn.Parameters.Item(1).DbType = DbType.String
                cmdIn.Parameters.Item(1).Value = sValue

                cmdIn.Parameters.Item(2).DbType = DbType.AnsiStringFixedLength
                cmdIn.Parameters.Item(2).Value = sName

                ' Connection and transaction are reassigned on every call because the cached
                ' command may have been built for another connection. With no transaction given,
                ' any earlier one is cleared.
                cmdIn.Connection = conn
                If trans IsNot Nothing Then
                    cmdIn.Transaction = trans
                Else
                    cmdIn.Transaction = Nothing
                End If
                nRes = cmdIn.ExecuteNonQuery()
                ' Success requires at least one affected row.
                bRes = nRes > 0

            Catch ex As Exception
                ' Errors are returned through sErr instead of being thrown.
                sErr = "Failed to change setting: " + ex.Message
                bRes = False

            Finally
                If (Not bLocalConnGiven) Then
                    ' close local connection ...
                    conn.Close()
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try
        End SyncLock
        Return bRes
    End Function

    ''' <summary>
    ''' Non-empty SQL without NOW() comes back untouched, and empty input returns just the timestamp
    ''' expression. The connection's actual type overrides g_iConnType.
    ''' </summary>
    Private Function SQL_NOW(ByVal sSQL As String, ByVal conn As DbConnection) As String
        Dim sNow As String = ""

        If String.IsNullOrEmpty(sSQL) = False AndAlso sSQL.Contains("NOW()") = False Then
            Return sSQL
        End If

        Dim iDBType As DB_TYPES = g_iConnType
        If (conn IsNot Nothing) Then
            If (TypeOf conn Is SqlClient.SqlConnection) Then
                iDBType = DB_TYPES.SQLSERVER
            ElseIf (TypeOf conn Is SQLite.SQLiteConnection) Then
                iDBType = DB_TYPES.SQLITE
            End If
        End If

        Select Case iDBType
            Case DB_TYPES.MYSQL
                sNow = "UTC_TIMESTAMP()"

            Case DB_TYPES.SQLSERVER
                Dim dtNow As DateTime = DateTime.UtcNow
                ' The time is taken on the client, not the server. FFF drops trailing zeros, so
                ' 14:05:09.120 is written as 14:05:09.12.
                sNow = "'" + Format(dtNow, "yyyy-MM-dd HH:mm:ss.FFF") + "'"

            Case DB_TYPES.SQLITE
                ' %f gives seconds with milliseconds, and RTRIM strips trailing '0' characters.
                ' For example, 09.120 becomes 09.12.
                sNow = "RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')"

            ' Any database type other than the three above makes the caller's save fail with this
            ' message.
            Case Else
                Throw New Exception("Unsupported Database Type: " & CInt(iDBType))

        End Select

        If String.IsNullOrEmpty(sSQL) Then Return sNow
        Return sSQL.Replace("NOW()", sNow)
    End Function

    Public Function BuildDefaultHTTPString() As String
        ' With SSL enabled, the SSL port is used. Both forms end in a slash.
        If m_SettingsVariables.SSLEnabled Then
            Return "https://" + m_SettingsVariables.ServerHostName + ":" + CStr(m_SettingsVariables.XPressEntryServerSSLPort) + "/"
        End If
        Return "http://" + m_SettingsVariables.ServerHostName + ":" + CStr(m_SettingsVariables.XPressEntryServerPort) + "/"
    End Function

End Class
