' Keeps a local store of badges, readers, doors and zones in step with a beacon-tracking REST API.
' It also turns that API's policy alert events into badge activities, muster activities or
' last-zone updates. UpdateTables pulls beacons, BluFi devices and policies over HTTP, maps them
' to BaseData and raises update and removal events on the base class. StartWatchingTables reloads
' the zone and door caches, then starts an Azure Event Hubs processor or a background Kinesis
' polling thread, chosen by event_provider; both only queue the raw event JSON. Queued events come
' back through ProcessSoftwareEvent or ProcessMessageQueueSoftwareEventList into ProcessEvent,
' which maps them using those caches. SetSettings must run first so the key, project id and
' provider are in place.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Threading
Imports Amazon
Imports Amazon.Kinesis
Imports Amazon.Kinesis.Model
Imports Amazon.Runtime
Imports Azure.Messaging.EventHubs
Imports Azure.Messaging.EventHubs.Processor
Imports Azure.Storage.Blobs
Imports DataManagerBase.modDataManagerEnums
Imports Newtonsoft.Json
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral

''' <summary>
''' Plugin data manager reported as BLUVISION; its runtime state lives in the fields below, which
''' SetSettings fills.
''' </summary>
Public Class BluvisionDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Constants"


    ''' <summary>
    ''' These delegate shapes let UpdateGenericTable take a loader, a row mapper (with or without an
    ''' open connection) and the callbacks that publish updated and deleted records.
    ''' </summary>
    Public Delegate Function GetDataDelegate() As DataTable
    Public Delegate Function BaseDataDelegateMapData(dr As DataRow) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(dr As DataRow, conn As DbConnection) As BaseData
    Public Delegate Sub DelegateRecordsUpdated(lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordDeleted(lst As List(Of BaseData))

#End Region
#Region "Variables"
    Private m_sKey As String = ""
    Private m_sProjectID As String = ""
    Private m_sBadgeNoField As String = ""
    ''' <summary>
    ''' One HttpClient serves every request from this instance; the bzid header is set on each
    ''' HttpRequestMessage, not on the client.
    ''' </summary>
    Private ReadOnly client As New System.Net.Http.HttpClient

    ''' <summary>
    ''' Replaced by api_base_url in SetSettings; routes are appended by plain concatenation, so a
    ''' replacement base must end with a slash.
    ''' </summary>
    Private m_sPath As String = "https://bluzone.io/portal/papis/v1/"
    ''' <summary>
    ''' Each route takes the project id as {0}; e.g. project 42 with the beacon route gives
    ''' projects/42/devices/beacons after the base URL.
    ''' </summary>
    Private Const m_sGetProject As String = "projects/{0}"
    Private Const m_sGetCards As String = "projects/{0}/devices/beacons"
    Private Const m_sGetBluFi As String = "projects/{0}/devices/blufis"
    Private Const m_sGetPolicies As String = "projects/{0}/policies"

    ''' <summary>
    ''' AZURE or AWS selects the event consumer in StartWatchingTables; any other value starts none.
    ''' </summary>
    Private m_sProvider As String = ""

    ''' <summary>
    ''' Policy ids whose events can count as muster events; SetSettings refills it from
    ''' muster_policy_ids, and ProcessEvent reads it on event-processing threads.
    ''' </summary>
    Private m_cbMusterPolicyIDs As New ConcurrentBag(Of Integer)
    ''' <summary>
    ''' When False, a non-muster geofence event can at most become a UserLastZoneData update, never
    ''' a BadgeActivityData.
    ''' </summary>
    Private m_bCreateActivitiesWithGeofence As Boolean
#Region "Azure"
    Private m_sEventHubName As String = ""
    Private m_sEventHubNamespaceConString As String = ""
    Private m_sStorageConnectionString As String = ""
    Private m_sBlobContainerName As String = ""
    Private m_sConsumerGroup As String = ""
    ''' <summary>
    ''' Created by CreateAzureEventProcessor and stopped by StopEventProcessor.
    ''' </summary>
    Dim eventClient As EventProcessorClient
#End Region

#Region "AWS"
    Private m_sAWSStreamName As String = ""
    Private m_sAWSAccessKey As String = ""
    Private m_sAWSSecretKey As String = ""
    ''' <summary>
    ''' Pause in milliseconds after each GetRecords round in AWSEventThread.
    ''' </summary>
    Private m_sAWSMSBetweenShardIteration As Integer = 100
    ''' <summary>
    ''' Stays Nothing unless aws_region is present and non-empty.
    ''' </summary>
    Private m_region As RegionEndpoint
#End Region

    ''' <summary>
    ''' Dictionary used to cache zones with external_ids 
    ''' </summary>
    Private m_cdZones As ConcurrentDictionary(Of String, Integer) = New ConcurrentDictionary(Of String, Integer)

    ''' <summary>
    ''' Dictionary used to cache doors with external_ids 
    ''' </summary>
    Private m_cdDoors As ConcurrentDictionary(Of String, DoorData) = New ConcurrentDictionary(Of String, DoorData)
    Private m_sSequenceNumber As String = ""
    ''' <summary>
    ''' Arrival time of the last Kinesis record read. It is the AT_TIMESTAMP start whenever a new
    ''' shard iterator is needed, and it is persisted as last_timestamp.
    ''' </summary>
    Private m_LastDateTime As Date
    ''' <summary>
    ''' Empty means the next round must request a fresh iterator; every GetRecords failure clears
    ''' it.
    ''' </summary>
    Private m_sNextShardIterator As String = ""
    Private m_htUserLastScan As New Hashtable
    Private m_AWSEventThread As Thread = Nothing
    ''' <summary>
    ''' Stop flag polled by AWSEventThread once per round; m_bThreadRunning is the loop's answer
    ''' back to DestroyAWSEventThread.
    ''' </summary>
    Private m_bExitThread As Boolean = False
    Private m_bThreadRunning As Boolean = False
#End Region
#Region "Functions"
    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.BLUVISION
    End Function

    ''' <summary>
    ''' Sends a blocking GET with the project key in the bzid header and returns the body as text.
    ''' Every failure, including a non-success status turned into an exception by
    ''' EnsureSuccessStatusCode, is caught and reported only through sErr, so callers get an empty
    ''' string. sErr is left as it was on success.
    ''' </summary>
    Private Function HTTPGet(sRoute As String, ByRef sErr As String) As String
        Dim sResponse As String = ""
        Try
            Using request As New Net.Http.HttpRequestMessage
                request.RequestUri = New Uri(sRoute)
                request.Method = Net.Http.HttpMethod.Get
                request.Headers.Add("bzid", m_sKey)

                Using response As Net.Http.HttpResponseMessage = client.SendAsync(request).Result

                    response.EnsureSuccessStatusCode()
                    sResponse = response.Content.ReadAsStringAsync().Result

                End Using
            End Using

        Catch ex As Exception
            sErr = "Failed to connect to Bluzone: " & ex.Message
        End Try
        Return sResponse
    End Function

    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    ''' <summary>
    ''' Status is whatever TestConnect reports, so each status check makes a live request.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Return TestConnect(sErr)
    End Function

    ''' <summary>
    ''' Copies the recognised keys from the base-stored settings into typed fields. Absent keys
    ''' leave the current field values as they are, except consumer_group and last_timestamp, which
    ''' fall back to defaults.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        If m_htSettings.Contains("private_key") Then
            m_sKey = m_htSettings("private_key")
        End If
        If m_htSettings.Contains("project_id") Then
            m_sProjectID = m_htSettings("project_id")
        End If
        If m_htSettings.Contains("api_base_url") Then
            m_sPath = m_htSettings("api_base_url")
        End If

        If m_htSettings.ContainsKey("badge_no_field") Then
            m_sBadgeNoField = m_htSettings("badge_no_field")
        End If

        If m_htSettings.Contains("event_provider") Then
            m_sProvider = m_htSettings("event_provider")
        End If

        If m_htSettings.Contains("event_hub_name") Then
            m_sEventHubName = m_htSettings("event_hub_name")
        End If

        If m_htSettings.Contains("event_hub_connection_string") Then
            m_sEventHubNamespaceConString = m_htSettings("event_hub_connection_string")
        End If

        If m_htSettings.Contains("storage_connection_string") Then
            m_sStorageConnectionString = m_htSettings("storage_connection_string")
        End If

        If m_htSettings.Contains("container_name") Then
            m_sBlobContainerName = m_htSettings("container_name")
        End If

        If m_htSettings.Contains("consumer_group") Then
            m_sConsumerGroup = m_htSettings("consumer_group")
            ' An empty consumer_group, like a missing one, becomes the Event Hubs default group
            ' name.
            If String.IsNullOrEmpty(m_sConsumerGroup) Then
                m_sConsumerGroup = "$Default"
            End If
        Else
            m_sConsumerGroup = "$Default"
        End If

        If m_htSettings.ContainsKey("aws_stream_name") Then
            m_sAWSStreamName = m_htSettings("aws_stream_name")
        End If

        If m_htSettings.ContainsKey("aws_access_key") Then
            m_sAWSAccessKey = m_htSettings("aws_access_key")
        End If

        If m_htSettings.ContainsKey("aws_secret_key") Then
            m_sAWSSecretKey = m_htSettings("aws_secret_key")
        End If

        If m_htSettings.ContainsKey("aws_region") Then
            Dim sTmp As String = m_htSettings("aws_region")
            If Not String.IsNullOrEmpty(sTmp) Then
                ' Converted to a RegionEndpoint once here; AWSEventThread hands it to the Kinesis
                ' client.
                m_region = RegionEndpoint.GetBySystemName(sTmp)
            End If
        End If

        If m_htSettings.ContainsKey("aws_ms_between_shard_iteration") Then
            ' The stored value is converted to Integer by late binding on assignment.
            m_sAWSMSBetweenShardIteration = m_htSettings("aws_ms_between_shard_iteration")
        End If

        ' The resume point is capped at one day back. A stored time three days old becomes now
        ' minus 24 hours, while one from an hour ago is kept. With no stored value, reading starts
        ' from now.
        If m_htSettings.ContainsKey("last_timestamp") Then
            m_LastDateTime = m_htSettings("last_timestamp")
            If m_LastDateTime < DateTime.Now.AddDays(-1) Then
                m_LastDateTime = DateTime.Now.AddDays(-1)
            End If
        Else
            m_LastDateTime = DateTime.Now
        End If

        If m_htSettings.ContainsKey("muster_policy_ids") Then
            Dim sTmp As String = m_htSettings("muster_policy_ids")
            ' The bag is drained one item at a time, so ids from an earlier call do not linger.
            While m_cbMusterPolicyIDs.IsEmpty = False
                m_cbMusterPolicyIDs.TryTake(Nothing)
            End While

            If Not String.IsNullOrEmpty(sTmp) Then
                ' Splits on commas and skips empty or blank pieces: "12,,34, " yields 12 and 34.
                Dim sArr() = sTmp.Split(",")
                For Each s In sArr
                    If Not String.IsNullOrEmpty(s) AndAlso Not String.IsNullOrWhiteSpace(s.Trim) Then
                        ' The untrimmed piece is converted to Integer as it is added to the
                        ' Integer bag.
                        m_cbMusterPolicyIDs.Add(s)
                    End If
                Next
            End If
        End If

        If m_htSettings.ContainsKey("create_activities_with_geofence") Then

            m_bCreateActivitiesWithGeofence = m_htSettings.Item("create_activities_with_geofence")

        End If
    End Sub


    ''' <summary>
    ''' The dialog edits this same settings Hashtable, so saved values reach the typed fields only
    ''' when SetSettings reads them again.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmHome As New frmBluvisionDataManager
        Return frmHome.ShowBluvisionDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' The caches are reloaded before any consumer starts, because the event mappers resolve policy
    ''' and BluFi ids through them.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()

        ReloadZonesConcurrentDictionary()
        ReloadDoorsConcurrentDictionary()

        If m_sProvider = "AZURE" Then
            CreateAzureEventProcessor()
        ElseIf m_sProvider = "AWS" Then
            CreateAWSEventThread()
        End If
    End Sub

    ''' <summary>
    ''' Maps each live zone's external_id to its id for MapGeofenceEvent; TryAdd keeps the first row
    ''' when two zones share an external_id.
    ''' </summary>
    Private Sub ReloadZonesConcurrentDictionary()
        m_cdZones.Clear()

        Dim sSQL As String = ("SELECT id, external_id FROM zones WHERE external_id IS NOT NULL and deleted_at IS NULL")
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                m_cdZones.TryAdd(NullToString(dr.Item("external_id")), NullToInteger(dr.Item("id")))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Caches whole live door rows as DoorData, keyed by external_id, for MapProxAlertEvent; on
    ''' duplicate keys the first row wins.
    ''' </summary>
    Private Sub ReloadDoorsConcurrentDictionary()
        m_cdDoors.Clear()

        Dim sSQL As String = ("SELECT * FROM doors WHERE external_id IS NOT NULL and deleted_at IS NULL ")
        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                m_cdDoors.TryAdd(NullToString(dr.Item("external_id")), New DoorData(dr))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stops both consumers before the base shutdown; each stop call does nothing when its consumer
    ''' was never created. StopEventProcessor is Async Sub and is not awaited, so the Azure
    ''' processor may still be stopping when the base shutdown runs.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        StopEventProcessor()
        DestroyAWSEventThread()
        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Activities and occupancy arrive only through events, so the scheduled pulls report success
    ''' without doing work.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Return True
    End Function

    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs the badge, reader/door and zone pulls in that order and stops at the first failure.
    ''' Later steps are skipped, and the finish line is still logged.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bRet = True
        RaiseLoggedEvent("Full Table Update Begin: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)

        If bRet Then
            bRet = UpdateBadges()
        End If

        If bRet Then
            bRet = UpdateReadersAndDoors()
        End If

        If bRet Then
            bRet = UpdateZones()
        End If

        RaiseLoggedEvent("Full Table Update Finish: " & Now.ToLongTimeString, LOG_TYPE.INFORMATION)
        Return bRet
    End Function

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()
    End Sub

    ''' <summary>
    ''' The queued object is the raw event JSON string; the other arguments are not used.
    ''' </summary>
    Public Overrides Function ProcessSoftwareEvent(obj As Object, lType As LISTS, ByRef lBaseData As List(Of BaseData), bRemoveEvent As Boolean, ByRef sErr As String) As Boolean
        Dim sEvent = CType(obj, String)
        Return ProcessEvent(sEvent, lBaseData)
    End Function

    ''' <summary>
    ''' Message-queue entries hold the JSON in Base64-serialized form, so it is decoded first. The
    ''' caller's connection and transaction are passed on to the database lookups.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object,
                                                                   ByRef lst As List(Of BaseData),
                                                                   conn As DbConnection,
                                                                   trans As DbTransaction,
                                                                   ByRef sErr As String) As Boolean
        Dim sEvent = CType(DeSerializeDataFromB64(CType(obj, String)), String)
        Return ProcessEvent(sEvent, lst, conn, trans)
    End Function

    ''' <summary>
    ''' Returns True when any open muster activity exists, meaning muster_id is NULL and the row is
    ''' not deleted. A site id of zero or less drops the site filter, and ProcessEvent passes -1 so
    ''' every site counts. LIMIT 2 keeps the read small, since only existence matters.
    ''' </summary>
    Private Function MusterActivitiesExist(iMusterSiteID As Integer, conn As DbConnection, trans As DbTransaction) As Boolean
        Dim bRet As Boolean = False
        Dim sErr As String = ""
        Dim sSiteClaus As String = ""
        If iMusterSiteID > 0 Then
            sSiteClaus = " AND muster_site_id =" & iMusterSiteID
        End If
        Dim sSQL As String = "SELECT id FROM muster_activities WHERE muster_id IS NULL AND deleted_at IS NULL " & sSiteClaus & " LIMIT 2 "

        Dim dt = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, sErr)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            bRet = True
        End If

        Return bRet
    End Function
    ''' <summary>
    ''' Deserializes one event and marks it as a muster event only when its policy is in the muster
    ''' list and an open muster exists. It then maps GEOFENCE and PROXIMITY_ALERT metrics; other
    ''' metric types produce nothing. A parse or mapping error is logged and returns False. A mapped
    ''' record is appended to lbd, and the whole list, not just the new item, is raised as
    ''' activities or last-zone updates.
    ''' </summary>
    Private Function ProcessEvent(sIn As String, ByRef lbd As List(Of BaseData), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim bResult As Boolean = True
        Dim blRet As BaseData = Nothing

        Dim bIsMusterEvent As Boolean = False

        Try
            Dim pEvent = JsonConvert.DeserializeObject(Of PolicyEvent)(sIn)

            ' Contains on the bag scans every parsed id.
            If m_cbMusterPolicyIDs.Contains(pEvent.policyId) Then
                If MusterActivitiesExist(-1, conn, trans) Then
                    bIsMusterEvent = True
                End If

            End If


            If pEvent.metricType = "GEOFENCE" Then

                blRet = MapGeofenceEvent(pEvent, bIsMusterEvent, conn, trans)
            ElseIf pEvent.metricType = "PROXIMITY_ALERT" Then
                blRet = MapProxAlertEvent(pEvent, bIsMusterEvent, conn, trans)
            End If
        Catch ex As Exception
            bResult = False
            RaiseLoggedEvent("Error in ProcessSoftwareEvent: " & ex.Message, LOG_TYPE.ERROR)
        End Try

        If blRet IsNot Nothing Then
            lbd.Add(blRet)
            If TypeOf blRet Is BadgeActivityData Then
                RaiseActivitiesAdded(lbd)

            ElseIf TypeOf blRet Is UserLastZoneData Then
                RaiseUsersLastZoneUpdated(lbd, False)
            End If
        End If

        Return bResult
    End Function
#Region "AWS Event Handling"
    ''' <summary>
    ''' Reuses the thread object if one is still held; the background flag lets the process exit
    ''' without waiting for the polling loop.
    ''' </summary>
    Private Sub CreateAWSEventThread()
        If m_AWSEventThread Is Nothing Then
            m_AWSEventThread = New Thread(AddressOf AWSEventThread)
        End If
        ' Cleared before the start so that an earlier stop request does not end the new loop at
        ' once.
        m_bExitThread = False

        m_AWSEventThread.IsBackground = True
        m_AWSEventThread.Start()

    End Sub

    ''' <summary>
    ''' Asks the loop to stop, then checks m_bThreadRunning once a second for up to ten seconds, and
    ''' aborts the thread if it is still running. The sleep comes before the check, so stopping
    ''' takes at least one second whenever a thread exists.
    ''' </summary>
    Private Sub DestroyAWSEventThread()
        If Not m_AWSEventThread Is Nothing Then
            m_bExitThread = True

            For i = 1 To 10
                Threading.Thread.Sleep(1000)

                If m_bThreadRunning = False Then
                    Exit For
                End If
            Next

            If m_bThreadRunning Then
                m_AWSEventThread.Abort()

            End If
            m_AWSEventThread = Nothing
            m_bThreadRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Polls one Kinesis shard until the stop flag is set. Each round gets records from the saved
    ''' iterator or from a new AT_TIMESTAMP iterator, queues each record's payload as a software
    ''' event, saves the newest arrival time, sleeps, and checks the flag. Records are not mapped
    ''' here; ProcessEvent handles them when the queue is drained. If no shards are listed, the
    ''' thread ends at once.
    ''' </summary>
    Private Sub AWSEventThread()
        m_bThreadRunning = True

        Try
            Dim awsCredentials As New BasicAWSCredentials(m_sAWSAccessKey, m_sAWSSecretKey)
            Dim client As AmazonKinesisClient = New AmazonKinesisClient(awsCredentials, m_region)

            Dim bGetNewShardIterator As Boolean = False

            'Get Shard Name
            Dim listShardRequest = New ListShardsRequest
            listShardRequest.StreamName = m_sAWSStreamName
            Dim listSharesResult = client.ListShards(listShardRequest)

            If listSharesResult.Shards IsNot Nothing AndAlso listSharesResult.Shards.Count > 0 Then
                Dim sShardID As String = ""
                For Each shard In listSharesResult.Shards
                    RaiseLoggedEvent("Shard Info:" & shard.ShardId & vbCrLf &
                                     " Seq: " & shard.SequenceNumberRange.StartingSequenceNumber & "-" & shard.SequenceNumberRange.EndingSequenceNumber, LOG_TYPE.VERBOSE)
                    ' Only the last listed shard's id survives the loop; earlier shards are logged
                    ' but not read.
                    sShardID = shard.ShardId
                Next
                While True
                    ' After a throughput error caught by the outer handler, waits two seconds
                    ' before asking for a new iterator.
                    If bGetNewShardIterator Then
                        Threading.Thread.Sleep(2000)
                    End If
                    bGetNewShardIterator = False

                    Try
                        ' Snapshot compared after the records loop to decide whether
                        ' last_timestamp must be saved.
                        Dim dtPrev As Date = m_LastDateTime

                        Dim gri = New GetRecordsRequest()
                        If String.IsNullOrEmpty(m_sNextShardIterator) Then
                            Dim req As New GetShardIteratorRequest
                            req.ShardId = sShardID
                            req.StreamName = m_sAWSStreamName
                            req.ShardIteratorType = ShardIteratorType.AT_TIMESTAMP

                            ' A new iterator never starts more than 12 hours back; e.g. a saved
                            ' time of 20 hours ago is moved to 12 hours ago.
                            If m_LastDateTime < DateTime.Now.AddHours(-12) Then
                                m_LastDateTime = DateTime.Now.AddHours(-12)
                            End If
                            req.Timestamp = m_LastDateTime
                            Dim res = client.GetShardIterator(req)
                            gri.ShardIterator = res.ShardIterator
                            ' Up to 1000 records per GetRecords call on either path.
                            gri.Limit = 1000
                        Else
                            gri.ShardIterator = m_sNextShardIterator
                            gri.Limit = 1000
                        End If

                        Dim grr As GetRecordsResponse = Nothing
                        Try
                            grr = client.GetRecords(gri)
                        Catch pe As ProvisionedThroughputExceededException
                            bGetNewShardIterator = True
                            m_sNextShardIterator = ""
                            grr = Nothing
                            RaiseLoggedEvent("AWS Throughput Error: " & GetExceptionText(pe, 25), LOG_TYPE.ERROR)
                        Catch ex As Exception
                            m_sNextShardIterator = ""
                            grr = Nothing
                        End Try
                        If bGetNewShardIterator Then
                            bGetNewShardIterator = False
                            Threading.Thread.Sleep(2000)
                        End If

                        If Not grr Is Nothing Then
                            ' The next round continues from where this batch ended.
                            m_sNextShardIterator = grr.NextShardIterator

                            For Each r In grr.Records
                                ' Arrival time is converted to local time to match the
                                ' DateTime.Now comparisons that cap the resume point.
                                m_LastDateTime = r.ApproximateArrivalTimestamp.Value.ToLocalTime
                                ' The record bytes are read as text with StreamReader's default
                                ' UTF-8 decoding.
                                Dim sObj = New System.IO.StreamReader(r.Data).ReadToEnd()
                                Dim sID As String = ""
                                Dim bOK As Boolean = False
                                ' The record goes to the message queue when MSMQ is enabled,
                                ' otherwise to the SOFTWARE_EVENTS list in the database. A failed
                                ' insert is logged and the loop moves on to the next record.
                                If m_bEnableMSMQ Then
                                    bOK = InsertSoftwareEventObjectIntoMessageQueue(sObj, sID, False)
                                Else
                                    bOK = InsertSoftwareEventObjectIntoDatabase(sObj, DataManagerBase.modDataManagerEnums.LISTS.SOFTWARE_EVENTS, False, sID, "", False)
                                End If

                                If bOK Then
                                    RaiseLoggedEvent("Data Inserted: " & sObj, LOG_TYPE.VERBOSE)
                                Else
                                    RaiseLoggedEvent("Failed to insert Data into Event Queue: " & sObj, LOG_TYPE.ERROR)
                                End If
                            Next
                        End If

                        'Check to see if the last stored timestamp has changed.  if so save to database
                        If dtPrev <> m_LastDateTime Then
                            ' Writing the time back into the settings and raising the state change
                            ' preserves the resume point, which SetSettings later reads as
                            ' last_timestamp.
                            m_htSettings("last_timestamp") = m_LastDateTime
                            RaiseTableStateChangedFromDataManager("last_timestamp", m_LastDateTime)
                        End If

                        ' The flag is checked only after a complete round. An exception in the
                        ' round skips this check, so the loop runs at least one more round.
                        If m_bExitThread Then
                            Exit While
                        End If

                    Catch tpe As ProvisionedThroughputExceededException
                        RaiseLoggedEvent("AWS Throughput Error2: " & GetExceptionText(tpe, 25), LOG_TYPE.ERROR)
                        bGetNewShardIterator = True
                        m_sNextShardIterator = ""
                    Catch ex As Exception
                        RaiseLoggedEvent("Failed to get Event Data: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)

                    End Try

                    Threading.Thread.Sleep(m_sAWSMSBetweenShardIteration)

                End While
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to start AWS Event Thread: " & ex.Message, LOG_TYPE.ERROR)
        End Try


        ' Tells DestroyAWSEventThread that the loop has ended, whether normally or after an error.
        m_bThreadRunning = False
    End Sub
#End Region
#Region "Azure Event Handling"
    ''' <summary>
    ''' Checkpoints are stored in the blob container, so the processor resumes each partition after
    ''' its last checkpointed event. As an Async Sub, it returns to StartWatchingTables while
    ''' StartProcessingAsync is still pending.
    ''' </summary>
    Private Async Sub CreateAzureEventProcessor()
        Dim storageClient As BlobContainerClient = New BlobContainerClient(m_sStorageConnectionString, m_sBlobContainerName)
        ' Create an EventProcessorClient instance to process events in the Event Hub
        eventClient = New EventProcessorClient(storageClient, m_sConsumerGroup, m_sEventHubNamespaceConString, m_sEventHubName)
        RaiseLoggedEvent("Registering EventProcessor...", LOG_TYPE.INFORMATION)

        ' Register handlers for processing events and handling errors
        AddHandler eventClient.ProcessEventAsync, AddressOf ProcessEventHandler
        AddHandler eventClient.ProcessErrorAsync, AddressOf ProcessErrorAsync

        ' Start processing events
        Await eventClient.StartProcessingAsync()
    End Sub

    Private Async Sub StopEventProcessor()
        If eventClient IsNot Nothing Then
            Await eventClient.StopProcessingAsync()
        End If
    End Sub

    ''' <summary>
    ''' Decodes each event body as UTF-8. It queues the body as a software event when activities
    ''' come from this data manager, else as an occupancy event when occupancy pulling is on; with
    ''' neither flag set, the body is only logged. The checkpoint is written after every event,
    ''' whatever the insert result.
    ''' </summary>
    Private Async Function ProcessEventHandler(eventargs As ProcessEventArgs) As Task
        RaiseLoggedEvent(String.Format("\tRecevied event: {0}", System.Text.Encoding.UTF8.GetString(eventargs.Data.Body.ToArray())), LOG_TYPE.VERBOSE)
        Dim bRet As Boolean = True
        Dim sErr = ""

        If m_bActivitiesFromDM Then
            bRet = InsertSoftwareEventObjectIntoDatabase(System.Text.Encoding.UTF8.GetString(eventargs.Data.Body.ToArray()), LISTS.SOFTWARE_EVENTS, False, sErr, "", False)
        ElseIf m_bPullOccupancy Then
            bRet = InsertSoftwareEventObjectIntoDatabase(System.Text.Encoding.UTF8.GetString(eventargs.Data.Body.ToArray()), LISTS.OCCUPANCY, False, sErr, "", False)
        End If

        If Not bRet Then
            RaiseLoggedEvent("Failed to insert activity into event queue.  Error- " & sErr, LOG_TYPE.ERROR)
        End If


        Await eventargs.UpdateCheckpointAsync(eventargs.CancellationToken)
    End Function
#End Region
    ''' <summary>
    ''' Logs the partition error and returns a completed task; the processor itself keeps running.
    ''' </summary>
    Private Function ProcessErrorAsync(eventargs As ProcessErrorEventArgs) As Task
        RaiseLoggedEvent($"\tPartition '{eventargs.PartitionId}': an unhandled exception was encountered. This was not expected to happen: " & eventargs.Exception.Message, LOG_TYPE.ERROR)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Loads a table and maps each row, opening one shared connection only when a related-data
    ''' mapper is given and rows exist. It then hands deleted and updated records to the callbacks.
    ''' Deletion detection runs on whatever was mapped, even after a load failure, except for
    ''' badge_activities, which are never checked. Returns False when the loader returns Nothing or
    ''' mapping throws.
    ''' </summary>
    Private Function UpdateGenericTable(GetDataFunction As GetDataDelegate, sXPETableName As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted) As Boolean
        Dim bRet As Boolean = True
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim conn As DbConnection = Nothing

        Try
            Dim dt As DataTable = Nothing

            If GetDataFunction IsNot Nothing Then
                dt = GetDataFunction.Invoke
            End If

            If dt IsNot Nothing Then
                If mapRelatedDataFunction IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    conn = g_dbConn.CreateDbConnection()
                    conn.Open()
                End If
                For Each dr As DataRow In dt.Rows
                    Dim bd As BaseData = Nothing
                    If mapRelatedDataFunction IsNot Nothing Then
                        bd = mapRelatedDataFunction.Invoke(dr, conn)
                    Else
                        bd = mapDataFunction.Invoke(dr)
                    End If
                    If bd IsNot Nothing Then
                        lst.Add(bd)
                    End If
                Next
            Else
                bRet = False
            End If
        Catch ex As Exception
            bRet = False
        Finally
            ' Closed and disposed in Finally, so an exception during mapping still releases the
            ' connection.
            If conn IsNot Nothing Then

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        If sXPETableName <> "badge_activities" Then
            lstDeleted = GetDeletedRecords(sXPETableName, lst, True, Nothing)
            If lstDeleted.Count > 0 Then
                deletedFunction.Invoke(lstDeleted)
            End If
        End If
        If lst.Count > 0 Then
            updatedFunction.Invoke(lst)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Fetches beacons and maps each to a badge, keeping the user link of any existing badge row.
    ''' It raises the updates, then raises removals for stored badges missing from the list. An
    ''' empty or failed HTTP response changes nothing and still returns True; only a body that
    ''' deserializes to Nothing returns False.
    ''' </summary>
    Private Function UpdateBadges() As Boolean
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As New List(Of BaseData)
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Dim sRoute As String = m_sPath & String.Format(m_sGetCards, m_sProjectID)

        Dim sResponse = HTTPGet(sRoute, sErr)
        If Not String.IsNullOrEmpty(sResponse) Then
            Dim pols = JsonConvert.DeserializeObject(Of List(Of Beacon))(sResponse)
            If pols IsNot Nothing Then
                Dim ht As New Hashtable
                Dim sSQL = "SELECT * FROM badges WHERE external_id IS NOT NULL AND external_id <> '' AND deleted_at IS NULL"
                Dim dt = g_dbConn.GetDataTableBySQL(sSQL)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        ' Keyed by the stored external_id; Mapbadge looks rows up with the
                        ' external id prefix prepended.
                        ht.Item(dr.Item("external_id")) = dr
                    Next
                End If

                For Each pol In pols
                    Dim bd = Mapbadge(pol, ht)
                    If bd IsNot Nothing Then
                        lst.Add(bd)
                    End If
                Next
                If lst.Count > 0 Then
                    RaiseBadgesUpdated(lst)
                End If
                lstDeleted = GetDeletedRecords("badges", lst, True, Nothing)

                If lstDeleted.Count > 0 Then
                    RaiseBadgesRemoved(lstDeleted)
                End If
            Else
                RaiseLoggedEvent("Failed to pull badges: " & sErr, LOG_TYPE.ERROR)
                bRet = False
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Each BluFi becomes a reader and also a door with the same external_id. Readers are raised
    ''' first, and reader ids are queried afterwards to fill each door's entry reader. Existing door
    ''' rows supply zone_1_id and zone_2_id, so a resync carries over the zones already stored for
    ''' that door.
    ''' </summary>
    Private Function UpdateReadersAndDoors() As Boolean
        Dim lst As New List(Of BaseData)
        Dim lstDeleted As List(Of BaseData)
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Dim sRoute As String = m_sPath & String.Format(m_sGetBluFi, m_sProjectID)

        Dim sResponse = HTTPGet(sRoute, sErr)
        If Not String.IsNullOrEmpty(sResponse) Then
            Dim pols = JsonConvert.DeserializeObject(Of List(Of BluFi))(sResponse)
            If pols IsNot Nothing Then
                For Each pol In pols
                    Dim bd = MapReader(pol)
                    lst.Add(bd)
                Next
                If lst.Count > 0 Then
                    RaiseReadersUpdated(lst)
                End If
                lstDeleted = GetDeletedRecords("readers", lst, True, Nothing)

                If lstDeleted.Count > 0 Then
                    RaiseReadersRemoved(lstDeleted)
                End If

                'Insert updates into doors table
                If lst.Count > 0 Then
                    Dim lstDoors As New List(Of BaseData)

                    'Create a list of reader.extern_id:readers.id
                    Dim sReadersSQL As String = "SELECT id, external_id FROM readers WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                    Dim dt = g_dbConn.GetDataTableBySQL(sReadersSQL, Nothing, Nothing, sErr)
                    Dim htReaders As New Hashtable
                    If dt IsNot Nothing Then
                        For Each dr As DataRow In dt.Rows
                            htReaders.Item(dr.Item("external_id")) = dr.Item("id")
                        Next
                    End If

                    'Generate list of doors (key=external_id)
                    Dim sDoorSQL As String = "SELECT * FROM doors WHERE external_id IS NOT NULL AND deleted_at IS NULL"
                    Dim dtDoors = g_dbConn.GetDataTableBySQL(sDoorSQL, Nothing, Nothing, sErr)
                    Dim htDoors As New Hashtable

                    If dtDoors IsNot Nothing Then
                        For Each dr As DataRow In dtDoors.Rows
                            htDoors.Item(dr.Item("external_id")) = dr
                        Next
                    End If

                    For Each br In lst
                        Dim oDoor As BaseData = MapDoorFromReader(br, htReaders, htDoors)
                        If oDoor IsNot Nothing Then
                            lstDoors.Add(oDoor)
                        End If
                    Next

                    If lstDoors IsNot Nothing Then
                        RaiseDoorsUpdated(lstDoors)
                    End If
                End If
            Else
                RaiseLoggedEvent("Failed to pull readers: " & sErr, LOG_TYPE.ERROR)
                bRet = False
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the project's policies as List(Of Policy), or Nothing on failure with the reason in
    ''' sErr. It has no declared return type, so callers cast the Object result.
    ''' </summary>
    Public Function GetPolicies(ByRef sErr As String)
        Dim pols As List(Of Policy) = Nothing
        Try
            Dim sRoute As String = m_sPath & String.Format(m_sGetPolicies, m_sProjectID)

            Dim sResponse = HTTPGet(sRoute, sErr)
            If Not String.IsNullOrEmpty(sResponse) Then
                pols = JsonConvert.DeserializeObject(Of List(Of Policy))(sResponse)

            End If
        Catch ex As Exception
            sErr = ex.Message
        End Try

        Return pols
    End Function

    ''' <summary>
    ''' Each policy becomes a zone keyed by policy id, and stored zones no longer returned are
    ''' raised as removed.
    ''' </summary>
    Private Function UpdateZones() As Boolean
        Dim lst As New List(Of BaseData)
        Dim bRet As Boolean = True
        Dim sErr As String = ""


        Dim pols As List(Of Policy) = CType(GetPolicies(sErr), List(Of Policy))
        If pols IsNot Nothing Then


            For Each pol In pols
                Dim bd = MapZone(pol)
                If bd IsNot Nothing Then
                    lst.Add(bd)
                End If
            Next
            If lst.Count > 0 Then
                RaiseZonesUpdated(lst)
            End If
            Dim lstDeleted = GetDeletedRecords("zones", lst, True, Nothing)

            If lstDeleted.Count > 0 Then
                RaiseZonesRemoved(lstDeleted)
            End If
        Else
            RaiseLoggedEvent("Failed to pull zones: " & sErr, LOG_TYPE.ERROR)
            bRet = False
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' The connection counts as good only when the project response contains the text projectId. An
    ''' HTTP failure yields an empty body and therefore False.
    ''' </summary>
    Private Function TestConnect(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sRoute As String = m_sPath & String.Format(m_sGetProject, m_sProjectID)

        Dim sResponse As String = HTTPGet(sRoute, sErr)

        If sResponse.Contains("projectId") Then
            bRet = True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' The badge's external_id is BLU_ plus the device id, and the stored-row lookup prepends
    ''' GetExternalIDPrefix(). E.g. prefix P_ and device 77 look up P_BLU_77, and a match copies
    ''' user_id so the badge keeps its user. badge_no comes from the field named by badge_no_field,
    ''' with deviceId used for an empty or unrecognised choice.
    ''' </summary>
    Private Function Mapbadge(beek As Beacon, htBadges As Hashtable) As BaseData
        Dim bd As BadgeData = Nothing

        If beek IsNot Nothing Then
            bd = New BadgeData
            bd.external_id = "BLU_" & beek.deviceId
            If htBadges.ContainsKey(GetExternalIDPrefix() & "BLU_" & beek.deviceId) Then
                Dim dr = CType(htBadges.Item(GetExternalIDPrefix() & "BLU_" & beek.deviceId), DataRow)
                bd.user_id = NullToInteger(dr.Item("user_id"))
            End If

            If Not String.IsNullOrEmpty(m_sBadgeNoField) Then
                If m_sBadgeNoField = "deviceId" Then
                    bd.badge_no = beek.deviceId
                ElseIf m_sBadgeNoField = "eddystoneUidInstance" Then
                    bd.badge_no = beek.configuration.eddystoneUidInstance
                ElseIf m_sBadgeNoField = "iBeaconUuidValue" Then
                    bd.badge_no = beek.configuration.iBeaconUuidValue
                Else
                    bd.badge_no = beek.deviceId
                End If
            Else
                bd.badge_no = beek.deviceId
            End If
        End If
        Return bd
    End Function

    ''' <summary>
    ''' Latitude goes to external_data_2 and longitude to external_data, both kept as strings.
    ''' </summary>
    Private Function MapReader(blu As BluFi) As BaseData
        Dim bd As ReaderData = Nothing

        If blu IsNot Nothing Then
            bd = New ReaderData
            bd.external_id = blu.deviceId
            bd.name = blu.name
            bd.external_data_2 = blu.latitude
            bd.external_data = blu.longitude
        End If
        Return bd
    End Function

    ''' <summary>
    ''' Builds a door with the same external_id and name as the reader. A reader missing from
    ''' htreaders gives Nothing, which converts to 0 for the entry reader id. Zones are copied from
    ''' an existing door row with that external_id, if there is one.
    ''' </summary>
    Private Function MapDoorFromReader(bd As ReaderData, htreaders As Hashtable, htdoors As Hashtable) As Object
        'Retrieves externalid of reader from BluFi args
        Dim extID As Integer = htreaders.Item(bd.external_id)
        Dim door As DoorData = New DoorData

        door.external_id = bd.external_id
        door.name = bd.name
        door.external_entry_reader_id = extID

        'If htdoors contains key, get Dataview and set zones; If not, return door without zones
        If htdoors.ContainsKey(bd.external_id) Then
            Dim dr As DataRow = CType(htdoors.Item(bd.external_id), DataRow)

            If dr IsNot Nothing Then
                door.zone_1_id = dr.Item("zone_1_id")
                door.zone_2_id = dr.Item("zone_2_id")
            End If
        End If

        Return door
    End Function

    ''' <summary>
    ''' The policy id becomes the zone's external_id, the location id goes to external_data_2 and
    ''' the metric type to external_data.
    ''' </summary>
    Private Function MapZone(pol As Policy) As BaseData
        Dim bd As ZoneData = Nothing

        If pol IsNot Nothing Then
            bd = New ZoneData
            bd.external_id = pol.policyId
            bd.name = pol.name
            bd.external_data_2 = pol.locationId
            bd.external_data = pol.metricType
        End If
        Return bd
    End Function

    ''' <summary>
    ''' Turns a geofence alert for a beacon into a record of the badge's user entering the policy's
    ''' zone. Events in state OK, unknown policies and badges with no live user give Nothing. During
    ''' a muster, the result is a MusterActivityData unless the user already has an open muster row.
    ''' Otherwise it is a BadgeActivityData when both activity flags are on, or a UserLastZoneData
    ''' when occupancy pulling is on.
    ''' </summary>
    Private Function MapGeofenceEvent(e As PolicyEvent, bIsMusterEvent As Boolean, conn As DbConnection, trans As DbTransaction) As BaseData
        Dim ba As BaseData = Nothing
        Dim bdact As MusterActivityData = Nothing


        Dim sErr As String = ""
        If e IsNot Nothing Then


            ' OK is treated as cleared and produces nothing; any other state, e.g. ALERT, is
            ' mapped.
            If e.newState = "OK" Then Return Nothing


            ' Zone cache keys are stored external ids carrying the prefix, so the prefix is put
            ' before the numeric policy id; e.g. policy 55 with prefix P_ looks up P_55.
            If m_cdZones.ContainsKey(GetExternalIDPrefix() & e.policyId.ToString) Then
                Dim iZoneID As Integer = m_cdZones.Item(GetExternalIDPrefix() & e.policyId)
                Dim sSQL As String = "SELECT u.id as user_id, u.external_id, u.first_name, u.last_name,
                                  u.picture_id, u.last_name + ', ' + u.first_name as user_name,
                                  b.badge_no, b.id as badge_id,
                                  user_occupancy.current_zone_id
                                  FROM users u
                                  LEFT JOIN user_occupancy on user_occupancy.id=u.id
                                  LEFT JOIN badges b ON b.user_id = u.id
                                  WHERE u.deleted_at IS NULL AND b.deleted_at IS NULL
                                  AND b.external_id=@external_id"

                Dim lpiParms As New List(Of DbParameter)
                Dim dt As DataTable

                ' The badge key follows Mapbadge: the prefix, then BLU_, then the unique device
                ' id.
                lpiParms.Add(g_dbConn.NewDbParameter("external_id", DbType.String, GetExternalIDPrefix() & "BLU_" & e.uniqueDeviceId.ToString))

                dt = g_dbConn.GetDataTableBySQL(sSQL, lpiParms, conn, trans, sErr)
                ' Only the first matching row is used.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If bIsMusterEvent Then


                        Dim iMusterSiteID As Integer = -1


                        lpiParms.Clear()
                        lpiParms.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, NullToInteger(dt.Rows(0).Item("user_id"))))
                        Dim sMusterSQL = "SELECT TOP 1 id FROM muster_activities WHERE user_id=@user_id AND deleted_at IS NULL AND muster_id IS NULL "
                        ' The scalar is the id of the user's open muster row. A value below 1
                        ' means none was found and a new row is built, so these events give each
                        ' user at most one open muster entry.
                        Dim iRowCnt = g_dbConn.ExecuteScalarQuery(sMusterSQL, lpiParms, "", conn, trans, sErr)
                        If iRowCnt < 1 Then
                            bdact = New MusterActivityData
                            ' A NULL current_zone_id gives -1 as the start zone.
                            bdact.zone_start_id = NullToInteger(dt.Rows(0).Item("current_zone_id"), -1)
                            bdact.zone_end_id = iZoneID
                            ' e.timestamp is milliseconds since 1970-01-01 with no time-zone
                            ' conversion; 90000 gives 1970-01-01 00:01:30.
                            bdact.timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            bdact.user_id = NullToInteger(dt.Rows(0).Item("user_id"))
                            bdact.badge_id = NullToInteger(dt.Rows(0).Item("badge_id"))
                            bdact.user_name = NullToString(dt.Rows(0).Item("user_name"))
                            bdact.badge_no = NullToString(dt.Rows(0).Item("badge_no"))
                            bdact.status = "VERIFIED"
                            bdact.muster_site_id = iMusterSiteID
                            bdact.entry_granted = True

                            Dim uo As New UserData
                            uo.user_occupancy.id = NullToInteger(dt.Rows(0).Item("user_id"))
                            uo.first_name = NullToString(dt.Rows(0).Item("first_name"))
                            uo.last_name = NullToString(dt.Rows(0).Item("last_name"))
                            uo.badge_no = NullToString(dt.Rows(0).Item("badge_no"))
                            uo.picture_id = NullToInteger(dt.Rows(0).Item("picture_id"))

                            uo.user_occupancy.last_seen_timestamp = bdact.timestamp
                            uo.user_occupancy.current_zone_timestamp = bdact.timestamp
                            bdact.user = uo

                            ba = bdact

                        End If

                    Else
                        ' Both flags must be set for a badge activity; And evaluates both
                        ' operands.
                        If m_bActivitiesFromDM And m_bCreateActivitiesWithGeofence Then


                            Dim da As New BadgeActivityData

                            da.zone_start_id = NullToInteger(dt.Rows(0).Item("current_zone_id"), -1)
                            da.zone_end_id = iZoneID

                            da.timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            ' Unlike the NullToInteger calls in the muster branch, these casts
                            ' throw on a NULL column, and ProcessEvent then logs the error.
                            da.user_id = CType(dt.Rows(0).Item("user_id"), Integer)
                            da.badge_id = CType(dt.Rows(0).Item("badge_id"), Integer)
                            da.user_name = CType(dt.Rows(0).Item("user_name"), String)
                            da.badge_no = CType(dt.Rows(0).Item("badge_no"), String)
                            da.entry_granted = True
                            ba = da

                        ElseIf m_bPullOccupancy Then
                            Dim da As New UserLastZoneData
                            da.id = CType(dt.Rows(0).Item("user_id"), Integer)

                            da.current_zone_id = iZoneID
                            If dt.Rows(0).Item("external_id") IsNot DBNull.Value Then
                                da.external_id = NullToString(dt.Rows(0).Item("external_id"))
                            End If
                            da.current_zone_timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            da.last_seen_timestamp = da.current_zone_timestamp
                            ba = da

                        End If
                    End If
                End If
            End If
        End If
        Return ba


    End Function

    ''' <summary>
    ''' Maps a proximity alert from a BluFi to a pass through the door cached under that BluFi id,
    ''' moving the user from zone_1 to zone_2. Filtering and the muster, activity or occupancy
    ''' choice follow MapGeofenceEvent. The difference is that the badge activity needs only the
    ''' activities flag, and it records the door and reader.
    ''' </summary>
    Private Function MapProxAlertEvent(e As PolicyEvent, bIsMusterEvent As Boolean, conn As DbConnection, trans As DbTransaction) As BaseData
        Dim ba As BaseData = Nothing
        Dim bdact As MusterActivityData = Nothing


        Dim sErr As String = ""
        If e IsNot Nothing Then

            If e.newState = "OK" Then Return Nothing

            ' The door cache key is the prefix followed by the numeric BluFi id.
            If m_cdDoors.ContainsKey(GetExternalIDPrefix() & e.blufiId.ToString) Then
                Dim doorCache As DoorData = m_cdDoors.Item(GetExternalIDPrefix() & e.blufiId)

                If doorCache Is Nothing Then Return Nothing
                Dim sSQL As String = "SELECT u.id as user_id, u.external_id, u.first_name, u.last_name,
                                  u.picture_id, u.last_name + ', ' + u.first_name as user_name,
                                  b.badge_no, b.id as badge_id,
                                  user_occupancy.current_zone_id
                                  FROM users u
                                  LEFT JOIN user_occupancy on user_occupancy.id=u.id
                                  LEFT JOIN badges b ON b.user_id = u.id
                                  WHERE u.deleted_at IS NULL AND b.deleted_at IS NULL
                                  AND b.external_id=@external_id"

                Dim lpiParms As New List(Of DbParameter)
                Dim dt As DataTable

                lpiParms.Add(g_dbConn.NewDbParameter("external_id", DbType.String, GetExternalIDPrefix() & "BLU_" & e.uniqueDeviceId.ToString))

                dt = g_dbConn.GetDataTableBySQL(sSQL, lpiParms, conn, trans, sErr)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If bIsMusterEvent Then


                        Dim iMusterSiteID As Integer = -1


                        lpiParms.Clear()
                        lpiParms.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, NullToInteger(dt.Rows(0).Item("user_id"))))
                        Dim sMusterSQL = "SELECT TOP 1 id FROM muster_activities WHERE user_id=@user_id AND deleted_at IS NULL AND muster_id IS NULL "
                        Dim iRowCnt = g_dbConn.ExecuteScalarQuery(sMusterSQL, lpiParms, "", conn, trans, sErr)
                        If iRowCnt < 1 Then
                            bdact = New MusterActivityData
                            bdact.zone_start_id = doorCache.zone_1_id
                            bdact.zone_end_id = doorCache.zone_2_id
                            bdact.timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            bdact.user_id = NullToInteger(dt.Rows(0).Item("user_id"))
                            bdact.badge_id = NullToInteger(dt.Rows(0).Item("badge_id"))
                            bdact.user_name = NullToString(dt.Rows(0).Item("user_name"))
                            bdact.badge_no = NullToString(dt.Rows(0).Item("badge_no"))
                            bdact.status = "VERIFIED"
                            bdact.reader_id = doorCache.external_entry_reader_id
                            bdact.muster_site_id = iMusterSiteID
                            bdact.entry_granted = True

                            Dim uo As New UserData
                            uo.user_occupancy.id = NullToInteger(dt.Rows(0).Item("user_id"))
                            uo.first_name = NullToString(dt.Rows(0).Item("first_name"))
                            uo.last_name = NullToString(dt.Rows(0).Item("last_name"))
                            uo.badge_no = NullToString(dt.Rows(0).Item("badge_no"))
                            uo.picture_id = NullToInteger(dt.Rows(0).Item("picture_id"))

                            uo.user_occupancy.last_seen_timestamp = bdact.timestamp
                            uo.user_occupancy.current_zone_timestamp = bdact.timestamp
                            bdact.user = uo

                            ba = bdact

                        End If

                    Else
                        If m_bActivitiesFromDM Then


                            Dim da As New BadgeActivityData

                            da.zone_start_id = doorCache.zone_1_id
                            da.zone_end_id = doorCache.zone_2_id

                            da.timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            da.door_id = doorCache.id
                            da.reader_id = doorCache.external_entry_reader_id
                            da.user_id = CType(dt.Rows(0).Item("user_id"), Integer)
                            da.badge_id = CType(dt.Rows(0).Item("badge_id"), Integer)
                            da.user_name = CType(dt.Rows(0).Item("user_name"), String)
                            da.badge_no = CType(dt.Rows(0).Item("badge_no"), String)
                            da.entry_granted = True
                            ba = da

                        ElseIf m_bPullOccupancy Then
                            Dim da As New UserLastZoneData
                            da.id = CType(dt.Rows(0).Item("user_id"), Integer)

                            ' For occupancy, the user is placed in the door's second zone.
                            da.current_zone_id = doorCache.zone_2_id
                            If dt.Rows(0).Item("external_id") IsNot DBNull.Value Then
                                da.external_id = NullToString(dt.Rows(0).Item("external_id"))
                            End If
                            da.current_zone_timestamp = New Date(1970, 1, 1).AddMilliseconds(e.timestamp)
                            da.last_seen_timestamp = da.current_zone_timestamp
                            ba = da

                        End If
                    End If
                End If
            End If
        End If
        Return ba


    End Function
#End Region
#Region "Classes and Cache"
    ''' <summary>
    ''' JSON shape of one BluFi entry; only these fields are read from the device list.
    ''' </summary>
    Private Class BluFi
        Public deviceId As String
        Public name As String
        Public latitude As String
        Public longitude As String
    End Class

    ''' <summary>
    ''' JSON shape of one beacon; configuration supplies the alternative badge number sources.
    ''' </summary>
    Private Class Beacon
        Public deviceId As String
        Public name As String
        Public status As String
        Public configuration As config
    End Class

    Private Class config
        Public eddystoneUidInstance As String
        Public iBeaconUuidValue As String
    End Class

    ''' <summary>
    ''' JSON shape of a policy event. Json.NET fills fields by name and leaves absent ones at their
    ''' defaults; e.g. a missing newState stays Nothing.
    ''' </summary>
    Private Class PolicyEvent

        ' "application_version":"1.2.4.0","type":"alert","concurrent":1,"value":"SENSING_OVERDUE","timestamp":1630353490180,"timestampCleared":-1,"previousLocationTimestamp":1630353490180,"lastKnownLocation":"Production","reportingLocation":"LocationBeacon_446","oldState":"WARNING","newState":"ALERT","uniqueDeviceId":12547537219,"deviceName":"C_917","locationId":1181,"blufiId":1596,"policyId":1328,"shopperTrackEventId":1192,"beaconName":"C_917","blufiName":"Location - Production","policyName":"Production - Kitchen (In - 10m)","timeIn":1630353490295,"longestPeriod":126,"totalPeriod":126}


        '{"application_version":"1.2.4.0","blufiId":1487,
        '"blufiName":"Location - Production",
        '"concurrent":1,
        '"deviceName":"C_918",
        '"newState":"ALERT",
        '"shopperTrackEventId":1288,
        '"timeIn":1634520258359,
        '"timestamp":1634520258359,
        '"timestampCleared":-1,
        '"type":"alert",
        '"uniqueDeviceId":12547537218,
        '"value":"STATUS_PROMISCUOUS"}

        ' "uniqueDeviceId":12547537219

        Public beaconName As String
        Public blufiId As Integer
        Public blufiName As String
        Public eventUuid As String
        Public metricType As String
        Public [Namespace] As String
        Public newState As String
        Public oldState As String
        Public policyId As Integer
        Public policyName As String
        Public projectId As Integer
        Public shopperTrackEventId As Integer
        ''' <summary>
        ''' Milliseconds since 1970-01-01, converted to Date in the map functions.
        ''' </summary>
        Public timestamp As ULong
        Public timestampCleared As Long
        Public uniqueDeviceId As ULong
        Public value As String
        ''' <summary>
        ''' Fills the sixteen placeholders from the public fields in the order reflection returns
        ''' them.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sFormat As String = "Beacon Name:{0}" & vbCrLf &
                                "BluFiID:{1}" & vbCrLf &
                                "BluFiName:{2}" & vbCrLf &
                                "EventUuid:{3}" & vbCrLf &
                                "MetricType:{4}" & vbCrLf &
                                "Namespace:{5}" & vbCrLf &
                                "newState:{6}" & vbCrLf &
                                "oldState:{7}" & vbCrLf &
                                "policyId:{8}" & vbCrLf &
                                "policyName:{9}" & vbCrLf &
                                "projectId:{10}" & vbCrLf &
                                "shopperTrackEventId:{11}" & vbCrLf &
                                "timestamp:{12}" & vbCrLf &
                                "timestampCleared:{13}" & vbCrLf &
                                "uniqueDeviceId:{14}" & vbCrLf &
                                "value:{15}"
            Dim aryFields = GetType(PolicyEvent).GetFields()
            Dim aryVal(aryFields.Length) As String
            For i As Integer = 0 To aryFields.Length - 1
                Dim x = aryFields(i)
                aryVal(i) = x.GetValue(Me).ToString
            Next
            sFormat = String.Format(sFormat, aryVal)
            Return sFormat
        End Function

    End Class

    ''' <summary>
    ''' JSON shape of a location event; Json.NET parses its ISO timestamp into the Date field.
    ''' </summary>
    Private Class LocationEvent


        '"calculatedTimestamp":1575573972141,
        '"id":206,
        '"latitude":"29.9207339096",
        '"location":"Production",
        '"locationId":690,
        '"longitude":"-95.5407790588",
        '"maxTimestamp":"2019-12-05T20:19:32.141Z",
        '"timestamp":"2019-12-05T20:19:32.141Z",
        '"type":"IN_ZONE"}

        Public calculatedTimestamp As String
        Public deviceName As String
        Public id As ULong
        Public latitude As String
        Public location As String
        Public locationId As Integer
        Public longitude As String
        Public maxTimestamp As String
        Public timestamp As Date
        Public type As String
    End Class


#End Region
End Class
