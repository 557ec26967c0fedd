' Tests the data manager for the ACT public API against a host started locally with an in-memory
' Store. The tests cover the setup form, a full sync into the program database, activity pull and
' push, occupancy, the pushed log-event watch and connection status. StartStandIn fills the Store
' and starts listening, and Settings points the data manager at that port with credentials the
' Store accepts. Each test takes its own port from PORT upward, runs syncs through the data
' manager that StartDataManager returns, and reads the program database with Rows. The occupancy
' and watch tests gather their results, stop the host and only then assert, so the host is stopped
' even when a sync returns False.
Imports DataManagerBase
Imports IxsaNex.ACTPublicAPI
Imports IxsaNexACTStandIn
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class IxsaNexACTPublicAPITests

    ''' <summary>
    ''' PORT serves the form test, which starts no host; the other tests use PORT + 1 through PORT +
    ''' 6, one each.
    ''' </summary>
    Private Const PORT As Integer = 21910

    ' User group 3 (door group 1: doors 21/22, time zone 4 08:00-17:00 on weekdays); Ada (user 1, card 1001, photo in
    ' 100-byte pieces) and Alan (user 2, one-to-one card 2002), both in group 3.
    Private Shared Function StartStandIn(iPort As Integer) As cIxsaNexACTStandIn
        Dim host As New cIxsaNexACTStandIn
        With host.Store
            ' DBName and DBPassword equal the dbuser and dbpassword of Settings; the status test
            ' changes the password to get a refused login.
            .DBName = "xpe" : .DBPassword = "pw" : .ChunkSize = 100
            ' The second card number is 0. The full sync yields only badge IX_1-1001 for this
            ' user, so the zero entry becomes no badge.
            .Users.Add(New UserValueExt With {.PrimaryKey = 1, .UserNumber = 1, .Forename = "Ada", .Surname = "Lovelace", .Group = 3, .HasPhotograph = True, .Cards = {1001UI, 0UI}})
            ' This user's only card is the one-to-one card, which the full sync stores as badge
            ' IX_2-2002.
            .Users.Add(New UserValueExt With {.PrimaryKey = 2, .UserNumber = 2, .Forename = "Alan", .Surname = "Turing", .Group = 3, .OneToOneCard = 2002UI, .Cards = {}})
            .Photos(1) = Jpeg()
            .UserGroups.Add(New UserGroupValue With {.PrimaryKey = 3, .UserGroupNumber = 3, .UserGroupName = "Staff", .TimeZones = {4}, .DoorGroups = {1}})
            ' Only Monday and Friday are set in the period, which the full sync test checks as
            ' monday = 1 and tuesday = 0 on the stored interval.
            .TimeZones.Add(New TimeZoneValue With {.PrimaryKey = 4, .TimezoneNumber = 4, .TimezoneName = "Office", .TimePeriods = {New TimePeriod With {.FromHour = 8, .ToHour = 17, .monday = True, .friday = True}}})
            .Doors.Add(New DoorValueExt With {.PrimaryKey = 21, .Name = "Front"})
            .Doors.Add(New DoorValueExt With {.PrimaryKey = 22, .Name = "Back"})
            .DoorGroups.Add(New DoorGroupValue With {.PrimaryKey = 1, .DoorGroupNumber = 1, .Name = "All", .MemberDoors = {21, 22}})
        End With
        host.Start(iPort)
        Return host
    End Function

    Private Shared Function Settings(iPort As Integer) As Hashtable
        ' serviceport is given as an Integer here; the setup form saves it back as text, which is
        ' why the check uses CStr(PORT).
        Return New Hashtable From {{"serverip", "localhost"}, {"serviceport", iPort}, {"dbuser", "xpe"}, {"dbpassword", "pw"}, {"timezoneinfo", "UTC"}, {"pagesize", 1}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        ' The form runs on an instance created from the type registered for this data manager,
        ' separate from the one StartDataManager starts. That start only supplies a guid, which is
        ' passed into this instance as dm_guid.
        Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO)), IDataManager)
        Dim guid As Guid
        StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, Settings(PORT), guid)
        dm.SetSettings(New Hashtable From {{"dm_guid", guid}, {"timezoneinfo", "UTC"}}, modDatabase.GlobalDb())
        ' No host is started on PORT in this test, and the form still closes with OK and saves
        ' what was typed.
        Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtServerIP", "localhost"}, {"txtServicePort", CStr(PORT)}, {"txtDBUserName", "xpe"}}, "btnOK"))
        Dim ht = dm.GetSettings()
        Assert.Equal("localhost", ht("serverip"))
        Assert.Equal(CStr(PORT), ht("serviceport"))
        Assert.Equal("xpe", ht("dbuser"))
    End Sub

    ' With an id prefix the stored ids carry it, and the links are found through them.
    <Fact>
    Public Sub FullSyncBringsUsersBadgesPicturesGroupsAndReadersIntoTheProgramDatabase()
        Dim host = StartStandIn(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ' The prefix and an underscore lead every stored external id: host key 1 becomes IX_1,
            ' group 3 becomes IX_3, and door 21 becomes IX_21.
            ht("id_prefix") = "IX"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("Ada Lovelace;Alan Turing", String.Join(";", Rows("SELECT first_name || ' ' || last_name FROM users WHERE external_id IN ('IX_1','IX_2') ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' A badge's external id joins the user's prefixed id and the card number with a
            ' hyphen, as in IX_1-1001.
            Assert.Equal("IX_1-1001;IX_2-2002", String.Join(";", Rows("SELECT b.external_id FROM badges b JOIN users u ON u.id = b.user_id ORDER BY b.badge_no").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            ' The photo is served in 100-byte pieces and must arrive as exactly as many bytes as
            ' Jpeg() returns, linked both ways between user and picture.
            Assert.Equal(Jpeg().Length, CType(Rows("SELECT p.picture FROM pictures p JOIN users u ON u.picture_id = p.id AND p.user_id = u.id WHERE u.external_id = 'IX_1'").Rows(0)(0), Byte()).Length)
            Assert.Equal("Staff", Rows("SELECT name FROM groups WHERE external_id = 'IX_3'").Rows(0)(0))
            Assert.Equal(2, Rows("SELECT gu.id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE g.external_id = 'IX_3'").Rows.Count)
            ' Door group 1 lists doors 21 and 22, so user group 3 is linked to readers IX_21 and
            ' IX_22, with one row each.
            Assert.Equal("IX_21 IX_3;IX_22 IX_3", String.Join(";", Rows("SELECT r.external_id || ' ' || g.external_id FROM groups_readers gr JOIN readers r ON r.id = gr.reader_id JOIN groups g ON g.id = gr.group_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0))))
            Assert.Equal(1, Rows("SELECT i.id FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id WHERE t.external_id = 'IX_4' AND i.monday = 1 AND i.tuesday = 0").Rows.Count)
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix: the send names the user the host knows, and a door log pulled finds its user, reader and door;
    ' a log added after a pull comes with the next pulls.
    <Fact>
    Public Sub AddActivityReachesTheStandInAndADoorLogComesBackWithItsLinks()
        Dim host = StartStandIn(PORT + 2)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 2)
            ' activity_download_hours 1 sets the pull window; logs placed a few minutes back fall
            ' inside it.
            ht("id_prefix") = "IX" : ht("sync_dm_activities") = True : ht("activity_download_hours") = 1
            Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            ' This log is added after the full sync, so only the activity sync can bring it in.
            host.Store.Logs.Add(New LogValueExt With {.EventID = 77, .Door = 21, .UserNumber = 1, .[Event] = 50UI, .[When] = Date.SpecifyKind(Date.Now.AddMinutes(-5), DateTimeKind.Unspecified)})
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Reader and door both carry IX_21, the prefixed id of door 21.
            Assert.Equal("IX_1 IX_21 IX_21", String.Join(" ", Rows("SELECT u.external_id, r.external_id, d.external_id FROM badge_activities a JOIN users u ON u.id = a.user_id JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id").Rows(0).ItemArray))
            ' A newer log, added after that pull, comes with the next pulls (each starts at the last log stored), once.
            host.Store.Logs.Add(New LogValueExt With {.EventID = 79, .Door = 21, .UserNumber = 2, .[Event] = 50UI, .[When] = Date.SpecifyKind(Date.Now.AddMinutes(-2), DateTimeKind.Unspecified)})
            ' Two pulls run after log 79 is added; the check below shows that it is stored once
            ' and that log 77 is not stored again.
            Assert.True(edm.RunSyncNow(guid, SyncType.DMActivitySync) AndAlso edm.RunSyncNow(guid, SyncType.DMActivitySync))
            ' Only two rows are expected, each activity id being the prefixed event id: IX_77 for
            ' user IX_1 and IX_79 for user IX_2.
            Assert.Equal("IX_77 IX_1;IX_79 IX_2", String.Join(";", Rows("SELECT a.external_id, u.external_id FROM badge_activities a JOIN users u ON u.id = a.user_id ORDER BY 1").Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1))))
            Dim dr = Rows("SELECT d.id AS door_id, d.zone_2_id, u.id AS user_id FROM doors d, users u WHERE d.external_id = 'IX_21' AND u.external_id = 'IX_1'").Rows(0)
            ' zone_end_id falls back to -1 when the door's zone_2_id is null, and zone_start_id is
            ' -5.
            Dim act As New BadgeActivityData With {.door_id = dr("door_id"), .user_id = dr("user_id"), .zone_start_id = -5, .zone_end_id = Ralvaria.Utilities.modGeneral.NullToInteger(dr("zone_2_id"), -1), .entry_granted = True, .timestamp = New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc)}
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.SUCCESS, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
            ' The host records one manual move naming user number 1 and the timestamp as local
            ' time in sortable format. The activity carries program ids, so user_id has been
            ' mapped back to the host's user number.
            Assert.Equal("login 1 " & act.timestamp.ToLocalTime().ToString("s"), host.Store.ManualMoves.Single())
            ' A user the host no longer knows is refused.
            host.Store.Users.RemoveAt(0)
            ' Removing the first Store user drops user 1, so the same activity can no longer name
            ' a user the host knows.
            Assert.Equal(ACTIVITY_RESULT.EXCEPTION_ACTIVITY_INVALID, edm.GetInternalDM(guid).AddActivity(act, Nothing, sErr))
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix: a person the host tracks at a door is put in that door's zone, seen at its reader.
    <Fact>
    Public Sub OccupancySyncPutsEachTrackedPersonInTheZoneOfTheirDoor()
        Dim host = StartStandIn(PORT + 5)
        ' A track for user 2 at door 22, a minute back, is added before the data manager starts.
        host.Store.Tracks.Add(New UserTrackValueExt With {.UserNumber = 2, .GlobalDoor = 22, .[When] = Date.SpecifyKind(Date.Now.AddMinutes(-1), DateTimeKind.Unspecified)})
        Dim guid As Guid
        Dim ht = Settings(PORT + 5)
        ht("id_prefix") = "IX" : ht("pull_data_manager_occupancy") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, ht, guid)
        Dim bSynced = edm.RunSyncNow(guid, SyncType.FullSync)
        ' The door's zones are set here, as the program's door setup does (the sync leaves them alone).
        modDatabase.ExecuteNonQuery("UPDATE doors SET zone_1_id = 2, zone_2_id = 1 WHERE external_id = 'IX_22'", "")
        bSynced = bSynced AndAlso edm.RunSyncNow(guid, SyncType.OccupancySync)
        ' The host is stopped before the asserts, so a failed sync still leaves no host listening.
        host.Stop()
        Assert.True(bSynced)
        ' The expected zone 2 is the value set in zone_1_id above, not zone_2_id's 1; the person
        ' is last seen at reader IX_22.
        Assert.Equal("IX_2 2 IX_22", String.Join(" ", Rows("SELECT u.external_id, o.current_zone_id, r.external_id FROM user_occupancy o JOIN users u ON u.id = o.id " &
            "JOIN readers r ON r.id = o.last_seen_reader_id").Rows(0).ItemArray))
    End Sub

    ' The log-event watch: a door event the host pushes is stored with its user, reader and door.
    <Fact>
    Public Sub ADoorEventPushedToTheWatchBecomesABadgeActivity()
        Dim host = StartStandIn(PORT + 6)
        Dim guid As Guid
        Dim ht = Settings(PORT + 6)
        ht("id_prefix") = "IX" : ht("sync_dm_activities") = True
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, ht, guid)
        Dim bSynced = edm.RunSyncNow(guid, SyncType.FullSync)
        ' Watching starts after the full sync, so the user, reader and door that the pushed event
        ' names already exist.
        edm.GetInternalDM(guid).StartWatchingTables()
        ' A call on the same session after the one-way registration: the host has registered the watch by its answer.
        bSynced = bSynced AndAlso edm.GetConnectedStatus(guid, "")
        ' This event is pushed by the host to the watch rather than stored in Logs for a pull.
        host.AddLogEvent(New LogValueExt With {.EventID = 78, .Door = 22, .UserNumber = 2, .[Event] = 50UI, .[When] = Date.SpecifyKind(Date.Now, DateTimeKind.Unspecified)})
        ' WaitFor, a shared helper of another test class, is given the query and the expected
        ' text. Its result is compared only after the watch is stopped and the host is down.
        Dim sGot = Bosch5DataManagerTests.WaitFor("SELECT u.external_id, r.external_id, d.external_id FROM badge_activities a JOIN users u ON u.id = a.user_id " &
            "JOIN readers r ON r.id = a.reader_id JOIN doors d ON d.id = a.door_id", "IX_2 IX_22 IX_22")
        edm.GetInternalDM(guid).StopWatchingTables()
        host.Stop()
        Assert.True(bSynced)
        Assert.Equal("IX_2 IX_22 IX_22", sGot)
    End Sub

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheLogin()
        Dim host = StartStandIn(PORT + 3)
        Dim guid As Guid
        Dim htNoZone = Settings(PORT + 3)
        ' timezoneinfo is removed, and the status check still reports a connection without it.
        htNoZone.Remove("timezoneinfo")
        Dim edm = StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, htNoZone, guid)
        Assert.True(edm.GetConnectedStatus(guid, ""))
        ' Under Mono the open session does not see the stand-in close it: the next call waits out its timeout (a minute).
        DirectCast(edm.GetInternalDM(guid), IxsaNex.ZenbebexActProDataManager).connection.InnerChannel.OperationTimeout = TimeSpan.FromSeconds(1)
        host.Stop()
        Assert.False(edm.GetConnectedStatus(guid, ""))
        ' A new host on its own port, with a wrong dbpassword in the settings, so the connection
        ' succeeds and only the login is refused.
        Dim ht = Settings(PORT + 4)
        ht("dbpassword") = "wrong"
        host = StartStandIn(PORT + 4)
        Try
            Dim g2 As Guid
            Assert.False(StartDataManager(DATAMANAGER_TYPE.ZENBEBEXACTPRO, ht, g2).GetConnectedStatus(g2, ""))
        Finally
            host.Stop()
        End Try
    End Sub

End Class
