' Connection settings, RIO device setup and event watching for the Genetec data manager.
' SetSettings copies the settings hashtable into the fields below and rebuilds the RIO device
' dictionary, which GetDeviceFromDoorID later searches by door id. GetStatus logs on only when the
' engine is disconnected. StartWatchingTables and StopWatchingTables attach and detach the SDK
' event handlers and start or kill the door-online threads, and the listener is always reset
' before it is attached again.
Imports DataManagerBase
Imports Genetec.Sdk
Imports Genetec.Sdk.Queries
Imports Ralvaria.Utilities

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' m_sLogonError is cleared before each logon attempt and appended to the failure message that
    ''' GetStatus returns in sErr.
    ''' </summary>
    Private m_sServerIP, m_sLogin, m_sPassword, m_sLogonError As String
    Private m_sRIOServerIP, m_sRIOLogin, m_sRIOPassword, m_sGenetecDoorList As String
    Private m_iRIOReaderTimeout, m_iPageSize As Integer
    Private m_bAcceptUntrustedCert, m_bAllDoorsOnline, m_bModifyPeopleCount, m_bManualLogOff, m_bWatchingTables, m_bLoadingEntities As Boolean
    Private customUserFields As Hashtable
    Private m_cXPEClient As XPressEntry.IXPressEntryAPI
    ''' <summary>
    ''' Lock object that serializes GetStatus, so only one logon attempt runs at a time.
    ''' </summary>
    Private m_getStatusLock As Object

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.GENETEC
    End Function

    ''' <summary>
    ''' Logs on to the Directory when the engine is not connected; the custom events are looked up again after a logon.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        ' A caller that waits here while another logs on finds IsConnected true on entry and
        ' returns without a second logon.
        SyncLock m_getStatusLock
            If _sdk.IsConnected Then Return True
            m_sLogonError = ""
            ' Any connection state other than Success counts as failure: sErr is set, False is
            ' returned and RefreshCustomEvents is not called.
            If _sdk.LogOn(m_sServerIP, m_sLogin, m_sPassword) <> ConnectionStateCode.Success Then
                sErr = "Could not log on to Genetec server " & m_sServerIP & ": " & m_sLogonError
                Return False
            End If
            RefreshCustomEvents()
            Return True
        End SyncLock
    End Function

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim f As New frmGenetecDataManager()
        Return f.ShowFrm(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' A missing key keeps the default of New. With RIO enabled, one RIO device serves the XPE doors of rio_door_list (ids, comma separated).
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        ' Base-class settings are applied before the Genetec-specific keys.
        MyBase.SetSettings(ht, dbConn)
        m_sServerIP = NullToString(ht("server"), m_sServerIP)
        m_sLogin = NullToString(ht("username"), m_sLogin)
        m_sPassword = NullToString(ht("password"), m_sPassword)
        m_bRIOEnabled = NullToBoolean(ht("rio_enabled"), m_bRIOEnabled)
        m_sRIOServerIP = NullToString(ht("rio_server"), m_sRIOServerIP)
        m_sRIOLogin = NullToString(ht("rio_username"), m_sRIOLogin)
        m_sRIOPassword = NullToString(ht("rio_password"), m_sRIOPassword)
        m_sGenetecDoorList = NullToString(ht("rio_door_list"), m_sGenetecDoorList)
        m_iRIOReaderTimeout = NullToInteger(ht("rio_reader_timeout"), m_iRIOReaderTimeout)
        m_bAcceptUntrustedCert = NullToBoolean(ht("rio_accept_untrusted_cert"), m_bAcceptUntrustedCert)
        m_bAllDoorsOnline = NullToBoolean(ht("rio_all_doors_online"), m_bAllDoorsOnline)
        m_bUseRawData = NullToBoolean(ht("use_raw_data"), m_bUseRawData)
        m_bDownloadRelatedData = NullToBoolean(ht("download_related_data"), m_bDownloadRelatedData)
        m_sCardholderEvent = NullToString(ht("cardholder_event"), m_sCardholderEvent)
        m_sCardholderEventDenied = NullToString(ht("cardholder_event_denied"), m_sCardholderEventDenied)
        m_sCredentialEvent = NullToString(ht("credential_event"), m_sCredentialEvent)
        m_sCredentialEventDenied = NullToString(ht("credential_event_denied"), m_sCredentialEventDenied)
        m_sAreaEvent = NullToString(ht("area_event"), m_sAreaEvent)
        m_bCustomCardFormat = NullToBoolean(ht("custom_card_format"), m_bCustomCardFormat)
        m_iCardNumStartBit = NullToInteger(ht("card_num_start_bit"), m_iCardNumStartBit)
        m_iCardNumBitLength = NullToInteger(ht("card_num_bit_length"), m_iCardNumBitLength)
        m_iFCStartBit = NullToInteger(ht("fc_start_bit"), m_iFCStartBit)
        m_iFCBitLength = NullToInteger(ht("fc_bit_length"), m_iFCBitLength)
        m_sCustomCredentialField1 = NullToString(ht("custom_credential_field_1"), m_sCustomCredentialField1)
        m_sCustomCredentialField2 = NullToString(ht("custom_credential_field_2"), m_sCustomCredentialField2)
        m_sCustomCredentialField3 = NullToString(ht("custom_credential_field_3"), m_sCustomCredentialField3)
        m_bCardholderEvents = NullToBoolean(ht("cardholder_events"), m_bCardholderEvents)
        m_bCredentialEvents = NullToBoolean(ht("credential_events"), m_bCredentialEvents)
        m_bAccessRuleEvents = NullToBoolean(ht("access_rule_events"), m_bAccessRuleEvents)
        m_bUpdateCardholderOccupancy = NullToBoolean(ht("update_cardholder_occupancy"), m_bUpdateCardholderOccupancy)
        m_iMinNumHours = NullToInteger(ht("min_num_hours"), m_iMinNumHours)
        m_iPageSize = NullToInteger(ht("page_size"), m_iPageSize)
        m_dtLastActivitySync = modGeneral.NullToDate(ht("last_activity_sync"), m_dtLastActivitySync)
        ' Assigned straight from the hashtable, so a missing "CustomFields" key leaves Nothing
        ' here rather than the previous table.
        customUserFields = ht("CustomFields")
        ' Running door threads and old devices are discarded before the device is rebuilt, so
        ' changed RIO settings take effect. With RIO disabled or no RIO server, the dictionary
        ' stays empty.
        KillDoorOnlineThreads()
        m_dictRIODevices.Clear()
        If m_bRIOEnabled AndAlso m_sRIOServerIP <> "" Then
            ' The ID is fixed at 1, so there is at most one device. The reader timeout is not part
            ' of the device and is passed to StartDoorOnlineThreads instead.
            Dim dev As New RIODevice With {.ID = 1, .Server = m_sRIOServerIP, .Username = m_sRIOLogin, .Password = m_sRIOPassword, .AcceptUntrustedCert = m_bAcceptUntrustedCert, .DoorList = m_sGenetecDoorList, .AllDoorsOnline = m_bAllDoorsOnline}
            dev.SetDelegates(AddressOf RaiseLoggedEvent, AddressOf GetXPEDoors, m_cXPEClient)
            m_dictRIODevices(dev.ID) = dev
        End If
    End Sub

    ''' <summary>
    ''' Each comma-separated entry is trimmed and compared with the id's text as a whole. For
    ''' DoorList "3, 7,12", id 7 matches " 7", while id 1 does not match "12". Returns the first
    ''' matching device, or Nothing.
    ''' </summary>
    Private Function GetDeviceFromDoorID(iDoorID As Integer) As RIODevice
        For Each dev As RIODevice In m_dictRIODevices.Values
            If dev.DoorList.Split(","c).Any(Function(s) s.Trim() = iDoorID.ToString()) Then Return dev
        Next
        Return Nothing
    End Function

    Public Overrides Sub StartWatchingTables()
        ' The flag is set after the base call and before the listener starts.
        MyBase.StartWatchingTables()
        m_bWatchingTables = True
        ' The event listener starts only on a live connection, while the door-online threads start
        ' either way.
        If _sdk.IsConnected Then StartEventListener()
        StartDoorOnlineThreads(m_iRIOReaderTimeout)
    End Sub

    Public Overrides Sub StopWatchingTables()
        MyBase.StopWatchingTables()
        m_bWatchingTables = False
        ' Handlers are removed before the door threads are killed.
        StopEventListener()
        KillDoorOnlineThreads()
    End Sub

    ''' <summary>
    ''' Listens to entity changes and access events; the EntitiesAdded handler joins once the entities are cached.
    ''' </summary>
    Private Sub StartEventListener()
        ' Detaching first keeps repeated starts from stacking a second copy of each handler on the
        ' same SDK events.
        StopEventListener()
        AddHandler _sdk.EntitiesRemoved, AddressOf EntitiesRemovedEventHandler
        AddHandler _sdk.EntitiesInvalidated, AddressOf EntitiesInvalidatedEventHandler
        AddHandler _sdk.EventReceived, AddressOf EventReceivedHandler
        Dim query As EntityConfigurationQuery = _sdk.ReportManager.CreateReportQuery(ReportType.EntityConfiguration)
        ' Only cardholders, visitors, credentials and access rules are loaded into the cache.
        query.EntityTypeFilter.AddRange({EntityType.Cardholder, EntityType.Visitor, EntityType.Credential, EntityType.AccessRule})
        ' The load is asynchronous, so this method returns before the cache is filled and before
        ' the EntitiesAdded handler is attached.
        LoadEntitiesIntoCacheAsync(query)
    End Sub

    Private Sub StopEventListener()
        RemoveHandler _sdk.EntitiesAdded, AddressOf EntitiesAddedEventHandler
        RemoveHandler _sdk.EntitiesRemoved, AddressOf EntitiesRemovedEventHandler
        RemoveHandler _sdk.EntitiesInvalidated, AddressOf EntitiesInvalidatedEventHandler
        RemoveHandler _sdk.EventReceived, AddressOf EventReceivedHandler
    End Sub

    ''' <summary>
    ''' The value of "name=value" after &amp;, ? or / in sURL (case-insensitive), up to the next &amp;; "" when absent.
    ''' </summary>
    Private Shared Function ParseURL(sURL As String, sSection As String) As String
        Dim m = Text.RegularExpressions.Regex.Match(NullToString(sURL), "[&?/]" & Text.RegularExpressions.Regex.Escape(sSection) & "=([^&]*)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function
End Class
