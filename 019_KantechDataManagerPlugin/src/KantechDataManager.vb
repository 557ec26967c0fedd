' Connects a Kantech system through its SmartService REST endpoint: settings arrive in a
' hashtable, session-sensitive changes drop the held session key, and activities are posted as
' LogEventInfo XML under that key. SetSettings copies each supplied key into member fields under
' m_oSettingsLock, and the other methods read those fields later. SendXPressEntryActivitiesToDM
' checks or creates the session before the base send runs. AddActivity refuses to post while
' m_sSessionKey is empty. GetGenericAPIData logs in and out on its own key to list sites.
' StartWatchingTables and StopWatchingTables run a background eventThread, stopped by an exit flag
' and the m_bThreadRunning flag, and the stop also ends the session.
Imports System.Threading
Imports System.Data.Common
Imports System.Net.Http
Imports DataManagerBase
Imports DataManagerBase.cBaseDataManager
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Partial Public Class KantechDataManager
    Inherits cBaseDataManager

#Region "Member Variables and Enums"

    Private Const STALE_SESSION As Integer = 62

    ''' <summary>
    ''' Replaced by the "url" setting; a change of URL, user name or password makes SetSettings end
    ''' the held session.
    ''' </summary>
    Private m_sURL As String = "http://localhost:8801" 'default with kantech
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    Private m_sConnectedProgram As String = ""
    Private m_sODBCConnStr As String = ""
    Private m_bUseAdvantageDataSource As Boolean = False
    Private m_bEncryptLogin As Boolean = False
    Private m_bMusterTablesOnly As Boolean = False

    Dim m_oSessionLock As New Object()
    ''' <summary>
    ''' AddActivity returns at once while this is empty, and SetSettings empties it after ending the
    ''' session when the credentials or URL change.
    ''' </summary>
    Dim m_sSessionKey As String = ""
    Private m_bSessionStale As Boolean = False

    Private m_defaultBadgeType As Integer = 0

    ''' <summary>
    ''' Each of these cycle and picture sizes keeps its default until SetSettings finds the matching
    ''' key.
    ''' </summary>
    Private m_iUsersPerCycle As Integer = 1000
    Private m_iBadgesPerCycle As Integer = 1000
    Private m_iPicturesPerThread As Integer = 500
    Private m_iIncrementPicture As Integer = 500
    Private m_iUpdatePicturesPer As Integer = 1000 'a keyvalue that holds how many pictures to process before updating the settings table

    Private m_bUseHTTPS As Boolean = False
    Private m_bLogIncommingEventIds As Boolean = False
    Private m_bEnableVerboseLogging As Boolean = False

    ''' <summary>
    ''' Rebuilt from scratch on every SetSettings call from the comma-separated
    ''' "event_ids_to_process" value; only positive parsed ids are kept.
    ''' </summary>
    Private m_lEventIdsToProcess As New List(Of Integer)

    Dim m_oLastSync As New Object()
    ''' <summary>
    ''' Stays at 1 January 1970 until a "last_sync" setting is applied through NullToDate.
    ''' </summary>
    Dim m_dtLastSync As Date = New Date(1970, 1, 1)

    Dim m_oSettingsLock As New Object()

    ''' <summary>
    ''' Filled from the comma-separated "sites" setting without trimming, so "1, 2" stores "1" and "
    ''' 2".
    ''' </summary>
    Private m_lsSiteIDs As New List(Of String)


    Private m_client As HttpClient = New HttpClient 'this is to be used for all REST APIS for http requests

    Dim m_olbdPartial As New Object()
    Dim m_lbdPartial As New List(Of BaseData)
    Dim m_iTotalPartial As Integer

    Dim m_olbdFull As New Object()
    Dim m_lbdFull As New List(Of BaseData)
    Dim m_iTotalFull As Integer

    Private m_sActivitySQL As String = ""

    Private m_sPictureFields() As String = {"ImageBuffer", "PictureType", "ImageLength", "PictureVersion", "ExternalUserID"}

    ''' <summary>
    ''' Default of 3000 is replaced by the "time_between_watcher_check" setting.
    ''' </summary>
    Private m_iThreadWait As Integer = 3000
    Private m_thread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' StopWatchingTables sets m_bExitThread and then polls m_bThreadRunning to see whether the
    ''' thread has left.
    ''' </summary>
    Private m_bExitThread As Boolean = False
    Private m_bThreadRunning As Boolean = False
    Private m_dtLastActivity As Date
    Private m_htCustomFields As Hashtable


#End Region

#Region "Public Functions"

    Public Overrides Function GetDataManagerType() As DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.KANTECH
    End Function

#End Region

    Private Event RequestFound As RequestFoundEventHandler

    Private Const FAILED_TO_GET_XML As Integer = 9999


    Public Overrides Function GetSettings() As Hashtable
        Return m_htSettings
    End Function

    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        ' The whole update runs inside one SyncLock, so two SetSettings calls cannot interleave
        ' their field assignments.
        SyncLock m_oSettingsLock
            Dim bNeedNewSession As Boolean = False
            MyBase.SetSettings(ht, dbConn)

            ' A new session is needed only when all three keys are present and one differs from
            ' the stored value; the comparison runs before the fields below are overwritten, e.g.
            ' a new url with the same user name and password still sets the flag.
            If ht.Contains("username") And ht.Contains("password") And ht.Contains("url") Then
                If ht.Item("username") <> m_sUserName _
                    Or ht.Item("password") <> m_sPassword _
                    Or ht.Item("url") <> m_sURL Then
                    bNeedNewSession = True
                End If
            End If
            ' The held session is logged out while the old URL is still set; the key is dropped
            ' even when that fails, so the next request logs in with the new settings.
            If bNeedNewSession AndAlso m_sSessionKey <> "" Then
                Dim sEndErr As String = ""
                EndSession(sEndErr)
                m_sSessionKey = ""
            End If
            ' Only the credential copy is inside this Try; a failed conversion of the later keys
            ' propagates to the caller instead of being logged.
            Try
                If ht.Contains("username") And ht.Contains("password") Then

                    m_sUserName = ht.Item("username")
                    m_sPassword = ht.Item("password")

                End If
            Catch ex As Exception
                RaiseLoggedEvent("Error Set Settings: " & vbNewLine + ex.Message, Logging.LOG_TYPE.ERROR)
            End Try

            ' Absent keys leave the previous values in place, so a partial hashtable changes only
            ' the fields it names.
            If ht.Contains("users_per_cycle") Then m_iUsersPerCycle = ht.Item("users_per_cycle")
            If ht.Contains("badges_per_cycle") Then m_iBadgesPerCycle = ht.Item("badges_per_cycle")
            If ht.Contains("pictures_per_thread") Then m_iPicturesPerThread = ht.Item("pictures_per_thread")
            If ht.Contains("show_picture_status") Then m_iIncrementPicture = ht.Item("show_picture_status")
            If ht.Contains("update_pictures_per") Then m_iUpdatePicturesPer = ht.Item("update_pictures_per")
            If ht.Contains("url") Then m_sURL = ht.Item("url")
            If ht.Contains("use_https") Then m_bUseHTTPS = ht.Item("use_https")
            If ht.Contains("encrypt_login") Then m_bEncryptLogin = ht.Item("encrypt_login")
            If ht.Contains("muster_tables_only") Then m_bMusterTablesOnly = ht.Item("muster_tables_only")

            If ht.Contains("connected_program_number") Then m_sConnectedProgram = ht.Item("connected_program_number")
            If ht.Contains("odbc_connection_string") Then m_sODBCConnStr = ht.Item("odbc_connection_string")
            If ht.Contains("use_advantage_data_source") Then m_bUseAdvantageDataSource = ht.Item("use_advantage_data_source")
            If ht.Contains("last_sync") Then m_dtLastSync = NullToDate(ht.Item("last_sync"))
            If ht.Contains("last_activity") Then m_dtLastActivity = NullToDate(ht.Item("last_activity"))
            If ht.Contains("activity_sql") Then m_sActivitySQL = ht.Item("activity_sql")

            If ht.ContainsKey("time_between_watcher_check") Then m_iThreadWait = ht.Item("time_between_watcher_check")
            If ht.ContainsKey("log_incoming_events") Then m_bLogIncommingEventIds = ht.Item("log_incoming_events")
            If ht.ContainsKey("enable_verbose_logging") Then m_bEnableVerboseLogging = ht.Item("enable_verbose_logging")
            ' m_htCustomFields is never Nothing after this call; a missing key yields an empty
            ' table.
            If ht.ContainsKey("CustomFields") Then
                m_htCustomFields = ht.Item("CustomFields")
            Else
                m_htCustomFields = New Hashtable()
            End If
            m_lEventIdsToProcess.Clear()


            ' Example: "203, abc,-5, 207" splits into four parts; TryParse gives 203, fails on "
            ' abc" leaving 0, gives -5 and 207, so only 203 and 207 are kept.
            If ht.ContainsKey("event_ids_to_process") Then
                If Not String.IsNullOrEmpty(ht.Item("event_ids_to_process")) Then
                    Dim values As String() = ht.Item("event_ids_to_process").ToString.Split(",")
                    For Each val As String In values
                        Dim iEventID As Integer = -1
                        Integer.TryParse(val, iEventID)
                        If iEventID > 0 Then
                            m_lEventIdsToProcess.Add(iEventID)
                        End If
                    Next
                End If
            End If
            ' Cleared first, so a settings table without "sites" or with an empty value leaves no
            ' site ids.
            m_lsSiteIDs.Clear()
            If ht.Contains("sites") Then
                Dim sites As String = ht.Item("sites")
                If sites.Length > 0 Then
                    m_lsSiteIDs.AddRange(sites.Split(","))
                End If
            End If

        End SyncLock
    End Sub

    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        'there's nothing required to be done on or setup to start checking status so just return true
        Return True
    End Function

    'If we are ever calling for a list of options we can put it here. not so useful for full crud setups
    Public Overrides Function GetGenericAPIData(sTable As String, Optional ByRef sErr As String = "") As List(Of BaseData)
        ' Only "sites" is handled; any other table name returns Nothing. A separate session is
        ' opened and logged out before the response is parsed, and a failed login or empty
        ' response also returns Nothing.
        Dim lbd As List(Of BaseData) = Nothing
        Dim iStatus As Integer = -1
        If sTable = "sites" Then
            Dim sSessionKey As String = SendLogin(sErr)
            If Not String.IsNullOrEmpty(sSessionKey) Then
                Dim xdoc As XElement = KantechGetSitesForFrontEnd(sSessionKey, sErr, iStatus)
                SendLogOut(sErr, sSessionKey)
                If Not xdoc Is Nothing Then
                    lbd = New List(Of BaseData)
                    ' Each LightComponentOfSite element becomes one BaseData holding the value of
                    ' its first ID descendant as external_id and its first Description descendant
                    ' as external_data.
                    Dim xel = (From ID In xdoc.Descendants("LightComponentOfSite") Select ID).ToList()
                    For Each i As XElement In xel
                        Dim bd As New BaseData
                        bd.external_id = i.Descendants("ID").Value
                        bd.external_data = i.Descendants("Description").Value
                        lbd.Add(bd)
                    Next
                End If
            End If
        End If
        Return lbd
    End Function

    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult

        Dim _frmData As New frmKantechDataManager
        ' The form receives the current settings table, the global database connection and this
        ' manager.
        Return _frmData.ShowKantechDataSetup(m_htSettings, g_dbConn, Me)

    End Function

    Public Overrides Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean
        Dim r As Boolean = True
        Dim sErr As String = ""
        ' The base send runs only when the session check succeeds; otherwise False is returned and
        ' nothing is sent.
        r = TestSessionAndCreateIfNeeded(False, sErr)
        If (r) Then
            r = MyBase.SendXPressEntryActivitiesToDM(sender)
        End If
        Return r
    End Function

    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        ' Resolves the badge and the reader for a door crossing, picks a Kantech event id from the
        ' grant flag and the notes, and posts the event with the current session key.
        Dim iRet As ACTIVITY_RESULT = ACTIVITY_RESULT.DMA_FAIL
        Dim bIsUnknown As Boolean = False
        Dim sActualNotes As String = obj.notes
        Dim iEventID As Integer = -1
        Dim sReason As String = ""
        Dim sExtBadgeID As String = ""
        Dim sExtDoorID As String = ""
        Dim iExtReaderID As Integer = -1
        RaiseLoggedEvent("Sending Activity", Logging.LOG_TYPE.DEBUG)
        ' Without a session key the method returns -1 and contacts neither the database nor the
        ' server.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return -1
        End If
        ' An empty external id marks the user as unknown, which selects event 204 later when entry
        ' is not granted.
        sExtBadgeID = RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id", "", conn, trans, "id", "", True))
        If String.IsNullOrEmpty(sExtBadgeID) Then
            bIsUnknown = True
        End If

        ' Only crossings between two different zones are posted; a scan within one zone reports
        ' success without any request.
        If obj.zone_start_id <> obj.zone_end_id Then
            Dim sSQL As String = "SELECT * from doors where id=" & obj.door_id
            RaiseLoggedEvent("DB Query: " & sSQL, Logging.LOG_TYPE.DATABASE)
            Dim drs As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans,
                                                              sErr)

            If (drs Is Nothing) Then
                Return ACTIVITY_RESULT.DMA_ERROR 'cannot get id of site DM error
            Else
                If drs.Count <> 1 Then
                    sErr = "Activity invalid doors data."
                    Return ACTIVITY_RESULT.DMA_INCOMPLETE_DATA 'data conflict data incomplete
                Else
                    ' Example: a door with zone_2_id 7 and an activity ending in zone 7 uses the
                    ' door's entry reader, and any other end zone uses the exit reader.
                    If (NullToInteger(drs(0)("zone_2_id"), -1) = obj.zone_end_id) Then
                        sExtDoorID = NullToString(drs(0)("external_entry_reader_id"), "") 'flip entry/exit readers so that we get the exit when an activit shows a badge passing through 
                    Else
                        sExtDoorID = NullToString(drs(0)("external_exit_reader_id"), "")
                    End If

                    If sExtDoorID = "" Then
                        sErr = "Activity invalid door missing reader."
                        Return ACTIVITY_RESULT.DMA_INCOMPLETE_DATA 'data conflict data incomplete
                    End If

                    Dim lReaderID As Long
                    ' The reader field must parse as a Long, and only the parsed number is put
                    ' into the readers query.
                    If Not Long.TryParse(sExtDoorID, lReaderID) Then
                        sErr = "Activity invalid door reader id."
                        Return ACTIVITY_RESULT.DMA_INCOMPLETE_DATA
                    End If

                    drs = Nothing

                    sSQL = "SELECT * from readers where id=" & lReaderID.ToString()
                    drs = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans,
                                                                      sErr)
                    If (drs Is Nothing) Then
                        Return ACTIVITY_RESULT.DMA_ERROR 'cannot get id of site DM error
                    Else
                        If drs.Count <> 1 Then
                            sErr = "Activity invalid readers data."
                            Return ACTIVITY_RESULT.DMA_INCOMPLETE_DATA 'data conflict data incomplete
                        Else
                            ' The reader's external_id, with its prefix removed, is converted to
                            ' an Integer; zero or negative values are rejected.
                            iExtReaderID = RemoveDMPrefix(drs(0)("external_id"))
                            If iExtReaderID < 1 Then
                                sErr = "Invalid external reader ID"
                                Return ACTIVITY_RESULT.DMA_INCOMPLETE_DATA
                            End If
                        End If
                    End If
                End If
            End If
        Else
            'we don't bother sending non door sides as kantech puts it all together as an identifer scan
            sErr = "Verify Scan."
            Return ACTIVITY_RESULT.DMA_SUCCESS
        End If


        Dim sNotes As String = obj.notes
        ' A granted entry is always 203 and an unknown badge 204; otherwise the notes are tested
        ' in this order and the first match wins, e.g. "Access denied: expired" starts with ACCESS
        ' DENIED and gets 213, not 207. With no match the event id stays -1 and the reason stays
        ' empty, yet the event is still posted.
        If (obj.entry_granted) Then
            sReason = "Access Granted"
            iEventID = 203
        Else
            If bIsUnknown = True Then
                iEventID = 204
                sReason = "Card Unknown: " & obj.badge_no
            ElseIf sNotes.ToUpper.StartsWith("DENY") Or sNotes.ToUpper.StartsWith("ACCESS DENIED") Then
                iEventID = 213
                sReason = "Access Denied: Bad Access Level"
            ElseIf sNotes.ToUpper.Contains("EXPIRED") Then
                iEventID = 207
                sReason = "Access Denied: Expired"
            ElseIf sNotes.ToUpper.Contains("STOLEN") Then
                iEventID = 206
                sReason = "Access Denied: Stolen or Lost"
            ElseIf sNotes.ToUpper.Contains("PENDING") Then
                iEventID = 208
                sReason = "Access Denied: Pending or Post Dated"
            ElseIf sNotes.ToUpper.Contains("TO BE ACTIVATED") Then
                iEventID = 232
                sReason = "Access Denied: TO BE ACTIVATED"
            ElseIf sNotes.ToUpper.Contains("INVALID") Then
                iEventID = 232
                sReason = "Access Denied: INVALID"
            End If

        End If

        ' BuildURL puts the session key in place of {0}.
        Dim sSignURL As String = "/SmartService/LogAndEvents/0?sdKey={0}"
        Dim sURLParms() As String = {m_sSessionKey}
        Dim sFullPath As String = BuildURL(sSignURL, sURLParms)
        RaiseLoggedEvent("Full Path: " & sFullPath, Logging.LOG_TYPE.DATABASE)

        ' The posted body is a single LogEventInfo element holding Informations, Severity, Event,
        ' Param1, Refer1, Param2 and Refer2, in the order they are added below.
        Dim xd As New XDocument
        Dim xeLogEventInfo As New XElement("LogEventInfo")
        Dim xeInformations As New XElement("Informations")
        Dim xeSeverity As New XElement("Severity")
        Dim xeEvent As New XElement("Event")
        Dim xeParam1 As New XElement("Param1") 'this is surposed to be a badge id (X number or normal badge number?)
        Dim xeRefer1 As New XElement("Refer1") 'should be 5
        Dim xeParam2 As New XElement("Param2") 'this is where we gota figure out how to know what door they badged on
        Dim xeRefer2 As New XElement("Refer2") 'this is aba 12? not sure what it is "Possible value are: SC_DOOR, SC_ELEVATOR, SC_KEYPAD, SC_INPUT, SC_OUTPUT, SC_READER_AUX_OUTPUT."

        xeInformations.Value = sReason
        xeSeverity.Value = "Normal" 'hardcoded because kantech doesnt want to pass or set the value
        xeEvent.Value = iEventID
        xeRefer1.Value = 5 'this value should always be 5 as it's message system action item 5 input 10 is doors but we translate doors to the onscreen readers
        If sExtBadgeID <> "" Then
            xeParam1.Value = sExtBadgeID 'kantech says it only passes through ABA entries so we shouldn't have to worry about the db that's pcsc data
        Else
            xeParam1.Value = "-1" 'if no badge is passed Kantech doesn't like blank entries to actually use it's join it in
        End If
        xeParam2.Value = iExtReaderID 'this is supposed to be the reader id based of the c:\entrypass\xprbadg\xprbadg.mdb table readers id 
        xeRefer2.Value = 12 'This should always be 12 as kantech doesnt like customization from INI or DB sources
        xeLogEventInfo.Add(xeInformations)
        xeLogEventInfo.Add(xeSeverity)
        xeLogEventInfo.Add(xeEvent)
        xeLogEventInfo.Add(xeParam1)
        xeLogEventInfo.Add(xeRefer1)
        xeLogEventInfo.Add(xeParam2)
        xeLogEventInfo.Add(xeRefer2)
        xd.Add(xeLogEventInfo)
        Dim iXMLStatus As Integer = -1
        RaiseLoggedEvent("Sending Activity: " & vbNewLine & xd.ToString, Logging.LOG_TYPE.DATABASE)
        ' Success needs both a response and a status that StatusIsValid accepts; status 13 maps to
        ' DMA_UNREGISTERED and every other failure to DMA_FAIL.
        If (Not GetResponseFromRequestSimple(sFullPath,
                                     sErr,
                                     iXMLStatus, "POST",
                                     xd) Is Nothing) AndAlso StatusIsValid(iXMLStatus) Then
            RaiseLoggedEvent("Successfully added badge activity id: " & obj.id, Logging.LOG_TYPE.DATABASE)
            iRet = ACTIVITY_RESULT.DMA_SUCCESS
        Else
            RaiseLoggedEvent("Failed to add activity: " & GetSmartLinkErrorMessage(iXMLStatus) & ". " & sErr, Logging.LOG_TYPE.ERROR)
            If (iXMLStatus = 13) Then
                iRet = ACTIVITY_RESULT.DMA_UNREGISTERED
            Else
                iRet = ACTIVITY_RESULT.DMA_FAIL
            End If
        End If
        Return iRet
    End Function

    Public Overrides Sub StartWatchingTables()

        ' A thread is created only when none is held; since StopWatchingTables sets m_thread to
        ' Nothing, a stop followed by a start gets a fresh thread.
        If m_thread Is Nothing Then m_thread = New System.Threading.Thread(AddressOf eventThread)
        m_bExitThread = False
        m_thread.IsBackground = True
        m_thread.Start()
    End Sub

    Public Overrides Sub StopWatchingTables()
        ' The exit flag is set, then m_bThreadRunning is checked once a second for up to ten
        ' seconds before the thread is aborted.
        If Not m_thread Is Nothing Then
            m_bExitThread = True
            For ii As Integer = 1 To 10
                System.Threading.Thread.Sleep(1000)
                If m_bThreadRunning = False Then
                    Exit For
                End If
            Next

            If m_bThreadRunning = True Then 'last resort
                m_thread.Abort()
            End If

            m_thread = Nothing
            m_bThreadRunning = False
        End If

        Dim sErr As String = ""
        ' The session is ended on every stop, even when no watcher thread was running.
        EndSession(sErr)

    End Sub
End Class
