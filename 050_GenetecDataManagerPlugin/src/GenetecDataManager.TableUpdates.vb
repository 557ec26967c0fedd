' Pulls schedules, access points, doors, cardholders and credentials from the Genetec SDK, plus
' door activity, and turns them into BaseData records that are announced through the Raise…
' events. Each update builds a report query from _sdk.ReportManager and runs it synchronously. It
' maps each returned row by the entity Guid in its first column. Where every row mapped, it raises
' removals from GetDeletedRecords before raising updates. m_bDownloadRelatedData is shared by the
' configuration queries, and m_dtLastActivitySync with m_iMinNumHours sets the activity time
' window. Timezones are raised before their intervals are mapped, and readers are updated before
' doors.
Imports System.Collections.Generic
Imports DataManagerBase
Imports RestSharp
Imports System.Threading
Imports System.Security
Imports System.Configuration
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Copied into DownloadAllRelatedData on every entity configuration query built here.
    ''' </summary>
    Private m_bDownloadRelatedData As Boolean

    ''' <summary>
    ''' Activity sync mark in UTC; UpdateOccupancy never queries from earlier than one day ago and
    ''' publishes a new value as "last_activity_sync".
    ''' </summary>
    Private m_dtLastActivitySync As DateTime
    ''' <summary>
    ''' Minimum look-back in hours; the activity query always starts at least this far back, even
    ''' just after a sync.
    ''' </summary>
    Private m_iMinNumHours As Integer

    ''' <summary>
    ''' Returns False only when an exception escapes the whole body. A single schedule that fails to
    ''' map clears bAllWorked instead, which skips deletion detection but still raises whatever did
    ''' map.
    ''' </summary>
    Private Function UpdateTimezonesAndTimezoneIntervals(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        ' Deletion checks need a complete list; if any row failed, the records it would have
        ' produced are absent and would otherwise be treated as removed.
        Dim bAllWorked As Boolean = True

        Dim result As Genetec.Sdk.QueryCompletedEventArgs = Nothing
        Dim lstTimezones As New List(Of BaseData)
        Dim lstTimezoneIntervals As New List(Of BaseData)

        Try
            Dim report = CType(_sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.EntityConfiguration), Genetec.Sdk.Queries.EntityConfigurationQuery)
            report.EntityTypeFilter.Add(Genetec.Sdk.EntityType.Schedule)
            report.DownloadAllRelatedData = m_bDownloadRelatedData

            result = report.Query()

            If result.Success Then
                For Each row As DataRow In result.Data.Rows
                    Try
                        ' Column 0 of each configuration row is the entity Guid, which is resolved
                        ' to the full Schedule entity.
                        Dim schedule = CType(_sdk.GetEntity(CType(row(0), System.Guid)), Genetec.Sdk.Entities.Schedule)
                        Dim Timezone As TimezoneData = GenetecMapTimezone(schedule, sErr)
                        If Timezone IsNot Nothing Then
                            lstTimezones.Add(Timezone)
                        End If
                    Catch ex1 As Exception
                        bAllWorked = False
                        RaiseLoggedEvent("Error : " & GetExceptionText(ex1, 25), LOG_TYPE.ERROR)
                    End Try
                Next
            End If

            ' Both conditions are needed: a failed query or a partly mapped list is not compared
            ' for deletions.
            If bAllWorked AndAlso result.Success Then 'check for deletions before raising update
                Dim lstDeletedTimezones As List(Of BaseData) = GetDeletedRecords("timezones", lstTimezones, True, Nothing)
                If lstDeletedTimezones.Count > 0 Then
                    RaiseTimezonesRemoved(lstDeletedTimezones)
                End If
            End If

            ' With no timezones the interval pass is skipped entirely, so intervals are neither
            ' updated nor checked for deletion.
            If lstTimezones.Count > 0 Then
                RaiseTimezonesUpdated(lstTimezones)

                ' Second pass over the same rows runs after the timezones have been raised, so
                ' each schedule's intervals are built against its timezone's id.
                For Each row As DataRow In result.Data.Rows
                    Try
                        Dim schedule = CType(_sdk.GetEntity(CType(row(0), System.Guid)), Genetec.Sdk.Entities.Schedule)
                        ' Matches on prefix plus schedule Guid, the same external_id form the
                        ' mapped timezones carry; schedules that did not map find nothing and get
                        ' no intervals.
                        Dim Timezone As BaseData = lstTimezones.Find(Function(t As BaseData) t.external_id = GetExternalIDPrefix() & schedule.Guid.ToString)
                        If Timezone IsNot Nothing Then
                            GenetecMapTimezoneInterval(schedule, Timezone.id, lstTimezoneIntervals)
                        End If

                    Catch ex2 As Exception
                        bAllWorked = False
                        RaiseLoggedEvent("Error : " & GetExceptionText(ex2, 25), LOG_TYPE.ERROR)
                    End Try
                Next

                ' bAllWorked here reflects both passes, so a failure in either suppresses interval
                ' deletions.
                If bAllWorked Then 'check for deletions before raising update
                    Dim lstDeletedTimezoneIntervals As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lstTimezoneIntervals, True, Nothing)
                    If lstDeletedTimezoneIntervals.Count > 0 Then
                        RaiseTimezoneIntervalsRemoved(lstDeletedTimezoneIntervals)
                    End If
                End If

                If lstTimezoneIntervals.Count > 0 Then
                    RaiseTimezoneIntervalsUpdated(lstTimezoneIntervals)
                End If
            End If

        Catch ex As Exception
            ' Only an exception outside the per-row handlers makes the method report failure.
            bRet = False
            bAllWorked = False
            RaiseLoggedEvent("Error : " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Readers are updated first and doors only if that succeeded. Any exception turns into a False
    ''' return with no log entry.
    ''' </summary>
    Public Function RunDoorAndReaderUpdate() As Boolean
        Dim bRet As Boolean = True ' default to true becuase if the GenericUpdateGenetecTable worked we want to return true

        Try

            'Update dependant dataset - Readers
            If bRet Then
                ' The mapper goes in the first mapping argument here, while doors pass theirs in
                ' the second, so the two calls are not interchangeable.
                bRet = UpdateGenericGenetecTable(Genetec.Sdk.EntityType.AccessPoint, "readers", AddressOf GenetecMapReader, Nothing, _
                                                 Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved)
            End If

            'Update lowest level dependant dataset - Doors
            If bRet Then
                bRet = UpdateGenericGenetecTable(Genetec.Sdk.EntityType.Door, "doors", Nothing, AddressOf GenetecMapDoor, _
                                                 Nothing, Nothing, Nothing, Nothing, Nothing, AddressOf RaiseDoorsUpdated, AddressOf RaiseDoorsRemoved)
            End If

        Catch ex As Exception
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' A failed, timed-out or empty query is only logged and still returns True. False and sErr
    ''' come only from an exception or from GenetecUpdateUsersFromList.
    ''' </summary>
    Private Function UpdateUsers(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        RaiseLoggedEvent("Start Update Users:  " & Now.ToLongTimeString, LOG_TYPE.DATABASE)

        Try
            ' The custom field service comes from the system configuration entity and is passed
            ' down so user mapping can read custom fields.
            Dim customFieldService As Genetec.Sdk.Entities.CustomFields.ICustomFieldService = CType(_sdk.GetEntity(Genetec.Sdk.Entities.SystemConfiguration.SystemConfigurationGuid), Genetec.Sdk.Entities.SystemConfiguration).CustomFieldService

            Dim report = CType(_sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.EntityConfiguration), Genetec.Sdk.Queries.EntityConfigurationQuery)
            ' Cardholders and credentials come back in one result, and all of their Guids are
            ' handed to GenetecUpdateUsersFromList together.
            report.EntityTypeFilter.Add(Genetec.Sdk.EntityType.Cardholder)
            report.EntityTypeFilter.Add(Genetec.Sdk.EntityType.Credential)
            report.DownloadAllRelatedData = m_bDownloadRelatedData

            RaiseLoggedEvent("Running Query for All Users:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
            Dim result As Genetec.Sdk.QueryCompletedEventArgs = report.Query()
            RaiseLoggedEvent("Query Done for All Users:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

            Dim lstAllUsers As New List(Of Guid)
            If result.Success Then
                If result.Data Is Nothing Then
                    RaiseLoggedEvent("Error Looking Up Users. Result.Data is NULL", LOG_TYPE.ERROR)
                Else
                    For Each row As DataRow In result.Data.Rows
                        lstAllUsers.Add(CType(row(0), Guid))
                    Next

                    bRet = GenetecUpdateUsersFromList(lstAllUsers, customFieldService, True)
                End If
            ElseIf result.TimedOut Then
                RaiseLoggedEvent("Error Looking Up Users. Result Timed out", LOG_TYPE.ERROR)
            Else
                RaiseLoggedEvent("Error Looking Up Users:" & result.Error.ToString & " Severity: " & result.ErrorSeverity.ToString, LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            bRet = False
            sErr = GetExceptionText(ex)
        End Try
        RaiseLoggedEvent("End Update Users:  " & Now.ToLongTimeString, LOG_TYPE.DATABASE)

        Return bRet
    End Function

    ''' <summary>
    ''' The effective start is the later of the sync mark and one day ago, capped at now minus
    ''' m_iMinNumHours. With the mark 3 days old it becomes 24h ago. With the mark 30 minutes old
    ''' and m_iMinNumHours = 2 it becomes 2h ago. The result is True only when the query returned
    ''' data that was processed without an exception.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Dim bRet As Boolean = False
        ' Persisting the clamp means an old mark is moved forward to one day ago.
        If m_dtLastActivitySync < DateTime.UtcNow.AddDays(-1) Then
            m_dtLastActivitySync = DateTime.UtcNow.AddDays(-1)
        End If

        Dim dtStart As DateTime = m_dtLastActivitySync
        Dim dtMinSyncTime As DateTime = DateTime.UtcNow.AddHours(-Me.m_iMinNumHours)

        ' Pulls the start back so recent windows are always re-read; duplicates must be tolerated
        ' downstream.
        If dtStart > dtMinSyncTime Then
            dtStart = dtMinSyncTime
        End If

        RaiseLoggedEvent("Pulling activities since: " & dtStart.ToString, LOG_TYPE.DEBUG)

        Try
            Dim mySysConfig = CType(_sdk.GetEntity(Genetec.Sdk.Entities.SystemConfiguration.SystemConfigurationGuid), Genetec.Sdk.Entities.SystemConfiguration)
            If mySysConfig Is Nothing Then
                RaiseLoggedEvent("System configuration returned as null with GUID: " & Genetec.Sdk.Entities.SystemConfiguration.SystemConfigurationGuid.ToString, LOG_TYPE.ERROR)
                Return False
            End If

            Dim query = CType(_sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.DoorActivity), Genetec.Sdk.Queries.DoorActivityQuery)

            query.SpecifiedStartTime = True
            query.SpecifiedEndTime = True

            'add doors from XPE system to query
            Dim lookupSQL As String = "SELECT external_id FROM doors WHERE external_id IS NOT NULL AND deleted_at IS NULL"
            Dim sErr As String = ""
            ' The query is limited to doors already stored locally that have an external_id and
            ' are not soft-deleted.
            Dim dtDoors As DataTable = g_dbConn.GetDataTableBySQL(lookupSQL, Nothing, Nothing, sErr)
            If dtDoors Is Nothing Then ' There was an error
                RaiseLoggedEvent("Error in querying XPE database: " & sErr, LOG_TYPE.ERROR)
                Return False
            End If

            ' No stored doors means no query and a False result.
            If dtDoors.Rows.Count <= 0 Then
                RaiseLoggedEvent("No Genetec doors found in XPE db", LOG_TYPE.DEBUG)
                Return False
            End If

            For Each row As DataRow In dtDoors.Rows
                Dim sExternalID As String = NullToString(row("external_id"))
                ' Stored ids carry the data manager prefix. After stripping it, a value that is
                ' not a Guid throws here and is caught by the outer handler.
                query.Doors.Add(Guid.Parse(Me.RemoveDMPrefix(sExternalID)))
            Next

            ' Only a start time is given to the range.
            query.TimeRange.SetTimeRange(dtStart)

            Dim result As Genetec.Sdk.QueryCompletedEventArgs = query.Query()
            Dim lstActivities As New List(Of BaseData)

            If result IsNot Nothing Then
                ' Partial results are processed like successes so the rows that did arrive are not
                ' lost.
                If result.Success OrElse result.Error = Genetec.Sdk.ReportError.PartialResult Then

                    Dim conn As System.Data.Common.DbConnection = Nothing
                    Dim trans As Data.Common.DbTransaction = Nothing

                    If result.Error = Genetec.Sdk.ReportError.PartialResult Then
                        RaiseLoggedEvent("Partial result on activity query, run Security Desk query for possible errors", LOG_TYPE.DATABASE)
                    End If

                    Try
                        ' One connection and transaction are shared by every mapping call in the
                        ' loop. Both are disposed in Finally whether or not mapping succeeds.
                        conn = g_dbConn.CreateDbConnection()
                        conn.Open()
                        trans = conn.BeginTransaction

                        If result.Data IsNot Nothing AndAlso result.Data.Rows.Count > 0 Then
                            For Each row As DataRow In result.Data.Rows
                                ' dtStart is passed in and compared with the sync mark afterwards.
                                Dim Activity As BaseData = GenetecMapHistoricalActivity(row, conn, trans, dtStart)
                                If Activity IsNot Nothing Then
                                    lstActivities.Add(Activity)
                                End If
                            Next
                        End If

                        bRet = True
                    Catch ex As Exception
                        RaiseLoggedEvent("Failed to update Historical Activities: " & GetExceptionText(ex), LOG_TYPE.ERROR)
                        bRet = False
                    Finally
                        If trans IsNot Nothing Then
                            trans.Dispose()
                            trans = Nothing
                        End If

                        If conn IsNot Nothing Then
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
                            conn.Dispose()
                            conn = Nothing
                        End If
                    End Try

                    If lstActivities.Count > 0 Then
                        ' The event is chosen from the first element's type, so the list is
                        ' treated as all one kind.
                        If TypeOf lstActivities(0) Is BadgeActivityData Then
                            RaiseActivitiesAdded(lstActivities)
                        ElseIf TypeOf lstActivities(0) Is UserLastZoneData Then
                            RaiseUsersLastZoneUpdated(lstActivities, False)
                        End If
                        ' dtStart begins at or before m_dtLastActivitySync, so this holds only if
                        ' the mapping calls moved dtStart later.
                        If dtStart > m_dtLastActivitySync Then
                            m_dtLastActivitySync = dtStart 'Most current entry's time
                            RaiseTableStateChangedFromDataManager("last_activity_sync", m_dtLastActivitySync)
                        End If
                    End If
                Else
                    Dim strErrType As String = result.Error.ToString
                    Dim strSev As String = result.ErrorSeverity.ToString

                    If result.TimedOut = True Then
                        RaiseLoggedEvent("Request for activities timed out. Current timeout is 3 minutes.", LOG_TYPE.ERROR)
                    End If
                    ' The error enum's "None" name is filtered out so only real error kinds are
                    ' logged.
                    If Not String.IsNullOrEmpty(strErrType) AndAlso strErrType <> "None" Then
                        RaiseLoggedEvent("Error in report query with severity (" & strSev & "): " & strErrType, LOG_TYPE.ERROR)
                    End If
                End If
            Else
                RaiseLoggedEvent("Result is nothing", LOG_TYPE.ERROR)
            End If
        Catch ex As System.Security.SecurityException
            RaiseLoggedEvent("Security exception caught in Genetec SDK: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        Catch ex As Exception
            RaiseLoggedEvent("Error in activity / occupancy update: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

    'Because of deadlocks in DB access, the connection & transaction objects are used for all DB calls
    Private Function GetCardholdersAccessRules(ByRef lstAllGroupsUsers As List(Of BaseData), ByRef lstAllGroupsUsersRemoved As List(Of BaseData),
                                               c As Genetec.Sdk.Entities.Cardholder, lstOldAccessRules As List(Of String), ByRef sErr As String,
                                               conn As Data.Common.DbConnection, trans As Data.Common.DbTransaction)
        'Check for cardholders in group
        Dim bRet As Boolean = True

        'Now, if group is added or updated triger CH guids group and user assignments
        'we cannot delete the assignment from existing assignments because each CH has to have an entry of None accounts
        'Updates can be verified based on if the permission object has any secondary group of interest

        Try
            ' Rules not in the old list become new group-user links. The link's external_id is
            ' prefix, rule Guid, "_" and cardholder Guid, e.g. "<prefix><rule>_<cardholder>".
            For Each accessRule In c.AccessRules
                If Not lstOldAccessRules.Contains(accessRule.ToString) Then
                    Dim nGroupID As Integer = 0
                    ' A rule with no stored group yields -1 and is skipped, so links exist only
                    ' for known groups.
                    nGroupID = g_dbConn.GetIDFromField(GetExternalIDPrefix() & accessRule.ToString, "groups", "external_id",
                                                       -1, False, conn, trans, False)
                    If (nGroupID <> -1) Then
                        Dim userDataobj As New GroupUserData()
                        userDataobj.external_id = GetExternalIDPrefix() & accessRule.ToString() & "_" & c.Guid.ToString()
                        userDataobj.group_id = nGroupID
                        userDataobj.external_data = GetExternalIDPrefix() & c.Guid.ToString

                        lstAllGroupsUsers.Add(userDataobj)
                    End If
                End If
            Next

            ' An old rule no longer on the cardholder gets a removal record that carries only the
            ' external_id of the matching link.
            For Each oldAccessRules As String In lstOldAccessRules
                ' Old rules must be Guid strings. A bad entry throws, which sets bRet False and
                ' fills sErr, while entries already added to both lists stay.
                If Not c.AccessRules.Contains(Guid.Parse(oldAccessRules.ToString)) Then
                    'add to lstAllGroupsUsersRemoved for deletion
                    Dim userDataobjRemoved As New GroupUserData()
                    userDataobjRemoved.external_id = GetExternalIDPrefix() & oldAccessRules & "_" & c.Guid.ToString()
                    lstAllGroupsUsersRemoved.Add(userDataobjRemoved)
                End If
            Next
        Catch ex As Exception
            bRet = False
            sErr = "Error in Getting Groups Users: " & GetExceptionText(ex, 25)
        End Try

        Return bRet
    End Function

End Class
