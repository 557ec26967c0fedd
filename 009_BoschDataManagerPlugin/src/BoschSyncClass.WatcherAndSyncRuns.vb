' Turns the panel's event stream and its access database into model updates raised as events.
' Event text arrives over TCP as Unicode and is split on carriage returns, with a cut-off trailing
' "/lgnr" line held back and prepended to the next read. Each line goes through MapActivity, and
' only muster and badge activities are raised. The multi-client listener hands each connection its
' own client thread and tracks it in ClientList under bClientListSync; WatcherThread instead
' serves one connection with a 40-second receive timeout. RunSync queries the database one table
' at a time in a fixed order and raises updated and removed records.
Imports System.Data.Common
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets
Imports System.CodeDom
Imports System.Security.AccessControl
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models


Partial Public Class BoschSyncClass



    Private Sub OnClientDisconnect(tc As Bosch5ThreadedTCPClient)

        Dim sIPBit As String = ""
        If (tc IsNot Nothing AndAlso tc.TcpClient IsNot Nothing AndAlso tc.TcpClient.Client IsNot Nothing) Then
            sIPBit = " from Remote IP:" & tc.TcpClient.Client.RemoteEndPoint.ToString
        End If
        Me.RaiseloggedEvent("Watcher Client Disconnected" & sIPBit, LOG_TYPE.DEBUG)

        ' From here each failing statement is skipped, so a client that is already closed or
        ' missing its TcpClient still gets removed from ClientList.
        On Error Resume Next

        tc.Connected = False
        tc.TcpClient.Close()
        SyncLock (bClientListSync)
            ClientList.Remove(tc)
        End SyncLock

    End Sub

    Private Sub OnProcessTcpData(tc As Bosch5ThreadedTCPClient, baData() As Byte, iReadLen As Integer)

        ' The whole buffer is decoded as UTF-16, two bytes per character, and Trim removes
        ' surrounding whitespace. It also drops a trailing carriage return, so the last piece of
        ' the split below is never empty just because a message ended cleanly.
        Dim sData As String = System.Text.Encoding.Unicode.GetString(baData)

        sData = sData.Trim
        ' A fragment held back from this client's previous read is prepended, so a line cut across
        ' two reads is parsed as one message. The fragment is cleared once it has been used.
        If (String.IsNullOrEmpty(tc.PreviousEventMessage) = False) Then
            Me.RaiseloggedEvent(tc.ClientNumber & "Watcher Previous Message Prepended: " & tc.PreviousEventMessage & vbCrLf & "Incoming Message: " & sData, LOG_TYPE.DEBUG)
            sData = tc.PreviousEventMessage & sData
            tc.PreviousEventMessage = ""
        Else
            Me.RaiseloggedEvent(tc.ClientNumber & " Watcher Message: " & sData, LOG_TYPE.DEBUG)
        End If

        ' Splitting on vbCr alone leaves the vbLf of a CRLF pair at the start of the next piece.
        ' The StartsWith test below trims first for that reason.
        Dim oMessages() As String = sData.Split(vbCr)
        Dim oModels As New List(Of BaseData)
        Dim iCount As Integer = 0
        Dim bActivitiesUpdated As Boolean = False
        For Each sMsg In oMessages
            iCount = iCount + 1
            If (String.IsNullOrWhiteSpace(sMsg) = False) Then
                '09.06.15-15:55:44.999 /lgnr id=5|state=1|host=<host name>|port=55725
                If (iCount > oMessages.Count - 1) Then
                    If (sMsg.Trim.StartsWith("/lgnr")) Then
                        If (String.IsNullOrEmpty(Me.ParseParameter(sMsg, "host"))) Then
                            Me.RaiseloggedEvent("Last Message on Stack Saved: " & sMsg, LOG_TYPE.DEBUG)
                            tc.PreviousEventMessage = sMsg
                            Continue For
                        End If
                    End If
                End If
                Dim bHasActivityUpdate As Boolean = False
                Dim oMdl As ActivityData = MapActivity(sMsg, bHasActivityUpdate)

                ' The flag only goes from False to True. One line reporting an activity update is
                ' enough to persist last_event for the whole batch.
                If (bActivitiesUpdated = False) Then
                    bActivitiesUpdated = bHasActivityUpdate
                End If

                If (oMdl IsNot Nothing) Then
                    ' Any other ActivityData that MapActivity returns is dropped here. Only muster
                    ' and badge activities reach RaiseActivitiesAdded.
                    If (TypeOf oMdl Is MusterActivityData OrElse TypeOf oMdl Is BadgeActivityData) Then
                        oModels.Add(oMdl)
                    End If
                End If

            End If
        Next
        ' The last_event setting is stored and announced only when an activity update was flagged
        ' and at least one model is being raised. It is written before the activities event fires.
        If (bActivitiesUpdated = True AndAlso oModels.Count > 0) Then
            m_htSettings.Item("last_event") = m_lLastEvent
            Me.RaiseTableStateChangedFromDataManager("last_event", m_lLastEvent)
        End If
        If (oModels.Count > 0) Then Me.RaiseActivitiesAdded(oModels)

    End Sub

    ''' <summary>
    ''' Thread responsible for watching for incoming connections from DBL panel.
    ''' Uses two threads
    ''' 1) Connection Thread (this thread)
    '''    Listens for TCP connections from DBL panel and sets up TCP data receive event for each connection
    ''' 2) TCP Data Received event
    '''    Is reponsible for receiving incoming TCP data, cleaning it up and handing off the message to a message queue
    ''' </summary>
    Private Sub ListenForWatcherThreadConnections()

        Me.RaiseloggedEvent("Starting Watcher Thread On: " & m_sMyIP & ":" & m_iEventPort, LOG_TYPE.DEBUG)

        ' Listen for a new connection.
        Dim localAdd As New IPEndPoint(IPAddress.Any, m_iEventPort)
        ' The listener is kept in a class field and bound to every local address, unlike
        ' WatcherThread, which binds only to m_sMyIP.
        listener = New TcpListener(localAdd)
        Try
            listener.Start()
            m_bWatcherThreadRunning = True
            While (True)

                ' The stop flag is read only between accepts, so the loop exits after
                ' AcceptTcpClient returns or throws.
                If (m_bStopWatcherThread = True) Then
                    Me.RaiseloggedEvent("Exited Bosch Watcher Thread", LOG_TYPE.INFORMATION)
                    Exit While
                End If

                Thread.Sleep(50)

                If (listener Is Nothing) Then Exit While

                Dim connectedClient As TcpClient = listener.AcceptTcpClient
                If (connectedClient.Connected) Then
                    Dim iClientNumber As Integer = 0
                    SyncLock (bClientListSync)
                        If (ClientList Is Nothing) Then
                            ClientList = New List(Of Bosch5ThreadedTCPClient)
                        End If
                        ' The client number is the list size plus one at accept time. Because
                        ' disconnects remove entries, a number can come up again for a later
                        ' client.
                        iClientNumber = ClientList.Count + 1
                    End SyncLock

                    Dim oClient As Bosch5ThreadedTCPClient = New Bosch5ThreadedTCPClient(connectedClient, iClientNumber)
                    ' Handlers are attached before the client thread starts, so no connect, data,
                    ' error or close event can fire unobserved.
                    AddHandler oClient.ClientConnect, AddressOf OnClientConnect
                    AddHandler oClient.ClientClose, AddressOf OnClientDisconnect
                    AddHandler oClient.ClientError, AddressOf OnClientError
                    AddHandler oClient.ProcessTcpData, AddressOf OnProcessTcpData
                    SyncLock (bClientListSync)
                        If (ClientList Is Nothing) Then
                            ClientList = New List(Of Bosch5ThreadedTCPClient)
                        End If
                        ClientList.Add(oClient)
                        ' The thread is started while the lock is still held, so the client is in
                        ' ClientList before its thread can raise ClientClose and remove it.
                        oClient.ClientThread.Start()
                    End SyncLock
                End If

            End While
        Catch ex As Exception
            Me.RaiseloggedEvent("Error in watcher Thread: " & ex.Message, LOG_TYPE.ERROR)
            ' Exit Sub still runs the Finally block, so the listener is stopped and
            ' m_bWatcherThreadRunning is cleared on every exit path.
            Exit Sub
        Finally
            If (listener IsNot Nothing) Then
                listener.Stop()
                listener = Nothing
            End If
            m_bWatcherThreadRunning = False
        End Try


    End Sub

    ''' <summary>
    ''' Thread responsible for watching for incoming TCP connections from DBL
    ''' with a 40 second.  If 40 seconds have elapsed the connection is likely broken and needs 
    ''' to be reestablished.
    ''' </summary>
    Private Sub WatcherThread()

        Me.RaiseloggedEvent("Starting Watcher Thread On: " & m_sMyIP & ":" & m_iEventPort, LOG_TYPE.DEBUG)

        ' Listen for a new connection.
        Dim localAdd As New IPEndPoint(IPAddress.Parse(m_sMyIP), m_iEventPort)
        ' This local listener shadows the class field, so stopping the field from outside does not
        ' affect it.
        Dim listener As New TcpListener(localAdd)
        Try
            listener.Start()

            m_bWatcherThreadRunning = True
            Me.RaiseloggedEvent("Waiting for a connection... ", LOG_TYPE.DEBUG)
            Dim connectedClient As TcpClient = listener.AcceptTcpClient ' client created
            ' With a 40000 ms timeout, a Read that gets no data for 40 seconds throws. The inner
            ' Catch treats that as a broken link and re-accepts.
            connectedClient.ReceiveTimeout = 40000

            Dim sPreviousMessage As String = ""
            While (True)

                If (m_bStopWatcherThread = True) Then
                    Me.RaiseloggedEvent("Exited Bosch Watcher Thread", LOG_TYPE.INFORMATION)
                    Exit While
                End If

                Try
                    If (connectedClient IsNot Nothing AndAlso connectedClient.Connected) Then
                        Dim baData(connectedClient.ReceiveBufferSize - 1) As Byte
                        Dim iReadLen As Integer = 0
                        Array.Clear(baData, 0, baData.Length)
                        iReadLen = connectedClient.GetStream.Read(baData, 0, baData.Length)
                        ' A zero-length read means the peer has closed. Setting connectedClient to
                        ' Nothing makes the accept at the bottom of the loop run on the next pass.
                        If (iReadLen = 0) Then
                            'The peer closed the connection: release it so the next one is accepted
                            connectedClient.Close()
                            connectedClient = Nothing
                            Continue While
                        End If
                        ' Only the iReadLen bytes actually received are decoded here.
                        Dim sData As String = System.Text.Encoding.Unicode.GetString(baData, 0, iReadLen)

                        sData = sData.Trim
                        ' The held-back fragment is a local, so it survives between reads only for
                        ' the current connection's loop.
                        If (String.IsNullOrEmpty(sPreviousMessage) = False) Then
                            Me.RaiseloggedEvent("Watcher Previous Message Prepended: " & sPreviousMessage & vbCrLf & "Incoming Message: " & sData, LOG_TYPE.DEBUG)
                            sData = sPreviousMessage & sData
                            sPreviousMessage = ""
                        Else
                            Me.RaiseloggedEvent("Watcher Message: " & sData, LOG_TYPE.DEBUG)
                        End If
                        Dim oMessages() As String = sData.Split(vbCr)
                        Dim oModels As New List(Of BaseData)
                        Dim iCount As Integer = 0
                        Dim bActivitiesUpdated As Boolean = False
                        For Each sMsg In oMessages
                            iCount = iCount + 1
                            If (String.IsNullOrWhiteSpace(sMsg) = False) Then
                                '09.06.15-15:55:44.999 /lgnr id=5|state=1|host=<host name>|port=55725
                                If (iCount > oMessages.Count - 1) Then
                                    If (sMsg.Trim.StartsWith("/lgnr")) Then
                                        If (String.IsNullOrEmpty(Me.ParseParameter(sMsg, "host"))) Then
                                            Me.RaiseloggedEvent("Last Message on Stack Saved: " & sMsg, LOG_TYPE.DEBUG)
                                            sPreviousMessage = sMsg
                                            Continue For
                                        End If
                                    End If
                                End If
                                Dim bHasActivityUpdate As Boolean = False
                                Dim oMdl As ActivityData = MapActivity(sMsg, bHasActivityUpdate)

                                If (bActivitiesUpdated = False) Then
                                    bActivitiesUpdated = bHasActivityUpdate
                                End If

                                If (oMdl IsNot Nothing) Then
                                    If (TypeOf oMdl Is MusterActivityData OrElse TypeOf oMdl Is BadgeActivityData) Then
                                        oModels.Add(oMdl)
                                    End If
                                End If

                            End If
                        Next
                        If (bActivitiesUpdated = True AndAlso oModels.Count > 0) Then
                            m_htSettings.Item("last_event") = m_lLastEvent
                            Me.RaiseTableStateChangedFromDataManager("last_event", m_lLastEvent)
                        End If
                        If (oModels.Count > 0) Then Me.RaiseActivitiesAdded(oModels)
                    End If
                Catch ex As Exception
                    Me.RaiseloggedEvent("Event Received but an error was thrown.  Continuing Loop.  Error: " & ex.Message & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                    ' After flagging the error, this thread waits in a 100 ms sleep loop until
                    ' another thread sets m_bWaitingForSyncThread back to False. Only then does it
                    ' tear down the client.
                    m_bWatcherThreadError = True
                    m_bWaitingForSyncThread = True
                    While (m_bWaitingForSyncThread = True)
                        Thread.Sleep(100)
                    End While
                    If (connectedClient IsNot Nothing) Then
                        ' The socket is disconnected with reuse allowed, then closed and disposed,
                        ' before the TcpClient wrapper itself. The variable is then cleared, so
                        ' the check below accepts a new client.
                        connectedClient.Client.Disconnect(True)
                        connectedClient.Client.Close()
                        connectedClient.Client.Dispose()
                        connectedClient.Close()
                        connectedClient.Dispose()
                        connectedClient = Nothing
                    End If
                    If (listener IsNot Nothing) Then
                        ' Restarting the listener after a 50 ms pause drops any pending
                        ' connections queued on it before the next accept.
                        listener.Stop()
                        Thread.Sleep(50)
                        listener.Start()
                    End If
                End Try


                ' This reconnect point serves three cases: a peer close, a recovered error, and a
                ' client that reports Connected = False. Each case blocks here until the panel
                ' connects again.
                If (connectedClient Is Nothing OrElse connectedClient.Connected = False) Then
                    connectedClient = listener.AcceptTcpClient ' client created
                    connectedClient.ReceiveTimeout = 40000
                End If

            End While
        Catch ex As Exception
            Me.RaiseloggedEvent("Error in watcher Thread: " & ex.Message, LOG_TYPE.ERROR)
            Exit Sub
        Finally
            If (listener IsNot Nothing) Then
                listener.Stop()
                listener = Nothing
            End If
            m_bWatcherThreadRunning = False
        End Try


    End Sub

    ''' <summary>
    ''' Example: "09.06.2015 15:54:14" splits into "09.06.2015" and "15:54:14", and the date into
    ''' 09, 06 and 2015. The result is "2015-06-09 15:54:14". Input without a space, or with fewer
    ''' than three dot-separated parts, comes back unchanged.
    ''' </summary>
    Private Function ParseCrappyDateFormat(m_date As String) As String

        'Date comes back as "09.06.2015 15:54:14"
        Dim sRet As String = m_date
        Dim oDateTime() As String = m_date.Split(" ")
        If (oDateTime.Length > 1) Then
            Dim oDate() As String = oDateTime(0).Split(".")
            If (oDate.Length > 2) Then
                sRet = oDate(2) & "-" & oDate(1) & "-" & oDate(0) & " " & oDateTime(1)
            End If
        End If
        Return sRet

    End Function

    ''' <summary>
    ''' Full sync runs every table step with bPartial False. In that mode each step also reports
    ''' records missing from the source as removed.
    ''' </summary>
    Private Function FullSync(engine As AccessEngine) As Boolean

        Dim bOK As Boolean = True

        Me.RaiseloggedEvent("Begin UpdateTables", LOG_TYPE.DEBUG)

        bOK = Me.RunSync(engine, False)

        Me.RaiseloggedEvent("End UpdateTables", LOG_TYPE.DEBUG)

        Return bOK

    End Function

    ''' <summary>
    ''' The steps run in a fixed order because later steps take earlier results. Doors need the zone
    ''' mapping, groups need the timezone mapping, and users need the company mapping. Badges and
    ''' group members need the users list and mapping. Once a step returns False, every later step
    ''' is skipped. The stop flag is checked between steps, and a stop returns False at once.
    ''' </summary>
    Private Function RunSync(engine As AccessEngine, bPartial As Boolean) As Boolean

        Dim bOK As Boolean = True

        If (bOK = True) Then bOK = UpdateCompanies(engine, bPartial)
        ' The company mapping is fetched right after UpdateCompanies raises its events. It is not
        ' fetched again before UpdateUsers uses it.
        Dim html_companies_table_mapping As Hashtable = GetTableMappingsIntoHashTable.Invoke("companies")

        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If


        If (bOK = True) Then bOK = UpdateZones(engine, bPartial)
        Dim html_zones_table_mapping As Hashtable = GetTableMappingsIntoHashTable.Invoke("zones")

        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        If (bOK = True) Then bOK = UpdateReaders(engine, bPartial)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        If (bOK = True) Then bOK = UpdateDoors(engine, bPartial, html_zones_table_mapping)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        Dim oTimeZones As New List(Of BaseData)
        If (bOK = True) Then bOK = UpdateTimeZones(engine, bPartial, oTimeZones)
        ' The timezone mapping is read before the stop check and handed to UpdateGroups, which
        ' also fills the groups list used by UpdateGroupsReaders.
        Dim html_timezones_table_mapping As Hashtable = GetTableMappingsIntoHashTable.Invoke("timezones")

        Dim groups As New List(Of BaseData)
        If (bOK = True) Then bOK = UpdateGroups(engine, bPartial, groups, html_timezones_table_mapping)
        Dim html_groups_table_mapping As Hashtable = GetTableMappingsIntoHashTable.Invoke("groups")
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        If (bOK = True) Then bOK = UpdateGroupsReaders(engine, bPartial, groups)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        ' UpdateTimeZones runs a second time with the same oTimeZones list, and
        ' UpdateTimeZoneIntervals then receives that list.
        If (bOK = True) Then bOK = UpdateTimeZones(engine, bPartial, oTimeZones)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        If (bOK = True) Then bOK = UpdateTimeZoneIntervals(engine, bPartial, oTimeZones)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        Dim holidays As New List(Of BaseData)
        If (bOK = True) Then bOK = UpdateHolidays(engine, bPartial, holidays)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        Dim users As New List(Of BaseData)
        If (bOK = True) Then bOK = UpdateUsers(engine, bPartial, users, html_companies_table_mapping)
        Dim html_users_table_mapping As Hashtable = Nothing
        ' The user mapping is loaded only for a full sync that produced users. Otherwise Nothing
        ' is passed to UpdateBadges and UpdateGroupsUsers.
        If (bOK = True AndAlso users.Count > 0 AndAlso bPartial = False) Then
            html_users_table_mapping = GetTableMappingsIntoHashTable.Invoke("users")
        End If
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        If (bOK = True) Then bOK = UpdateBadges(engine, bPartial, users, html_users_table_mapping)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        If (bOK = True) Then bOK = UpdateLockedOutBadges(engine)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        If (bOK = True) Then bOK = UpdateGroupsUsers(engine, bPartial, users, html_groups_table_mapping, html_users_table_mapping)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If
        ' Pictures are handled last, with the users list from this run.
        If (bOK = True) Then bOK = UpdatePictures(True, users)
        Return bOK

    End Function

    ''' <summary>
    ''' Partial sync runs the same sequence with bPartial True. Each step then fetches only rows
    ''' changed since its table's last-updated value and reports no removals.
    ''' </summary>
    Private Function PartialSync(engine As AccessEngine) As Boolean

        Dim bOK As Boolean = True

        Me.RaiseloggedEvent("Begin UpdatePartialTables", LOG_TYPE.DEBUG)

        bOK = Me.RunSync(engine, True)

        Me.RaiseloggedEvent("End UpdatePartialTables", LOG_TYPE.DEBUG)

        Return bOK

    End Function

    ''' <summary>
    ''' No data is queried here. The method returns False only when a stop has been requested, and
    ''' True otherwise.
    ''' </summary>
    Private Function ActivitySync(engine As AccessEngine) As Boolean

        Dim bOK As Boolean = True

        Me.RaiseloggedEvent("Begin UpdateActivities", LOG_TYPE.DEBUG)
        If (Me.m_bStopSyncThread = True) Then
            Return False
        End If

        Me.RaiseloggedEvent("End UpdateActivities", LOG_TYPE.DEBUG)

        Return bOK

    End Function

    Private Function UpdateUDFs()

        Dim iUpdated As Integer = 0
        Dim sError As String = ""

        Me.RaiseloggedEvent("Updating UDFs", LOG_TYPE.DEBUG)

        Dim oUpdates As New List(Of BaseData)
        Dim sSQL As String
        sSQL = "SELECT * FROM udfs WHERE external_id = 'department'"
        ' The udfs table is queried only when the cache has no department entry. A new UDF is
        ' raised only when that query returns a table with no rows; if the query returns Nothing,
        ' nothing is raised.
        If (htUDFs.ContainsKey("department") = False) Then
            Dim oRS As DataTable = g_dbconn.GetDataTableBySQL(sSQL,,, sError)
            If (oRS IsNot Nothing) Then
                If (oRS.Rows.Count <= 0) Then
                    'Add UDF
                    Dim oUDF As New UDFData
                    oUDF.external_id = "department"
                    oUDF.name = "department"
                    oUpdates.Add(oUDF)
                End If
            End If
        End If

        If (oUpdates.Count > 0) Then RaiseUDFsUpdated(oUpdates)

        ' The cache is rebuilt from the database on every call, whether or not a UDF was raised.
        ' Only the department ID ends up in it.
        htUDFs.Clear()
        Dim lID As Integer = g_dbconn.GetIDFromField("department", "udfs", "external_id", 1)

        htUDFs.Item("department") = lID

        Return CBool(iUpdated)

    End Function

    Private Function UpdateReaders(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean
        Dim bOK As Boolean = False

        Me.RaiseloggedEvent("Begin Update Readers", LOG_TYPE.DEBUG)

        'Get the readers model and read in from Access and convert
        Dim models As New List(Of BaseData)
        Try

            Using rs As New ACEQuery(engine)
                ' Only devices of system type AC that are not soft-deleted are read. A partial
                ' sync adds a DATEUPDATED filter, so, unlike companies and zones, a newly created
                ' device that was never updated is not picked up.
                Dim sWhere As String = "d.systemtype='AC' AND d.DATEDELETED IS NULL "
                If (bPartial = True) Then
                    Dim sLastUpdated As String = GetTableLastUpdated("readers", "external_data")
                    sWhere = sWhere & " AND d.DATEUPDATED > '" & sLastUpdated & "'"
                End If
                Dim dtStart As DateTime = DateTime.Now
                ' The LEFT JOIN returns one row per group membership. A device in two groups
                ' yields two rows, and a device in no group still appears with a null devgroupid.
                Dim rc As API_RETURN_CODES_CS = rs.Select(" LEFT(d.parameters, 254) AS parameters,d.description,d.displaytext,d.id,d.orderno,d.systemtype,d.dateupdated,d.datecreated,dig.devgroupid", "devices d LEFT JOIN devicesingroup dig ON d.id=dig.devid", sWhere)

                If (rc = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    Me.RaiseloggedEvent("Reader Query Success", LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    While (rs.FetchNextRow = True)
                        iCount = iCount + 1
                        Dim oMdl As BaseData = Me.MapReader(rs)
                        If (oMdl IsNot Nothing) Then
                            models.Add(oMdl)
                        End If
                        ' Progress is logged once every 100 rows, e.g. at 100, 200 and 300.
                        If (iCount Mod 100 = 0) Then
                            Me.RaiseloggedEvent("Downloaded " & iCount & " readers", LOG_TYPE.DEBUG)
                        End If
                    End While
                    ' Removal detection runs only on a full read. A partial result holds just the
                    ' changed rows, so a record missing from it has not been deleted.
                    If (bPartial = False) Then
                        Dim oRecordsRemoved As List(Of BaseData) = Me.GetDeletedRecords.Invoke("readers", models)
                        If (oRecordsRemoved.Count > 0) Then
                            Me.RaiseReadersRemoved(oRecordsRemoved)
                        End If
                    End If

                    ' The updated event fires even when models is empty, and it comes after any
                    ' removed event.
                    Me.RaiseReadersUpdated(models)
                    bOK = True
                Else
                    bOK = False
                    Me.RaiseloggedEvent("Failed to query readers. Error message: " & rc.ToString, LOG_TYPE.ERROR)
                End If

            End Using
        Catch ex As Exception
            ' log the exception
            Me.RaiseloggedEvent("Failed to update readers: " & ex.Message, LOG_TYPE.ERROR)
            ' Any exception from the query, mapping or raised events makes this step fail. RunSync
            ' then skips every later step.
            bOK = False
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Gets list of Companies and populates Client with current data
    ''' </summary>
    ''' <param name="engine">AccessEngine to established connection to the ACCESS database engine - used to query the database</param>
    Private Function UpdateCompanies(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean

        Dim bOK As Boolean = False

        Me.RaiseloggedEvent("Begin Update Companies", LOG_TYPE.DEBUG)

        'Get the companies model and read in from Access and convert
        Dim models As New List(Of BaseData)

        Try

            Using rs As New ACEQuery(engine)
                Dim sWhere As String = ""
                If (bPartial = True) Then
                    Dim sLastUpdated As String = GetTableLastUpdated("companies", "external_data")
                    ' A partial sync picks up companies that were either updated or created since
                    ' the stored last-updated value. A full sync passes an empty filter and reads
                    ' every row.
                    sWhere = sWhere & " DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If
                Dim dtStart As DateTime = DateTime.Now
                Dim rc As API_RETURN_CODES_CS = rs.Select("companyid,name,dateupdated,datecreated", "companies", sWhere)

                If (rc = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    Me.RaiseloggedEvent("companies Query Success", LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    While (rs.FetchNextRow = True)
                        iCount = iCount + 1
                        ' Rows for which MapCompany returns Nothing are left out of models. They
                        ' also count toward the deleted-record comparison just like rows that were
                        ' never read.
                        Dim oMdl As BaseData = Me.MapCompany(rs)
                        If (oMdl IsNot Nothing) Then
                            models.Add(oMdl)
                        End If
                        If (iCount Mod 100 = 0) Then
                            Me.RaiseloggedEvent("Downloaded " & iCount & " companies", LOG_TYPE.DEBUG)
                        End If
                    End While
                    If (bPartial = False) Then
                        ' GetDeletedRecords compares the full list just read with what is stored
                        ' for "companies". Whatever it returns is raised as removed before the
                        ' updated event.
                        Dim oRecordsRemoved As List(Of BaseData) = Me.GetDeletedRecords.Invoke("companies", models)
                        If (oRecordsRemoved.Count > 0) Then
                            Me.RaiseCompaniesRemoved(oRecordsRemoved)
                        End If
                    End If

                    Me.RaiseCompaniesUpdated(models)
                    bOK = True
                Else
                    bOK = False
                    Me.RaiseloggedEvent("Failed to query companies. Error message: " & rc.ToString, LOG_TYPE.ERROR)
                End If

            End Using
        Catch ex As Exception
            ' log the exception
            Me.RaiseloggedEvent("Failed to update companies: " & ex.Message, LOG_TYPE.ERROR)
            bOK = False
        End Try

        Return bOK

    End Function

    Private Function UpdateZones(ByRef engine As AccessEngine, bPartial As Boolean) As Boolean

        Dim bOK As Boolean = False

        Me.RaiseloggedEvent("Begin Update Zones", LOG_TYPE.DEBUG)

        'Get the zones model and read in from Access and convert
        Dim models As New List(Of BaseData)

        Try

            Using rs As New ACEQuery(engine)
                Dim sWhere As String = ""
                If (bPartial = True) Then
                    Dim sLastUpdated As String = GetTableLastUpdated("zones", "external_data")
                    ' Zones come from the areas table. The partial filter uses the same
                    ' updated-or-created test as companies.
                    sWhere = sWhere & " DATEUPDATED > '" & sLastUpdated & "' OR DATECREATED > '" & sLastUpdated & "'"
                End If
                Dim dtStart As DateTime = DateTime.Now
                Dim rc As API_RETURN_CODES_CS = rs.Select("areaid,name,description,parentarea,dateupdated,datecreated", "areas", sWhere)

                If (rc = API_RETURN_CODES_CS.API_S_SUCCESS) Then
                    Me.RaiseloggedEvent("Zone Query Success", LOG_TYPE.DEBUG)

                    Dim iCount As Integer = 0
                    While (rs.FetchNextRow = True)
                        iCount = iCount + 1
                        Dim oMdl As BaseData = Me.MapZone(rs)
                        If (oMdl IsNot Nothing) Then
                            models.Add(oMdl)
                        End If
                        If (iCount Mod 100 = 0) Then
                            Me.RaiseloggedEvent("Downloaded " & iCount & " zones", LOG_TYPE.DEBUG)
                        End If
                    End While
                    If (bPartial = False) Then
                        Dim oRecordsRemoved As List(Of BaseData) = Me.GetDeletedRecords.Invoke("zones", models)
                        If (oRecordsRemoved.Count > 0) Then
                            Me.RaiseZonesRemoved(oRecordsRemoved)
                        End If
                    End If

                    ' This zone update is raised before RunSync reads the zone mapping that
                    ' UpdateDoors uses.
                    Me.RaiseZonesUpdated(models)
                    bOK = True
                Else
                    bOK = False
                    Me.RaiseloggedEvent("Failed to query zones. Error message: " & rc.ToString, LOG_TYPE.ERROR)
                End If

            End Using
        Catch ex As Exception
            ' log the exception
            Me.RaiseloggedEvent("Failed to update zones: " & ex.Message, LOG_TYPE.ERROR)
            ' A failure here stops RunSync before readers, doors and every later step.
            bOK = False
        End Try

        Return bOK

    End Function

End Class
