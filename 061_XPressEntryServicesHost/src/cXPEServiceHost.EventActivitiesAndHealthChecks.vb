' Builds and runs SQL reports over access activity for the service host's XPressEntry interfaces.
' The event activity query lists badge reads with user, reader and zone names, and it picks SQLite
' or SQL Server syntax from g_iConnType. The health check query turns each chosen form field into
' its own column per badge activity and then keeps only rows that answered at least one of them.
' The public interface method passes its arguments unchanged to the private query, and the
' callback only writes a log entry.
Imports System.Data.Common
Imports System.Security.Permissions
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements XPressEntry.IXPressEntryCommonAPI


    ''' <summary>
    ''' Returns activities newest first, with soft-deleted activities left out. Users, zones and
    ''' readers are left-joined, so an activity with a missing or deleted user, reader or zone is
    ''' still listed.
    ''' </summary>
    Private Function GetEventActivities(iEventID As Integer, lstActivities As List(Of Integer), ByRef sErr As String) As DataTable
        Dim sWhere As String = ""
        ' An explicit ID list is used only when iEventID is -1 and the list has items. Otherwise
        ' the event filter applies, so -1 with an empty list becomes "event_id=-1".
        If iEventID = -1 AndAlso lstActivities IsNot Nothing AndAlso lstActivities.Count > 0 Then
            Dim sIDCommas As String = ""
            For Each iActID As Integer In lstActivities
                sIDCommas = sIDCommas & CStr(iActID) & ","
            Next
            ' For IDs {3,7} the loop builds "3,7," and trimming gives "event_activities.id IN
            ' (3,7)".
            sIDCommas = sIDCommas.TrimEnd(","c)
            sWhere = " event_activities.id IN (" & sIDCommas & ") "

        Else
            sWhere = " event_id=" & iEventID
        End If


        Dim sSQL As String = ""
        If g_iConnType = DB_TYPES.SQLITE Then
            ' SQLite keeps timestamp as text, so strftime with 'localtime' turns it into a local
            ' "MM-dd-yyyy HH:mm:ss" string. Unmatched users are shown as "Unknown (badge_no)".
            sSQL = "SELECT event_activities.id,valid as Allowed, CASE WHEN users.id IS NULL or users.id = -1 THEN 'Unknown (' || badge_no || ')' ELSE user_name END as Name, users.employee_no as [Employee #], " & _
                            " CASE WHEN invalid_reason = 'DENY' and users.id IS NULL THEN 'Not Found' ELSE invalid_reason END As [Access Status], strftime('%m-%d-%Y %H:%M:%S',timestamp, 'localtime') as Time, CASE WHEN readers.id IS NOT NULL THEN readers.name ELSE '' END as Reader, CASE WHEN zones.id IS NOT NULL THEN zones.name ELSE '' END as Zone  " & _
                            " FROM event_activities LEFT JOIN users on users.id = event_activities.user_id AND users.deleted_at IS NULL LEFT JOIN zones on zones.id =event_activities.zone_id AND zones.deleted_at IS NULL LEFT JOIN readers on readers.id =event_activities.reader_id AND readers.deleted_at IS NULL  " & _
                            " WHERE event_activities.deleted_at IS NULL AND " & sWhere & " ORDER BY timestamp DESC"

        ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
            ' Gives the same columns as the SQLite query, but Time comes from shifting the stored
            ' timestamp to the server's current time zone offset with SWITCHOFFSET.
            sSQL = "SELECT event_activities.id,valid as Allowed, CASE WHEN users.id IS NULL or users.id = -1 THEN 'Unknown (' || badge_no || ')' ELSE user_name END as Name, users.employee_no as [Employee #], " & _
                            " CASE WHEN invalid_reason = 'DENY' and users.id IS NULL THEN 'Not Found' ELSE invalid_reason END As [Access Status], CONVERT(datetime, SWITCHOFFSET(CONVERT(datetimeoffset,timestamp), DATENAME(TzOffset, SYSDATETIMEOFFSET())))  As Time, CASE WHEN readers.id IS NOT NULL THEN readers.name ELSE '' END as Reader, CASE WHEN zones.id IS NOT NULL THEN zones.name ELSE '' END as Zone  " & _
                            " FROM event_activities LEFT JOIN users on users.id = event_activities.user_id AND users.deleted_at IS NULL LEFT JOIN zones on zones.id =event_activities.zone_id AND zones.deleted_at IS NULL LEFT JOIN readers on readers.id =event_activities.reader_id AND readers.deleted_at IS NULL  " & _
                            " WHERE event_activities.deleted_at IS NULL AND " & sWhere & " ORDER BY timestamp DESC"
        End If

        Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        dt.TableName = "event_activities"

        Return dt

    End Function
    Private Function QueryHealthCheckHistory(lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As DateTime, ByVal dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable
        'Get badge_activity for each fieldID selected
        If lstActFormID IsNot Nothing AndAlso lstActFormID.Count > 0 Then
            ' The inner query returns one row per badge activity. The outer wrapper is needed
            ' because the response_value_N aliases can only be filtered from outside the SELECT
            ' that defines them.
            Dim sSQL As String = "SELECT * FROM (" +
                       "select ba.user_id, ba.timestamp, users.last_name, users.first_name, c.name as company_name, r.name as reader_name, "

            For Each iFormID As Integer In lstActFormID
                ' Each form field gets a correlated subquery. For IDs {4,9} this adds the columns
                ' response_value_4 and response_value_9.
                sSQL += "(SELECT value FROM form_field_responses WHERE badge_activity_id = ba.id AND activity_form_field_id = " & iFormID & " ) as response_value_" & iFormID

                If iFormID <> lstActFormID.Last Then
                    sSQL += ","
                End If
            Next
            sSQL += " FROM badge_activities ba 
                     LEFT JOIN users On users.id = ba.user_id
                     LEFT JOIN companies c ON c.id = users.company_id
                     LEFT JOIN readers r ON r.id = ba.reader_id 
                     WHERE (1=1)"

            ' The date range is applied only when both dates are later than 2 Jan 1970. dtFrom is
            ' cut back to local midnight and dtTo is pushed to 23:59:59 local, and both are
            ' converted to UTC before the strict comparison.
            If dtTo > #1/2/1970# And dtFrom > #1/2/1970# Then
                sSQL += " And ba.timestamp > '" & New DateTime(dtFrom.Year, dtFrom.Month, dtFrom.Day).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
                sSQL += " AND ba.timestamp < '" & New DateTime(dtTo.Year, dtTo.Month, dtTo.Day, 23, 59, 59).ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss.FFF") & "'"
            End If
            'each of the overall filters can be added by simply 'AND fieldname=myvalue' to where clause
            If iUserID > 0 Then
                sSQL += " AND ba.user_id = " & iUserID
            End If

            If iCompanyID > 0 Then
                sSQL += " AND users.company_id= " & iCompanyID
            End If

            If iReaderID > 0 Then
                sSQL += " AND ba.reader_id= " & iReaderID
            End If

            If bAccessGrantedOnly Then
                sSQL += " AND ba.entry_granted <> 0 "
            End If

            ' Companies, readers and users are left-joined, so a NULL deleted_at also passes when
            ' no row matched. Only rows whose linked record is soft-deleted are dropped.
            If bShowDeleted = False Then
                sSQL += " AND c.deleted_at IS NULL AND r.deleted_at IS NULL AND users.deleted_at IS NULL"
            End If


            sSQL += ") as test WHERE ("

            ' Builds "response_value_4 IS NOT NULL OR response_value_9 IS NOT NULL", so activities
            ' with none of the chosen fields answered are left out.
            For Each iFormID As Integer In lstActFormID
                sSQL += "response_value_" & iFormID & " IS NOT NULL"

                If iFormID <> lstActFormID.Last Then
                    sSQL += " OR "
                End If
            Next

            sSQL += ") "

            sSQL += " Order By timestamp DESC"

            Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            dt.TableName = "health_check_history"

            Return dt
        Else
            ' A null or empty field list runs no query and returns Nothing, with this message in
            ' sErr.
            sErr = "There are no fields to display"
        End If

        Return Nothing
    End Function

    Public Function GetHealthCheckHistory(lstActFormID As List(Of Integer), ByRef sErr As String, ByVal dtTo As DateTime, ByVal dtFrom As DateTime, Optional iUserID As Integer = -1, Optional iCompanyID As Integer = -1, Optional iReaderID As Integer = -1, Optional bAccessGrantedOnly As Boolean = False, Optional bShowDeleted As Boolean = False) As DataTable Implements XPressEntry.IXPressEntryCommonAPI.GetHealthCheckHistory
        Return QueryHealthCheckHistory(lstActFormID, sErr, dtTo, dtFrom, iUserID, iCompanyID, iReaderID, bAccessGrantedOnly, bShowDeleted)

    End Function


    ''' <summary>
    ''' This callback only logs the notification and does nothing else with it.
    ''' </summary>
    Public Sub NewHealthCheckActivity() Implements XPressEntry.IXPressEntryAPICallbacks.NewHealthCheckActivity
        WriteLog("NewHealthCheckActivity", LOG_TYPE.INFORMATION, LOG_SOURCE.Service)

    End Sub
End Class
