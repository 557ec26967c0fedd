' Tests the base data manager through small subclasses. It covers the software event queue over a
' private message queue (success, retries, and giving up when events are handled in lists),
' renaming an id prefix with clearing external activities, sending queued program activities, and
' a failing extra-UDF call. cTestDataManager records its calls and sent activities in public
' fields the tests read afterwards. StartDataManager gives each queue test its own SQLite file and
' queue name, and StopDataManager removes both. The other tests use the program database set up by
' NewSettings.
Imports System.Data.Common
Imports System.IO
Imports System.Threading
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Xunit

Public Class DataManagerBaseTests

    ' A data manager whose outside system reports cardholder changes as {id, first name, last name}.
    Private Class cTestDataManager
        Inherits cBaseDataManager

        ''' <summary>
        ''' Counts processing attempts across retries. Tests read it after the data manager stops.
        ''' </summary>
        Public iCalls As Integer
        ''' <summary>
        ''' Attempts 1 through iFailFirst fail. For example, 2 makes calls 1 and 2 fail and call 3
        ''' succeed.
        ''' </summary>
        Public iFailFirst As Integer
        ''' <summary>
        ''' Collects every activity passed to AddActivity, in the order received.
        ''' </summary>
        Public lstSent As New List(Of ActivityData)

        Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
            Return DATAMANAGER_TYPE.SAMPLE
        End Function

        Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
            Return True
        End Function

        Public Overrides Function ShowSettingsForm() As DialogResult
            Return DialogResult.OK
        End Function

        ''' <summary>
        ''' Records the activity and always reports success, so sending never stops on a failed
        ''' activity.
        ''' </summary>
        Public Overrides Function AddActivity(obj As ActivityData, oSessionArgument As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
            lstSent.Add(obj)
            Return modXPEModelDataTypes.ACTIVITY_RESULT.SUCCESS
        End Function

        ''' <summary>
        ''' Queues the three strings as one event object and returns whether queuing succeeded.
        ''' </summary>
        Public Function QueueCardholderChange(sID As String, sFirst As String, sLast As String) As Boolean
            Return InsertSoftwareEventObject(New String() {sID, sFirst, sLast}, "")
        End Function

        ''' <summary>
        ''' A failure sets sErr and returns False, leaving bd unset. A success rebuilds the user
        ''' from the three strings, and bd hands it back to the base class.
        ''' </summary>
        Public Overrides Function ProcessMessageQueueSoftwareEvent(obj As Object, ByRef bd As BaseData, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            iCalls += 1
            If iCalls <= iFailFirst Then
                sErr = "outside system busy"
                Return False
            End If
            Dim a() As String = DeserializeSoftwareEventObject(obj)
            ' The prefix is joined straight to the id. With id_prefix "HR" the tests expect
            ' "HR_1001", so GetExternalIDPrefix supplies the underscore.
            bd = New UserData With {.external_id = GetExternalIDPrefix() & a(0), .first_name = a(1), .last_name = a(2), .active = True}
            Return True
        End Function
    End Class

    ' The same, taking its events in lists (one database transaction per batch); every event fails.
    Private Class cTestListDataManager
        Inherits cTestDataManager

        ''' <summary>
        ''' Fails on every try, so each attempt the base class makes shows in iCalls.
        ''' </summary>
        Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            iCalls += 1
            sErr = "outside system busy"
            Return False
        End Function
    End Class

    ' Settings as the server keeps them, over a SQLite database holding the tables SetSettings reads
    ' (columns as modDatabaseXPE.CreateTableStatementsSQLite declares them).
    Private Function StartDataManager(dm As cTestDataManager) As String
        Dim sID = "XPEDMTest" & Guid.NewGuid().ToString("N")
        Dim db As New cDb("Data Source=" & Path.Combine(Path.GetTempPath(), sID & ".db3"), "System.Data.SQLite")
        Assert.True(db.CreateTableIfNecessary("datamanager_table_states", "(  id INTEGER PRIMARY KEY, name VARCHAR(255) UNIQUE COLLATE NOCASE,value TEXT,dm_guid GUID,created_at TICKS,updated_at TICKS,deleted_at TICKS)", 2))
        Assert.True(db.CreateTableIfNecessary("udfs", "(id INTEGER PRIMARY KEY, external_id VARCHAR(255), external_data VARCHAR(255), name VARCHAR(255) COLLATE NOCASE, display_index INTEGER DEFAULT 100, " &
                                              "user_profile_ids VARCHAR(255) DEFAULT '', udf_type INTEGER DEFAULT 0, show_globally BOOLEAN DEFAULT 0 NOT NULL, show_status BOOLEAN DEFAULT 0 NOT NULL, " &
                                              "lookup_table VARCHAR(50), lookup_field VARCHAR(50), lookup_value VARCHAR(50), updated_at TICKS,deleted_at TICKS,created_at TICKS)", 3))
        ' A retry count of 2 gives three attempts in the tests, and profile 4 is the one
        ' UsersUpdated must report.
        dm.SetSettings(New Hashtable From {{"dm_guid", Guid.NewGuid()}, {"id_prefix", "HR"}, {"enable_msmq", True}, {"msmq_name", ".\Private$\" & sID},
                                           {"software_event_retry_count", 2}, {"dm_default_user_profile", 4}}, db)
        dm.StartWatchingTables()
        Return sID
    End Function

    Private Sub StopDataManager(dm As cTestDataManager, sID As String)
        dm.StopWatchingTables()
        ' Deletes the private queue and the database file after watching stops, so nothing is left
        ' from one run to the next.
        System.Messaging.MessageQueue.Delete(".\Private$\" & sID)
        File.Delete(Path.Combine(Path.GetTempPath(), sID & ".db3"))
    End Sub

    ''' <summary>
    ''' Runs one queued cardholder change through a fresh data manager and waits up to 10 seconds
    ''' for UsersUpdated. It returns the data manager so the caller can read iCalls.
    ''' </summary>
    Private Function RunUserEvent(iFailFirst As Integer) As cTestDataManager
        Dim dm As New cTestDataManager With {.iFailFirst = iFailFirst}
        Dim lstUsers As New List(Of BaseData)
        Dim iProfile As Integer
        Dim evDone As New ManualResetEventSlim()
        ' The event may arrive after QueueCardholderChange returns, so the handler signals evDone
        ' for the test to wait on.
        AddHandler dm.UsersUpdated, Sub(sender, iUserProfile, lst, lstIgnored)
                                        iProfile = iUserProfile
                                        lstUsers.AddRange(lst)
                                        evDone.Set()
                                    End Sub
        Dim sID = StartDataManager(dm)
        Try
            Assert.True(dm.QueueCardholderChange("1001", "Ada", "Lovelace"))
            Assert.True(evDone.Wait(10000))
        Finally
            StopDataManager(dm, sID)
        End Try
        ' Exactly one user must arrive, and it must be a UserData, even when earlier attempts
        ' failed.
        Dim u = Assert.IsType(Of UserData)(Assert.Single(lstUsers))
        Assert.Equal({"HR_1001", "Ada", "Lovelace"}, {u.external_id, u.first_name, u.last_name})
        Assert.Equal(4, iProfile)
        Return dm
    End Function

    <Fact>
    Public Sub QueuedSoftwareEventBecomesUpdatedUserRecord()
        ' With no failures, one attempt is enough.
        Assert.Equal(1, RunUserEvent(0).iCalls)
    End Sub

    <Fact>
    Public Sub FailedSoftwareEventIsRetriedUntilItSucceeds()
        ' Two failed attempts followed by a success give three calls, and the same user still
        ' arrives.
        Assert.Equal(3, RunUserEvent(2).iCalls)
    End Sub

    <Fact>
    Public Sub FailedEventInListsIsDroppedAfterTheConfiguredRetries()
        Dim dm As New cTestListDataManager()
        Dim evDone As New ManualResetEventSlim()
        AddHandler dm.LoggedEvent, Sub(g, sVal, lvl)
                                       ' The warning log containing "Done Processing" is the
                                       ' signal that the event's handling has ended.
                                       If lvl = LOG_TYPE.WARNING AndAlso sVal.Contains("Done Processing") Then evDone.Set()
                                   End Sub
        Dim sID = StartDataManager(dm)
        Try
            Assert.True(dm.QueueCardholderChange("1001", "Ada", "Lovelace"))
            ' Waits longer than the single-event tests to allow for every retry.
            Assert.True(evDone.Wait(20000))
        Finally
            StopDataManager(dm, sID)
        End Try
        ' Tried with AppSpecific 0, 1 and 2 (software_event_retry_count = 2), then acknowledged unprocessed.
        Assert.Equal(3, dm.iCalls)
    End Sub

    ' Renaming a data manager's prefix N to M (as Settings > Data Managers does, on the program's SQLite database) swaps
    ' only the leading prefix of its stored ids, and the weekly cleanup of M's old external activities keeps another's.
    <Fact>
    Public Sub PrefixRenameAndActivityCleanupKeepToTheirDataManager()
        ' Called for its side effect of preparing the program database; the returned settings are
        ' not needed.
        ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.SAMPLE, 0)
        For Each sSQL In {"INSERT INTO users (first_name, last_name, external_id) VALUES ('Ada', 'Lovelace', 'N_7N')", "INSERT INTO users (first_name, last_name, external_id) VALUES ('Alan', 'Turing', 'HR_9')",
                          "INSERT INTO badge_activities (external_id, timestamp) VALUES ('N_1', '2000-01-01 00:00:00')", "INSERT INTO badge_activities (external_id, timestamp) VALUES ('HR_2', '2000-01-01 00:00:00')"}
            Assert.Equal(1, Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sSQL))
        Next
        Dim db = Ralvaria.DatabaseSync.modDatabase.GlobalDb()
        ' The result carries a success flag and an error message, and the message is shown if the
        ' assert fails.
        Dim res = Tasks.Task.Run(Function() cBaseDataManager.UpdateDataManagerPrefix("N", "M", db)).Result
        Assert.True(res.bRet, res.sErr)
        Dim sErr As String = ""
        ' Only the old activity renamed to M_1 is removed (count 1). HR_2, with the same
        ' timestamp, has another prefix and is kept.
        Assert.Equal(1, cBaseDataManager.ClearExternalBadgeActivities(Guid.Empty, DM_DeleteActivityInterval.Weekly, db, "M", sErr))
        ' "N_7N" became "M_7N": only the leading prefix changed, the trailing N did not. The HR
        ' ids are untouched, and N_1 is gone from the list because it was renamed and then
        ' cleared.
        Assert.Equal({"HR_2", "HR_9", "M_7N"}, Ralvaria.DatabaseSync.modDatabase.GetDataTableBySQL("SELECT external_id FROM users WHERE external_id IS NOT NULL UNION ALL " &
                     "SELECT external_id FROM badge_activities ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub

    ' A batch holding a verify activity and a badge activity, and no muster activity, sends both, and marks their queue rows processed.
    <Fact>
    Public Sub QueuedVerifyActivityIsSentAndMarkedProcessed()
        Dim ht = ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.SAMPLE, 0)
        ' Sending queued program activities to the data manager is switched on.
        ht("sync_xpe_activities") = True
        Dim dm As New cTestDataManager()
        dm.SetSettings(ht, Ralvaria.DatabaseSync.modDatabase.GlobalDb())
        ' Two queue rows for this data manager point at a verify activity and a badge activity,
        ' told apart by activity_type.
        For Each sSQL In {"INSERT INTO verify_activities (id, badge_no, user_id, timestamp) VALUES (5, '1001', 3, '2026-01-05 08:00:00')",
                          "INSERT INTO badge_activities (id, badge_no, user_id, timestamp) VALUES (6, '1002', 4, '2026-01-05 08:01:00')",
                          "INSERT INTO activities_for_data_managers (activity_id, activity_type, dm_guid) VALUES (5, " & CInt(modXPEModelDataTypes.ActivityType.VERIFY_ACTIVITY) & ", '" & ht("dm_guid").ToString() & "')",
                          "INSERT INTO activities_for_data_managers (activity_id, activity_type, dm_guid) VALUES (6, " & CInt(modXPEModelDataTypes.ActivityType.BADGE_ACTIVITY) & ", '" & ht("dm_guid").ToString() & "')"}
            Assert.Equal(1, Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sSQL))
        Next
        Assert.True(dm.SendXPressEntryActivitiesToDM(Nothing))
        ' Both activities reach AddActivity as their own data types, the verify activity first.
        Assert.Equal({"VerifyActivityData 1001", "BadgeActivityData 1002"}, dm.lstSent.Select(Function(a) a.GetType().Name & " " & a.badge_no))
        ' A processed sum of 2 over the two queue rows shows both were marked.
        Assert.Equal(2, CInt(Ralvaria.DatabaseSync.modDatabase.ExecuteScalarQuery("SELECT sum(processed) FROM activities_for_data_managers")))
    End Sub

    ' A data manager's call for its extra UDFs that fails: the extra UDF already stored is kept, and the update reports the failure.
    <Fact>
    Public Sub FailedExtraUDFCallKeepsTheStoredExtraUDFs()
        Dim ht = ProwatchRESTDataManagerTests.NewSettings(DATAMANAGER_TYPE.SAMPLE, 0)
        Dim dm As New cTestDataManager()
        dm.SetSettings(ht, Ralvaria.DatabaseSync.modDatabase.GlobalDb())
        ' An extra UDF is already stored under an external id, and it must not be removed.
        Assert.Equal(1, Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery("INSERT INTO udfs (external_id, name) VALUES ('PW_Shift', 'Shift')"))
        Dim lstRemoved As New List(Of BaseData)
        AddHandler dm.UDFsRemoved, Sub(sender, lst) lstRemoved.AddRange(lst)
        Dim sErr As String = ""
        ' The extra-UDF callback fails, so UpdateUDFs must return False and raise no UDFsRemoved
        ' for the stored UDF.
        Assert.False(dm.UpdateUDFs(sErr, New List(Of String) From {"PW_allowed"}, Nothing, Nothing, AddressOf ExtraUDFsDown))
        Assert.Empty(lstRemoved)
    End Sub

    ''' <summary>
    ''' Always fails: it sets the error message and returns Nothing in place of a list.
    ''' </summary>
    Private Function ExtraUDFsDown(ByRef sErr As String) As List(Of BaseData)
        sErr = "outside system busy"
        Return Nothing
    End Function

End Class
