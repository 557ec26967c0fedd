' Starts change watching for badges, people and access activity, and routes what the watchers
' report into this manager's events, logs and storage. StartWatchingTables chooses between two
' sources. One is m_cOpenAccessWatcher, a subscription whose filter string is built from the
' current settings and whose events go through InsertOASoftwareEvent to a message queue or the
' database. The other is a set of WMI table watchers whose created, updated and removed events
' reach the Event*Handler methods, which raise the base-class events. Beside this sit lookups of
' group, reader and zone rows, per-sync-type selectors for a failure flag and a string queue, and
' text dumps of WMI objects for diagnostics.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Management
Imports System.Text
Imports System.Windows.Forms
Imports OnGuardDataManagerPlugin.modWin32
Imports OnGuardDataManagerPlugin.ScheduledTasks
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "UpdateCoreAlarms"
    ''' <summary>
    ''' Looks up the non-deleted groups_readers row for an external id and copies its three key
    ''' columns. Single quotes are doubled so the id stays one SQL string literal. It returns
    ''' Nothing unless exactly one row matches, so both a missing id and a duplicated id read as
    ''' "not found".
    ''' </summary>
    Private Function FindGroupReader(external_id As String, conn As DbConnection, trans As DbTransaction) As GroupReaderData
        Dim sSafeID As String = external_id?.Replace("'", "''")
        Dim dt As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT * from groups_readers WHERE deleted_at is null and external_id='{sSafeID}'", conn, trans, "")

        If dt Is Nothing OrElse dt.Count <> 1 Then Return Nothing

        Dim group_data As New GroupReaderData
        With group_data
            .external_id = dt(0)("external_id")
            .reader_id = dt(0)("reader_id")
            .group_id = dt(0)("group_id")
        End With

        Return group_data
    End Function

    ''' <summary>
    ''' Same lookup as FindGroupReader, against groups_zones, filling zone_id in place of reader_id.
    ''' It also returns Nothing when there are zero matching rows or more than one.
    ''' </summary>
    Private Function FindGroupZone(external_id As String, conn As DbConnection, trans As DbTransaction) As GroupZoneData
        Dim sSafeID As String = external_id?.Replace("'", "''")
        Dim dt As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT * from groups_zones WHERE deleted_at is null and external_id='{sSafeID}'", conn, trans, "")

        If dt Is Nothing OrElse dt.Count <> 1 Then Return Nothing

        Dim group_data As New GroupZoneData
        With group_data
            .external_id = dt(0)("external_id")
            .zone_id = dt(0)("zone_id")
            .group_id = dt(0)("group_id")
        End With

        Return group_data
    End Function
#End Region


#Region "Full Synch Helper Functions"
    ''' <summary>
    ''' Each of the three named sync types has its own failure flag. Any other SyncTypes value
    ''' shares the m_bOSNoSyncFailures slot, and GetNoSyncFailures reads from the same slot, so a
    ''' write and a later read with the same type always meet.
    ''' </summary>
    Private Sub setNoSyncFailures(syncType As SyncTypes, bool As Boolean)
        Select Case syncType
            Case SyncTypes.FullSync
                m_bFSNoSyncFailures = bool
            Case SyncTypes.PartialSync
                m_bPSNoSyncFailures = bool
            Case SyncTypes.CustomSync
                m_bCSNoSyncFailures = bool
            Case Else
                m_bOSNoSyncFailures = bool
        End Select
    End Sub

    Private Function GetNoSyncFailures(syncType As SyncTypes) As Boolean
        Select Case syncType
            Case SyncTypes.FullSync
                Return m_bFSNoSyncFailures
            Case SyncTypes.PartialSync
                Return m_bPSNoSyncFailures
            Case SyncTypes.CustomSync
                Return m_bCSNoSyncFailures
            Case Else
                Return m_bOSNoSyncFailures
        End Select
    End Function

    ''' <summary>
    ''' Empties only the queue that getConcurrentQueue returns for the same sync type. Types other
    ''' than the three named ones all clear the shared m_ConcurrentOS.
    ''' </summary>
    Private Sub clearConcurrentQueue(syncType As SyncTypes)
        Select Case syncType
            Case SyncTypes.FullSync
                m_ConcurrentFS.Clear()
            Case SyncTypes.PartialSync
                m_ConcurrentPS.Clear()
            Case SyncTypes.CustomSync
                m_ConcurrentCS.Clear()
            Case Else
                m_ConcurrentOS.Clear()
        End Select
    End Sub

    ''' <summary>
    ''' Hands back the live queue field itself rather than a snapshot, so callers enqueue into and
    ''' dequeue from the same store that clearConcurrentQueue empties.
    ''' </summary>
    Private Function getConcurrentQueue(syncType As SyncTypes) As ConcurrentQueue(Of String)
        Select Case syncType
            Case SyncTypes.FullSync
                Return m_ConcurrentFS
            Case SyncTypes.PartialSync
                Return m_ConcurrentPS
            Case SyncTypes.CustomSync
                Return m_ConcurrentCS
            Case Else
                Return m_ConcurrentOS
        End Select
    End Function

#End Region

#Region "WMI OPERATIONS"

    ''' <summary>
    ''' Builds a multi-line text dump of a WMI object, one "origin name : value" line per property,
    ''' followed by its qualifiers. Embedded WMI objects are dumped recursively in place. Byte
    ''' arrays go through ByteArrayToHexString. Null values print as "Nothing". A null argument
    ''' returns a marker string instead of throwing.
    ''' </summary>
    Public Shared Function PrintManagementObject(queryobj As System.Management.ManagementBaseObject) As String
        If (queryobj Is Nothing) Then
            Return ("NULL queryobj")
        End If
        Dim psb As New StringBuilder
        ' Display the properties
        Dim enumn As PropertyDataCollection.PropertyDataEnumerator = queryobj.Properties.GetEnumerator()
        While (enumn.MoveNext())
            Dim defn As PropertyData = enumn.Current
            If (defn.Value Is Nothing) Then
                psb.AppendLine(defn.Origin + " " + defn.Name + " : " + "Nothing")
            ElseIf (defn.Value.GetType() Is GetType(System.Management.ManagementBaseObject)) Then
                psb.AppendLine(defn.Origin + " " + defn.Name + " : " + PrintManagementObject(DirectCast(defn.Value, ManagementBaseObject)))

            ElseIf (defn.Value.GetType() Is GetType(Byte())) Then
                psb.AppendLine(defn.Origin + " " + defn.Name + " : " + ByteArrayToHexString(DirectCast(defn.Value, Byte())))
            Else
                psb.AppendLine(defn.Origin + " " + defn.Name + " : " & defn.Value)
            End If

        End While
        ' Qualifiers are listed after all properties, each as "name : value" with no origin.
        psb.AppendLine("Qualifiers: ")
        Dim q As QualifierDataCollection.QualifierDataEnumerator = queryobj.Qualifiers.GetEnumerator()
        While (q.MoveNext())
            Dim qDef As QualifierData = q.Current
            psb.AppendLine(qDef.Name + " : " & qDef.Value)
        End While
        Return psb.ToString
    End Function

    ''' <summary>
    ''' Converts bytes to two-digit uppercase hex, optionally space-separated, with a trailing space
    ''' after every byte, the last one included. Left at -1, lStart defaults to the first index and
    ''' lLen covers the rest of the array. For example, {10, 255} with defaults gives "0A FF ", and
    ''' with lStart = 1 it gives lLen = 2 - 1 = 1 and "FF ".
    ''' </summary>
    Public Shared Function ByteArrayToHexString(ba As Byte(),
                                                Optional AddSpaces As Boolean = True,
                                                Optional lLen As Long = -1,
                                                Optional lStart As Long = -1) As String
        Dim iCtr As Integer
        Dim sTemp As String
        Dim sRetVal As String

        ByteArrayToHexString = ""

        ' An empty array returns an empty string before any index work is done.
        If ba.Length = 0 Then
            ByteArrayToHexString = ""
            Exit Function
        End If
        If lStart = -1 Then
            lStart = LBound(ba)
        End If

        If lLen = -1 Then
            lLen = UBound(ba) - LBound(ba) + 1 - lStart
        End If

        sRetVal = ""
        For iCtr = CInt(lStart) To CInt(lStart + lLen - 1)
            ' Hex drops leading zeros, so values below 16 get a "0" prefix; 10 becomes "0A" rather
            ' than "A".
            If ba(iCtr) < 16 Then
                sTemp = "0" + Hex(ba(iCtr))
            Else
                sTemp = Hex(ba(iCtr))
            End If
            sRetVal = sRetVal + sTemp
            If AddSpaces Then
                sRetVal = sRetVal + " "
            End If
        Next
        ByteArrayToHexString = sRetVal
    End Function

#End Region

#Region "MSMQ"
    ''' <summary>
    ''' Returns the id of the single non-deleted zone flagged zone_outside, or -1 when there is no
    ''' such zone or more than one.
    ''' </summary>
    Private Function FindXPEExternalZone(conn As DbConnection, trans As DbTransaction) As Integer
        Dim dt As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT * from zones WHERE deleted_at IS NULL AND zone_outside ", conn, trans, "")

        If dt Is Nothing OrElse dt.Count <> 1 Then Return -1

        Return dt(0)("id")
    End Function

    '15045
    Private Function FindXPEZoneID(ByRef bZoneOutside As Boolean, external_id As String, conn As DbConnection) As Integer
        ' Zone external ids are stored with the prefix from GetExternalIDPrefix, so the prefix is
        ' added before quoting. Unlike FindXPEExternalZone, this query does not exclude deleted
        ' zones and runs without a transaction.
        Dim sSafeID As String = (GetExternalIDPrefix() & external_id).Replace("'", "''")
        Dim dt As DataRowCollection = g_dbConn.GetDataRowsBySQL($"SELECT * from zones WHERE external_id='{sSafeID}'", conn, Nothing, "")

        If dt Is Nothing OrElse dt.Count <> 1 Then Return -1

        ' bZoneOutside is assigned only when modGeneral.NullToBoolean reports true for the column.
        ' A false or null column leaves the caller's value unchanged, so callers should initialise
        ' it.
        If modGeneral.NullToBoolean((dt(0)("zone_outside"))) Then bZoneOutside = CBool(dt(0)("zone_outside"))

        Return CInt(dt(0)("id"))
    End Function

    ''' <summary>
    ''' Event sink for m_cOpenAccessWatcher's hardware, cardholder and badge events, whose
    ''' signatures match this one. With m_bEnableMSMQ set, the event is wrapped in an
    ''' OnguardMSMQEvent and queued; otherwise it is written straight to the database.
    ''' sUniqueExternalID is passed on only in the database case. A failure is logged, not thrown,
    ''' so the watcher's event loop keeps running.
    ''' </summary>
    Public Sub InsertOASoftwareEvent(obj As Object, lType As DataManagerBase.modDataManagerEnums.LISTS, bRemoveEvent As Boolean, ByRef sErr As String, Optional ByVal sUniqueExternalID As String = "")
        If m_bEnableMSMQ Then
            If Not InsertSoftwareEventObjectIntoMessageQueue(New OnguardMSMQEvent(obj, lType, bRemoveEvent), sErr, False) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
            End If
        Else
            If Not InsertSoftwareEventObjectIntoDatabase(obj, lType, bRemoveEvent, sErr, sUniqueExternalID, False) Then
                RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public bridge so m_cOpenAccessWatcher's WebEventErrorReceived can write through the
    ''' protected RaiseLoggedEvent.
    ''' </summary>
    Public Sub AddLoggedEvent(sErr As String, iLogLevel As Integer)
        RaiseLoggedEvent(sErr, iLogLevel)
    End Sub

#End Region

    ''' <summary>
    ''' Only acts when m_bUseSoftwareEvents is set; otherwise it just logs that the subscription is
    ''' disabled. m_bUseOpenAccess selects the event source: either an event subscription on
    ''' m_cOpenAccessWatcher, or WMI watchers for the badge, person and activity tables.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()

        m_bCancelSync = False ' reset the flag so that we can start a Full Sync if one failed previously
        If m_bUseSoftwareEvents = True Then
            If String.IsNullOrEmpty(m_sSubscriptionID) Then
            End If

            MyBase.StartWatchingTables() 'raise baseclass events

            'Setup  table triggers
            RaiseLoggedEvent($"OnGuard Manager starting watching tables : {Now.ToLongTimeString}", LOG_TYPE.DEBUG) 'use silent log

            Dim m_sWMIError As String = ""
#Region "WatchForChanges"
            ' The watcher object is created once and then kept, so later calls reuse its session
            ' and subscription state.
            If m_bUseOpenAccess = True Then 'we doing OA tables or is WMI
                If m_cOpenAccessWatcher Is Nothing Then
                    m_cOpenAccessWatcher = New cOpenAccess(m_sRemoteName, m_sOpenAccessPort, m_bTraceSoftwareEventsOpenAccess, m_iRequestTimeout, m_sSubscriptionDescription)

                    AddHandler m_cOpenAccessWatcher.sTraceChanged, AddressOf RaiseTraceChanged
                End If
                ' An empty mainSessionToken means no current session. A sign-in exception is only
                ' logged, so the filter is still built and the subscription thread still starts.
                If m_cOpenAccessWatcher.mainSessionToken = "" Then ''if signed in already, do not do again
                    Dim sError As String = ""
                    Try
                        sError = m_cOpenAccessWatcher.SignIn(m_sWMILogin, m_sWMIPassword, m_sDirectoryID).sDisplayErr 'SignIn 
                        RaiseLoggedEvent($"Open Access: {sError}", LOG_TYPE.INFORMATION)
                    Catch ex As Exception
                        m_sWMIError = ex.Message
                        ' The subscription thread below signs in again while there is no session.
                        RaiseLoggedEvent($"Open Access sign in failed: {m_sWMIError}", LOG_TYPE.ERROR)
                    End Try
                End If

                'Build a filter for the subscription query
                Dim sSegList As String = ""
                ' sCHFilter ORs together the EVENT_TYPE codes the settings select, starting from
                ' the one that is always included.
                Dim sCHFilter As String = "(EVENT_TYPE eq 0)"          'Granted
                If m_bSubscribeToSoftAPBEvents = True Then '2421
                    sCHFilter &= " or (EVENT_TYPE eq 3)"   'Software Anti-pass-back
                End If
                If m_bAccessDeniedEvents = True Then
                    sCHFilter &= " or (EVENT_TYPE eq 1)"   'Denied
                End If
                ' With more than one term, the OR list is wrapped in parentheses so it binds as a
                ' unit when combined with "and" below.
                If (m_bAccessDeniedEvents = True) Or (m_bSubscribeToSoftAPBEvents = True) Then
                    sCHFilter = $"({sCHFilter})"
                End If

                ' The hardware part of the filter is set only when activity events are wanted, and
                ' it replaces any earlier filter text. A segment list containing -1 drops segment
                ' filtering; a non-empty list ORs its segments; an empty list limits events to
                ' segment 0.
                If m_bActivitySoftwareEvents = True Then
                    'code the segment list
                    If m_lstOccupancySegments.Count > 0 Then 'we want certain segments
                        m_lstOccupancySegments.Sort()
                        If m_lstOccupancySegments.Contains(-1) Then
                            'remove occ filter as reposnsible for no CH events
                            m_cOpenAccessWatcher.sFilter = $"((business_event_class eq 'hardware_event' and {sCHFilter})"
                        Else
                            m_cOpenAccessWatcher.sFilter = $"((business_event_class eq 'hardware_event' and {sCHFilter} and ("
                            'code the OR'd segments
                            For Each iSegment As Integer In m_lstOccupancySegments
                                sSegList &= $"segment_id eq {iSegment} or "
                            Next
                            ' Trim removes the trailing space, then the cut uses the untrimmed
                            ' length. Segments {2, 5} therefore become "segment_id eq 2 or
                            ' segment_id eq 5", with the last " or " gone.
                            sSegList = sSegList.Trim.Substring(0, sSegList.Length - 4)
                            m_cOpenAccessWatcher.sFilter &= $"{sSegList}))"
                        End If
                    Else
                        'F6820 Remove segment filter
                        m_cOpenAccessWatcher.sFilter = $"((business_event_class eq 'hardware_event' and {sCHFilter} and segment_id eq 0)"
                    End If
                End If

                'Badges and Person changes 
                Dim sBadgeFilter As String
                sBadgeFilter = ""
                sSegList = ""
                ' The badge and person clause is appended to the hardware clause with " or ", or
                ' stands alone when no hardware clause was set.
                If m_bBadgeAndPersonSoftwareEvents = True Then
                    If m_cOpenAccessWatcher.sFilter IsNot "" Then m_cOpenAccessWatcher.sFilter &= " or "
                    sBadgeFilter &= "((business_event_class eq 'software_event') and ((software_event_object_type eq 'Badge'"

                    'filter badge types
                    If m_lstBadgeTypeFilter.Count > 0 Then
                        Dim sBadgeTypeList As String = "and ("
                        ' Include mode matches any listed type ("eq" joined by " or "). Exclude
                        ' mode requires every listed type to differ ("ne" joined by " and ").
                        Dim sOp As String = If(m_bExcludeSelectedBadgeTypes, " ne ", " eq ")
                        Dim sJoin As String = If(m_bExcludeSelectedBadgeTypes, " and ", " or ")
                        For Each iItem As Integer In m_lstBadgeTypeFilter
                            sBadgeTypeList &= $"new_properties/[TYPE]{sOp}{iItem}{sJoin}"
                        Next
                        ' The trailing joiner is cut by its length: 5 characters for " and ", 4
                        ' for " or ". Types {4, 7} in include mode give "and
                        ' (new_properties/[TYPE] eq 4 or new_properties/[TYPE] eq 7".
                        If Not String.IsNullOrEmpty(sBadgeTypeList) Then sBadgeTypeList = sBadgeTypeList.Substring(0, sBadgeTypeList.Length - If(m_bExcludeSelectedBadgeTypes, 5, 4))
                        sBadgeFilter &= $" {sBadgeTypeList})"
                    End If

                    sBadgeFilter &= ") or ("

                    'code the segment list
                    If m_lstOccupancySegments.Count > 0 Then 'we want certain segments
                        ' Segment matching on badge and person events uses the PRIMARYSEGMENTID
                        ' property. It is cut the same way as the hardware segment list, and -1
                        ' again turns it off.
                        If Not m_lstOccupancySegments.Contains(-1) Then 'we want random segments
                            sBadgeFilter &= "("
                            For Each iSegment As Integer In m_lstOccupancySegments
                                sSegList &= $"new_properties/[PRIMARYSEGMENTID] eq {iSegment} or "
                            Next
                            sSegList = sSegList.Trim.Substring(0, sSegList.Length - 4)
                            sBadgeFilter &= sSegList & ") and "
                        End If
                    End If
                    ' Cardholder and Visitor object types are always part of the software-event
                    ' clause, whatever the badge and segment settings.
                    m_cOpenAccessWatcher.sFilter &= $"{sBadgeFilter}(software_event_object_type eq 'Cardholder' or software_event_object_type eq 'Visitor')))))"
                End If

                'Start watching for event changes
                m_cOpenAccessWatcher.StartGetSubscriptionThread(m_bCheckHeartbeat)

                'Add handlers
#Region "WatchForEvents"

                ' Handlers are attached only for the event kinds that the filter above asked for.
                ' Connection-established is wired in every case, so
                ' OpenAccessSubscriptionConnectionEstablished can catch up after a reconnect.
                If m_bActivitySoftwareEvents = True Then
                    AddHandler m_cOpenAccessWatcher.HardwareEventReceived, AddressOf InsertOASoftwareEvent
                    AddHandler m_cOpenAccessWatcher.WebEventErrorReceived, AddressOf AddLoggedEvent
                End If
                If m_bBadgeAndPersonSoftwareEvents = True Then
                    AddHandler m_cOpenAccessWatcher.CardholderEventReceived, AddressOf InsertOASoftwareEvent
                    AddHandler m_cOpenAccessWatcher.BadgeEventReceived, AddressOf InsertOASoftwareEvent
                End If

                AddHandler m_cOpenAccessWatcher.SubscriptionConnectionEstablished, AddressOf OpenAccessSubscriptionConnectionEstablished

#End Region

            Else
                'Setup the watcher
                Dim watchScope As ManagementScope = TestScopeConnect(m_sWMIError) 'EMS SECURITY

                ' Without a WMI scope no watcher can be built, so it logs the error and returns
                ' with nothing watching.
                If watchScope Is Nothing Then
                    RaiseLoggedEvent($"Failed to create WMI Connection Scope: {m_sWMIError}", LOG_TYPE.ERROR)
                    Return
                Else 'create the watchers
                    ' m_bAsyncTableWatcher selects TableWatcherAsync or TableWatcherSync; both
                    ' take the same arguments. Badge and person watchers listen for
                    ' __InstanceOperationEvent, which covers inserts, updates and deletes. The
                    ' activity watcher listens only for __InstanceCreationEvent and receives the
                    ' occupancy segment list.
                    If m_bAsyncTableWatcher = True Then
#Region "WatchForChanges"
                        If m_bBadgeAndPersonSoftwareEvents Then
                            'One New Badge (creation - Lnl_Badge Insert);
                            m_oBadgeWatcher = New TableWatcherAsync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.BADGES, "Lnl_Badge",
                                                                               "__InstanceOperationEvent", watchScope, Nothing)
                            ' m_bCardholdersNoVisitors watches Lnl_Cardholder in place of
                            ' Lnl_Person for user changes.
                            If m_bCardholdersNoVisitors = True Then
                                'Users new (creation of person via Lnl_CardHolder Insert)
                                m_oUserWatcher = New TableWatcherAsync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.USERS, "Lnl_Cardholder",
                                                                               "__InstanceOperationEvent", watchScope, Nothing)
                            Else
                                'Users new (creation of person via Lnl_Person Insert)
                                m_oUserWatcher = New TableWatcherAsync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.USERS, "Lnl_Person",
                                                                               "__InstanceOperationEvent", watchScope, Nothing)
                            End If
#End Region
                        End If

                        If m_bActivitiesFromDM AndAlso m_bActivitySoftwareEvents Then
                            'Activities - new Activities, badge reassigns to Activites
                            m_oActivityWatcher = New TableWatcherAsync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES, "Lnl_AccessEvent",
                                                                               "__InstanceCreationEvent", watchScope, m_lstOccupancySegments)
                        End If

                    Else
#Region "WatchForChanges"
                        If m_bBadgeAndPersonSoftwareEvents Then
                            'One New Badge (creation - Lnl_Badge Insert);
                            m_oBadgeWatcher = New TableWatcherSync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.BADGES, "Lnl_Badge",
                                                                               "__InstanceOperationEvent", watchScope, Nothing)

                            'Person - New Person (creation -'Lnl_Person' Insert)
                            m_oUserWatcher = New TableWatcherSync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.USERS, "Lnl_Person",
                                                                               "__InstanceOperationEvent", watchScope, Nothing)
                            ' Whichever watcher is assigned last is the one kept in
                            ' m_oUserWatcher; the table is chosen by m_bCardholdersNoVisitors, the
                            ' same as in the async branch.
                            If m_bCardholdersNoVisitors = True Then
                                'Users new (creation of person via Lnl_CardHolder Insert)
                                m_oUserWatcher = New TableWatcherSync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.USERS, "Lnl_Cardholder",
                                                                                   "__InstanceOperationEvent", watchScope, Nothing)
                            Else
                                'Users new (creation of person via Lnl_Person Insert)
                                m_oUserWatcher = New TableWatcherSync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.USERS, "Lnl_Person",
                                                                                   "__InstanceOperationEvent", watchScope, Nothing)
                            End If
                        End If

                        If m_bActivitiesFromDM AndAlso m_bActivitySoftwareEvents Then
                            m_oActivityWatcher = New TableWatcherSync(Me, g_dbConn, DataManagerBase.modDataManagerEnums.LISTS.ACTIVITIES, "Lnl_AccessEvent",
                                                                                   "__InstanceCreationEvent", watchScope, m_lstOccupancySegments)
                        End If
#End Region
                    End If
#End Region

                    ' Badge watcher create and update events both go to EventBadgeUpdateHandler,
                    ' so a new badge is handled like an updated one. All watchers send their log
                    ' lines and found-event notices to shared handlers.
                    If m_oActivityWatcher IsNot Nothing Then
                        AddHandler m_oActivityWatcher.ObjectCreated, AddressOf EventWatcherActivityHandler
                        AddHandler m_oActivityWatcher.WatcherEventFound, AddressOf WatcherEventFoundHandler
                        AddHandler m_oActivityWatcher.LoggedEvent, AddressOf LoggedEventFoundHandler
                    End If
                    If m_oBadgeWatcher IsNot Nothing Then
                        AddHandler m_oBadgeWatcher.ObjectCreated, AddressOf EventBadgeUpdateHandler
                        AddHandler m_oBadgeWatcher.ObjectUpdated, AddressOf EventBadgeUpdateHandler
                        AddHandler m_oBadgeWatcher.ObjectRemoved, AddressOf EventBadgeRemovedHandler
                        AddHandler m_oBadgeWatcher.WatcherEventFound, AddressOf WatcherEventFoundHandler
                        AddHandler m_oBadgeWatcher.LoggedEvent, AddressOf LoggedEventFoundHandler
                    End If
                    If m_oUserWatcher IsNot Nothing Then
                        AddHandler m_oUserWatcher.ObjectCreated, AddressOf EventUserCreatedHandler
                        AddHandler m_oUserWatcher.ObjectUpdated, AddressOf EventUserUpdateHandler
                        AddHandler m_oUserWatcher.ObjectRemoved, AddressOf EventUserRemovedHandler
                        AddHandler m_oUserWatcher.WatcherEventFound, AddressOf WatcherEventFoundHandler
                        AddHandler m_oUserWatcher.LoggedEvent, AddressOf LoggedEventFoundHandler
                    End If

                    ' Watchers start only after every handler is attached, so events that arrive
                    ' as soon as watching begins already have listeners.
                    If m_oActivityWatcher IsNot Nothing Then m_oActivityWatcher.Start()
                    If m_oBadgeWatcher IsNot Nothing Then m_oBadgeWatcher.Start()
                    If m_oUserWatcher IsNot Nothing Then m_oUserWatcher.Start()
                End If
            End If
        Else
            RaiseLoggedEvent($"OnGuard Software Event subscription is disabled : {Now.ToLongTimeString}", LOG_TYPE.DEBUG) 'use silent log

        End If
    End Sub

    ''' <summary>
    ''' The Static counter belongs to this instance and persists across calls, so the first
    ''' connection at startup is skipped and only later reconnections trigger a catch-up download.
    ''' </summary>
    Private Sub OpenAccessSubscriptionConnectionEstablished()
        'if we are re-establishing the connection because the DM was down, we need to download activites etc again
        Static iCtr As Integer = 0
        iCtr += 1
        If iCtr > 1 Then 'the first time connection is being established on startup, not when restarted
            'get the last activity time
            Dim dtActivityTime As DateTime 'for checking for missing activities
            ' The reference time comes from the watcher's last heartbeat if there is one.
            ' Otherwise it is parsed from m_sLastDMActivity, which is in WMI DMTF datetime format.
            ' Failing both, the current time is used.
            If m_cOpenAccessWatcher.sHeartbeatTimestamp > DateTime.MinValue Then
                dtActivityTime = m_cOpenAccessWatcher.sHeartbeatTimestamp
            ElseIf m_sLastDMActivity <> "" Then
                dtActivityTime = ManagementDateTimeConverter.ToDateTime(m_sLastDMActivity)
                Dim sTmp As String = dtActivityTime.AddHours(m_iDownloadAcitivtyTimer * -1).ToString
            Else
                dtActivityTime = Date.Now  'match the seed time form FWD
            End If
            Dim sTmp2 As String = dtActivityTime.ToString(ISO_8601_FORMAT & DateTimeOffset.Now.Offset.ToString)
            ' Activities pulled by this manager take priority. The occupancy refresh runs only
            ' when activities are not pulled and both occupancy settings are on.
            If m_bActivitiesFromDM = True Then
                'this is the DM pulling activites from an SQL data source at startup
                UpdateActivities(Me)
            ElseIf m_bPullOccupancy AndAlso m_bOnGuardOccupancies Then ' pull occupancy on new connection
                UpdateOccupancy(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, with sErr set, when TestConnect fails. Otherwise it returns whatever
    ''' GetEventSubs on m_cOpenAccess returns, with that call's error text left in sErr.
    ''' </summary>
    Public Function getSubscription(ByRef sErr As String) As List(Of String)
        Dim fReturn As List(Of String) = Nothing

        If TestConnect(sErr) Then
            fReturn = m_cOpenAccess.GetEventSubs(sErr)
        Else
            sErr = "Cannot connect to Onguard via OpenAccess"
        End If

        Return fReturn
    End Function

    ''' <summary>
    ''' When TestConnect fails, the delete is skipped and sErr holds the connection message.
    ''' sSubscriptionDescription is passed through to DeleteEventSubs as given.
    ''' </summary>
    Public Sub deleteSubscription(ByRef sErr As String, Optional ByVal sSubscriptionDescription As String = "")
        If TestConnect(sErr) Then
            m_cOpenAccess.DeleteEventSubs(sErr, sSubscriptionDescription)
        Else
            sErr = "Cannot connect to Onguard via OpenAccess"
        End If
    End Sub

    ''' <summary>
    ''' Shared sink for every table watcher's LoggedEvent, forwarding text and level unchanged.
    ''' </summary>
    Private Sub LoggedEventFoundHandler(sVal As String, lvl As LOG_TYPE)
        RaiseLoggedEvent(sVal, lvl)
    End Sub

    ''' <summary>
    ''' Dispatches on the type of the first item only, so it assumes a list of one kind. Created
    ''' badges take the update path. A null or empty list, or an unknown first type, does nothing.
    ''' </summary>
    Private Sub CreatedHandler(lst As List(Of BaseData))
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            If TypeOf lst(0) Is BadgeData Then
                EventBadgeUpdateHandler(lst)
            ElseIf TypeOf lst(0) Is UserData Then
                EventUserCreatedHandler(lst)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits a mixed list by type, skipping null items and dropping types other than badges and
    ''' users. Persons are raised before badges, and an empty group raises nothing.
    ''' </summary>
    Private Sub UpdatedHandler(lst As List(Of BaseData))
        Dim lstBadge As New List(Of BaseData)
        Dim lstPerson As New List(Of BaseData)

        For Each itm In lst
            If itm IsNot Nothing Then
                If TypeOf itm Is BadgeData Then
                    lstBadge.Add(itm)
                ElseIf TypeOf itm Is UserData Then
                    lstPerson.Add(itm)
                End If
            End If
        Next

        If lstPerson.Count > 0 Then
            EventUserUpdateHandler(lstPerson)
        End If
        If lstBadge.Count > 0 Then
            EventBadgeUpdateHandler(lstBadge)
        End If

    End Sub

    ''' <summary>
    ''' Same split as UpdatedHandler, passed to the removal handlers. Persons again go before
    ''' badges.
    ''' </summary>
    Private Sub RemovedHandler(lst As List(Of BaseData))
        Dim lstBadge As New List(Of BaseData)
        Dim lstPerson As New List(Of BaseData)

        For Each itm In lst
            If itm IsNot Nothing Then
                If TypeOf itm Is BadgeData Then
                    lstBadge.Add(itm)
                ElseIf TypeOf itm Is UserData Then
                    lstPerson.Add(itm)
                End If
            End If
        Next

        If lstPerson.Count > 0 Then
            EventUserRemovedHandler(lstPerson)
        End If
        If lstBadge.Count > 0 Then
            EventBadgeRemovedHandler(lstBadge)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless activities are pulled by this manager or occupancy pulling is on.
    ''' </summary>
    Private Sub EventWatcherActivityHandler(lst As List(Of BaseData))

        If m_bActivitiesFromDM = True Or m_bPullOccupancy Then
            Dim lstData As New List(Of BaseData)
            Dim lstLastZone As New List(Of BaseData)

            For Each itm In lst
                If itm IsNot Nothing Then
                    If TypeOf itm Is UserLastZoneData Then
                        lstLastZone.Add(itm)
                    ElseIf TypeOf itm Is ActivityData Then
                        lstData.Add(itm)
                    End If
                End If
            Next

            ' The whole incoming list is forwarded, and its kind is decided by the first item
            ' alone. A list led by UserLastZoneData raises a last-zone update; any other non-empty
            ' list is raised as new activities.
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                If TypeOf lst(0) Is UserLastZoneData Then
                    RaiseUsersLastZoneUpdated(lst, False)
                Else
                    RaiseActivitiesAdded(lst)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises the batch as updated badges first, then refreshes group membership for each badge one
    ''' at a time by its external id. Every item must be a BadgeData for the conversion to succeed.
    ''' </summary>
    Private Sub EventBadgeUpdateHandler(lst As List(Of BaseData))
        RaiseBadgesUpdated(lst)
        For Each e In lst
            Dim badge As BadgeData = e
            Me.UpdateGroupsUsersForSingleBadge(badge.external_id, "")
        Next
    End Sub

End Class
