' Holds the connection, card, event-listener, picture and occupancy options of the Bosch sync
' class, along with its outbound events and the start and stop logic of its background threads.
' The constructor stores the callbacks and database handle it is given, then hands the options
' table to SetSettings. SetSettings copies each recognised key into a private field and leaves a
' field at its current value when its key is missing. StartThread clears the stop and running
' flags and launches the sync thread. StopThread and WaitToStopThread poll the running flags for
' about 35 seconds and abort any thread still marked as running.
Imports System
Imports System.Threading
Imports DataManagerBase
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Collections
Imports System.Net.Http
Imports System.Net.Sockets
Imports Ralvaria.Utilities
Imports System.Xml.XPath
Imports Ralvaria.Models

Partial Public Class Bosch5SyncClass
    ''' <summary>
    ''' Each event is raised only through the matching private Raise method below, which passes its
    ''' argument straight through to subscribers.
    ''' </summary>
    Public Event RaiseHolidaysUpdatedEvent As RaiseHolidaysUpdatedEventEventHandler
    Public Event RaisePicturesUpdatedEvent As RaisePicturesUpdatedEventEventHandler
    Public Event RaisePicturesRemovedEvent As RaisePicturesRemovedEventEventHandler
    Public Event RaiseUsersLastZoneUpdatedEvent As RaiseUsersLastZoneUpdatedEventEventHandler
    Public Event RaiseActivitiesAddedEvent As RaiseActivitiesAddedEventEventHandler
    Public Event RaiseSendActivitiesdEvent As RaiseSendActivitiesdEventEventHandler
    Public Event RaiseTableStateChangedFromDataManagerEvent As RaiseTableStateChangedFromDataManagerEventEventHandler

    Private Sub RaiseHolidaysUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseHolidaysUpdatedEvent(lBaseData)
    End Sub

    Private Sub RaisePicturesUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaisePicturesUpdatedEvent(lBaseData)
    End Sub

    Private Sub RaisePicturesRemoved(lBaseData As List(Of BaseData))
        RaiseEvent RaisePicturesRemovedEvent(lBaseData)
    End Sub

    Private Sub RaiseUsersLastZoneUpdated(lBaseData As List(Of BaseData))
        RaiseEvent RaiseUsersLastZoneUpdatedEvent(lBaseData)
    End Sub

    Private Sub RaiseActivitiesAdded(lBaseData As List(Of BaseData))
        RaiseEvent RaiseActivitiesAddedEvent(lBaseData)
    End Sub

    ''' <summary>
    ''' Unlike the other raise helpers, this one forwards an arbitrary sender object rather than a
    ''' list of records.
    ''' </summary>
    Private Sub RaiseSendActivities(sender As Object)
        RaiseEvent RaiseSendActivitiesdEvent(sender)
    End Sub

    ''' <summary>
    ''' The key and value pair is forwarded to subscribers unchanged.
    ''' </summary>
    Private Sub RaiseTableStateChangedFromDataManager(sKey As String, sValue As String)
        RaiseEvent RaiseTableStateChangedFromDataManagerEvent(sKey, sValue)
    End Sub

    ''' <summary>
    ''' The four request properties are plain read/write wrappers over flags; setting one starts no
    ''' work here, so the flag only has an effect when some other code reads it.
    ''' </summary>
    Public Property FullSyncRequested() As Boolean
        Get
            Return bFullSyncRequested
        End Get
        Set(value As Boolean)
            bFullSyncRequested = value
        End Set
    End Property

    Public Property PartialSyncRequested() As Boolean
        Get
            Return bPartialSyncRequested
        End Get
        Set(value As Boolean)
            bPartialSyncRequested = value
        End Set
    End Property

    Public Property OccupancySyncRequested() As Boolean
        Get
            Return bOccupancySyncRequested
        End Get
        Set(value As Boolean)
            bOccupancySyncRequested = value
        End Set
    End Property

    Public Property CustomSyncRequested() As Boolean
        Get
            Return bCustomSyncRequested
        End Get
        Set(value As Boolean)
            bCustomSyncRequested = value
        End Set
    End Property



    ''' <summary>
    ''' Server, username and password start empty and stay empty unless the matching settings keys
    ''' are present.
    ''' </summary>
    Private m_server As String = ""
    Private m_username As String = ""
    Private m_password As String = ""

    Private m_bUseDbConn As Boolean = False

    Private m_bUseCardCode As Boolean = False
    Private m_bTrimCard As Boolean = False

    ''' <summary>
    ''' Pattern with a four-digit year, 24-hour clock and whole seconds, with no fractional part or
    ''' time zone.
    ''' </summary>
    Private m_sLastTimestampFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Evaluated once when the instance is created, so the last occupancy sync defaults to one day
    ''' before construction, in UTC, until occupancy_sync_last_run supplies a value.
    ''' </summary>
    Private m_dtLastOccupancySync As Date = Date.UtcNow.AddDays(-1)
    Private m_iMinOccupancyHours As Integer = 0


    ''' <summary>
    ''' Stays zero when last_event is not in the settings.
    ''' </summary>
    Private m_lLastEvent As Long = 0

    ''' <summary>
    ''' Default address, replaced when my_ip is set; the setting is assigned without an explicit
    ''' conversion, unlike the numeric and Boolean options.
    ''' </summary>
    Private m_sMyIP As String = "10.10.32.38"
    Private m_sMusterReaderIdentifier As String = "muster"
    Private m_bMusterReaderIdentifierStartsWith As Boolean = False

    ''' <summary>
    ''' When True, StopThread also calls StopThreadToWaitForTcpMessages before waiting on the
    ''' running flags.
    ''' </summary>
    Private m_bMultiThreadedEvents As Boolean = True

    Private m_bActivitiesToDM As Boolean = False
    Private m_bActivitiesFromDM As Boolean = False
    Private m_bPullOccupancy As Boolean = False
    Private m_bDownloadPictures As Boolean = False
    Private m_iPicturesPageSize As Integer = 1000
    Private m_iEventPort As Integer = 1235

    ''' <summary>
    ''' StartThread resets these flags, and both stop routines read them; their wait loops end only
    ''' when both read False, so if the thread code never clears them, the stop routines wait the
    ''' full period and then abort.
    ''' </summary>
    Private m_bSyncThreadRunning As Boolean = False
    Private m_bWatcherThreadRunning As Boolean = False

    ''' <summary>
    ''' Within this class part, only StopThread sets the stop flags and only StartThread clears
    ''' them.
    ''' </summary>
    Private m_bStopWatcherThread As Boolean = False
    Private m_bStopSyncThread As Boolean = False

    Private m_bWatcherThreadError As Boolean = False

    Private m_bWaitingForSyncThread As Boolean = False

    Private bClientListSync As New Object

    Private htUDFs As Hashtable = New Hashtable
    Private m_sIDPrefix As String = ""

    ''' <summary>
    ''' Callbacks and the database handle are stored before SetSettings runs, so option parsing
    ''' happens last; an exception from a malformed option, such as non-numeric text given to CInt
    ''' for event_port, propagates out of the constructor.
    ''' </summary>
    Public Sub New(htOptions As Hashtable,
                   bActivitiesToDM As Boolean,
                   bActivitiesFromDM As Boolean,
                   bPullOccupancy As Boolean,
                   getDeletedRecordsCallback As GetDeletedRecordsCallbackDelegate,
                   getChildDeletedRecordsCallback As GetChildDeletedRecordsCallbackDelegate,
                   getGetTableMappingsIntoHashTable As GetTableMappingsIntoHashTableDelegate,
                   dbconn As cDb)

        m_bActivitiesToDM = bActivitiesToDM
        m_bActivitiesFromDM = bActivitiesFromDM
        m_bPullOccupancy = bPullOccupancy
        GetDeletedRecords = getDeletedRecordsCallback
        GetChildDeletedRecords = getChildDeletedRecordsCallback
        GetTableMappingsIntoHashTable = getGetTableMappingsIntoHashTable
        m_htSettings = htOptions
        g_dbconn = dbconn

        SetSettings(m_htSettings)

    End Sub

    ''' <summary>
    ''' Can be called again after construction; because only keys that are present are copied, a
    ''' later table that omits a key keeps the value from the earlier call rather than the field's
    ''' default.
    ''' </summary>
    Public Sub SetSettings(ByVal htOptions As Hashtable)
        m_htSettings = htOptions
        If m_htSettings.Contains("ACEDbConnectionString") Then
            m_DatabaseConnString = CStr(m_htSettings("ACEDbConnectionString"))
        End If
        ' The password is wrapped in single quotes and substituted for every @Password
        ' placeholder, so Password=@Password becomes Password='value'; this runs only when the
        ' password key exists.
        If m_htSettings.Contains("ACEDbConnStringPassword") Then
            m_DatabaseConnString = m_DatabaseConnString.Replace("@Password", "'" & m_htSettings("ACEDbConnStringPassword") & "'")
        End If

        If m_htSettings.ContainsKey("server") Then
            m_server = CStr(m_htSettings("server"))
        End If
        If m_htSettings.ContainsKey("username") Then
            m_username = CStr(m_htSettings("username"))
        End If
        If m_htSettings.ContainsKey("password") Then
            m_password = CStr(m_htSettings("password"))
        End If

        ' CBool accepts Boolean values and strings such as True or False; an unconvertible value
        ' throws, and the options after it are not loaded.
        If m_htSettings.ContainsKey("send_activities_over_database") Then
            m_bUseDbConn = CBool(m_htSettings("send_activities_over_database"))
        End If
        If m_htSettings.ContainsKey("trim_card") Then
            m_bTrimCard = CBool(m_htSettings("trim_card"))
        End If
        If m_htSettings.ContainsKey("use_card_code") Then
            m_bUseCardCode = CBool(m_htSettings("use_card_code"))
        End If
        If m_htSettings.ContainsKey("last_event") Then
            m_lLastEvent = CLng(m_htSettings("last_event"))
        End If
        If m_htSettings.ContainsKey("my_ip") Then
            m_sMyIP = m_htSettings("my_ip")
        End If
        If m_htSettings.ContainsKey("event_port") Then
            m_iEventPort = CInt(m_htSettings("event_port"))
        End If
        If m_htSettings.ContainsKey("muster_reader_identifier") Then
            m_sMusterReaderIdentifier = m_htSettings("muster_reader_identifier")
        End If
        If m_htSettings.ContainsKey("muster_reader_identifier_starts_with") Then
            m_bMusterReaderIdentifierStartsWith = CBool(m_htSettings("muster_reader_identifier_starts_with"))
        End If
        If m_htSettings.ContainsKey("mt_events") Then
            m_bMultiThreadedEvents = CBool(m_htSettings("mt_events"))
        End If
        ' Unlike the other options, id_prefix is read without a key check and passed through
        ' NullToString with an empty default; a value such as ABC is stored as ABC_ so it can be
        ' joined directly to an identifier, while an empty value leaves the existing prefix
        ' unchanged.
        If NullToString(m_htSettings("id_prefix"), "") <> "" Then m_sIDPrefix = m_htSettings("id_prefix") & "_"
        If m_htSettings.ContainsKey("download_pictures") Then
            m_bDownloadPictures = CBool(m_htSettings("download_pictures"))
        End If
        If m_htSettings.ContainsKey("pictures_page_size") Then
            m_iPicturesPageSize = CInt(m_htSettings("pictures_page_size"))
        End If
        If m_htSettings.ContainsKey("min_hours_occupancy") Then
            m_iMinOccupancyHours = CInt(m_htSettings("min_hours_occupancy"))
        End If
        ' CDate parses text using the current culture's date rules, so the stored format must
        ' match the machine's culture.
        If m_htSettings.ContainsKey("occupancy_sync_last_run") Then
            m_dtLastOccupancySync = CDate(m_htSettings("occupancy_sync_last_run"))
        End If

        If m_htSettings.ContainsKey("custom_sync_settings") Then
            ' The custom table list is stored in the settings as Base64 text and decoded through
            ' DeSerializeDataFromB64.
            m_lstCustomSyncTables = DeSerializeDataFromB64(CStr(m_htSettings("custom_sync_settings")))
        End If

    End Sub
    ''' <summary>
    ''' The flags are cleared before the new thread starts, so a stop request left over from an
    ''' earlier run cannot make it exit at once; only the sync thread is created here.
    ''' </summary>
    Public Sub StartThread()
        m_bStopSyncThread = False
        m_bStopWatcherThread = False
        m_bSyncThreadRunning = False
        m_bWatcherThreadRunning = False
        m_SyncThread = New Thread(AddressOf SyncThread)
        m_SyncThread.Name = "Bosch Sync Thread"
        m_SyncThread.Start()
    End Sub
    ''' <summary>
    ''' Sets both stop flags first, then polls once per second. The counter is incremented before
    ''' the limit check, so the loop sleeps at most 35 times, about 35 seconds, and logs at seconds
    ''' 5, 10 and so on up to 35.
    ''' </summary>
    Public Sub StopThread()

        m_bStopSyncThread = True
        m_bStopWatcherThread = True

        ' The TCP message wait is ended only in multi-threaded event mode.
        If m_bMultiThreadedEvents Then
            StopThreadToWaitForTcpMessages()
        End If

        Dim iSecondsPast As Integer = 0
        Do While m_bWatcherThreadRunning = True Or m_bSyncThreadRunning = True
            iSecondsPast += 1
            If iSecondsPast > 35 Then
                Exit Do
            End If
            If iSecondsPast Mod 5 = 0 Then
                If m_bWatcherThreadRunning And m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Watcher and Sync Thread. Seconds past: " & iSecondsPast, Logging.LOG_TYPE.DEBUG)
                ElseIf m_bWatcherThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Watcher Thread. Seconds past: " & iSecondsPast, Logging.LOG_TYPE.DEBUG)
                ElseIf m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Sync Thread. Seconds past: " & iSecondsPast, Logging.LOG_TYPE.DEBUG)
                End If
            End If
            Thread.Sleep(1000)
        Loop

        ' Abort is the last resort for a thread still marked as running after the wait; in this
        ' method the watcher case is logged as a warning and the sync case as debug.
        If m_WatcherThread IsNot Nothing Then
            If m_bWatcherThreadRunning Then
                RaiseloggedEvent("Watcher Thread did not stop.  Aborting now. This may require a service restart", Logging.LOG_TYPE.WARNING)
                m_WatcherThread.Abort()
            End If
        End If

        If m_SyncThread IsNot Nothing Then
            If m_bSyncThreadRunning Then
                RaiseloggedEvent("Sync Thread did not stop.  Aborting now.", Logging.LOG_TYPE.DEBUG)
                m_SyncThread.Abort()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Performs the same bounded wait and abort as StopThread but sets no stop flags and does not
    ''' touch the TCP listener, so unless the stop flags are already set, the threads are waited on
    ''' for the full period and then aborted. The log levels are swapped here: the sync thread abort
    ''' is the warning.
    ''' </summary>
    Private Sub WaitToStopThread()
        Dim iSecondsPast As Integer = 0
        Do While m_bWatcherThreadRunning = True Or m_bSyncThreadRunning = True
            iSecondsPast += 1
            If iSecondsPast > 35 Then
                Exit Do
            End If
            If iSecondsPast Mod 5 = 0 Then
                If m_bWatcherThreadRunning And m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Watcher and Sync Threads", Logging.LOG_TYPE.DEBUG)

                ElseIf m_bWatcherThreadRunning Then

                    RaiseloggedEvent("Waiting to Stop Watcher Threads", Logging.LOG_TYPE.DEBUG)
                ElseIf m_bSyncThreadRunning Then
                    RaiseloggedEvent("Waiting to Stop Sync Threads", Logging.LOG_TYPE.DEBUG)
                End If
            End If
            Thread.Sleep(1000)
        Loop

        If m_WatcherThread IsNot Nothing Then
            If m_bWatcherThreadRunning Then
                RaiseloggedEvent("Watcher Thread did not stop.  Aborting now.", Logging.LOG_TYPE.DEBUG)
                m_WatcherThread.Abort()
            End If
        End If

        If m_SyncThread IsNot Nothing Then
            If m_bSyncThreadRunning Then
                RaiseloggedEvent("Sync Thread did not stop.  Aborting now.  This may require a service restart", Logging.LOG_TYPE.WARNING)
                m_SyncThread.Abort()
            End If
        End If


    End Sub


End Class
