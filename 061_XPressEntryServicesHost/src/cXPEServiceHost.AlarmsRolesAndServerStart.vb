' Serves part of the service host's API and its startup. Alarm acknowledgement writes to
' alarm_activities, then reads the changed rows back and hands them to AlarmUpdatedCallback.
' Startup checks settings and the database, creates the service auth and then starts the server
' classes, each step only if the one before succeeded. The HTTPS host is built with
' HTTPServerSSLPostOrGet as its request handler and is given the activity queue processor and
' m_ServiceAuth. Log limiting and the user access count reset are maintenance routines.
Imports System.ServiceModel
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.IO
Imports Ralvaria.Email
Imports System.ServiceModel.Web
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.X509Certificates
Imports XPressReports.HelperFunctions
Imports XPressEntry
Imports Ralvaria.DatabaseSync
Imports Ralvaria.RFID
Imports System.Data.Common
Imports System.Math
Imports XPressReportsBackend
Imports Ralvaria.Models

Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

    ''' <summary>
    ''' The permission check runs only while the license is valid. With an explicit list the filter
    ''' is by id alone, so already acknowledged alarms are rewritten too. For example, bAcknowledge
    ''' True with ids {3,7} sets acknowledged to 1 WHERE deleted_at IS NULL and id IN (3,7).
    ''' </summary>
    Public Function UpdateAlarms(bAcknowledge As Boolean, lstAlarmIDs As List(Of Integer)) As Boolean Implements IXPressEntryAPI.UpdateAlarms
        WriteLog("UpdateAlarms Called", LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
        If g_bLicenseValid Then
            Dim sMsg As String = ""
            If Not CanUserEditData(sMsg) Then
                WriteLog("User does not have permission: " & sMsg, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                Return False
            End If
        End If
        Dim iAck As Integer = If(bAcknowledge, 1, 0)

        Dim lstFields As New List(Of String)
        Dim lstValues As New List(Of Object)
        lstFields.Add("acknowledged")
        lstValues.Add(iAck)
        lstFields.Add("updated_at")
        lstValues.Add(UtcNowForDBInsert())

        Dim sWC As String = " WHERE deleted_at IS NULL and acknowledged = 0 "
        ' With no list, the ids of every open, unacknowledged alarm are gathered before the
        ' update. Afterwards acknowledged is no longer 0, so the callback query by these ids is
        ' the only way to find the changed rows again.
        If lstAlarmIDs Is Nothing Then
            lstAlarmIDs = New List(Of Integer)
            Dim sSQL As String = "SELECT id from alarm_activities " & sWC
            Dim sErr As String = ""
            Dim dr As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
            If dr IsNot Nothing Then
                For Each drow As DataRow In dr
                    ' A null id is added as -1.
                    lstAlarmIDs.Add(NullToInteger(drow("id"), -1))
                Next
            End If
        Else
            Dim sList As String = String.Join(",", lstAlarmIDs)
            sWC = " WHERE deleted_at IS NULL and id IN (" & sList & ")"
        End If
        Dim bRet As Boolean = UpdateRecord(lstFields, lstValues, "alarm_activities", g_sConn, sWC)
        ' Callbacks go out only after a successful update, and they carry the rows as re-read from
        ' the database rather than the values just written.
        If bRet Then
            'now send out callbacks on changes!
            Dim lstAlarms As New List(Of AlarmActivityData)
            Dim sList As String = String.Join(",", lstAlarmIDs)
            Dim sSQL As String = "SELECT * FROM alarm_activities WHERE deleted_at IS NULL and id IN (" & sList & ")"
            Dim sErr As String = ""
            Dim dr As DataRowCollection = GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr)
            If dr IsNot Nothing Then
                For Each drow As DataRow In dr
                    lstAlarms.Add(New AlarmActivityData(drow))
                Next
            End If
            AlarmUpdatedCallback(lstAlarms)
        End If
        Return bRet
    End Function

    Public Function GetLoggedInRole() As LoggedInUserRoleData Implements IXPressEntryAPI.GetLoggedInRole
        Dim username As String = ""
        Try
            ' Without message security (Mono's net.tcp) the login comes in the call's header.
            username = If(OperationContext.Current.IncomingMessageProperties.Security Is Nothing, m_ServiceAuth.ValidateCallHeader(), OperationContext.Current.ServiceSecurityContext.PrimaryIdentity.Name)
            Return m_ServiceAuth.GetLoginInfo(username)
        Catch ex As Exception
            AddToAppSpecificDatabaseLog($"Error Retrieving Role for Logged in user: '{username}'", LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A thin wrapper; the two Nothing arguments are passed as is, and sReaderName is filled in
    ''' through ByRef.
    ''' </summary>
    Public Function FindOrCreateClientReader(sComputerName As String, sGuid As String, ByRef sReaderName As String) As Integer Implements IXPressEntryCommonAPI.FindOrCreateClientReader
        WriteLog("FindOrCreateClientReader Called", LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
        Return modDatabaseXPE.FindOrCreateClientReader(sComputerName, sGuid, Nothing, Nothing, sReaderName)
    End Function

    Public Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean Implements IXPressEntryCommonAPI.SendHandheldControlMessage
        WriteLog("SendHandheldControlMessage Called", LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
        Return SendHandheldControlMessages(lstReaderIDs, iControlMessage, iUserID, sMsg)
    End Function

    ''' <summary>
    ''' Finds the query_string of the badge layout on the user's profile. It needs both the profile
    ''' and the layout to exist and not be deleted. Runs that query, or the default one, with
    ''' badge_id as a parameter.
    ''' </summary>
    Public Function GetBadgePrintingDatatable(iUserID As Integer, iBadgeID As Integer, ByRef sErr As String) As System.Data.DataTable Implements IXPressEntryCommonAPI.GetBadgePrintingDatatable
        Dim ret As DataTable = Nothing
        Dim dtQueryStrings As DataTable = GetDataTableBySQL($"SELECT TOP 1 query_string FROM users u 
LEFT JOIN user_profiles r ON r.id = u.user_profile_id 
LEFT JOIN badge_layouts bl ON r.badge_layout_id = bl.id 
WHERE r.id IS NOT NULL AND r.deleted_at IS NULL AND 
bl.id Is Not NULL And bl.deleted_at Is NULL AND 
u.id={iUserID}", Nothing, Nothing, sErr)
        ' If the lookup fails, Nothing is returned and sErr gets a prefix.
        If dtQueryStrings Is Nothing Then
            sErr = $"Failed to get print query string: {sErr}"
            Return dtQueryStrings
        End If
        If dtQueryStrings.Rows.Count > 0 Then
            Dim custom_query_string As String = NullToString(dtQueryStrings.Rows(0)("query_string"))

            Dim params As New List(Of DbParameter)
            params.Add(NewDbParameter("badge_id", DbType.Int32, iBadgeID))
            If Not String.IsNullOrEmpty(custom_query_string) Then
                ret = GetDataTableBySQL(custom_query_string, params, Nothing, Nothing, "")
            Else
                Dim sql As String = SQL_DefaultBadgePrintingQuery()
                ret = GetDataTableBySQL(sql, params, Nothing, Nothing, "")
            End If
            If ret IsNot Nothing Then
                ' The table is renamed "users" only when it has rows. An empty result keeps its
                ' default name.
                If ret.Rows.Count > 0 Then
                    ret.TableName = "users"
                End If
            End If
        Else
            ' No matching row means the user has no usable profile or layout. ret stays Nothing.
            sErr = $"No Badge Layout associated with User id {iUserID}"
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Clients can call this to check that the service answers. Completing is the whole result.
    ''' </summary>
    Public Sub SilentPing() Implements IXPressEntryCommonAPI.SilentPing
        'no need to do anything here..
    End Sub

    Public Function StartServerAndClasses(ByRef sErr As String) As Boolean Implements IXPressEntryCommonAPI.StartServerAndClasses
        WriteLog("StartServerAndClasses", LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
        ' The function name is used as the running result, so each later step runs only if every
        ' step before it succeeded.
        StartServerAndClasses = False

        If g_Settings Is Nothing Then
            sErr = "Settings Object isn't set. Database needs setup"
            Return False
        End If

        ' The same cDb instance that passed the connection test is handed to
        ' StartXPressEntryServerAndClasses.
        Dim DB As New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        StartServerAndClasses = DB.TestConnection(sErr)

        If StartServerAndClasses Then
            ' The service auth is created before the server classes start.
            CreateServiceAuth()
        End If

        If StartServerAndClasses Then
            StartServerAndClasses = StartXPressEntryServerAndClasses(True, sErr, AddressOf WriteLog, DB)
        End If
        If Not StartServerAndClasses Then
            ' Whichever step failed left its text in sErr, which is logged once here.
            WriteLog("WaitForSettingsThread/StartServerAndOthers: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
        End If
        Return StartServerAndClasses
    End Function

    Private Sub XPE_StartupImportLoggedEvent(sEvent As String, lvl As LOG_TYPE)
        ' Every level except ERROR is passed on as VERBOSE, with an "Import: " prefix and the
        ' DATA_MANAGER source. Nothing happens if no handler is set.
        Dim lvlImport As LOG_TYPE = LOG_TYPE.VERBOSE
        If lvl = LOG_TYPE.ERROR Then lvlImport = LOG_TYPE.ERROR
        If startup_import_wld_handler IsNot Nothing Then
            startup_import_wld_handler.Invoke("Import: " & sEvent, lvlImport, LOG_SOURCE.DATA_MANAGER)
        End If
    End Sub

    Private Sub RunLogLimiting()
        ' A Static local keeps its value between calls. A call made while an earlier run is still
        ' busy returns at once, and Finally clears the flag even after an exception.
        Static bBusy As Boolean = False
        If bBusy Then Exit Sub
        bBusy = True
        Try
            ' A value of 0 in a setting means no limit, so the work runs if either setting is
            ' above 0.
            If g_Settings.MaxLogAge > 0 OrElse g_Settings.MaxLogSize > 0 Then
                ApplyMaxLogSizes(g_Settings.MaxLogAge, g_Settings.MaxLogSize)
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error When Running Log Limiting: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
        Finally
            bBusy = False
        End Try
    End Sub
    Private Sub RunUserAccessCountReset()
        Dim sErr As String = ""
        ' There is no WHERE clause, so every row is reset. An empty table affects 0 rows and is
        ' logged as an error.
        Dim sSql As String = $"UPDATE user_access_count SET count = 0, last_timestamp = NULL, updated_at = NOW()"
        Dim numRowsAffected As Integer = ExecuteNonQuery(sSql, sErr)
        If numRowsAffected > 0 Then
            WriteLog("User Access Count Reset Done......... " & DateTime.Now, LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
        Else
            WriteLog("Error on User Access Count Reset......... " & DateTime.Now, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
        End If
    End Sub
    Private Sub StartHTTPSServer()
        Try
            ' Runs unless the legacy server is chosen with SSL off. In that case, any running
            ' HTTPS host is stopped instead.
            If Not g_Settings.UseLegacyHTTPServer OrElse g_Settings.SSLEnabled Then
                ' An existing instance is reused and started again.
                If oXPESSLServer Is Nothing Then
                    oXPESSLServer = New cXPEWebService(AddressOf HTTPServerSSLPostOrGet, My.Resources.FAVICON, AddressOf WriteLog)
                End If
                Dim cert As X509Certificate2 = Nothing
                If g_Settings.SSLEnabled Then
                    If Not String.IsNullOrEmpty(g_Settings.SSLCertThumbprint) Then
                        cert = GetCertificate(g_Settings.SSLCertThumbprint)
                        If cert Is Nothing Then
                            ' When SSL is on and the thumbprint names no certificate, the server
                            ' is dropped and nothing is started.
                            oXPESSLServer = Nothing
                            WriteLog("Certificate Not Found. Please Create XPressEntryService Certificate using the Database Tool.", LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                            Exit Sub
                        Else
                            WriteLog("Certificate for HTTPS set to " & Ralvaria.Encryption.modX509Cert.PrintCertInfo(cert), LOG_TYPE.VERBOSE, LOG_SOURCE.SYSTEM)
                        End If
                    End If
                End If
                ' The plain HTTP port is -1 when the legacy server is chosen, or when SSL is on
                ' without AllowHTTPWhileSSL. For example, no legacy, SSL on and AllowHTTPWhileSSL
                ' off give -1, so only ServerSSLPort is opened.
                Dim iPort As Integer = CInt(g_Settings.ServerPort)
                If g_Settings.UseLegacyHTTPServer Then
                    iPort = -1
                End If
                If Not g_Settings.AllowHTTPWhileSSL Then
                    If g_Settings.SSLEnabled Then
                        iPort = -1
                    End If
                End If

                ' The queue processor and the auth object are handed to the HTTP API before the
                ' host starts.
                XPressEntryHTTPAPI.SetActivityQueueProcessor(ActivityQueueProcessor, m_ServiceAuth)
                oXPESSLServer.StartHost(Of cXPEWebService)("", iPort, g_Settings.ServerSSLPort, Nothing, cert)
                AddHTTPAPIHandlers()
            Else
                StopHTTPSServer()
            End If
        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error with  SSL Server: " & GetExceptionText(ex), LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
            ' After a failure, the reference is cleared without calling StopHost.
            oXPESSLServer = Nothing
        End Try

    End Sub

    Private Sub StopHTTPSServer()
        If oXPESSLServer IsNot Nothing Then
            oXPESSLServer.StopHost()
            ' Clearing the reference makes the next StartHTTPSServer build a new instance.
            oXPESSLServer = Nothing
        End If
    End Sub

    Private Sub ActivityQueueLocalUserCreated(iUserID As Integer)
        ' Forwards the new user id only if an external data manager exists.
        If g_ExternalDataManager IsNot Nothing Then g_ExternalDataManager.LocalUserCreated(iUserID)
    End Sub

End Class
