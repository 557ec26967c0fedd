' Keeps a session with the SmartService HTTP API and uses it to find changed records, download
' events, turn event data into badge activity or last-zone records, and sync whole tables through
' caller-supplied delegates. All API calls share the key in m_sSessionKey.
' TestSessionAndCreateIfNeeded holds m_oSessionLock while it probes that key and, if needed, runs
' NewSession and then BeginSession. BeginSession logs out every key listed in the
' "active_session_keys_array" setting, logs in again, and writes the surviving keys back to that
' setting. DownloadEvents restarts a stale session once and retries. UpdateGenericTable drives a
' fetch delegate and a map delegate, then reports deleted and updated records through callbacks.
Imports System.Data.Common
Imports System.Net.Http
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.Xml.Linq
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modActivityLog

Partial Public Class KantechDataManager
    Inherits cBaseDataManager
#Region "Standard Functions"
    ''' <summary>
    ''' Check which ids have changed since last query
    ''' </summary>
    ''' <param name="objName"></param>
    ''' <param name="dtLastQuery"></param>
    ''' <param name="lDeletedIDs">Reference Parameter to be populated with Deleted Object ID's</param>
    ''' <returns>ID's that have changed</returns>
    Private Function CheckModified(objName As OBJECT_NAMES, dtLastQuery As DateTime, ByRef lDeletedIDs As List(Of BaseData), ByRef sErr As String) As List(Of Integer)
        'Function takes a List of either a Site, Keypad or Reader
        'Will return a list of strings representing ID's tha have Changed
        Dim lModified As New List(Of Integer)
        RaiseLoggedEvent("Checking Modified " & objName.ToString, LOG_TYPE.VERBOSE)
        ' With no session key this returns Nothing rather than an empty list, so callers must
        ' handle both Nothing and an empty result.
        If m_sSessionKey = "" Then
            RaiseLoggedEvent("Empty Session Key in check modified (" & objName.ToString & ")", LOG_TYPE.ERROR)
            Return Nothing
        End If
        Dim sDay As String = ""
        Dim sTime As String = ""
        ' Fills sTime and sDay from dtLastQuery through ByRef arguments; note that the time
        ' argument comes before the day argument.
        GetFormattedDatetimeString(dtLastQuery, sTime, sDay, False)
        'ListModifiedSince?sdKey=String&ComponentID=Integer&TagDate=Date&TagTime=Time&IncludeUndefined=Boolean&IncludeDefined=Boolean&IncludeDeleted=Boolean
        Dim sURI = "/SmartService/ListModifiedSince?sdKey={0}&ComponentID={1}&TagDate={2}&TagTime={3}&IncludeUndefined=1&IncludeDefined=1&IncludeDeleted=1"
        ' The order of these values must match the {0} to {3} placeholders in sURI; objName goes
        ' into the String array as the enum's numeric value, which is what ComponentID receives.
        Dim sURIParams() As String = {m_sSessionKey, objName, sDay, sTime}
        Dim sPath As String = BuildURL(sURI, sURIParams)
        RaiseLoggedEvent("Full Path " & sPath, LOG_TYPE.VERBOSE)
        'Send Request to Server and Process it
        Dim xEl As XElement = GetResponseFromRequestSimple(sPath, sErr, -1, "GET", Nothing)
        If xEl IsNot Nothing Then
            ' When the server answers with an Error element, the message is logged and the empty
            ' lModified list is still returned, so the caller sees it as "no changes".
            If xEl.<Error>.Any Then
                RaiseLoggedEvent("Error Checking Modified (" & objName.ToString & ").  Message " & xEl.Descendants("ErrorMessage").Value, LOG_TYPE.ERROR)
            Else
                ' Each ComponentInfo element anywhere in the response describes one record, with
                ' its state in StateInfo and its key in PkData.
                Dim lComponentInfo As List(Of XElement) = (From ID In xEl.Descendants("ComponentInfo") Select ID).ToList
                If lComponentInfo IsNot Nothing AndAlso lComponentInfo.Count > 0 Then
                    For Each xItem As XElement In lComponentInfo
                        ' Only the exact state "Deleted" counts as a deletion; every other state,
                        ' including undefined ones requested through IncludeUndefined=1, is
                        ' treated as modified. lDeletedIDs must already be a list, or Add throws.
                        If xItem.Descendants("StateInfo").Value = "Deleted" Then
                            'record has been deleted
                            Dim deletedrecord = New BaseData
                            deletedrecord.external_id = xItem.Descendants("PkData").Value
                            lDeletedIDs.Add(deletedrecord)
                        Else
                            'get updates
                            lModified.Add(xItem.Descendants("PkData").Value)
                        End If
                    Next
                End If
            End If
        Else
            RaiseLoggedEvent("Error Checking Modified: " & sErr, LOG_TYPE.ERROR)
        End If
        Return lModified
    End Function
#End Region
#Region "Session Functions"
    ''' <summary>
    ''' Builds the login URL and returns the session key from the response, or an empty string when
    ''' none is given.
    ''' </summary>
    Private Function SendLogin(Optional ByRef sErr As String = "") As String
        Dim sSessionKey As String = ""
        Dim sURL As String = "http://"
        If m_bUseHTTPS Then sURL = "https://"
        Dim sPath As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        Dim sConnectedProgram As String = ""

        If m_bEncryptLogin Then
            Dim oUtil As New EntraPass.Util.EncryptUtil()
            ' The user name, the password and the connected-program value are each encrypted with
            ' the password as the key. Then =, / and + are replaced with their percent escapes so
            ' the values survive in the query string.
            sUser = oUtil.Encrypt(m_sUserName, m_sPassword)
            sUser = sUser.Replace("=", "%3d")
            sUser = sUser.Replace("/", "%2f")
            sUser = sUser.Replace("+", "%2b")
            sPass = oUtil.Encrypt(m_sPassword, m_sPassword)
            sPass = sPass.Replace("=", "%3d")
            sPass = sPass.Replace("/", "%2f")
            sPass = sPass.Replace("+", "%2b")

            ' A fresh GUID is appended after a comma on each login, so the encrypted
            ' ConnectedProgram value differs on every call.
            Dim sUUID As String = System.Guid.NewGuid.ToString
            sConnectedProgram = oUtil.Encrypt(m_sConnectedProgram + "," + sUUID, m_sPassword)
            sConnectedProgram = sConnectedProgram.Replace("=", "%3d")
            sConnectedProgram = sConnectedProgram.Replace("/", "%2f")
            sConnectedProgram = sConnectedProgram.Replace("+", "%2b")
            sPath = IIf(m_sURL.Contains(sURL), m_sURL, sURL & m_sURL) & "/SmartService/Login?userName=" & sUser & "&password=" & sPass & "&SourceID=SDK&encrypted=1&ConnectedProgram=" & sConnectedProgram
        Else
            ' In this branch the user name and password go into the query exactly as stored, with
            ' no escaping, and no SourceID or ConnectedProgram is sent.
            sPath = IIf(m_sURL.Contains(sURL), m_sURL, sURL & m_sURL) & "/SmartService/Login?userName=" & m_sUserName & "&password=" & m_sPassword
        End If
        Dim xEl As XElement = SendRequest(HttpMethod.Get, sPath, sErr)
        If xEl IsNot Nothing Then
            ' The key is read only from a SessionKey element that is a direct child of the
            ' response root.
            If xEl.Element("SessionKey") IsNot Nothing Then
                sSessionKey = xEl.Element("SessionKey").Value
            End If
            ' When no key came back, sErr is replaced by the text of the first node inside the
            ' root's first child.
            If sSessionKey = "" Then
                Dim r As XElement = xEl.FirstNode
                If r.FirstNode IsNot Nothing Then sErr = r.FirstNode.ToString
            End If
        End If
        Return sSessionKey
    End Function
    ''' <summary>
    ''' The key is stored only when login returns one; a failed login leaves the previous
    ''' m_sSessionKey in place.
    ''' </summary>
    Private Function SendLogInAndSetSession(Optional ByRef sErr As String = "") As Boolean
        Dim bRet As Boolean = False
        Dim sSession As String = SendLogin(sErr)
        If String.IsNullOrEmpty(sSession) = False Then
            m_sSessionKey = sSession
            bRet = True
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Any XML response counts as a successful logout; its content isn't examined.
    ''' </summary>
    Private Function SendLogOut(ByRef sErr As String, sSessionKey As String) As Boolean
        Dim bRet As Boolean = False
        Dim sURL As String = "http://"
        If m_bUseHTTPS Then sURL = "https://"
        Dim sPath As String = IIf(m_sURL.Contains(sURL), m_sURL, sURL & m_sURL) & "/SmartService/Logout?sdKey=" & sSessionKey
        Dim xEl As XElement = SendRequest(HttpMethod.Get, sPath, sErr)
        If xEl IsNot Nothing Then
            bRet = True
        Else
            RaiseLoggedEvent("Failed to log out: " & sErr, LOG_TYPE.ERROR)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Runs under m_oSessionLock so that concurrent callers can't probe or create sessions at the
    ''' same time. An existing key is probed with KantechGetSites, and any status other than
    ''' STALE_SESSION, errors included, counts as a good session. A stale key goes to NewSession
    ''' without a restart, so bRestart matters only when no key is held.
    ''' </summary>
    Private Function TestSessionAndCreateIfNeeded(bRestart As Boolean, ByRef sErr As String) As Boolean
        'tests to see if a session exists and if not create one, also returns true or false for success/failure
        Dim bRet As Boolean = True
        SyncLock m_oSessionLock
            If String.IsNullOrEmpty(m_sSessionKey) = False Then
                Dim iStatusID As Integer = -1
                Dim lsites As XElement = KantechGetSites(sErr, iStatusID)
                If iStatusID <> STALE_SESSION Then
                    Return True
                    'good session exists
                End If
                Return NewSession(False, sErr)
            End If
            bRet = NewSession(bRestart, sErr)
        End SyncLock
        Return bRet
    End Function

    ''' <summary>
    ''' When bRestart is set, the EndSession result is ignored and BeginSession runs either way.
    ''' </summary>
    Private Function NewSession(bRestart As Boolean, ByRef sErr As String) As Boolean
        If bRestart Then
            EndSession(sErr)
        End If
        Return BeginSession(sErr)
    End Function
    Public Function BeginSession(Optional ByRef sErr As String = "") As Boolean
        Dim bFoundExistingSession As Boolean = False
        Dim sActiveSessionKeys As String = ""
        'Retirvw active session keyd array from table state
        If m_htSettings.ContainsKey("active_session_keys_array") Then
            sActiveSessionKeys = m_htSettings("active_session_keys_array")
        End If
        'Turn string into array
        Dim sArraySessionKeys = sActiveSessionKeys.Split(",")
        If sArraySessionKeys.Length > 0 Then
            'loop through the array in reverse, it is what it is
            For i As Integer = (sArraySessionKeys.Count - 1) To 0 Step -1
                Dim sKey As String = sArraySessionKeys(i)
                'try to close it, we don't care if it fails
                If SendLogOut(sErr, sKey) Then
                    'if successful, we know that we have to rewrite the array
                    sArraySessionKeys(i) = ""
                    bFoundExistingSession = True
                End If
            Next
        End If
        'log
        Dim bSuccess As Boolean = SendLogInAndSetSession(sErr)
        If bSuccess Then
            ' A successful login always forces a rewrite, so the new key gets recorded even when
            ' no old key was closed.
            bFoundExistingSession = True
        End If
        If bSuccess Then
            sErr = "Session Successfully Created. Session Number" & m_sSessionKey
            RaiseLoggedEvent(sErr, LOG_TYPE.DEBUG)
        Else
            ' When login fails without any error text, a credentials hint is used; the exact text
            ' "One Or more errors occurred." gets a server-not-found note with m_sURL appended.
            If sErr = "" Then
                sErr = "Server was found but session could Not be created. Please check your username And password And try again in a few minutes."
            ElseIf sErr = "One Or more errors occurred." Then
                sErr = sErr & vbCrLf & "Server Not found at " & m_sURL & "."
            End If
            RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
        End If
        'If we found and existing session and successfully closed it, then update the sessions array
        If bFoundExistingSession Then
            ' The new list puts m_sSessionKey first, then the entries not blanked above. Example:
            ' the stored list is "A,B", logout of B succeeds, logout of A fails, and login gives
            ' C, so the result is "C,A".
            Dim sNewStateArray As String = ""
            If m_sSessionKey <> "" Then
                sNewStateArray = m_sSessionKey & ","
            End If
            If sArraySessionKeys.Length > 0 Then
                For i As Integer = 0 To (sArraySessionKeys.Length - 1)
                    If sArraySessionKeys(i) <> "" Then
                        sNewStateArray &= sArraySessionKeys(i) & ","
                    End If
                Next
            End If
            If sNewStateArray.Length > 0 Then sNewStateArray = sNewStateArray.Trim(",")
            ' The new list is written both to the in-memory settings and through the table-state
            ' event, so the next BeginSession can close these keys.
            m_htSettings("active_session_keys_array") = sNewStateArray
            RaiseTableStateChangedFromDataManager("active_session_keys_array", sNewStateArray)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Logs out the current key. Only when that succeeds is the key removed from the stored list
    ''' and m_sSessionKey cleared; on failure both stay as they were.
    ''' </summary>
    Public Function EndSession(Optional ByRef sErr As String = "") As Boolean
        Dim bSuccess As Boolean = SendLogOut(sErr, m_sSessionKey)
        If bSuccess Then
            'remove session key from state array
            If m_htSettings.ContainsKey("active_session_keys_array") Then
                Dim sActiveSessionKeys As String = m_htSettings("active_session_keys_array")
                Dim sArraySessionKeys = sActiveSessionKeys.Split(",")
                'if array contains the session key then remove it
                If sArraySessionKeys.Contains(m_sSessionKey) Then
                    sActiveSessionKeys = ""
                    For Each sKey In sArraySessionKeys
                        If sKey <> "" AndAlso sKey <> m_sSessionKey Then
                            sActiveSessionKeys &= sKey & ","
                        End If
                    Next
                    If sActiveSessionKeys <> "" Then sActiveSessionKeys = sActiveSessionKeys.Trim(",")
                    'update state and DB
                    m_htSettings("active_session_keys_array") = sActiveSessionKeys
                    RaiseTableStateChangedFromDataManager("active_session_keys_array", sActiveSessionKeys)
                End If
            End If
            'clear member variable to force new session at next operation
            m_sSessionKey = ""
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Checks for Staleness and errors, returns an errorcode of sorts
    ''' the error code of 62 indicate a stale session, you should log out and back in when this is encountered
    ''' ''' -1 success
    ''' 0 Unknown Error
    ''' 1 Wrong Parameters
    ''' 2 No Record Found
    ''' 3 Field Empty
    ''' 4 Another User Is Editing This Record
    ''' 33 Duplicate Field
    ''' 62 Bad Session Key
    ''' </summary>
    ''' <param name="xEle"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Private Function CheckErrorMessage(xEle As XElement, ByRef sErr As String) As Integer
        ' -1 means no fault was found. Any root other than StandardFault returns -1 whatever it
        ' contains, and a missing element returns FAILED_TO_GET_XML.
        Dim iErrorCode As Integer = -1
        If xEle Is Nothing Then
            Return FAILED_TO_GET_XML
        End If
        If xEle.Name.LocalName = "StandardFault" Then
            ' Message is looked up in the root's default namespace, because the fault elements are
            ' namespaced.
            Dim r As XNamespace = xEle.GetDefaultNamespace
            Dim sMessage = xEle.Descendants(r + "Message").Value
            sErr = "Standard Fault: " & sMessage
            ' The code is the number after "Error Code = "; for example "... Error Code = 62"
            ' gives 62. Text that isn't a number makes TryParse leave 0.
            If sMessage.Contains("Error Code") Then
                Dim idx As Integer = sMessage.IndexOf("Error Code = ") + "Error Code = ".Length
                Integer.TryParse(sMessage.Substring(idx).Trim, iErrorCode)
            End If
        End If
        Return iErrorCode
    End Function
#End Region
#Region "Activity Related Functions"
    ''' <summary>
    ''' Donload events from the server in 1 second intervals                                     
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    Public Function DownloadEvents(ByRef sErr As String, ByRef iStatusID As Integer) As XElement
        ' Uses the current session key; iStatusID is filled by the request and, after a retry,
        ' holds the second attempt's status.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If
        Dim sURI = "/SmartService/EventsAndStayAlive?sdKey={0}"
        Dim sURIParams() As String = {m_sSessionKey}
        Dim sPath As String = BuildURL(sURI, sURIParams)
        RaiseLoggedEvent("Full Path: " & sPath, LOG_TYPE.VERBOSE)

        Dim xEl As XElement = GetResponseFromRequestSimple(sPath, sErr, iStatusID, "GET", Nothing)
        ' A stale status triggers one forced session restart and a single retry of the download
        ' with the new session key.
        If iStatusID = STALE_SESSION AndAlso TestSessionAndCreateIfNeeded(True, sErr) Then
            ' The key is read again after the restart, because TestSessionAndCreateIfNeeded has
            ' replaced m_sSessionKey; if the restart fails, the stale response is returned as is.
            sURIParams(0) = m_sSessionKey
            sPath = BuildURL(sURI, sURIParams)
            xEl = GetResponseFromRequestSimple(sPath, sErr, iStatusID, "GET", Nothing)
        End If
        Return xEl
    End Function
    Public Function DownloadLatestEvents(ByRef sErr As String) As XElement
        RaiseLoggedEvent("Get latest Activity", LOG_TYPE.DEBUG)
        ' With an empty session key this sets sErr and returns Nothing.
        If m_sSessionKey = "" Then
            sErr = "Empty Session Key"
            Return Nothing
        End If
    End Function

#End Region
#Region "Map Kantech Data"
    ''' <summary>
    ''' Turns one event element into a BaseData record, or Nothing when the event is filtered out,
    ''' is a stop marker, or has no matching door or zone.
    ''' </summary>
    Private Function KantechMapEvent(xEl As XElement, iReportID As Integer, ByRef conn As DbConnection, ByRef bFoundStop As Boolean, bUseActivity As Boolean) As BaseData
        Dim LastData As BaseData = Nothing
        Dim hsValues As New Hashtable
        Dim sErr As String = ""
        ' Each item child gives one name/value pair; Hashtable.Add throws if the same name appears
        ' twice in one event.
        For Each xItem As XElement In xEl.Elements(XName.Get("item", ""))
            Dim sName As String = xItem.Descendants("string").Value
            Dim sValue As String = xItem.Descendants("Value").Value
            hsValues.Add(sName, sValue)
        Next
        ' A SRC of "-" followed by the report ID marks the end; for example iReportID 7 matches
        ' SRC "-7". bFoundStop tells the caller to stop, and a report ID of -1 turns this check
        ' off.
        If iReportID <> -1 AndAlso hsValues("SRC") = "-" & iReportID Then
            bFoundStop = True
            Return Nothing
        End If
        ' A missing ENUM key gives Nothing, so the event is skipped.
        Dim iEventID = hsValues("ENUM")
        If iEventID IsNot Nothing Then
            If m_bLogIncommingEventIds Then
                RaiseLoggedEvent("Activity Recieved. Event ID Value- " & xEl.ToString, LOG_TYPE.DEBUG)
            End If
            ' Only configured event IDs pass; an empty m_lsSiteIDs list accepts every site.
            If m_lEventIdsToProcess.Contains(iEventID) Then
                Dim sNewSiteID As String = hsValues("SITE")
                If m_lsSiteIDs.Contains(sNewSiteID) Or m_lsSiteIDs.Count = 0 Then
                    ' When no connection is passed in, one is opened and handed back in conn for the caller to close.
                    If conn Is Nothing Then
                        Dim sMsg As String = ""
                        conn = g_dbConn.CreateDbConnection(sMsg)
                        conn.Open()
                    End If
                    Dim iZoneID As Integer = -1
                    Dim iPrevZoneID As Integer = -1
                    Dim sZoneName As String = ""
                    Dim sPrevZoneName As String = ""
                    Dim iDoorID As Integer = -1
                    Dim sDoorName As String = ""
                    Dim iReaderID As Integer = -1
                    Dim sReaderExitID As String = ""
                    Dim sReaderName As String = ""
                    Dim sUserID As String = ""
                    Dim sUserName As String = ""
                    ' Hashtable values are converted implicitly; a missing key becomes Nothing,
                    ' which converts to 0 for the Integer fields.
                    Dim compExit As Integer = hsValues("P1OBJ")
                    Dim intExitID As Integer = hsValues("P1ID")
                    Dim strExitName As String = hsValues("P1TXT")
                    Dim compEntrance As Integer = hsValues("P2OBJ")
                    Dim intEntranceID As Integer = hsValues("P2ID")
                    Dim strEntranceName As String = hsValues("P2TXT")
                    'get component ids
                    If compExit = 12 Then
                        sReaderExitID = intExitID
                        sReaderName = strExitName
                    ElseIf compExit = 5 Then
                        sUserID = intExitID
                        sUserName = strExitName
                    End If
                    If compEntrance = 12 Then
                        sReaderExitID = intEntranceID
                        sReaderName = strEntranceName
                    ElseIf compEntrance = 5 Then
                        sUserID = intEntranceID
                        sUserName = strEntranceName
                    End If
                    ' DT is parsed with the current culture, and a value that can't be parsed
                    ' throws here.
                    Dim timestamp As DateTime = DateTime.Parse(hsValues("DT"))
                    If String.IsNullOrEmpty(sUserID) = False OrElse String.IsNullOrEmpty(sReaderExitID) = False Then

                        ' Finds the door whose exit or entry reader has the prefixed external ID
                        ' of the event's reader; only the first row is used.
                        Dim sSQL As String = "SELECT d.id, d.name, d.zone_1_id, d.zone_2_id, zEntry.name as zone_2_name, " &
                            "zExit.name as zone_1_name, " &
                            "d.external_entry_reader_id, d.external_exit_reader_id, " &
                            "rExit.external_id as exit_external, rEntry.external_id as entry_external " &
                            "FROM doors d " &
                            "LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id " &
                            "LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id " &
                            "LEFT JOIN zones zExit on d.zone_1_id = zExit.id " &
                            "LEFT JOIN zones zEntry on d.zone_2_id = zEntry.id " &
                            "WHERE (rExit.external_id = '" & GetExternalIDPrefix() & sReaderExitID & "' Or rEntry.external_id = '" & GetExternalIDPrefix() & sReaderExitID & "')"
                        Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, Nothing, sErr)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            iDoorID = dt.Rows(0)("id")
                            sDoorName = dt.Rows(0)("name")
                            ' The stored external ID, stripped of its prefix and turned into an
                            ' integer (-1 when null), is compared with the event's reader ID to
                            ' tell which side of the door was used.
                            If NullToInteger(RemoveDMPrefix(NullToString(dt.Rows(0)("exit_external"), "")), -1) = sReaderExitID Then
                                'if reader ID matches exit reader puth zone 1 and zone 2 in their natural places
                                iZoneID = dt.Rows(0)("zone_1_id")
                                sZoneName = dt.Rows(0)("zone_1_name")
                                iPrevZoneID = dt.Rows(0)("zone_2_id")
                                sPrevZoneName = dt.Rows(0)("zone_2_name")
                                iReaderID = dt.Rows(0)("external_exit_reader_id")
                            ElseIf NullToInteger(RemoveDMPrefix(NullToString(dt.Rows(0)("entry_external"), "")), -1) = sReaderExitID Then
                                'if reader ID matches entry reader, put the zones in opposite places
                                iZoneID = dt.Rows(0)("zone_2_id")
                                sZoneName = dt.Rows(0)("zone_2_name")
                                iPrevZoneID = dt.Rows(0)("zone_1_id")
                                sPrevZoneName = dt.Rows(0)("zone_1_name")
                                iReaderID = dt.Rows(0)("external_entry_reader_id")
                            End If
                        End If
                        ' iZoneID stays -1 when no door row matched or neither reader matched, and
                        ' then Nothing is returned.
                        If iZoneID > -1 Then
                            If bUseActivity Then
                                Dim bdActivity As New BadgeActivityData
                                '1. Get user ID by external_id on Users Table
                                Dim iUserID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sUserID, "users", "external_id", 1, False, Nothing, Nothing, False)
                                '2. Create Model
                                bdActivity.external_id = hsValues("UUID")
                                bdActivity.user_id = iUserID
                                bdActivity.badge_id = g_dbConn.GetIDFromField(iUserID, "badges", "user_id", -1, False, conn)
                                bdActivity.badge_no = g_dbConn.GetFieldFromID(bdActivity.badge_id, "badges", "badge_no", "", conn)
                                bdActivity.user_name = sUserName
                                bdActivity.reader_id = iReaderID
                                bdActivity.reader_name = sReaderName
                                bdActivity.door_id = iDoorID
                                bdActivity.door_name = sDoorName
                                ' Timestamps are stored in UTC; a parsed value with no time zone
                                ' is treated as local time before conversion.
                                bdActivity.timestamp = timestamp.ToUniversalTime
                                ' Every activity mapped here is recorded as granted.
                                bdActivity.entry_granted = True
                                bdActivity.zone_start_id = iPrevZoneID
                                bdActivity.zone_start_name = sPrevZoneName
                                bdActivity.zone_end_id = iZoneID
                                bdActivity.zone_end_name = sZoneName
                                LastData = bdActivity
                            Else
                                ' Without activity mode only the user's current zone and seen
                                ' times are recorded, keyed by the user's prefixed external ID.
                                Dim UserLastZone As New UserLastZoneData
                                UserLastZone.current_zone_id = iZoneID
                                UserLastZone.current_zone_timestamp = timestamp.ToUniversalTime
                                UserLastZone.last_seen_timestamp = timestamp.ToUniversalTime
                                UserLastZone.external_id = GetExternalIDPrefix() & sUserID
                                LastData = UserLastZone
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return LastData
    End Function
#End Region
#Region "Get / Update Tables "
    ''' <summary>
    ''' Fetches a table through GetDataFunction, maps each sElementToLoop element into
    ''' lstAllRecords, then reports deleted records and then all collected records through the
    ''' delegates.
    ''' </summary>
    Private Function UpdateGenericTable(GetDataFunction As GetDataDelegate, sXPETableName As String, sElementToLoop As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted, Optional ByRef lstAllRecords As List(Of BaseData) = Nothing) As Boolean
        'this getsupdates from the API for a generic table
        Dim bSuccess As Boolean = True
        Dim sErr As String = ""
        Dim iStatus As Integer = -1
        ' lstAllRecords is ByRef, so the caller gets back every record mapped here, added after
        ' any records it passed in.
        If lstAllRecords Is Nothing Then
            lstAllRecords = New List(Of BaseData)
        End If
        Dim lDeleted As List(Of BaseData) = New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing
        Try
            Dim xEL As XElement = Nothing
            If GetDataFunction IsNot Nothing Then
                xEL = GetDataFunction(sErr, iStatus)
            End If
            ' The status is checked before the element; with no GetDataFunction, iStatus stays -1.
            If StatusIsValid(iStatus) Then

                If xEL IsNot Nothing Then
                    ' A database connection is opened only when a related-data mapper is given and
                    ' the response has child elements; it is closed in Finally.
                    If mapRelatedDataFunction IsNot Nothing AndAlso xEL.HasElements Then
                        Dim sMsg As String = ""
                        dbConn = g_dbConn.CreateDbConnection(sMsg)
                        dbConn.Open()
                    End If
                    Dim lItems As List(Of XElement) = (From ID In xEL.Descendants(sElementToLoop) Select ID).ToList
                    For Each xItem As XElement In lItems
                        'Map the XMLNode to Custom Model
                        Dim item As BaseData = Nothing
                        ' The related-data mapper takes priority over mapDataFunction, and mapped
                        ' items that come back as Nothing are skipped.
                        If mapRelatedDataFunction IsNot Nothing Then
                            item = mapRelatedDataFunction(xItem, dbConn)
                        Else
                            item = mapDataFunction(xItem)
                        End If
                        'Save record in our DB
                        If item IsNot Nothing Then lstAllRecords.Add(item)
                    Next
                Else
                    'Failed to Get Data
                    RaiseLoggedEvent("Failed to get " & sXPETableName & " data: " & sErr, LOG_TYPE.ERROR)
                    bSuccess = False
                End If
            Else
                'Failed to Get Data
                RaiseLoggedEvent("Failed to get " & sXPETableName & " data: " & GetSmartLinkErrorMessage(iStatus), LOG_TYPE.ERROR)
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("Failed to update " & sXPETableName & " " & ex.Message, LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        ' Deletion detection runs only after a fully successful fetch and never for
        ' badge_activities; it compares against the full lstAllRecords list.
        If bSuccess AndAlso sXPETableName <> "badge_activities" Then
            lDeleted = GetDeletedRecords(sXPETableName, lstAllRecords, True, Nothing)
            If lDeleted.Count > 0 Then
                deletedFunction(lDeleted)
            End If
        End If
        ' updatedFunction runs whenever records were collected, even when bSuccess is False
        ' because an exception stopped the loop partway.
        If lstAllRecords.Count > 0 Then
            updatedFunction(lstAllRecords)
        End If
        Return bSuccess
    End Function
#End Region
End Class
