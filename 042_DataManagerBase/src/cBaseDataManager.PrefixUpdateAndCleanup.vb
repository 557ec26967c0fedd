' Renames the prefix of external ids across the list tables, and deletes old externally sourced
' badge activities. UpdateDataManagerPrefix builds LIKE filters from the old prefix, or, when
' there is no old prefix, exclusion filters from other data managers' prefixes. It then runs one
' UPDATE per table inside a single transaction, commits only if every statement succeeded, and
' reports the outcome through UpdatePrefixResult. ClearExternalBadgeActivities turns an interval
' code into a UTC cutoff and deletes older rows, optionally only for one prefix. Both bind text
' through AddTextParameter.
Imports System.Data.Common
Imports System.Windows.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.MessageQueue

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

    ''' <summary>
    ''' Carries the outcome back to the caller: bRet is True only after every table update
    ''' committed, and sErr holds the reason otherwise.
    ''' </summary>
    Public Class UpdatePrefixResult
        Public Property bRet As Boolean = False
        Public Property sErr As String = ""
    End Class

    Public Shared Async Function UpdateDataManagerPrefix(sOldPrefix As String, sNewPrefix As String, db As cDb, Optional msgForm As Form = Nothing, Optional cancelToken As System.Threading.CancellationTokenSource = Nothing, Optional lstDMs As List(Of Hashtable) = Nothing) As Task(Of UpdatePrefixResult)
        Dim bSuccess As Boolean = False
        Dim x = New UpdatePrefixResult()
        Dim bShowProgress As Boolean = (msgForm IsNot Nothing)
        Dim msgCtl As Control = Nothing
        ' Identical prefixes return at once with bRet False, before any form update or connection.
        If sOldPrefix = sNewPrefix Then
            x.sErr = "Prefixes are identical"
            Return x
        End If
        If bShowProgress Then
            ' Progress text goes to the first control named lblMsg found anywhere in the form's
            ' control tree.
            msgCtl = msgForm.Controls.Find("lblMsg", True)(0)
            msgForm.Invalidate()
            msgForm.Refresh()
        End If
        ' The backslash escapes the underscore, which LIKE would otherwise treat as a
        ' one-character wildcard, so "AB" gives "AB\_%", matching "AB_12" but not "ABC12".
        Dim oldPattern As String = sOldPrefix & "\_%"
        Dim basSQL As String = " WHERE external_id IS NOT NULL "
        If Not String.IsNullOrEmpty(sOldPrefix) Then basSQL &= " AND external_id LIKE @oldPattern ESCAPE '\'"
        ' This runs after the pattern is built, so the pattern stays "AB\_%" while the update
        ' removes "AB_" whole: "AB_12" becomes "12", not "_12".
        If sNewPrefix = "" Then sOldPrefix &= "_"

        Dim excludePatterns As New List(Of String)
        Dim whereSQL As String = "WHERE external_id IS NOT NULL AND external_id != ''"
        ' When adding a prefix to unprefixed ids, ids that already start with another data
        ' manager's prefix and underscore are left out, so they do not get a second prefix. Each
        ' pattern gets a numbered name (@exclude0, @exclude1, ...), which the loop further down
        ' binds in the same order.
        If sOldPrefix = "" And lstDMs IsNot Nothing Then
            For Each result In lstDMs
                ' An entry with an empty id_prefix adds no filter.
                If result("id_prefix") <> "" Then
                    whereSQL &= " AND external_id NOT LIKE @exclude" & excludePatterns.Count & " ESCAPE '\'"
                    excludePatterns.Add(CStr(result("id_prefix")) & "\_%")
                End If
            Next
        End If

        Try
            Using conn As DbConnection = db.CreateDbConnection("")
                Dim openTask As Task
                If cancelToken IsNot Nothing Then
                    openTask = conn.OpenAsync(cancelToken.Token)
                Else
                    openTask = conn.OpenAsync()
                End If
                Await openTask

                If openTask.Exception IsNot Nothing Then
                    x.sErr = "Error opening connection: " & GetExceptionText(openTask.Exception, 25)
                    Return x
                End If
                ' One transaction spans all tables, so a failure on any table rolls back the
                ' tables already updated.
                Dim trans = conn.BeginTransaction()
                Dim cmd = conn.CreateCommand()
                cmd.Transaction = trans
                ' Every parameter is bound once on the shared command; each table's statement
                ' reuses the same command with new text.
                AddTextParameter(cmd, "@oldPrefix", sOldPrefix)
                AddTextParameter(cmd, "@newPrefix", sNewPrefix)
                AddTextParameter(cmd, "@newPrefixSep", sNewPrefix & "_")
                AddTextParameter(cmd, "@oldPattern", oldPattern)
                For i As Integer = 0 To excludePatterns.Count - 1
                    AddTextParameter(cmd, "@exclude" & i, excludePatterns(i))
                Next
                Dim res As Integer
                Try
                    ' Enum names double as table names, except ACTIVITIES, and USERS_LAST_ZONE
                    ' and ALL are skipped, as are the lists after VALIDATION_MESSAGES (NONE, SOFTWARE_EVENTS, ...: no tables).
                    For Each list As Int32 In [Enum].GetValues(GetType(LISTS))
                        ' The enum name becomes the table name; only ACTIVITIES is mapped to a
                        ' different table.
                        Dim sTable As String = CType(list, LISTS).ToString
                        If list = LISTS.ACTIVITIES Then sTable = "badge_activities"
                        If CType(list, LISTS) = LISTS.USERS_LAST_ZONE OrElse CType(list, LISTS) = LISTS.ALL OrElse list > LISTS.VALIDATION_MESSAGES Then Continue For
                        Dim sql As String
                        If sOldPrefix = "" Then
                            ' Example with new prefix "HR": "12" becomes "HR_12"; ids matching an
                            ' exclude pattern are left unchanged.
                            sql = "UPDATE " & sTable & " SET external_id=CONCAT(@newPrefixSep, external_id) " & whereSQL
                        Else
                            ' Only the leading old prefix is swapped ("AB_12" gives "HR_12"); 255 is the column's width.
                            sql = "UPDATE " & sTable & " SET external_id=CONCAT(@newPrefix, SUBSTRING(external_id, " & (sOldPrefix.Length + 1) & ", 255)) " & basSQL
                        End If
                        If bShowProgress AndAlso msgCtl IsNot Nothing Then msgCtl.Text = "Updating " & sTable & "..."
                        cmd.CommandText = sql
                        Dim execTask As Task(Of Integer)
                        If cancelToken IsNot Nothing Then
                            execTask = cmd.ExecuteNonQueryAsync(cancelToken.Token)
                        Else
                            execTask = cmd.ExecuteNonQueryAsync()
                        End If
                        Await execTask
                        res = execTask.Result
                        If execTask.Exception IsNot Nothing Then Throw execTask.Exception
                        ' ExecuteNonQuery returns the rows affected, so a table with no matching
                        ' ids (0) still counts as success. A negative count stops the loop, and
                        ' the Finally block rolls back.
                        bSuccess = res >= 0
                        If Not bSuccess Then Exit For
                    Next
                Catch ex As Exception
                    ' Marking failure here makes the Finally block roll back. The rethrow then
                    ' reaches the outer handler, which sets sErr again from the same exception.
                    bSuccess = False
                    x.sErr = GetExceptionText(ex, 25)
                    Throw ex
                Finally
                    If bSuccess Then
                        trans.Commit()
                    Else
                        trans.Rollback()
                    End If
                    trans.Dispose()
                    trans = Nothing
                    conn.Close()
                End Try
            End Using
            x.bRet = bSuccess
        Catch ex As TaskCanceledException
            ' A cancelled open or update ends here, and the result carries a fixed message instead
            ' of exception text.
            x.sErr = "Operation cancelled"
            x.bRet = False
        Catch ex As Exception
            x.bRet = False
            x.sErr = GetExceptionText(ex, 25)
        End Try
        Return x
    End Function

    Private Shared Sub AddTextParameter(cmd As DbCommand, name As String, value As String)
        Dim prm As DbParameter = cmd.CreateParameter()
        prm.ParameterName = name
        ' Nothing is bound as an empty string rather than a database null.
        prm.Value = If(value, "")
        cmd.Parameters.Add(prm)
    End Sub

    Public Delegate Function UpdateExtraUDFs(ByRef sErr As String) As List(Of BaseData)

    'Deletes externally sourced badge activities older than the given interval.
    Public Shared Function ClearExternalBadgeActivities(dmGUID As Guid, m_interval As Integer, db As cDb, sPrefix As String, ByRef sErr As String) As Integer
        ' Holds the deleted row count, which is also the return value; it stays 0 when an error
        ' occurs.
        Dim id As Integer = 0
        Dim conn As DbConnection = Nothing
        Try
            conn = db.CreateDbConnection("")
            conn.Open()

            ' Each case moves the cutoff back from the current UTC time (Quarterly: three months,
            ' HalfYearly: six). An unmatched interval leaves the default Date (year 1), so no
            ' timestamp is older and nothing is deleted.
            Dim changeDate = New Date()
            Select Case m_interval
                Case DM_DeleteActivityInterval.Weekly
                    changeDate = DateAdd(DateInterval.Day, -7, Now().ToUniversalTime)
                Case DM_DeleteActivityInterval.Monthly
                    changeDate = DateAdd(DateInterval.Month, -1, Now().ToUniversalTime)
                Case DM_DeleteActivityInterval.Yearly
                    changeDate = DateAdd(DateInterval.Year, -1, Now().ToUniversalTime)
                Case DM_DeleteActivityInterval.HalfYearly
                    changeDate = DateAdd(DateInterval.Month, -6, Now().ToUniversalTime)
                Case DM_DeleteActivityInterval.Quarterly
                    changeDate = DateAdd(DateInterval.Quarter, -1, Now().ToUniversalTime)
            End Select

            ' The cutoff is written into the SQL as a literal. "FFFFFFF" prints up to seven
            ' fractional digits and drops trailing zeros.
            Dim query = "DELETE FROM badge_activities WHERE external_id Is Not NULL AND external_id <> '' " &
                        "AND timestamp < '" & Format(changeDate, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
            If Not String.IsNullOrEmpty(sPrefix) Then query &= " AND external_id LIKE @prefixPattern ESCAPE '\'"

            Dim cmd As DbCommand = db.NewDbCommand(query, conn)
            ' Uses the same escaping as the prefix update: "AB" binds "AB\_%".
            If Not String.IsNullOrEmpty(sPrefix) Then AddTextParameter(cmd, "@prefixPattern", sPrefix & "\_%")
            ' Allows the delete to run for up to 300 seconds before the command times out.
            cmd.CommandTimeout = 300
            id = cmd.ExecuteNonQuery()

            ' A successful delete of zero rows still sets sErr, so callers see a message even
            ' without an exception.
            If id = 0 Then sErr = "No records deleted"
        Catch ex As Exception
            sErr = "Error in ClearExternalBadgeActivities " & ex.Message
        Finally
            ' The connection is closed and disposed whether or not the open or the delete
            ' succeeded.
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose()
            End If
        End Try
        Return id
    End Function

End Class
