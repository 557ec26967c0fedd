' Maps Genetec cardholders and rows of Genetec activity history into the plugin's user and
' activity records. It also builds the Genetec SDK engine and turns SDK notifications into
' software events. The constructor fills default settings, points the GSC_SDK environment variable
' at the SDK folder, hooks assembly resolution and wires the logon handlers. Logging on restarts
' the event listener when tables are watched, and a log-off that was not requested starts a new
' logon. Entity changes and access-granted events are wrapped in GenetecMSMQEvent objects and sent
' to a message queue when m_bEnableMSMQ is set, otherwise straight to the database. Queued
' messages come back through ProcessMessageQueueSoftwareEventList, which deserializes them and
' hands them to ProcessLocalSoftwareEvent.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports System.Data.Common
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports RestSharp
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports DataManagerBase
Imports Genetec.Sdk
Imports Genetec.Sdk.Administration
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Queries
Imports Genetec.Sdk.Credentials
Imports Genetec.Sdk.Entities.CustomFields
Imports Config = System.Configuration.ConfigurationManager
Imports System.Configuration

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

#Region "Mappers"
    ''' <summary>
    ''' Builds a UserData from a cardholder: an external id, the names, dates taken from an explicit
    ''' activation or expiration, custom fields, and the host and arrival/departure dates for
    ''' visitors. A null cardholder is logged and returns Nothing. Failures in custom fields or
    ''' visitor data are only logged, and the partly filled user is still returned.
    ''' </summary>
    Private Function GenetecMapUser(c As Genetec.Sdk.Entities.Cardholder, cfs2 As Genetec.Sdk.Entities.CustomFields.ICustomFieldService) As UserData
        If c Is Nothing Then
            RaiseLoggedEvent("Failed to map Cardholder.  Cardholder is nothing.", LOG_TYPE.ERROR)
            Return Nothing
        End If
        Dim u As New UserData
        ' The external id is the prefix followed by the Guid string. Escort and activity lookups
        ' elsewhere build ids the same way, so matches depend on identical formatting.
        u.external_id = GetExternalIDPrefix() + c.Guid.ToString
        u.first_name = c.FirstName
        u.last_name = c.LastName

        If c.Status IsNot Nothing Then
            ' Activation and expiration that are not date based leave start_date and end_date at
            ' their defaults.
            If c.Status.ActivationType = Genetec.Sdk.Entities.AccessControl.ActivationType.ActivationDate Then
                u.start_date = c.Status.ActivationDate
            End If
            If c.Status.ExpirationType = Genetec.Sdk.Entities.AccessControl.ExpirationType.ExpirationDate Then
                u.end_date = c.Status.ExpirationDate
            End If
        End If

        Dim accessRules = c.AccessRules
        Dim parents = c.Parents

        ' Holds UDF number to value pairs; it is attached to the user only when at least one value
        ' was found.
        Dim htCustomFields As New System.Collections.Hashtable()
        Try
            If customUserFields IsNot Nothing Then
                If customUserFields.Count > 0 Then
                    ' Each key is a cardholder property or custom field name. Its value is either
                    ' a target containing "(UDF", meaning a numbered user field, or the name of a
                    ' UserData member to set directly.
                    For Each sPropName As String In customUserFields.Keys
                        Dim sGenetecPropName = CStr(customUserFields.Item(sPropName))
                        If Not String.IsNullOrEmpty((sPropName)) AndAlso Not String.IsNullOrEmpty(sGenetecPropName) Then
                            If sGenetecPropName.Contains("(UDF") Then 'If we find a "(UDF" pattern then only pull the UDF field number
                                Dim sUDFFieldNumber = cBaseDataManager.ParseUDFText(sGenetecPropName)

                                If Not String.IsNullOrEmpty(sUDFFieldNumber) Then
                                    Dim iCustomFieldNum As Integer = -1
                                    ' When the parsed text is not an integer, TryParse sets
                                    ' iCustomFieldNum to 0, so the value is stored under key 0.
                                    Integer.TryParse(sUDFFieldNumber, iCustomFieldNum)

                                    Dim oCustomFieldValue
                                    'Attempt to parse property (deprecated)
                                    If Not c.GetType().GetProperty(sPropName) Is Nothing Then
                                        ' A cardholder property with the same name as the key is
                                        ' read first, and the custom field service is used only
                                        ' when no such property exists. A null property value
                                        ' throws on ToString, and the Catch below ends
                                        ' custom-field mapping for this user.
                                        oCustomFieldValue = c.GetType().GetProperty(sPropName).GetValue(c, Reflection.BindingFlags.GetProperty, Nothing, Nothing, Nothing).ToString
                                    Else
                                        'Attempt to parse custom field
                                        If cfs2 IsNot Nothing Then
                                            oCustomFieldValue = cfs2.GetValue(sPropName, c.Guid)
                                        End If
                                    End If

                                    ' Blank values produce no entry in the table.
                                    If Not oCustomFieldValue Is Nothing AndAlso Not String.IsNullOrEmpty(CStr(oCustomFieldValue)) Then
                                        htCustomFields(iCustomFieldNum) = oCustomFieldValue
                                    End If
                                End If
                            Else 'We must have a 1:1 mapping; set custom field with value currently mapped to UDF column in Genetec DB.
                                Dim oCustomFieldValue
                                ' In the 1:1 case the value comes from the custom field service
                                ' and is written by SetUserCustomField onto the UserData member
                                ' named by the target.
                                oCustomFieldValue = cfs2.GetValue(sPropName, c.Guid)

                                If Not oCustomFieldValue Is Nothing Then
                                    SetUserCustomField(GetType(UserData), u, sGenetecPropName, oCustomFieldValue.ToString)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If htCustomFields.Count > 0 Then
                u.htCustomFields = htCustomFields
            End If
        Catch ex As Exception
            ' An exception stops the remaining custom fields. Members already set on u stay set,
            ' but the UDF table is not attached because the assignment above is skipped.
            RaiseLoggedEvent("Failed to set Custom field for user: " & u.first_name & " " & u.last_name, LOG_TYPE.ERROR)
        End Try

        ' This runs after the status dates, so a visitor's arrival and departure replace any
        ' start_date and end_date taken from the status.
        If TypeOf c Is Visitor Then
            u.is_visitor = True
            Try
                Dim v As Visitor = c
                If Not v Is Nothing Then
                    If v.Escort <> Guid.Empty Then
                        ' The escort Guid is resolved to a local user id through
                        ' users.external_id. Guid.Empty means there is no escort and host_id is
                        ' left unset.
                        u.host_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() + v.Escort.ToString, "users", "external_id", -1, False, Nothing, Nothing, False)
                    End If

                    ' Arrival and departure are converted to local time before they are stored.
                    u.start_date = NullToDate(v.Arrival).ToLocalTime()
                    u.end_date = NullToDate(v.Departure).ToLocalTime()
                End If
                u.end_date = NullToDate(v.Departure).ToLocalTime
            Catch ex As Exception
                ' Logged only as a warning, and the visitor is still returned with the fields set
                ' so far.
                RaiseLoggedEvent("Failed to Update Visitor Escort and Start/End Date for visitor: " & u.first_name & " " & u.last_name, LOG_TYPE.WARNING)
            End Try
        End If

        Return u
    End Function

    ''' <summary>
    ''' Turns one row of activity history into a BadgeActivityData, a UserLastZoneData or Nothing.
    ''' Only EnterArea and AccessGranted rows are considered. The badge and user are resolved by
    ''' external id, then the door holding the reader decides the direction of movement. A
    ''' one-second window on each side guards against records that already exist. dtLastActivitydate
    ''' is moved forward to the latest timestamp that gets past the door lookup, so the caller can
    ''' resume from it.
    ''' </summary>
    Private Function GenetecMapHistoricalActivity(rActivity As System.Data.DataRow, conn As System.Data.Common.DbConnection, trans As System.Data.Common.DbTransaction, ByRef dtLastActivitydate As Date) As BaseData
        Dim sErr As String = ""
        Dim d As BaseData = Nothing

        ' These are direct casts from the row with no Try block, so a DBNull or mismatched column
        ' type throws to the caller.
        Dim dtTimestamp As Date = rActivity.Item("Timestamp")
        Dim evtType As EventType = rActivity.Item("EventType") 'this has to be the db version (0) not the sdk version (EventType.OutOfService
        Dim unitGuid As Guid = rActivity.Item("UnitGuid")
        Dim deviceGuid As Guid = rActivity.Item("DeviceGuid")
        Dim readerGuid As Guid = rActivity.Item("APGuid")

        Dim sourceGuid As Guid = rActivity.Item("SourceGuid")
        Dim credGuid As Guid = rActivity.Item("CredentialGuid")
        Dim chGuid As Guid = rActivity.Item("CardholderGuid")
        Dim cred2Guid As Guid = rActivity.Item("Credential2Guid")

        Dim sTimeZone As String = rActivity.Item("TimeZone")
        Dim opPeriod As Integer = rActivity.Item("OccurrencePeriod")
        Dim groupGuid As Guid = rActivity.Item("AccessPointGroupGuid")

        Dim iBadgeID As Integer = -1
        Dim sBadgeNo As String = ""
        Dim iUserID As Integer = -1
        Dim sUserName As String = ""
        Dim iStartZoneID As Integer = -1
        Dim iEndZoneID As Integer = -1
        Dim iReaderID As Integer = -1
        Dim iDoorID As Integer = -1


        ' Any other event type falls through to Return Nothing at the end.
        If evtType = EventType.EnterArea Or evtType = EventType.AccessGranted Then
            ' The WHERE filter on b.external_id makes the LEFT JOIN behave like an inner join.
            ' Both the credential and the cardholder must exist, and neither may be soft-deleted.
            Dim sSQL As String = "SELECT b.badge_no, b.id as badge_id, u.id as user_id, u.last_name || ', ' || u.first_name AS user_name FROM users u LEFT JOIN badges b ON b.user_id = u.id " &
                "WHERE b.external_id=@badge_external AND u.external_id=@user_external AND u.deleted_at IS NULL AND b.deleted_at IS NULL"
            Dim paramsUser As New List(Of DbParameter)
            paramsUser.Add(g_dbConn.NewDbParameter("badge_external", DbType.String, GetExternalIDPrefix() & credGuid.ToString))
            paramsUser.Add(g_dbConn.NewDbParameter("user_external", DbType.String, GetExternalIDPrefix() & chGuid.ToString))

            ' Errors from the query come back in sErr; dt being Nothing is treated as a query
            ' failure below.
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, paramsUser, conn, trans, sErr)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                iBadgeID = dt.Rows(0).Item("badge_id")
                sBadgeNo = dt.Rows(0).Item("badge_no")
                iUserID = dt.Rows(0).Item("user_id")
                sUserName = dt.Rows(0).Item("user_name")

                Dim params As New List(Of DbParameter)
                params.Add(g_dbConn.NewDbParameter("external", DbType.String, GetExternalIDPrefix() & readerGuid.ToString))

                ' Finds doors whose exit or entry reader has this reader's external id, joining
                ' readers.id to the door's external_exit_reader_id and external_entry_reader_id.
                Dim sSQLReader As String = "SELECT " &
                "d.id as door_id, d.zone_1_id, d.zone_2_id, d.external_entry_reader_id, d.external_exit_reader_id, " &
                "rExit.external_id as exit_external, rEntry.external_id as entry_external, " &
                "rExit.id as exit_id, rEntry.id as entry_id " &
                "FROM doors d " &
                "LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id " &
                "LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id " &
                "WHERE (rExit.external_id = @external Or rEntry.external_id = @external)"
                Dim dtDoor As DataTable = g_dbConn.GetDataTableBySQL(sSQLReader, params, conn, trans, sErr)

                If Not dtDoor Is Nothing Then
                    ' Only the first row is used, so any further doors sharing this reader are
                    ' ignored.
                    If dtDoor.Rows.Count > 0 Then 'exactly one door with this reader
                        iDoorID = NullToInteger(dtDoor.Rows(0).Item("door_id"), -1)
                        ' The direction depends on which side matched. For a door with zone_1_id 5
                        ' and zone_2_id 9, the exit reader gives start 9 and end 5, while the
                        ' entry reader gives start 5 and end 9.
                        If NullToString(dtDoor.Rows(0).Item("exit_external"), "") = GetExternalIDPrefix() & readerGuid.ToString Then
                            iReaderID = NullToInteger(dtDoor.Rows(0).Item("exit_id"), -1)
                            'this reader is an "exit" so the entry zone_id will become the start_zone, the exit (1) the end_zone
                            iEndZoneID = NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                            iStartZoneID = NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                        ElseIf NullToString(dtDoor.Rows(0).Item("entry_external"), "") = GetExternalIDPrefix() & readerGuid.ToString Then
                            iReaderID = NullToInteger(dtDoor.Rows(0).Item("entry_id"), -1)
                            iEndZoneID = NullToInteger(dtDoor.Rows(0).Item("zone_2_id"), -1)
                            iStartZoneID = NullToInteger(dtDoor.Rows(0).Item("zone_1_id"), -1)
                        Else
                            ' Reached when the row came only through the LEFT JOINs and neither
                            ' reader id matches exactly, so there is nothing to record.
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If


                    ' m_bActivitiesFromDM takes priority over occupancy updates. When both are
                    ' off, d stays Nothing but the timestamp is still advanced below.
                    If m_bActivitiesFromDM Then 'Dont pass to strata App to make activities
                        Dim paramsActivity As New List(Of DbParameter)
                        paramsActivity.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, iUserID))
                        paramsActivity.Add(g_dbConn.NewDbParameter("reader_id", DbType.Int32, iReaderID))
                        ' The duplicate window is exclusive on both ends. An event at 10:00:05.500
                        ' matches existing rows after 10:00:04.500 and before 10:00:06.500.
                        paramsActivity.Add(g_dbConn.NewDbParameter("timestamp_before", DbType.DateTime, dtTimestamp.AddSeconds(-1)))
                        paramsActivity.Add(g_dbConn.NewDbParameter("timestamp_after", DbType.DateTime, dtTimestamp.AddSeconds(1)))
                        Dim sSQLActivity As String = "SELECT id FROM badge_activities WHERE user_id=@user_id AND reader_id=@reader_id AND timestamp>@timestamp_before AND timestamp<@timestamp_after LIMIT 1"
                        Dim dtActivity As DataTable = g_dbConn.GetDataTableBySQL(sSQLActivity, paramsActivity, conn, trans, sErr)

                        If dtActivity IsNot Nothing AndAlso dtActivity.Rows.Count > 0 Then 'already have this activity for this user on this reader
                            Return Nothing
                        End If

                        Dim oA As New BadgeActivityData
                        oA.badge_id = iBadgeID
                        oA.badge_no = sBadgeNo
                        oA.user_id = iUserID
                        oA.user_name = sUserName
                        oA.door_id = iDoorID
                        oA.reader_id = iReaderID
                        oA.zone_end_id = iEndZoneID
                        oA.zone_start_id = iStartZoneID
                        oA.timestamp = dtTimestamp
                        oA.notes = "External Access Granted"
                        oA.entry_granted = True
                        ' The external id joins the credential Guid and the timestamp to the
                        ' millisecond. FFF drops trailing zeros, so .500 is written as .5, and ids
                        ' built elsewhere must use the same format to match.
                        oA.external_id = GetExternalIDPrefix() & credGuid.ToString & "_" & Format(dtTimestamp, "yyyy-MM-dd HH:mm:ss.FFF")
                        d = oA
                    ElseIf m_bUpdateCardholderOccupancy Then 'Pass a USER object for the current zone (multiple door activities cant really be conveyed)
                        Dim params2 As New List(Of DbParameter)
                        params2.Add(g_dbConn.NewDbParameter("user_id", DbType.Int32, iUserID))
                        params2.Add(g_dbConn.NewDbParameter("timestamp_before", DbType.DateTime, dtTimestamp.AddSeconds(-1)))
                        params2.Add(g_dbConn.NewDbParameter("timestamp_after", DbType.DateTime, dtTimestamp.AddSeconds(1)))
                        ' Occupancy duplicates are checked against the user's
                        ' current_zone_timestamp with the same one-second window, not against
                        ' badge_activities.
                        Dim ssql2 As String = "select id from users where id=@user_id AND current_zone_timestamp>@timestamp_before AND current_zone_timestamp<@timestamp_after LIMIT 1"
                        Dim dt2 As DataTable = g_dbConn.GetDataTableBySQL(ssql2, params2, conn, trans, sErr)

                        If dt2 IsNot Nothing AndAlso dt2.Rows.Count > 0 Then 'already have a recent activity for this user on this door
                            Return Nothing
                        End If

                        Dim oUser As New UserLastZoneData 'Default value for door_id tells strata to not make an activity attached to this zonesetting
                        ' The user is placed in the end zone of the movement, and both timestamps
                        ' are set to the event time.
                        oUser.current_zone_id = iEndZoneID
                        oUser.current_zone_timestamp = dtTimestamp
                        oUser.last_seen_timestamp = dtTimestamp
                        oUser.external_id = GetExternalIDPrefix() & chGuid.ToString
                        d = oUser
                    End If


                    ' This runs for both result types and when neither is built, so rows skipped
                    ' as duplicates before this point never move the date forward.
                    If dtTimestamp > dtLastActivitydate Then
                        dtLastActivitydate = dtTimestamp
                    End If
                Else
                    Return Nothing
                End If
            Else
                ' Only a failed query is logged; a user or badge that is not found returns
                ' silently.
                If dt Is Nothing Then RaiseLoggedEvent("Failed to get User from DB: " & sErr, LOG_TYPE.ERROR) 'no users

                Return Nothing 'no activity found
            End If
        Else
            Return Nothing
        End If

        Return d
    End Function

    ''' <summary>
    ''' Returns the text before the first colon minus one more character, so "Front Door : In" gives
    ''' "Front Door". Input with no colon, a colon at index 0 or a null name throws inside the Try,
    ''' and "" is returned.
    ''' </summary>
    Private Function getDoorNameFromReader(sReaderName As String) As String
        Dim sDoorName As String = ""
        Try
            sDoorName = sReaderName.Substring(0, sReaderName.IndexOf(":") - 1)
        Catch ex As Exception

        End Try
        Return sDoorName
    End Function

#End Region

    ''' <summary>
    ''' Sets defaults for every connection, event and sync setting, then prepares SDK loading.
    ''' GSC_SDK is set, the loader is started and the AssemblyResolve handler is added before New
    ''' Engine(), so SDK assemblies can be resolved while the engine is created.
    ''' </summary>
    Public Sub New()
        m_sServerIP = "localhost"
        m_sLogin = "admin"
        m_sPassword = ""
        m_sRIOServerIP = ""
        m_sRIOLogin = "admin"
        m_sRIOPassword = ""
        m_iRIOReaderTimeout = 0
        m_bAcceptUntrustedCert = False
        m_bDownloadRelatedData = True
        m_bRIOEnabled = True
        m_bModifyPeopleCount = False
        customUserFields = Nothing
        m_bManualLogOff = False
        m_sCardholderEvent = ""
        m_sCredentialEvent = ""
        m_sCardholderEventDenied = ""
        m_sCredentialEventDenied = ""
        m_sAreaEvent = ""
        m_iCardNumStartBit = 0
        m_iCardNumBitLength = 0
        m_iFCStartBit = 0
        m_iFCBitLength = 0
        m_iCardholderEventID = -1
        m_iCredentialEventID = -1
        m_iCardholderEventDeniedID = -1
        m_iCredentialEventDeniedID = -1
        m_iAreaEventID = -1
        m_bCardholderEvents = True
        m_bCredentialEvents = True
        m_bAccessRuleEvents = True
        m_bCustomCardFormat = False
        ' The first activity sync looks back one day, measured in UTC.
        m_dtLastActivitySync = DateTime.UtcNow.AddDays(-1)
        m_iMinNumHours = 4
        m_bUpdateCardholderOccupancy = True
        m_bAllDoorsOnline = False
        m_sGenetecDoorList = ""
        m_bUseRawData = False
        m_iPageSize = 10000
        m_bWatchingTables = False
        m_bLoadingEntities = False
        m_sCustomCredentialField1 = ""
        m_sCustomCredentialField2 = ""
        m_sCustomCredentialField3 = ""
        _sdk = Nothing
        m_sLogonError = ""
        m_cXPEClient = Nothing
        ' Created once per instance, so every caller that locks on it shares the same monitor.
        m_getStatusLock = New Object()
        m_SendCustomEvent = False
        m_dictRIODevices = New System.Collections.Hashtable()
        htSerializers = New System.Collections.Hashtable()

        If Environment.UserInteractive Then
            Console.WriteLine("Genetec Initialization")
        End If
        Dim sSdkFolder As String = SdkAssemblyLoader.GetSdkLocation()
        Dim sAssemblyFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        If Environment.UserInteractive Then
            Console.WriteLine("Genetec Pluging looking for SDK in folder: " & sSdkFolder)
        End If
        ' The variable is set to the folder the loader found. If the loader returns nothing, it is
        ' replaced with the plugin assembly's own folder.
        Environment.SetEnvironmentVariable("GSC_SDK", sSdkFolder)
        If String.IsNullOrEmpty(sSdkFolder) Then
            sSdkFolder = sAssemblyFolder
            Environment.SetEnvironmentVariable("GSC_SDK", sSdkFolder)
        End If
        SdkAssemblyLoader.Start()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
        _sdk = New Engine()
        AddHandler _sdk.LoggedOn, AddressOf SDKLoggedOn
        AddHandler _sdk.LoggedOff, AddressOf SDKLoggedOff
        AddHandler _sdk.LogonFailed, AddressOf SDKLogonFailed
    End Sub

    ''' <summary>
    ''' The listener is restarted only while table watching is on, so an automatic re-logon resumes
    ''' event delivery.
    ''' </summary>
    Private Sub SDKLoggedOn(sender As Object, e As LoggedOnEventArgs)
        RaiseLoggedEvent("Genetec SDK Logged On", LOG_TYPE.INFORMATION)
        If m_bWatchingTables Then
            StartEventListener()
        End If
    End Sub

    ''' <summary>
    ''' The listener is always stopped first. A manual log-off clears its one-time flag and stops
    ''' there. Any other log-off sets ConnectionRetry to -1, sets the client certificate and starts
    ''' a new asynchronous logon with the stored server and credentials.
    ''' </summary>
    Private Sub SDKLoggedOff(sender As Object, e As LoggedOffEventArgs)
        RaiseLoggedEvent("Genetec SDK Logged Off", LOG_TYPE.INFORMATION)
        StopEventListener()
        If m_bManualLogOff Then
            m_bManualLogOff = False
            Return
        End If
        _sdk.ConnectionRetry = -1
        _sdk.ClientCertificate = "<CLIENT_CERTIFICATE>"
        _sdk.BeginLogOn(m_sServerIP, m_sLogin, m_sPassword)
    End Sub

    Private Sub SDKLogonFailed(sender As Object, e As LogonFailedEventArgs)
        ' m_sLogonError is replaced on each failure and then built from the failure code, the SDK
        ' exception and its inner exception.
        m_sLogonError = "FailureCode:" & e.FailureCode.ToString()
        If e.SdkException IsNot Nothing Then
            m_sLogonError &= "SdkException: " & GetExceptionText(e.SdkException, 15) & vbCrLf
            If e.SdkException.InnerException IsNot Nothing Then
                m_sLogonError &= "SdkException.InnerException: " & GetExceptionText(e.SdkException.InnerException, 15) & vbCrLf
            End If
        End If
        If Not String.IsNullOrEmpty(e.FormattedErrorMessage) Then
            RaiseLoggedEvent("Genetec SDK Logon Failed Error Message:" & e.FormattedErrorMessage, LOG_TYPE.ERROR)
        End If
        RaiseLoggedEvent("Genetec SDK Logon Failed:" & e.FailureCode.ToString() & vbCrLf & e.ServerName.ToString(), LOG_TYPE.ERROR)
    End Sub

    Private Sub SDKUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            ' TryCast yields Nothing when ExceptionObject is not an Exception, and that Nothing is
            ' passed on to GetExceptionText.
            RaiseLoggedEvent("Genetec SDK UnhandledException:" & GetExceptionText(TryCast(e.ExceptionObject, Exception), 25), LOG_TYPE.ERROR)
        Catch ex As Exception
            RaiseLoggedEvent("Genetec SDK UnhandledException Error in cast:" & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub

    Private Sub SDKLogonStatusChanged(sender As Object, e As LogonStatusChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Added and invalidated entities are both treated as add/update (True), while removed entities
    ''' pass False.
    ''' </summary>
    Private Sub EntitiesAddedEventHandler(sender As Object, e As EntitiesAddedEventArgs)
        SoftwareUpdateEventHandler(sender, e.Entities, True)
    End Sub

    Private Sub EntitiesRemovedEventHandler(sender As Object, e As EntitiesRemovedEventArgs)
        SoftwareUpdateEventHandler(sender, e.Entities, False)
    End Sub

    Private Sub EntitiesInvalidatedEventHandler(sender As Object, e As EntitiesInvalidatedEventArgs)
        SoftwareUpdateEventHandler(sender, e.Entities, True)
    End Sub

    ''' <summary>
    ''' Sorts the changed entity Guids by type, each type gated by its own setting, and ignores all
    ''' other types. One event is made per Guid. With the queue, the whole batch goes in one call
    ''' and a failure logs and returns. Without it, each event is written to the database on its
    ''' own, with remove set to Not bAddOrUpdate, and a failure logs and moves on to the next event.
    ''' </summary>
    Private Sub SoftwareUpdateEventHandler(sender As Object, lst As ReadOnlyCollection(Of EntityUpdateInfo), bAddOrUpdate As Boolean)
        Dim lstCardholders As New List(Of Guid)
        Dim lstCredentials As New List(Of Guid)
        Dim lstAccessRules As New List(Of Guid)
        Dim lstOther As New List(Of Guid)
        Dim lstEvents As New List(Of GenetecMSMQEvent)
        Dim sErr As String

        For Each info As EntityUpdateInfo In lst
            ' Visitors are grouped with cardholders and sent as USERS events.
            If m_bCardholderEvents AndAlso (info.EntityType = EntityType.Cardholder Or info.EntityType = EntityType.Visitor) Then
                lstCardholders.Add(info.EntityGuid)
            ElseIf m_bCredentialEvents AndAlso info.EntityType = EntityType.Credential Then
                lstCredentials.Add(info.EntityGuid)
            ElseIf m_bAccessRuleEvents AndAlso info.EntityType = EntityType.AccessRule Then
                lstAccessRules.Add(info.EntityGuid)
            End If
        Next

        sErr = ""

        If lstCardholders.Count > 0 Then
            For Each gCardholder As Guid In lstCardholders
                Dim oEvent As New GenetecMSMQEvent(New SerializableEntitySWEvent(gCardholder, bAddOrUpdate), LISTS.USERS, bAddOrUpdate)
                lstEvents.Add(oEvent)
            Next
        End If

        If lstCredentials.Count > 0 Then
            For Each gCredential As Guid In lstCredentials
                Dim oEvent As New GenetecMSMQEvent(New SerializableEntitySWEvent(gCredential, bAddOrUpdate), LISTS.BADGES, bAddOrUpdate)
                lstEvents.Add(oEvent)
            Next
        End If

        If lstAccessRules.Count > 0 Then
            For Each gAccessRule As Guid In lstAccessRules
                ' Each access rule event carries the cardholder and credential Guids from the same
                ' batch, already filtered by their settings, so these lists are empty when those
                ' event types are switched off.
                Dim oEvent As New GenetecMSMQEvent(New SerializableAccessLevelEntitySWEvent(gAccessRule, bAddOrUpdate, lstCardholders, lstCredentials), LISTS.GROUPS, bAddOrUpdate)
                lstEvents.Add(oEvent)
            Next
        End If

        ' When the queue is on but the batch is empty, the Else branch runs over an empty list and
        ' does nothing.
        If m_bEnableMSMQ AndAlso lstEvents.Count > 0 Then
            If Not InsertSoftwareEventObjectsIntoMessageQueue(lstEvents, sErr, False) Then
                RaiseLoggedEvent("Failed to insert software event into queue- " & sErr, LOG_TYPE.ERROR)
                Return
            End If
        Else
            For Each oEvent As GenetecMSMQEvent In lstEvents
                If Not InsertSoftwareEventObjectIntoDatabase(oEvent.o, oEvent.lType, Not bAddOrUpdate, sErr, "", False) Then
                    RaiseLoggedEvent("Failed to insert software event into database- " & sErr, LOG_TYPE.ERROR)
                End If
            Next
        End If
    End Sub

    Private Sub EventReceivedHandler(sender As Object, e As EventReceivedEventArgs)
        ' Once all the terms are combined, only AccessGranted events pass, and only while
        ' activities or occupancy updates are enabled.
        If (m_bActivitiesFromDM Or m_bUpdateCardholderOccupancy) AndAlso e.EventType <> EventType.DoorOpened AndAlso e.EventType <> EventType.DoorOpenWhileLockSecured AndAlso e.EventType <> EventType.DoorOpenedForTooLong AndAlso e.EventType <> EventType.DoorForcedOpen AndAlso e.EventType <> EventType.DoorClosed AndAlso e.EventType = EventType.AccessGranted Then
            RaiseLoggedEvent("CardholderAccessGranted EventReceivedEvent: " & e.EventType.ToString() & vbCrLf & Now.ToLongTimeString(), LOG_TYPE.DEBUG)
            Dim oGrantedEvent As Genetec.Sdk.Events.Cardholder.CardholderAccessGrantedEvent = CType(e.Event, Genetec.Sdk.Events.Cardholder.CardholderAccessGrantedEvent)
            Dim sErr As String = ""
            ' The activity keeps the granted event and its source Guid. It is queued as ACTIVITIES
            ' with remove False, and the database path also passes the source Guid as a string.
            Dim oActivity As New SerializableActivitySWEvent(oGrantedEvent, e.SourceGuid)
            If m_bEnableMSMQ Then
                If Not InsertSoftwareEventObjectIntoMessageQueue(New GenetecMSMQEvent(oActivity, LISTS.ACTIVITIES, False), sErr, False) Then
                    RaiseLoggedEvent("Failed to insert activity into event queue.  Error- " & sErr, LOG_TYPE.ERROR)
                    Return
                End If
            ElseIf Not InsertSoftwareEventObjectIntoDatabase(oActivity, LISTS.ACTIVITIES, False, sErr, e.SourceGuid.ToString(), False) Then
                RaiseLoggedEvent("Failed to insert activity into event queue.  Error- " & sErr, LOG_TYPE.ERROR)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Receives a queued item as a serialized string and deserializes it to recover the list type,
    ''' the payload and the remove flag. It then dispatches to ProcessLocalSoftwareEvent, which
    ''' fills lst and decides the Boolean result.
    ''' </summary>
    Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lst As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim oEvent As GenetecMSMQEvent = DeserializeSoftwareEventMSMQ(CStr(obj))
        Dim lType As LISTS = oEvent.lType
        Dim oData As Object = oEvent.o
        Dim bRemove As Boolean = oEvent.bRemoveEvent
        Return ProcessLocalSoftwareEvent(oData, lType, lst, bRemove, sErr, conn, trans)
    End Function
End Class
