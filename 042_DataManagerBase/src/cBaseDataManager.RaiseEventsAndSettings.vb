' Relays data-change notifications to event subscribers, exposes the manager's id and external-id
' prefix, and loads its configuration. Each Raise method forwards a list of BaseData with Me as
' sender. RaiseTableStateChangedFromDataManager, RaiseUsersLastZoneUpdated and RaiseUsersUpdated
' also pass m_DMGuid, m_iDefaultOutsideZoneIDForOccupancy or m_iDefaultUserProfileID, which
' SetSettings fills. SetSettings reads the hashtable into fields, merges this manager's stored
' table states into the same hashtable, and reloads the external UDF map. Only then does it keep
' the hashtable for GetSettings. The activity methods at the end are defaults for subclasses that
' override them.
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.MessageQueue
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities

Partial Public MustInherit Class cBaseDataManager : Implements IDataManager


    ''' <summary>
    ''' The list is handed to handlers as the same reference the caller holds, so any handler that
    ''' changes it changes the caller's list.
    ''' </summary>
    Sub RaiseGroupsZonesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent GroupsZonesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseGroupsZonesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent GroupsZonesRemoved(Me, lsRemoved)
    End Sub

    Sub RaisePicturesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent PicturesUpdated(Me, lsUpdated)
    End Sub

    Sub RaisePicturesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent PicturesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseReadersUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent ReadersUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseReadersRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent ReadersRemoved(Me, lsRemoved)
    End Sub

    ''' <summary>
    ''' Unlike the list events, this one identifies the source by m_DMGuid rather than Me, and
    ''' always sends the value as a string: dates go through Format with DATE_FORMAT_MS, anything
    ''' else through CStr.
    ''' </summary>
    Sub RaiseTableStateChangedFromDataManager(ByVal sKey As String, ByVal oValue As Object) Implements IDataManager.RaiseTableStateChangedFromDataManager
        Dim sValue As String = ""
        If TypeOf oValue Is Date Then
            sValue = Format(CDate(oValue), DATE_FORMAT_MS)
        Else
            sValue = CStr(oValue)
        End If
        RaiseEvent TableStateChanged(m_DMGuid, sKey, sValue)
    End Sub

    Sub RaiseTimezoneIntervalsUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent TimezoneIntervalsUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseTimezoneIntervalsRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent TimezoneIntervalsRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseTimezonesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent TimezonesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseTimezonesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent TimezonesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseHolidaysUpdated(lsUpdated As List(Of BaseData))
        RaiseEvent HolidaysUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseHolidaysRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent HolidaysRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseUsersZonesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent UsersZonesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseUsersZonesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent UsersZonesRemoved(Me, lsRemoved)
    End Sub

    ''' <summary>
    ''' The outside-zone id comes from default_outside_zone_id. SetSettings only assigns it when
    ''' that key exists, so otherwise it keeps whatever the field held before.
    ''' </summary>
    Sub RaiseUsersLastZoneUpdated(ByVal lsUpdated As List(Of BaseData), Optional ByVal bMoveInsideUsersOutsideIfNotInList As Boolean = False)
        RaiseEvent UsersLastZoneUpdated(Me, lsUpdated, bMoveInsideUsersOutsideIfNotInList, m_iDefaultOutsideZoneIDForOccupancy)
    End Sub

    ''' <summary>
    ''' m_iDefaultUserProfileID is -1 when dm_default_user_profile was not given. lstIgnoredFields
    ''' reaches handlers as Nothing when omitted.
    ''' </summary>
    Sub RaiseUsersUpdated(ByVal lsUpdated As List(Of BaseData), Optional ByVal lstIgnoredFields As List(Of String) = Nothing)
        RaiseEvent UsersUpdated(Me, m_iDefaultUserProfileID, lsUpdated, lstIgnoredFields)
    End Sub

    Sub RaiseUsersRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent UsersRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseVehiclesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent VehiclesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseVehiclesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent VehiclesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseVehicleTypesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent VehicleTypesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseVehicleTypesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent VehicleTypesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseUserVehicleTypesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent UserVehicleTypesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseUserVehicleTypesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent UserVehicleTypesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseValidationMessagesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent ValidationMessagesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseValidationMessagesRemoved(lsRemoved As List(Of BaseData))
        RaiseEvent ValidationMessagesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseZonesUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent ZonesUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseZonesRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent ZonesRemoved(Me, lsRemoved)
    End Sub

    Sub RaiseUDFsUpdated(ByVal lsUpdated As List(Of BaseData))
        RaiseEvent UDFsUpdated(Me, lsUpdated)
    End Sub

    Sub RaiseUDFsRemoved(ByVal lsRemoved As List(Of BaseData))
        RaiseEvent UDFsRemoved(Me, lsRemoved)
    End Sub


    Public ReadOnly Property Guid As System.Guid
        Get
            Return m_DMGuid
        End Get
    End Property

    ''' <summary>
    ''' Example: prefix "ABC" gives "ABC_"; an empty or Nothing prefix gives "", so callers can
    ''' always concatenate the result.
    ''' </summary>
    Public Function GetExternalIDPrefix() As String
        If Not String.IsNullOrEmpty(m_sDMPrefix) Then
            Return m_sDMPrefix & "_"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Example: with prefix "ABC", "ABC_42" becomes "42" while "XYZ_42" is returned unchanged. Only
    ''' one leading prefix is stripped. sInput must not be Nothing when a prefix is set, because
    ''' StartsWith is called on it.
    ''' </summary>
    Protected Function RemoveDMPrefix(ByVal sInput As String) As String
        Dim sRet As String
        If Not String.IsNullOrEmpty(GetExternalIDPrefix()) AndAlso
            sInput.StartsWith(GetExternalIDPrefix) Then
            sRet = sInput.Substring(GetExternalIDPrefix.Length)
        Else
            sRet = sInput
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' 3 unless software_event_retry_count was supplied to SetSettings.
    ''' </summary>
    Public ReadOnly Property NumberMessageQueueRetries As Integer
        Get
            Return m_iSoftwareRetryCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the hashtable given to SetSettings, including the table-state entries merged into it
    ''' there; Nothing if SetSettings has not completed.
    ''' </summary>
    Public Overridable Function GetSettings() As System.Collections.Hashtable Implements IDataManager.GetSettings
        Return m_htSettings
    End Function

    ''' <summary>
    ''' ht must hold a Guid under dm_guid. Every other key is optional and gets the default shown
    ''' beside it. g_dbConn is assigned first because the table-state and UDF queries below run
    ''' through it.
    ''' </summary>
    Public Overridable Sub SetSettings(ByVal ht As System.Collections.Hashtable, ByVal dbConn As cDb) Implements IDataManager.SetSettings
        Dim sErr As String

        g_dbConn = dbConn

        m_DMGuid = CType(ht("dm_guid"), System.Guid)

        If ht.Contains("id_prefix") Then
            m_sDMPrefix = CStr(ht("id_prefix"))
        Else
            m_sDMPrefix = ""
        End If

        If ht.Contains("convert_act_to_muster") Then
            m_bConvertActToMuster = CBool(ht("convert_act_to_muster"))
        Else
            m_bConvertActToMuster = False
        End If

        If ht.Contains("dm_last_activity") Then
            m_sLastDMActivity = CStr(ht("dm_last_activity"))
        Else
            m_sLastDMActivity = ""
        End If

        If ht.Contains("sync_dm_activities") Then
            m_bActivitiesFromDM = CBool(ht("sync_dm_activities"))
        Else
            m_bActivitiesFromDM = False
        End If

        If ht.Contains("sync_xpe_activities") Then
            m_bActivitiesToDM = CBool(ht("sync_xpe_activities"))
        Else
            m_bActivitiesToDM = False
        End If


        If ht.ContainsKey("pull_data_manager_occupancy") Then
            m_bPullOccupancy = CBool(ht("pull_data_manager_occupancy"))
        Else
            m_bPullOccupancy = False
        End If
        ' No else branch: a missing key leaves the previous value in place, so calling SetSettings
        ' again does not reset it.
        If ht.ContainsKey("default_outside_zone_id") Then
            m_iDefaultOutsideZoneIDForOccupancy = CType(ht("default_outside_zone_id"), Integer)
        End If
        If ht.ContainsKey("software_event_retry_count") Then
            m_iSoftwareRetryCount = CInt(ht("software_event_retry_count"))
        Else
            m_iSoftwareRetryCount = 3 'default to 3.
        End If
        If ht.Contains("dm_last_update") Then
            m_sLastUpdate = CStr(ht("dm_last_update"))
        Else
            m_sLastUpdate = ""
        End If
        If ht.Contains("enable_msmq") Then
            m_bEnableMSMQ = CBool(ht("enable_msmq"))
        Else
            m_bEnableMSMQ = False
        End If
        If ht.Contains("msmq_loop_limit") Then
            m_iEventProcessingLoopLimit = CInt(ht("msmq_loop_limit"))
        Else
            ' Defaults to 10 when msmq_loop_limit is absent.
            m_iEventProcessingLoopLimit = 10
        End If
        If ht.Contains("msmq_name") Then
            m_sMessageQueueName = CStr(ht("msmq_name"))
        Else
            m_sMessageQueueName = ".\Private$\DataManagerEvent"
        End If

        If ht.Contains("retry_send_activities_count") Then
            m_iRetrySendActivitiesCount = CInt(ht("retry_send_activities_count"))
        Else
            m_iRetrySendActivitiesCount = 3
        End If


        If ht.ContainsKey("custom_sync_settings") Then
            Try
                ' A value that fails to deserialize (DeSerializeDataFromB64 gives Nothing for unreadable
                ' text) or is not a table list stops the method with an exception; an empty value means none.
                m_lstCustomSyncTables = CType(DeSerializeDataFromB64(CStr(ht("custom_sync_settings"))), List(Of CustomSyncTable))
                If m_lstCustomSyncTables Is Nothing AndAlso CStr(ht("custom_sync_settings")) <> "" Then Throw New FormatException("The value is not a custom sync table list.")
            Catch ex As Exception
                ' Any failure, including the FormatException above, is rewrapped with the inner
                ' message and kept as InnerException. When the key is absent,
                ' m_lstCustomSyncTables is left as it was.
                Throw New Exception("Failed to load custom sync settings.  Error- " & ex.Message, ex)
            End Try
        End If

        If ht.Contains("dm_default_user_profile") Then
            m_iDefaultUserProfileID = CInt(ht("dm_default_user_profile"))
        Else
            ' -1 is the value RaiseUsersUpdated passes on when no default profile is configured.
            m_iDefaultUserProfileID = -1
        End If

        ' Get the datamanager_table_states
        sErr = ""
        ' Only undeleted rows for this manager's guid are read. Each row's name/value is written
        ' into ht, overwriting any same-named key passed in, with Null becoming "". The fields
        ' above were already read, so a stored dm_last_update changes only the hashtable, not
        ' m_sLastUpdate.
        Dim sSql As String = "SELECT * from datamanager_table_states WHERE deleted_at IS NULL AND dm_guid='" & m_DMGuid.ToString & "'"
        Dim dtStates As DataTable = g_dbConn.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
        If Not dtStates Is Nothing Then
            If dtStates.Rows.Count > 0 Then
                For Each dr As DataRow In dtStates.Rows
                    ht(NullToString(dr("name"), "")) = NullToString(dr("value"), "")
                Next
            End If
        Else
            ' Nothing means the query failed; an empty result is accepted and just adds no states.
            Throw New Exception("Failed to load Data Manager Table States.  Error- " & sErr)
        End If

        'get the user defined fields we have mirrored from various systems
        'for example, HOS, ParkPal, Fleetmind 2.5, whatever 3rd party system they came to use with.
        sSql = "SELECT * FROM udfs WHERE external_id IS NOT NULL AND deleted_at IS NULL"
        ' Example: prefix "ABC" adds LIKE 'ABC\_%' ESCAPE '\'. The escaped underscore is literal,
        ' so "ABC_7" matches but "ABCD7" does not. Single quotes in the prefix are doubled to keep
        ' the SQL literal intact.
        If Not String.IsNullOrEmpty(m_sDMPrefix) Then
            sSql &= " AND external_id LIKE '" & m_sDMPrefix.Replace("'", "''") & "\_%' ESCAPE '\'"

        End If

        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)

        If Not dt Is Nothing Then
            ' The map is cleared and refilled under m_oUDFLock, so code taking the same lock never
            ' sees it half loaded. It maps each external_id to the local id.
            SyncLock m_oUDFLock
                Udfs.Clear()
                For Each dr As DataRow In dt.Rows
                    Udfs.Add(dr("external_id"), dr("id"))
                Next
            End SyncLock
        Else
            Throw New Exception("Failed to load udfs. Error- " & sErr)
        End If

        ' Stored last, so GetSettings keeps returning the previous table if any step above throws,
        ' even though fields set earlier have already changed.
        m_htSettings = ht

    End Sub

    ' default, do nothing for subclasses that do not support this method
    Public Overridable Function SendLiveActivity(ByVal req As LiveActivityRequest, ByRef sErr As String) As LiveActivityResult Implements IDataManager.SendLiveActivity
        ' Callers get Nothing and an untouched sErr from managers that do not override this.
        Return Nothing
    End Function

    Public Overridable Function AddActivity(ByVal obj As ActivityData, ByVal oSessionArgument As Object, ByRef sErr As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As ACTIVITY_RESULT Implements IDataManager.AddActivity
        ' Reports DM_NOT_RUNNING without recording anything or setting sErr. conn and trans are
        ' ignored here.
        Return ACTIVITY_RESULT.DM_NOT_RUNNING
    End Function

End Class
