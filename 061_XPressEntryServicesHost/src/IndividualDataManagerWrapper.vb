' Wraps one data manager's settings row: it builds the plug-in for the row's type, keeps one
' SyncInfo schedule per SyncType, and re-raises their log and status events with this manager's
' GUID. The host calls New, then SetSettings (which creates or refreshes the schedules and passes
' the settings to the plug-in), then StartRunning; StopRunning stops each schedule and empties the
' deferred queue. Each SyncInfo calls back into the private Update functions, which return False
' while there is no plug-in. A finished sync's last-run time is written into the settings
' Hashtable, which AddSync reads when it first builds that schedule.
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral

''' <summary>
''' One data manager of the settings list: its plug-in instance and one SyncInfo schedule per sync type.
''' </summary>
Public Class IndividualDataManagerWrapper

    ''' <summary>
    ''' Signature of the deferred syncs that TryAddSkippedSync queues and RunSkippedSyncs invokes.
    ''' </summary>
    Public Delegate Sub SyncRunDelegate()
    Public Event LoggedEvent(sender As Object, sVal As String, lvl As LOG_TYPE)
    ''' <summary>
    ''' Carries this manager's GUID; bUpdateDone marks a finished update whose last-run time has
    ''' just been stored in the settings.
    ''' </summary>
    Public Event SyncStatusChange(DMGuid As Guid, st As SyncType, bRunning As Boolean, bUpdateDone As Boolean)

    ''' <summary>
    ''' Nothing when the manager was disabled at construction or no plug-in type was found; each use
    ''' in this class checks for Nothing first.
    ''' </summary>
    Public DataManager As IDataManager = Nothing
    ''' <summary>
    ''' Shared by reference with the caller; SyncInfoStatusChange writes last-run times into it.
    ''' </summary>
    Private m_htSettings As Hashtable
    Private m_dbConn As cDb
    ''' <summary>
    ''' Filled by AddSync and never emptied, so repeated SetSettings calls only refresh frequencies.
    ''' </summary>
    Private m_Syncs As New Dictionary(Of SyncType, SyncInfo)
    ''' <summary>
    ''' Drained by RunSkippedSyncs on a background thread started by StartRunning, hence a
    ''' thread-safe queue.
    ''' </summary>
    Private m_SkippedSyncs As New Concurrent.ConcurrentQueue(Of SyncRunDelegate)

    Public Sub New(htSettings As Hashtable, dbConn As cDb)
        m_htSettings = htSettings
        m_dbConn = dbConn
        ' Only New creates the plug-in; SetSettings does not, so enabling a manager later needs an
        ' explicit CreateDataManager call.
        If Enabled Then CreateDataManager()
    End Sub

    Public ReadOnly Property GUID As Guid
        Get
            Return CType(m_htSettings(DM_FIELD_DM_GUID), Guid)
        End Get
    End Property

    Public ReadOnly Property Prefix As String
        Get
            Return NullToString(m_htSettings(DM_FIELD_ID_PREFIX), "")
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean
        Get
            Return NullToBoolean(m_htSettings(DM_FIELD_ENABLED), False)
        End Get
    End Property

    Public ReadOnly Property DMType As DATAMANAGER_TYPE
        Get
            ' A missing or null type reads as 0.
            Return CType(NullToInteger(m_htSettings(DM_FIELD_DATA_MANAGER_TYPE), 0), DATAMANAGER_TYPE)
        End Get
    End Property

    Public ReadOnly Property ConvertActToMuster As MUSTER_SCANNED_USERS
        Get
            Return CType(NullToInteger(m_htSettings(DM_FIELD_MUSTER_SCANNED_USERS), 0), MUSTER_SCANNED_USERS)
        End Get
    End Property

    ''' <summary>Creates the plug-in of this manager's type found by cDataManagePlugin in the program's folder.</summary>
    Public Sub CreateDataManager()
        Dim t As Type = cDataManagePlugin.GetTypeForDataManager(DMType)
        If t Is Nothing Then
            DataManager = Nothing
            RaiseEvent LoggedEvent(Me, "Data Manager plugin not found for type " & DMType.ToString, LOG_TYPE.ERROR)
            Return
        End If
        ' The plug-in type needs a public parameterless constructor for Activator.CreateInstance.
        DataManager = CType(Activator.CreateInstance(t), IDataManager)
    End Sub

    Public Sub SetSettings(htSettings As Hashtable, dbConn As cDb)
        m_htSettings = htSettings
        m_dbConn = dbConn
        ' The plug-in gets the same settings table and connection as this wrapper.
        If DataManager IsNot Nothing Then DataManager.SetSettings(htSettings, dbConn)
        AddSync(SyncType.FullSync, DM_FIELD_DM_FULL_SYNC_FREQUENCY, AddressOf UpdateTables)
        AddSync(SyncType.PartialDataSync, DM_FIELD_DM_PARTIAL_SYNC_FREQUENCY, AddressOf UpdatePartialTables)
        AddSync(SyncType.OccupancySync, DM_FIELD_DM_OCCUPANCY_SYNC_FREQUENCY, AddressOf UpdateOccupancy)
        AddSync(SyncType.DMActivitySync, DM_FIELD_DM_ACTIVITY_SYNC_FREQUENCY, AddressOf UpdateActivities)
        AddSync(SyncType.Custom, DM_FIELD_DM_CUSTOM_SYNC_FREQUENCY, AddressOf UpdateCustomTables)
        ' XPEActivitySync has no frequency key, so its SyncFrequency is always empty.
        AddSync(SyncType.XPEActivitySync, "", AddressOf SendXPressEntryActivitiesToDM)
    End Sub

    Private Sub AddSync(st As SyncType, sFrequencyKey As String, del As SyncInfo.SyncDelegate)
        Dim si As SyncInfo = Nothing
        ' An existing schedule is kept so its running state and last-run time survive a settings
        ' reload; only the frequency is refreshed below.
        If Not m_Syncs.TryGetValue(st, si) Then
            si = New SyncInfo(st, Me, del)
            AddHandler si.LoggedEvent, Sub(s As String, l As LOG_TYPE) RaiseEvent LoggedEvent(Me, s, l)
            AddHandler si.SyncStatusChange, AddressOf SyncInfoStatusChange
            Dim sLastKey As String = SyncInfo.GetKeyForLastSyncForSyncType(st)
            ' The stored last-run time is restored only when the schedule is first created.
            If m_htSettings.ContainsKey(sLastKey) Then si.SyncLastRun = CDate(m_htSettings(sLastKey))
            m_Syncs(st) = si
        End If
        ' Empty when the key is "" or the setting is null.
        si.SyncFrequency = If(sFrequencyKey = "", "", NullToString(m_htSettings(sFrequencyKey), ""))
    End Sub

    Private Sub SyncInfoStatusChange(st As SyncType, bRunning As Boolean, bUpdateDone As Boolean)
        ' Writes into whichever table the last SetSettings supplied.
        If bUpdateDone Then m_htSettings(SyncInfo.GetKeyForLastSyncForSyncType(st)) = m_Syncs(st).SyncLastRun
        RaiseEvent SyncStatusChange(GUID, st, bRunning, bUpdateDone)
    End Sub

    Private Function UpdateTables(sender As Object) As Boolean
        ' AndAlso short-circuits, so with no plug-in the sync reports False without calling
        ' anything.
        Return DataManager IsNot Nothing AndAlso DataManager.UpdateTables(sender)
    End Function

    Private Function UpdatePartialTables(sender As Object) As Boolean
        Return DataManager IsNot Nothing AndAlso DataManager.UpdatePartialTables(sender)
    End Function

    Private Function UpdateOccupancy(sender As Object) As Boolean
        Return DataManager IsNot Nothing AndAlso DataManager.UpdateOccupancy(sender)
    End Function

    Private Function UpdateActivities(sender As Object) As Boolean
        Return DataManager IsNot Nothing AndAlso DataManager.UpdateActivities(sender)
    End Function

    Private Function UpdateCustomTables(sender As Object) As Boolean
        Return DataManager IsNot Nothing AndAlso DataManager.UpdateCustomTables(sender)
    End Function

    Private Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        Return DataManager IsNot Nothing AndAlso DataManager.SendXPressEntryActivitiesToDM(sender)
    End Function

    Public Sub StartRunning()
        ' Without a plug-in nothing starts, and the schedules stay stopped.
        If DataManager Is Nothing Then Return
        ' The status check logs the plug-in in (several do so nowhere else) before it watches or syncs.
        Dim sErr As String = ""
        ' A failed status check is only logged; watching and syncing still start.
        If Not DataManager.GetStatus(sErr) Then RaiseEvent LoggedEvent(Me, "Data Manager Status: " & sErr, LOG_TYPE.ERROR)
        ' Table watching defaults on when the setting is missing or null.
        If NullToBoolean(m_htSettings(DM_FIELD_DM_WATCH_TABLES), True) Then DataManager.StartWatchingTables()
        For Each si As SyncInfo In m_Syncs.Values
            si.StartRunning()
        Next
        ' Deferred syncs are started only if no schedule is already running right after start.
        If Not m_Syncs.Values.Any(Function(si) si.SyncRunning) Then
            Dim th As New Threading.Thread(AddressOf RunSkippedSyncs) With {.IsBackground = True}
            th.Start()
        End If
    End Sub

    Public Sub StopRunning()
        For Each si As SyncInfo In m_Syncs.Values
            si.StopRunning()
        Next
        Dim d As SyncRunDelegate = Nothing
        ' Discards every deferred sync so none runs after stopping.
        While m_SkippedSyncs.TryDequeue(d)
        End While
        If DataManager IsNot Nothing Then DataManager.StopWatchingTables()
    End Sub

    Public Sub RunSync(st As SyncType)
        ' SetSettings must have run first, or the dictionary lookup throws KeyNotFoundException.
        m_Syncs(st).RunSync()
    End Sub

    Public Function RunSyncNow(st As SyncType) As Boolean
        Return m_Syncs(st).RunSynchronousSync()
    End Function

    ''' <summary>True when this manager allows one sync at a time and a sync other than st is running.</summary>
    Public Function SynchronousAndOtherSyncRunning(st As SyncType) As Boolean
        If Not NullToBoolean(m_htSettings(DM_FIELD_DM_NO_SYNCHRONOUS_SYNCS), False) Then Return False
        ' Example: with FullSync running, asking for OccupancySync gives True, while asking for
        ' FullSync itself gives False.
        Return m_Syncs.Values.Any(Function(si) si.SyncType <> st AndAlso si.SyncRunning)
    End Function

    Public Sub TryAddSkippedSync(d As SyncRunDelegate)
        ' Duplicates are judged by the delegate's Target, so a second delegate bound to the same
        ' object is not queued even if it names another method.
        If Not m_SkippedSyncs.Any(Function(q) q.Target Is d.Target) Then m_SkippedSyncs.Enqueue(d)
    End Sub

    ''' <summary>Runs the oldest deferred sync; it calls back here when it ends, so the queue drains one by one.</summary>
    Public Sub RunSkippedSyncs()
        Dim d As SyncRunDelegate = Nothing
        ' An empty queue does nothing.
        If m_SkippedSyncs.TryDequeue(d) Then d.Invoke()
    End Sub

End Class
