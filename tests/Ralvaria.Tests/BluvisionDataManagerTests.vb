' Checks the Bluvision data manager plug-in against a cBluvisionStandIn HTTP host seeded from
' Seed(): its setup form, the full sync into the program database, the handling of feed events,
' and the connection status. Each test starts its own host on an offset from PORT, builds the
' plug-in's settings with Settings, starts the plug-in through StartDataManager, and stops every
' host and node process in its Finally. All tests share the program database reached through
' modDatabase.GlobalDb and Rows. The event tests need a full sync first, so that badges, readers,
' doors and zones exist, and then a user linked to a badge, which is what SyncedWithAHolder
' provides.
Imports System.IO
Imports Amazon
Imports Amazon.Kinesis
Imports Amazon.Kinesis.Model
Imports Amazon.Runtime
Imports Azure.Storage.Blobs
Imports BluvisionStandIn
Imports EventHubsStandIn
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Newtonsoft.Json.Linq
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports XPressEntryServicesHost
Imports Xunit

Public Class BluvisionDataManagerTests

    ''' <summary>
    ''' Base port. Each test adds its own offset from 0 to 9, so two hosts, streams or blob servers
    ''' of this class never share a port.
    ''' </summary>
    Private Const PORT As Integer = 22400

    ' Project 42 with two beacons (badges), two BluFis (readers) and two policies (zones).
    Private Shared Function Seed() As JObject
        ' The bzid "k-1" is the key the host accepts. Beacon deviceIds 9001/9002 become badges
        ' BLU_9001/BLU_9002, and their eddystoneUidInstance values become the badge numbers.
        ' BluFis 1596/1487 become readers and doors, and policies 1328/1329 become zones; their
        ' metricType decides how a feed event on that policy is handled.
        Return JObject.Parse("{""bzid"":""k-1"",""projects"":[{""projectId"":42,""name"":""Plant"",
            ""beacons"":[{""deviceId"":""9001"",""name"":""C_917"",""status"":""OK"",""configuration"":{""eddystoneUidInstance"":""e1"",""iBeaconUuidValue"":""u1""}},
                         {""deviceId"":""9002"",""name"":""C_918"",""status"":""OK"",""configuration"":{""eddystoneUidInstance"":""e2"",""iBeaconUuidValue"":""u2""}}],
            ""blufis"":[{""deviceId"":""1596"",""name"":""Location - Production"",""latitude"":""29.92"",""longitude"":""-95.54""},
                        {""deviceId"":""1487"",""name"":""Location - Kitchen"",""latitude"":""29.93"",""longitude"":""-95.55""}],
            ""policies"":[{""policyId"":1328,""name"":""Production"",""locationId"":1181,""metricType"":""GEOFENCE""},
                          {""policyId"":1329,""name"":""Kitchen"",""locationId"":1182,""metricType"":""PROXIMITY_ALERT""}]}]}")
    End Function

    ''' <summary>
    ''' sKey defaults to the seed's bzid, so default settings log in; any other key is refused.
    ''' badge_no_field picks the beacon configuration value that becomes the badge number.
    ''' </summary>
    Private Shared Function Settings(iPort As Integer, Optional sKey As String = "k-1") As Hashtable
        Return New Hashtable From {{"api_base_url", "http://localhost:" & iPort & "/portal/papis/v1/"}, {"private_key", sKey}, {"project_id", "42"}, {"badge_no_field", "eddystoneUidInstance"}}
    End Function

    <Fact>
    Public Sub SetupFormOpensAndSavesItsSettings()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT)
        Try
            ' This manager is created by reflection, apart from the one StartDataManager
            ' registers; that one's guid is handed to it in dm_guid.
            Dim dm = DirectCast(Activator.CreateInstance(cDataManagePlugin.GetTypeForDataManager(DATAMANAGER_TYPE.BLUVISION)), IDataManager)
            Dim guid As Guid
            StartDataManager(DATAMANAGER_TYPE.BLUVISION, New Hashtable, guid)
            Dim ht = Settings(PORT)
            ht("dm_guid") = guid
            dm.SetSettings(ht, modDatabase.GlobalDb())
            ' RunSetupForm types the given text into the named controls and then clicks the named
            ' button; OK must save all three values, which GetSettings reads back.
            Assert.Equal(DialogResult.OK, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtKey", "k-9"}, {"txtProjectID", "43"}, {"txtMusterPolicyIDs", "1328"}}, "btnOk"))
            ht = dm.GetSettings()
            Assert.Equal("k-9 43 1328", String.Join(" ", ht("private_key"), ht("project_id"), ht("muster_policy_ids")))
            ' A key tried with Test and then cancelled is not kept.
            Assert.Equal(DialogResult.Cancel, RunSetupForm(dm, New Dictionary(Of String, String) From {{"txtKey", "k-7"}}, "btnTestConnect,btnCancel"))
            ' Only the key saved by the earlier OK survives; the Test click and the Cancel leave
            ' it unchanged.
            Assert.Equal("k-9", dm.GetSettings()("private_key"))
        Finally
            host.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TheSetupFormsTestButtonUsesTheKeyTypedIn()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 3)
        Try
            Dim guid As Guid
            ' The plug-in starts with the key "old", which the host refuses, so "Success" can only
            ' come from the key typed into the form.
            Dim dm = StartDataManager(DATAMANAGER_TYPE.BLUVISION, Settings(PORT + 3, "old"), guid).GetInternalDM(guid)
            Dim sResult As String = ""
            ' ShowSettingsForm blocks on a modal dialog. This UI-thread timer checks every 200 ms
            ' for that modal form, stops itself so it acts only once, types the key, clicks Test,
            ' reads the result, and then clicks OK so ShowSettingsForm returns.
            Dim tmr As New Timer With {.Interval = 200}
            AddHandler tmr.Tick, Sub()
                                     Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal)
                                     If f Is Nothing Then Return
                                     tmr.Stop()
                                     f.Controls.Find("txtKey", True)(0).Text = "k-1"
                                     CType(f.Controls.Find("btnTestConnect", True)(0), Button).PerformClick()
                                     sResult = f.Controls.Find("txtResults", True)(0).Text
                                     CType(f.Controls.Find("btnOk", True)(0), Button).PerformClick()
                                 End Sub
            tmr.Start()
            dm.ShowSettingsForm()
            tmr.Dispose()
            Assert.Equal("Success", sResult)
        Finally
            host.Stop()
        End Try
    End Sub

    ' With an id prefix the stored ids carry it, and a tag linked to a person keeps its user through the next sync.
    <Fact>
    Public Sub FullSyncBringsBadgesReadersDoorsAndZonesIntoTheProgramDatabase()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 1)
        Try
            Dim guid As Guid
            Dim ht = Settings(PORT + 1)
            ht("id_prefix") = "BV"
            Dim edm = StartDataManager(DATAMANAGER_TYPE.BLUVISION, ht, guid)
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Dim db = modDatabase.GlobalDb()
            ' Ada is added after the first sync and linked to the prefixed badge by hand. The
            ' second sync at the next step must keep that link and not clear it.
            db.ExecuteNonQuery("INSERT INTO users (first_name, last_name, external_id) VALUES ('Ada', 'Lovelace', 'BV_u1')")
            db.ExecuteNonQuery("UPDATE badges SET user_id = (SELECT id FROM users WHERE external_id = 'BV_u1') WHERE external_id = 'BV_BLU_9001'")
            Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
            Assert.Equal("BV_BLU_9001 BV_u1", String.Join(" ", Rows("SELECT b.external_id, u.external_id FROM badges b JOIN users u ON u.id = b.user_id").Rows(0).ItemArray))
            ' Badge numbers come from eddystoneUidInstance, as badge_no_field says: beacon 9001
            ' becomes badge_no e1 under external id BV_BLU_9001.
            Assert.Equal("BV_BLU_9001 e1;BV_BLU_9002 e2", String.Join(";", Rows("SELECT external_id, badge_no FROM badges WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            Assert.Equal("BV_1487 Location - Kitchen;BV_1596 Location - Production", String.Join(";", Rows("SELECT external_id, name FROM readers WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
            ' Each BluFi gives a door whose external id equals that of its entry reader, so both
            ' BluFis give exactly two matching rows.
            Assert.Equal(2, Rows("SELECT d.id FROM doors d JOIN readers r ON r.id = d.external_entry_reader_id WHERE d.external_id = r.external_id").Rows.Count)
            ' Policy ids become zone ids with the prefix, for example 1328 becomes BV_1328
            ' "Production".
            Assert.Equal("BV_1328 Production;BV_1329 Kitchen", String.Join(";", Rows("SELECT external_id, name FROM zones WHERE external_id IS NOT NULL ORDER BY external_id").Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray))))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The plug-in after a full sync, with Ada holding the badge sBadge as user sUser.
    Private Shared Function SyncedWithAHolder(ht As Hashtable, sUser As String, sBadge As String) As cBaseDataManager
        Dim guid As Guid
        Dim edm = StartDataManager(DATAMANAGER_TYPE.BLUVISION, ht, guid)
        Assert.True(edm.RunSyncNow(guid, SyncType.FullSync))
        Dim db = modDatabase.GlobalDb()
        ' sUser and sBadge are placed into the SQL text as literals. sBadge must match the
        ' external-id form of ht: BV_BLU_9001 with the BV prefix, BLU_9002 without one.
        db.ExecuteNonQuery("INSERT INTO users (first_name, last_name, external_id) VALUES ('Ada', 'Lovelace', '" & sUser & "')")
        db.ExecuteNonQuery("UPDATE badges SET user_id = (SELECT id FROM users WHERE external_id = '" & sUser & "') WHERE external_id = '" & sBadge & "'")
        ' The result is cast to cBaseDataManager because the tests call ProcessSoftwareEvent and
        ' ProcessSoftwareEvents on it.
        Return DirectCast(edm.GetInternalDM(guid), cBaseDataManager)
    End Function

    ' With an id prefix: a geofence event moves the holder into the policy zone, a proximity alert is an activity at its BluFi's door;
    ' both active, so not yet cleared (timestampCleared -1).
    <Fact>
    Public Sub AGeofenceEventOfTheFeedMovesTheBadgeHolderIntoThePolicyZoneAndAProximityAlertIsAnActivity()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 4)
        Try
            Dim ht = Settings(PORT + 4)
            ht("pull_data_manager_occupancy") = True : ht("sync_dm_activities") = True : ht("id_prefix") = "BV"
            Dim dm = SyncedWithAHolder(ht, "BV_u1", "BV_BLU_9001")
            dm.StartWatchingTables()
            Dim lst As New List(Of BaseData), sErr As String = ""
            ' uniqueDeviceId 9001 is the beacon behind badge BV_BLU_9001, which Ada holds as
            ' BV_u1. policyId 1328 is the GEOFENCE policy behind zone BV_1328.
            Dim sEvent = "{""metricType"":""GEOFENCE"",""policyId"":1328,""uniqueDeviceId"":9001,""newState"":""ALERT"",""timestamp"":1630353490180,""timestampCleared"":-1}"
            Assert.True(dm.ProcessSoftwareEvent(sEvent, LISTS.SOFTWARE_EVENTS, lst, False, sErr))
            ' The same event, turned into a proximity alert on policy 1329 with blufiId 1596, must
            ' resolve to door BV_1596. Both results are appended to lst in call order.
            Assert.True(dm.ProcessSoftwareEvent(sEvent.Replace("GEOFENCE", "PROXIMITY_ALERT").Replace("""policyId"":1328", """policyId"":1329,""blufiId"":1596"), LISTS.SOFTWARE_EVENTS, lst, False, sErr))
            dm.StopWatchingTables()
            ' lst(0) comes from the geofence event and lst(1) from the proximity alert.
            Dim ulz = DirectCast(lst(0), UserLastZoneData)
            Assert.Equal(CInt(Rows("SELECT id FROM zones WHERE external_id = 'BV_1328'").Rows(0)(0)), ulz.current_zone_id)
            Assert.Equal("BV_u1", ulz.external_id)
            Dim ba = DirectCast(lst(1), BadgeActivityData)
            Dim dr = Rows("SELECT d.id, d.external_entry_reader_id, u.id, b.id FROM doors d, users u JOIN badges b ON b.user_id = u.id WHERE d.external_id = 'BV_1596' AND u.external_id = 'BV_u1'").Rows(0)
            ' The door id, its entry reader, Ada's user id and her badge id are compared as one
            ' string, in the query's column order.
            Assert.Equal(String.Join(" ", dr.ItemArray), String.Join(" ", ba.door_id, ba.reader_id, ba.user_id, ba.badge_id))
        Finally
            host.Stop()
        End Try
    End Sub

    ' The AWS feed: a geofence event put on the Kinesis stand-in (kinesalite, reached through the SDK's
    ' AWS_ENDPOINT_URL_KINESIS) while the host watches is queued, and processing it moves the holder into the policy zone.
    <Fact>
    Public Sub AGeofenceEventPutOnTheKinesisStreamWhileWatchingMovesTheHolderIntoThePolicyZone()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 5)
        ' kinesalite runs under node on PORT + 6, with --createStreamMs 0 so a new stream is
        ' active at once. The environment variable points every Kinesis client in the process at
        ' it, including the plug-in's.
        Dim kinesis = StartNode("Kinesis/server.js", "--port " & (PORT + 6) & " --createStreamMs 0")
        Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_KINESIS", "http://localhost:" & (PORT + 6))
        Try
            Dim client As New AmazonKinesisClient(New BasicAWSCredentials("ak", "sk"), RegionEndpoint.USEast1)
            ' CreateStream is retried up to 50 times, 200 ms apart, while node starts. An
            ' AmazonKinesisException means the server did answer, so the filter lets it through,
            ' as it does a failure on the 50th try.
            For i = 1 To 50
                Try
                    client.CreateStream(New CreateStreamRequest With {.StreamName = "bz", .ShardCount = 1})
                    Exit For
                Catch ex As Exception When i < 50 AndAlso Not TypeOf ex Is AmazonKinesisException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            Dim ht = Settings(PORT + 5)
            ' The plug-in reads the same stream with the same credentials and region as the client
            ' above.
            ht("pull_data_manager_occupancy") = True : ht("event_provider") = "AWS" : ht("aws_stream_name") = "bz" : ht("aws_access_key") = "ak" : ht("aws_secret_key") = "sk" : ht("aws_region") = "us-east-1"
            ht("last_timestamp") = Now.AddMinutes(-1) ' as saved by an earlier run: the stream is read on from there
            ' There is no id_prefix here, so the ids are the plain u1 and BLU_9002.
            Dim dm = SyncedWithAHolder(ht, "u1", "BLU_9002")
            dm.StartWatchingTables()
            ' Beacon 9002 on policy 1329 should land Ada in zone "Kitchen".
            client.PutRecord(New PutRecordRequest With {.StreamName = "bz", .PartitionKey = "9002", .Data = New MemoryStream(Text.Encoding.UTF8.GetBytes("{""metricType"":""GEOFENCE"",""policyId"":1329,""uniqueDeviceId"":9002,""newState"":""ALERT"",""timestamp"":1630353490180}"))})
            Dim sw = Stopwatch.StartNew()
            ' An arriving event is only queued. The test waits up to 30 s for a row in
            ' software_event_queue before stopping the watch.
            While Rows("SELECT id FROM software_event_queue").Rows.Count = 0 AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(100)
            End While
            dm.StopWatchingTables()
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            ' user_occupancy rows share the user's id, hence the join on u.id = o.id.
            Assert.Equal("Kitchen", CStr(Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = 'u1'").Rows(0)(0)))
        Finally
            Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_KINESIS", Nothing)
            kinesis.Kill()
            host.Stop()
        End Try
    End Sub

    ' The Azure feed: a geofence event pushed to the Event Hubs stand-in while the host watches is queued and checkpointed
    ' in the blob container (azurite), and processing it moves the holder into the policy zone.
    <Fact>
    Public Sub AGeofenceEventOfTheEventHubWhileWatchingIsCheckpointedAndMovesTheHolderIntoThePolicyZone()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 7)
        ' The hub name must match event_hub_name. Blob storage runs in memory on PORT + 9, so no
        ' checkpoint is left over from an earlier run.
        Dim hub As New cEventHubsStandIn("bz-hub")
        hub.Start(PORT + 8)
        Dim blobs = StartNode("Azurite/node_modules/azurite/dist/src/blob/main.js", "--blobPort " & (PORT + 9) & " --inMemoryPersistence --skipApiVersionCheck --silent")
        Try
            ' azurite's well-known development account
            Dim sStorage = "DefaultEndpointsProtocol=http;AccountName=devstoreaccount1;AccountKey=Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==;BlobEndpoint=http://127.0.0.1:" & (PORT + 9) & "/devstoreaccount1;"
            Dim container As New BlobContainerClient(sStorage, "checkpoints")
            ' The checkpoint container has to exist before the plug-in writes checkpoints into it.
            container.CreateIfNotExists()
            Dim ht = Settings(PORT + 7)
            ht("pull_data_manager_occupancy") = True : ht("event_provider") = "AZURE" : ht("event_hub_name") = "bz-hub" : ht("storage_connection_string") = sStorage : ht("container_name") = "checkpoints"
            ' The connection string points at the hub host on localhost with the
            ' development-emulator flag set.
            ht("event_hub_connection_string") = "Endpoint=sb://localhost:" & (PORT + 8) & ";SharedAccessKeyName=k;SharedAccessKey=eA==;UseDevelopmentEmulator=true"
            Dim dm = SyncedWithAHolder(ht, "u1", "BLU_9001")
            dm.StartWatchingTables()
            hub.Push("{""metricType"":""GEOFENCE"",""policyId"":1328,""uniqueDeviceId"":9001,""newState"":""ALERT"",""timestamp"":1630353490180}")
            Dim sw = Stopwatch.StartNew()
            ' The test waits up to 30 s for a checkpoint blob under host/hub/$default/checkpoint/,
            ' the sign that the event was received.
            While Not container.GetBlobs(New Azure.Storage.Blobs.Models.GetBlobsOptions With {.Prefix = "localhost/bz-hub/$default/checkpoint/"}).Any() AndAlso sw.ElapsedMilliseconds < 30000
                Threading.Thread.Sleep(200)
            End While
            dm.StopWatchingTables()
            ' The geofence event is queued with the OCCUPANCY type and is not yet applied.
            Assert.Equal(CInt(LISTS.OCCUPANCY), CInt(Rows("SELECT type FROM software_event_queue").Rows(0)(0)))
            dm.ProcessSoftwareEvents() ' what 042's software-event timer runs
            ' Policy 1328 is zone "Production", where processing the queue must place Ada.
            Assert.Equal("Production", CStr(Rows("SELECT z.name FROM user_occupancy o JOIN users u ON u.id = o.id JOIN zones z ON z.id = o.current_zone_id WHERE u.external_id = 'u1'").Rows(0)(0)))
        Finally
            blobs.Kill()
            hub.Stop()
            host.Stop()
        End Try
    End Sub

    ' A stand-in under the repository's stubs/ that node serves.
    Private Shared Function StartNode(sScript As String, sArgs As String) As Process
        ' The script path is resolved from the output directory up to the repository's stubs.
        ' UseShellExecute is False so node starts directly and the returned Process can be killed.
        Return Process.Start(New ProcessStartInfo("node", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs", sScript) & " " & sArgs) With {.UseShellExecute = False})
    End Function

    <Fact>
    Public Sub GetStatusReportsAStandInThatIsDownOrRefusesTheKey()
        Dim host As New cBluvisionStandIn(Seed())
        host.Start(PORT + 2)
        Try
            Dim guid, g2 As Guid
            Assert.True(StartDataManager(DATAMANAGER_TYPE.BLUVISION, Settings(PORT + 2), guid).GetConnectedStatus(guid, ""))
            ' The key "other" is not the seed's bzid, so the login is refused and the status is
            ' False.
            Assert.False(StartDataManager(DATAMANAGER_TYPE.BLUVISION, Settings(PORT + 2, "other"), g2).GetConnectedStatus(g2, ""))
        Finally
            host.Stop()
        End Try
        Dim g3 As Guid
        ' No host of this test listens on PORT + 3, so this manager finds its server down.
        Assert.False(StartDataManager(DATAMANAGER_TYPE.BLUVISION, Settings(PORT + 3), g3).GetConnectedStatus(g3, ""))
    End Sub

End Class
