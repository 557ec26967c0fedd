' Compares a handheld SQLite database file with the server database and reports every finding
' through the shared CompareEvent. RunCheckDatabase stores the file name and cancel flag in shared
' fields, then starts a worker thread running RunCheckDatabaseThread, which reads them.
' CancelCheckDatabase sets the flag, which the thread polls before each table and each server row.
' The thread builds one sorted table list from two sets of create statements, then makes three
' passes over it: row counts, version stamps, and field-by-field row comparison. Events are raised
' on that worker thread, so UI handlers must marshal to their own thread.
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports XPressEntry

Public Class cHandheldDatabaseCompare

    Public Shared Event ComparisonCancelled()
    Public Shared Event ComparisonFinished()

    ''' <summary>
    ''' sType names the check (Count, Version, Data or Error). In Count events sHandheld and sServer
    ''' carry the two counts. In Data summary events they carry "Good:n" and "Errors:n".
    ''' </summary>
    Public Shared Event CompareEvent(sType As String, sHandheld As String, sServer As String, sResult As String, r As COMPARE_RESULT)

    ''' <summary>
    ''' A Visual Basic event can only be raised inside its declaring class, so this shared wrapper
    ''' lets other code report results through CompareEvent.
    ''' </summary>
    Public Shared Sub RaiseCompareEvent(sType As String, sHandheld As String, sServer As String, sResult As String, r As COMPARE_RESULT)
        RaiseEvent CompareEvent(sType, sHandheld, sServer, sResult, r)
    End Sub

    Public Enum COMPARE_RESULT
        GOOD
        WARN
        BAD
    End Enum

#Region "Check database"

    ''' <summary>
    ''' Holds the file name between RunCheckDatabase and the worker thread, which copies it into a
    ''' local as its first step.
    ''' </summary>
    Private Shared m_sFilename As String = ""

    Private Shared m_bCancelCheck As Boolean = False

    Public Shared Sub CancelCheckDatabase()
        m_bCancelCheck = True
    End Sub

    Private Shared m_tRunningThread As System.Threading.Thread = Nothing

    ''' <summary>
    ''' The flag is cleared before the thread starts, so a cancel left over from an earlier run does
    ''' not stop the new one.
    ''' </summary>
    Public Shared Sub RunCheckDatabase(sFilename As String)
        m_bCancelCheck = False
        m_sFilename = sFilename
        m_tRunningThread = New System.Threading.Thread(AddressOf RunCheckDatabaseThread)
        m_tRunningThread.Name = "RunCheckDatabaseThread"
        m_tRunningThread.Start()
    End Sub

    ''' <summary>
    ''' Returns False when the file is missing or on cancel, and True once the passes end, even when
    ''' tables were reported BAD. When started by RunCheckDatabase the Boolean is discarded, so the
    ''' outcome reaches callers only through events.
    ''' </summary>
    Public Shared Function RunCheckDatabaseThread() As Boolean
        Dim sFilename As String = m_sFilename
        ' A missing file gets the same message as an empty name. Neither early return raises
        ' ComparisonFinished.
        If String.IsNullOrEmpty(sFilename) Then
            RaiseCompareEvent("Error", "", "", "Must specify a file", COMPARE_RESULT.BAD)
            Return False
        End If
        If System.IO.File.Exists(sFilename) = False Then
            RaiseCompareEvent("Error", "", "", "Must specify a file", COMPARE_RESULT.BAD)
            Return False
        End If

        Dim lTables As New List(Of String)
        Dim hStatements As Hashtable = GenerateXPEHandheldDatabaseTablesSQL()
        Dim hStatements_Server As Hashtable = modEntryFreedomSharedSQLStatements.GetCreateUsersBadgesStatements

        ' The eight excluded names are skipped in both loops, so none of them is compared even if
        ' only one statement set has it.
        For Each sTable As String In hStatements_Server.Keys
            If sTable = "activity_log" Then Continue For
            If sTable = "activity_queue" Then Continue For
            If sTable = "catalog_items" Then Continue For
            If sTable = "projects" Then Continue For
            If sTable = "items" Then Continue For
            If sTable = "bio_engines" Then Continue For
            If sTable = "freedom_queue" Then Continue For
            If sTable = "versions" Then Continue For
            lTables.Add(sTable)
        Next
        ' A table named in both statement sets is added once.
        For Each sTable As String In hStatements.Keys
            If lTables.Contains(sTable) Then Continue For
            If sTable = "activity_log" Then Continue For
            If sTable = "activity_queue" Then Continue For
            If sTable = "catalog_items" Then Continue For
            If sTable = "projects" Then Continue For
            If sTable = "items" Then Continue For
            If sTable = "bio_engines" Then Continue For
            If sTable = "freedom_queue" Then Continue For
            If sTable = "versions" Then Continue For
            lTables.Add(sTable)
        Next
        ' Sorting makes all three passes report tables in alphabetical order.
        lTables.Sort()

        Dim sConn_Handheld As String = "Data Source=" & sFilename
        Dim sConn_Server As String = g_sConn

        Dim sSQL_Count_Handheld As String = ""
        Dim sSQL_Count_Server As String = ""
        ' The soft-delete filter applies only to server queries, and the handheld count is
        ' unfiltered. For example, 10 server rows with 2 deleted are compared against the
        ' handheld's full count of 8.
        Dim sSQL_NoDelete As String = " WHERE deleted_at IS NULL"
        Using oConn_HH As DbConnection = NewDBConnection(sConn_Handheld)
            Using oConn_Server As DbConnection = NewDBConnection(sConn_Server)
                Try
                    oConn_HH.Open()
                    oConn_Server.Open()

                    'First Counts
                    For Each sTable In lTables
                        If m_bCancelCheck Then
                            RaiseEvent ComparisonCancelled()
                            Return False
                        End If

                        ' Table names are taken from the statement keys and concatenated straight
                        ' into the SQL.
                        Dim sSQL_Count As String = "SELECT COUNT(id) from " & sTable
                        Dim sSQL_Count_Srv As String = sSQL_Count
                        Dim sSQL_Where_Srv As String = sSQL_NoDelete

                        ' Only the server count reads user_occupancy; the handheld count
                        ' reads users_last_zone.
                        If sTable = "users_last_zone" Then
                            sSQL_Count_Srv = "SELECT COUNT(id) from user_occupancy "
                        ElseIf sTable = "users" AndAlso g_Settings.SyncUsersWithoutBadges = False Then
                            sSQL_Where_Srv &= " AND ((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"
                        End If

                        ' A negative result counts as a failed query. The second argument is the
                        ' text appended to the error report, which is why each error line below
                        ' uses the variable passed to that query.
                        Dim i1 As Integer = ExecuteScalarQuery(sSQL_Count_Srv & sSQL_Where_Srv, sSQL_Count_Handheld, oConn_Server)
                        Dim i As Integer = ExecuteScalarQuery(sSQL_Count, sSQL_Count_Server, oConn_HH)
                        If i1 < 0 Then
                            RaiseCompareEvent("Count", "", "", "SQL ERROR on Count of " & sTable & " " & sSQL_Count_Handheld, COMPARE_RESULT.BAD)
                            Continue For
                        End If
                        If i < 0 Then
                            RaiseCompareEvent("Count", "", "", "SQL ERROR on Count of " & sTable & " " & sSQL_Count_Server, COMPARE_RESULT.BAD)
                            Continue For
                        End If
                        Dim sLabelName As String = sTable
                        ' For example, 120 handheld rows against 118 server rows is reported BAD
                        ' with 120 as the handheld value and 118 as the server value.
                        If i1 = i Then
                            RaiseCompareEvent("Count", i, i1, sLabelName, COMPARE_RESULT.GOOD)
                        Else
                            RaiseCompareEvent("Count", i, i1, sLabelName, COMPARE_RESULT.BAD)
                        End If
                    Next

                    'Next - Versions
                    Dim sVersion_ServerUsers As String = ""
                    Dim sVersion_HHUsers As String = ""
                    For Each sTable In lTables
                        If m_bCancelCheck Then
                            RaiseEvent ComparisonCancelled()
                            Return False
                        End If

                        ' Both values are cleared per table, so an error event never shows values
                        ' left over from the previous table.
                        sVersion_HHUsers = ""
                        sVersion_ServerUsers = ""
                        Try
                            Dim sField As String = "updated_at"
                            Dim stable2check As String = sTable
                            Dim sWhere As String = " WHERE deleted_at IS NULL"
                            If sTable = "users_last_zone" Then
                                sField = "updated_at"
                                stable2check = "user_occupancy"
                            ElseIf sTable = "users" Then
                                If g_Settings.SyncUsersWithoutBadges = False Then
                                    ' Server users with no badge are left out of the version and
                                    ' row passes. The count pass uses the same filter.
                                    sWhere &= " AND ((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"
                                End If
                            End If
                            ' The server version is what GetLastUpdatedSingle returns for
                            ' updated_at under the same filters as the count. The epoch value is
                            ' mapped to empty so it can match a table with no handheld versions
                            ' entry.
                            sVersion_ServerUsers = GetLastUpdatedSingle(stable2check, sField, oConn_Server, Nothing, sWhere)
                            If sVersion_ServerUsers = "1970-01-01 00:00:00" Then sVersion_ServerUsers = ""
                            ' The handheld version is the version column of the versions row named
                            ' after the table. The comparison ignores case and surrounding spaces.
                            sVersion_HHUsers = GetFieldFromDB("versions", "name='" & sTable & "'", "", "version", "", oConn_HH)
                            If sVersion_ServerUsers.Trim.ToUpper = sVersion_HHUsers.Trim.ToUpper Then
                                RaiseCompareEvent("Version", sVersion_HHUsers, sVersion_ServerUsers, sTable, COMPARE_RESULT.GOOD)
                            Else
                                RaiseCompareEvent("Version", sVersion_HHUsers, sVersion_ServerUsers, sTable, COMPARE_RESULT.BAD)
                            End If
                        Catch ex As Exception
                            RaiseCompareEvent("Error", sVersion_HHUsers, sVersion_ServerUsers, "SQL ERROR on " & sTable & " " & ex.Message, COMPARE_RESULT.BAD)
                            Continue For
                        End Try
                    Next

                    'Next - Each Row
                    For Each sTable In lTables
                        If m_bCancelCheck Then
                            RaiseEvent ComparisonCancelled()
                            Return False
                        End If

                        Try
                            Dim iErrorCount As Integer = 0

                            Dim sSelectColumns As String = "*"
                            Dim stable2check As String = sTable
                            Dim sWhere As String = " WHERE deleted_at IS NULL"
                            If sTable = "users_last_zone" Then
                                stable2check = "user_occupancy"
                                ' The aliases rename user_occupancy columns to the handheld's
                                ' names, for example current_zone_id to zone_id, so the field
                                ' comparison below matches by name.
                                sSelectColumns = "id, current_zone_id as zone_id, current_zone_timestamp, last_seen_reader_id, last_seen_timestamp "
                            ElseIf sTable = "users" Then
                                If g_Settings.SyncUsersWithoutBadges = False Then
                                    sWhere &= " AND ((SELECT badges.id from badges where badges.user_id = users.id LIMIT 1) IS NOT NULL)"
                                End If
                            End If
                            ' Both field lists are read under sTable's name. Only fields found in
                            ' both are compared.
                            Dim lTableFields As List(Of String) = Ralvaria.DatabaseSync.GetTableFieldsList(sTable, oConn_HH)
                            Dim lTableFields_Server As List(Of String) = Ralvaria.DatabaseSync.GetTableFieldsList(sTable, oConn_Server)
                            Dim lChangedFields As New List(Of String)

                            ' Every handheld row is loaded into memory, keyed by id. A duplicate
                            ' id makes Hashtable.Add throw, which the per-table catch reports.
                            Dim hData As New Hashtable
                            Using dtHH As DataTable = GetDataTableBySQL("SELECT * FROM " & sTable, oConn_HH)
                                For Each dr As DataRow In dtHH.Rows
                                    hData.Add(NullToLong(dr("id")), dr)
                                Next
                            End Using

                            ' s counts server rows already processed and feeds the Good/Errors
                            ' figures.
                            Dim s = 0

                            For Each dr As DataRow In GetDataRowsBySQL("SELECT " & sSelectColumns & " FROM " & stable2check & sWhere, oConn_Server, Nothing)
                                If m_bCancelCheck Then
                                    RaiseEvent ComparisonCancelled()
                                    Return False
                                End If

                                Dim lrow As Long = NullToLong(dr("id"))
                                Dim drHH As DataRow = Nothing
                                ' A Hashtable lookup of an absent key returns Nothing. Rows with
                                ' an id of zero or less skip the lookup and are counted as missing
                                ' on the handheld.
                                If lrow > 0 Then drHH = hData(lrow)
                                If drHH Is Nothing Then
                                    iErrorCount += 1
                                    ' Subtraction binds tighter than &, so s=5 with iErrorCount=1
                                    ' gives "Good:4".
                                    RaiseCompareEvent("Data", "Good:" & s - iErrorCount, "Errors:" & iErrorCount, sTable & " HH Row not found for id: " & lrow, COMPARE_RESULT.BAD)
                                Else
                                    Dim bDifferent As Boolean = False
                                    Dim sFields As String = ""
                                    For Each sField In lTableFields
                                        If lTableFields_Server.Contains(sField) = False Then Continue For
                                        Dim shh As String = NullToString(drHH(sField))
                                        Dim ssv As String = NullToString(dr(sField))
                                        ' Server values lose double quotes and handheld semicolons
                                        ' become commas before comparing. Handheld "a;b" therefore
                                        ' matches server "a,b", and server "x" in quotes matches
                                        ' x.
                                        ssv = ssv.Replace(ControlChars.Quote, "")
                                        If shh.Replace(";", ",") <> ssv Then
                                            bDifferent = True
                                            sFields &= sField & ","
                                        End If
                                    Next
                                    If bDifferent Then
                                        sFields = sFields.TrimEnd(",")
                                        iErrorCount += 1
                                        ' Both full rows are sent as JSON so the differing values
                                        ' can be inspected beside the field list.
                                        Dim sHHJson As String = ConvertDataRowToJSONString(BuildHeaderString(drHH.Table), drHH)
                                        Dim sServerJson As String = ConvertDataRowToJSONString(BuildHeaderString(dr.Table), dr)
                                        RaiseCompareEvent("Data", sHHJson, sServerJson, sTable & " Data Not Matching in Fields:" & sFields, COMPARE_RESULT.BAD)
                                    End If
                                End If
                                ' The table is abandoned once its 21st mismatch or missing row is
                                ' counted. The summary below still reports the rows seen so far.
                                If iErrorCount > 20 Then Exit For
                                ' A GOOD progress line is emitted each time the counter reaches
                                ' 1000, 2000 and so on.
                                If s Mod 1000 = 0 And s > 0 Then RaiseCompareEvent("Data", "Good:" & s - iErrorCount, "Errors:" & iErrorCount, sTable, COMPARE_RESULT.GOOD)
                                s += 1
                            Next
                            ' Only server rows are iterated, so handheld rows absent from the
                            ' server show up only in the count pass.
                            If iErrorCount = 0 Then
                                RaiseCompareEvent("Data", "Good:" & s - iErrorCount, "Errors:" & iErrorCount, sTable, COMPARE_RESULT.GOOD)
                            Else
                                RaiseCompareEvent("Data", "Good:" & s - iErrorCount, "Errors:" & iErrorCount, sTable, COMPARE_RESULT.BAD)
                            End If
                        Catch ex As Exception
                            RaiseCompareEvent("Data", "", "", "Error with table : " & sTable & " " & GetExceptionText(ex), COMPARE_RESULT.BAD)
                            Continue For
                        End Try
                    Next

                Catch ex As Exception
                    RaiseCompareEvent("Error", "", "", "Error in Comparison: " & GetExceptionText(ex), COMPARE_RESULT.BAD)
                Finally
                    If oConn_Server.State = ConnectionState.Open Then oConn_Server.Close()
                    If oConn_HH.State = ConnectionState.Open Then oConn_HH.Close()
                End Try
            End Using
        End Using

        ' Reached after normal completion or a top-level error, never after a cancel return.
        RaiseEvent ComparisonFinished()

        Return True
    End Function

#End Region

End Class
