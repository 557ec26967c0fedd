' Serves the handheld HTTP API: a request arrives as HttpData, ProcessWebRequestFunction
' identifies the reader through FindReader, then queues posted activity lines, answers the
' versions CSV, or answers each requested list's rows newer than a given version.
' CachedVersionsHandler keeps the versions CSV in a shared string; UpdateHTTPCacheWithChanges and
' UpdateHTTPCacheWithDeletions rebuild it, and CachedVersionChanged fires only when its text
' changes. Readers are looked up through two shared caches, by id and by guid, which those same
' two methods keep in step with database changes. Posts answer 500 until SetActivityQueueProcessor
' has supplied a queue, and SetCacheTimer starts the minute-by-minute expiry of cached answers.
Imports System.IdentityModel.Selectors
Imports System.Net.Sockets
Imports System.Text
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports XPressEntryServicesHost

Namespace Global.XPressReports

    ''' <summary>
    ''' Result of GetReaderFromDBOrCacheByGUID: DBError when the query returned no table, NotFound
    ''' when it returned no rows.
    ''' </summary>
    Public Enum cXPressEntryHTTPAPI_eReply
        OK
        NotFound
        DBError
    End Enum

    ''' <summary>One handheld HTTP request and the answer to it.</summary>
    Public Class HttpData
        Public Request_Filename As String = "/", Request_Method As String = "GET", Request_RemoteIP As String = "", Request_ID As String = ""
        Public Request_Body As Byte()
        Public Request_Headers As Hashtable
        ''' <summary>
        ''' A request answers 404 until SetResponse is called.
        ''' </summary>
        Public Response_Number As Integer = 404
        Public Response_ContentType As String = "text/plain"
        Public Response_Filename As String = ""
        Public Response_Body As Byte()

        ''' <summary>The extension a download of this content type is named with: "text/csv; charset=utf-8" gives "csv".</summary>
        Public Shared Function GetContentDispositionExtension(sContentType As String) As String
            ' Only the part before ";" and after the last "/" counts: "application/octet-stream"
            ' gives "bin", "text/plain; charset=utf-8" gives "txt", and a type with no "/" is used
            ' whole.
            Dim s As String = sContentType.Split(";"c)(0).Split("/"c).Last().Trim().ToLower()
            Return If(s = "plain", "txt", If(s = "octet-stream", "bin", s))
        End Function

        Public Sub SetResponse(iNumber As Integer, sText As String, Optional sContentType As String = "text/plain")
            Response_Number = iNumber
            Response_ContentType = sContentType
            ' The body is always UTF-8, whatever charset the content type names.
            Response_Body = Encoding.UTF8.GetBytes(sText)
        End Sub
    End Class

    ''' <summary>The versions handhelds compare with theirs: each list's newest updated_at (GetUpdatedAtForAllTables), as CSV.</summary>
    Public Class CachedVersionsHandler
        ''' <summary>
        ''' Stays Nothing while the query fails or returns no rows, so each GetResponse retries the
        ''' build and answers "" meanwhile.
        ''' </summary>
        Private Shared m_sResponse As String = Nothing
        Public Shared Event CachedVersionChanged(o As Object)

        Friend Shared Function GetResponse() As String
            If m_sResponse Is Nothing Then UpdateCachedVersionsResponse()
            Return If(m_sResponse, "")
        End Function

        Public Shared Sub UpdateCachedVersionsResponse()
            Dim sErr As String = ""
            Dim dt As DataTable = GetUpdatedAtForAllTables(Nothing, Nothing, sErr)
            ' A failed or empty query keeps the previous text and raises no event.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
            Dim s As String = BuildCSVStringFromDRArray(dt.Rows, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()).ToString()
            ' Rebuilding after every cache update stays silent unless the versions really differ.
            If s <> m_sResponse Then
                m_sResponse = s
                RaiseEvent CachedVersionChanged(s)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The handheld HTTP API the host serves (cXPEServiceHost.HTTPServerSSLPostOrGet, or HTTPServer when the legacy
    ''' server is chosen). A handheld names itself with reader_id and the credential of its setup data (BuildReaderSetupData):
    '''   POST, body = activity lines ("request=access&amp;badge_no=..."): the lines are queued for the host to save;
    '''   GET with list=version pairs (IsDBRequestEmpty false): each list's rows changed after its version, a "#list" line before each;
    '''   GET without: the versions (CachedVersionsHandler).
    ''' </summary>
    Public Class XPressEntryHTTPAPI
        ''' <summary>
        ''' Nothing until SetActivityQueueProcessor runs; posts then fail with 500.
        ''' </summary>
        Private Shared m_oQueue As cActivityQueueProcessing
        Private Shared m_tmrCache As Threading.Timer
        ' The lists GetUpdatedAtForAllTables names other than their tables: the rows and the column their version is of
        ' (users_last_zone with the zone_id the handheld's own table names).
        Private Shared ReadOnly m_dicListSources As New Dictionary(Of String, String()) From {{"roles", {"user_profiles", "updated_at"}}, {"users_offset", {"users", "id"}},
            {"users_last_zone", {"(SELECT *, current_zone_id AS zone_id FROM user_occupancy) AS l", "updated_at"}}}

        Public Shared Event HttpInfo(sActivity As String, lvl As LOG_TYPE)
        Public Shared Event ServerError(sError As String)
        Public Shared Event UserCreated(iUserID As Integer)
        Public Shared Event ServerActivityData(lst As List(Of ActivityData))
        Public Shared Event ServerLogActivity(lst As List(Of LogEntry))
        Public Shared Event ReaderSetupOccurred(rdr As ReaderData)
        Public Shared Event HandheldSetupNumberDevicesChanged(iCount As Integer)
        Public Shared Event AllListsRequestMade(iReaderID As Integer, sListName As String, sClientEndpoint As String)

        Public Shared Sub SetActivityQueueProcessor(oQueue As cActivityQueueProcessing, oAuth As UserNamePasswordValidator)
            m_oQueue = oQueue
        End Sub

        ''' <summary>
        ''' The reader a request's reader_guid (else reader_id) and credential name, Nothing when they name none. A handheld
        ''' naming the reader of its setup data (reader_id, credential) with a reader_guid that reader does not hold yet is set
        ''' up as that reader: the guid is stored and ReaderSetupOccurred raised.
        ''' </summary>
        Friend Shared Function FindReader(nvc As Specialized.NameValueCollection) As ReaderData
            Dim rData As ReaderData = Nothing
            ' A missing or non-numeric reader_id becomes -1.
            Dim iReaderID As Integer = modGeneral.NullToInteger(nvc("reader_id"), -1)
            Dim sGuid As String = nvc("reader_guid")
            ' A reader_guid found by cache or database skips straight to the credential check; no
            ' guid, an unknown guid or a database error falls back to reader_id.
            If sGuid Is Nothing OrElse GetReaderFromDBOrCacheByGUID(sGuid, rData) <> cXPressEntryHTTPAPI_eReply.OK Then
                ' Cache first, then the database, excluding deleted readers; a database hit is
                ' cached by id.
                If Not ReadersHTTPCache.GetRecord(iReaderID, rData) Then
                    Dim dt As DataTable = modDatabase.GetDataTableBySQL("SELECT * FROM readers WHERE id=@id AND deleted_at IS NULL", {modDatabase.NewDbParameter("id", DbType.Int32, iReaderID)})
                    If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
                    rData = New ReaderData(dt.Rows(0))
                    ReadersHTTPCache.AddOrUpdateRecords(iReaderID, rData)
                End If
                ' A reader holds only one guid: if reader 5 already has guid "A", a request with
                ' reader_guid "B" and reader_id 5 gets Nothing.
                If sGuid IsNot Nothing AndAlso Not String.IsNullOrEmpty(rData.guid) Then Return Nothing
            End If
            ' A reader with no stored credential rejects every request; otherwise the credential
            ' must match exactly.
            If String.IsNullOrEmpty(rData.credential) OrElse rData.credential <> nvc("credential") Then Return Nothing
            ' Reached only on the reader_id path with a reader that has no guid yet, which is the
            ' setup case.
            If sGuid IsNot Nothing AndAlso String.IsNullOrEmpty(rData.guid) Then
                modDatabase.ExecuteNonQuery("UPDATE readers SET guid=@guid, updated_at=NOW() WHERE id=@id", {modDatabase.NewDbParameter("guid", DbType.String, sGuid), modDatabase.NewDbParameter("id", DbType.Int32, rData.id)})
                rData.guid = sGuid
                ReadersHTTPGuidCache.AddOrUpdateRecords(sGuid, rData)
                RaiseEvent ReaderSetupOccurred(rData)
            End If
            Return rData
        End Function

        Public Shared Function ProcessWebRequestFunction(http As HttpData) As Boolean
            ' The query is whatever follows the first "?"; a filename without one gives an empty
            ' query.
            Dim iQuery As Integer = http.Request_Filename.IndexOf("?"c)
            Dim sQuery As String = If(iQuery < 0, "", http.Request_Filename.Substring(iQuery + 1))
            ' ParseQueryString decodes URL escapes, and a repeated key reads back as its values
            ' joined by commas.
            Dim nvc = Web.HttpUtility.ParseQueryString(sQuery)
            Dim sErr As String = ""
            RaiseEvent HttpInfo(http.Request_Method & " " & http.Request_Filename & " from " & http.Request_RemoteIP, LOG_TYPE.DEBUG)
            Dim rData As ReaderData = FindReader(nvc)
            ' Every branch needs a known reader; others get 401.
            If rData Is Nothing Then
                http.SetResponse(401, "Unknown reader or credential")
            ElseIf http.Request_Body IsNot Nothing AndAlso http.Request_Body.Length > 0 Then
                ' Splits on CRLF or LF and drops empty lines.
                Dim saLines() As String = Encoding.UTF8.GetString(http.Request_Body).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If m_oQueue IsNot Nothing AndAlso m_oQueue.AddHandheldActivityRecordsToQueue(saLines, http.Request_RemoteIP, sErr) Then
                    http.SetResponse(200, "OK")
                Else
                    RaiseEvent ServerError("Handheld activities not queued: " & sErr)
                    http.SetResponse(500, sErr)
                End If
            ElseIf IsDBRequestEmpty(sQuery) Then
                http.SetResponse(200, GetCachedVersionsResponse(), "text/csv")
            Else
                ' Only lists the versions name are served, so no other text reaches the SQL.
                Dim lstTables As New List(Of String)(CachedVersionsHandler.GetResponse().Split({vbCrLf}, StringSplitOptions.None)(0).Split(","c))
                Dim sb As New StringBuilder
                For Each sList As String In nvc.AllKeys.Where(Function(k) lstTables.Contains(k))
                    ' Single quotes are doubled so the version stays one SQL string literal; an
                    ' empty version returns the whole list.
                    Dim sVersion As String = nvc(sList).Replace("'", "''")
                    sb.AppendLine("#" & sList)
                    ' A list with no mapping is read from the table of its own name by updated_at.
                    Dim saSource() As String = If(m_dicListSources.ContainsKey(sList), m_dicListSources(sList), {sList, "updated_at"})
                    ' Example: "users_offset=120" gives "SELECT * FROM users WHERE id > '120'"
                    ' after a "#users_offset" line.
                    sb.AppendLine(BuildCSVString("SELECT * FROM " & saSource(0) & If(sVersion = "", "", " WHERE " & saSource(1) & " > '" & sVersion & "'")))
                    RaiseEvent AllListsRequestMade(rData.id, sList, http.Request_RemoteIP)
                Next
                ' Lists appear in the order the query names them.
                http.SetResponse(200, sb.ToString(), "text/csv")
            End If
            ' Always True; the outcome travels in the response number.
            Return True
        End Function

        Public Shared Function GetCachedVersionsResponse() As String
            Return CachedVersionsHandler.GetResponse()
        End Function

        ''' <summary>
        ''' Empties every HTTP cache this class uses, both reader caches included; the versions text
        ''' is left as it is.
        ''' </summary>
        Public Shared Sub ClearHttpServiceCache()
            SharedTableHTTPCache.ClearAllCache()
            UsersTableHTTPCache.ClearCache()
            PicturesTableCache.ClearCache()
            ReadersHTTPCache.ClearCache()
            ReadersHTTPGuidCache.ClearCache()
            ReaderProfilesHTTPCache.ClearCache()
        End Sub

        Public Shared Sub DumpHTTPServiceCache(sTable As String)
            ' The users cache prints itself; any other table's dump goes to the service log.
            If sTable = "users" Then
                UsersTableHTTPCache.PrintAllCaches()
            Else
                WriteLogService(SharedTableHTTPCache.PrintTableCache(sTable), LOG_TYPE.INFORMATION, LOG_SOURCE.SERVICE)
            End If
        End Sub

        Public Shared Sub SetDebugHTTPCacheForTable(sTable As String, iLevel As Integer, bEnabled As Boolean)
            SharedTableHTTPCache.SetDebugForCache(sTable, bEnabled)
        End Sub

        ''' <summary>Each minute, drops cached answers older than the HTTP cache age limit (minutes).</summary>
        Public Shared Sub SetCacheTimer()
            ' Disposing the previous timer keeps repeated calls from running two expiry loops.
            If m_tmrCache IsNot Nothing Then m_tmrCache.Dispose()
            m_tmrCache = New Threading.Timer(Sub()
                                                 ' The age limit is read on each tick, so a changed
                                                 ' setting applies without restarting the timer; the
                                                 ' reader and profile caches are not aged here.
                                                 Dim iAge As Integer = g_Settings.HTTPCacheAgeLimit
                                                 SharedTableHTTPCache.ClearOldCache(iAge)
                                                 UsersTableHTTPCache.ClearOldCache(iAge)
                                                 PicturesTableCache.ClearOldCache(iAge)
                                             End Sub, Nothing, 60000, 60000)
        End Sub

        Public Shared Sub UpdateHTTPCacheWithChanges(lst As List(Of BaseData))
            For Each bd In lst
                ' Readers are cached by id and, when they have one, by guid, so both of
                ' FindReader's lookups see the change; types other than the three shown are
                ' ignored.
                If TypeOf bd Is ReaderData Then
                    ReadersHTTPCache.AddOrUpdateRecords(bd.id, bd)
                    If Not String.IsNullOrEmpty(CType(bd, ReaderData).guid) Then ReadersHTTPGuidCache.AddOrUpdateRecords(CType(bd, ReaderData).guid, bd)
                ElseIf TypeOf bd Is ReaderProfileData Then
                    ReaderProfilesHTTPCache.AddOrUpdateRecords(bd.id, bd)
                ElseIf TypeOf bd Is PictureData Then
                    ' Pictures are keyed by their user's id, not the picture's.
                    PicturesTableCache.AddOrUpdatePicture(CType(bd, PictureData).user_id, CType(bd, PictureData))
                End If
            Next
            ' The versions are rebuilt after each batch, even an empty one.
            CachedVersionsHandler.UpdateCachedVersionsResponse()
        End Sub

        Public Shared Sub UpdateHTTPCacheWithDeletions(lst As List(Of BaseData))
            For Each bd In lst
                If TypeOf bd Is ReaderData Then
                    ReadersHTTPCache.RemoveRecord(bd.id)
                    ' The guid entry goes too, so a deleted reader cannot be found by guid.
                    If Not String.IsNullOrEmpty(CType(bd, ReaderData).guid) Then ReadersHTTPGuidCache.RemoveRecord(CType(bd, ReaderData).guid)
                ElseIf TypeOf bd Is ReaderProfileData Then
                    ReaderProfilesHTTPCache.RemoveRecord(bd.id)
                ElseIf TypeOf bd Is PictureData Then
                    PicturesTableCache.RemoveRecord(CType(bd, PictureData).user_id)
                End If
            Next
            CachedVersionsHandler.UpdateCachedVersionsResponse()
        End Sub

        Public Shared Function GetReaderFromDBOrCacheByGUID(sGUID As String, ByRef rData As ReaderData) As cXPressEntryHTTPAPI_eReply
            ' A cache hit answers without touching the database.
            If ReadersHTTPGuidCache.GetRecord(sGUID, rData) Then Return cXPressEntryHTTPAPI_eReply.OK
            Dim sErr As String = ""
            Dim dt As DataTable = modDatabase.GetDataTableBySQL("SELECT * FROM readers WHERE guid=@guid AND deleted_at IS NULL", {modDatabase.NewDbParameter("guid", DbType.String, sGUID)}, Nothing, Nothing, sErr)
            If dt Is Nothing Then Return cXPressEntryHTTPAPI_eReply.DBError
            If dt.Rows.Count = 0 Then Return cXPressEntryHTTPAPI_eReply.NotFound
            rData = New ReaderData(dt.Rows(0))
            ' Only readers that are not deleted reach the guid cache from here.
            ReadersHTTPGuidCache.AddOrUpdateRecords(sGUID, rData)
            Return cXPressEntryHTTPAPI_eReply.OK
        End Function

        ''' <summary>The setup a handheld scans (QR code, Base64): where the server is and the reader it is, with its credential.</summary>
        Public Shared Function BuildReaderSetupData(ps As cProgramSettings, sName As String, sCredential As String, iReaderID As Integer, ByRef sQRDecoded As String) As String
            ' The host is this machine's DNS name; name and credential are percent-escaped so "&"
            ' or "=" in them cannot split fields, e.g. "Gate & 1" becomes "Gate%20%26%201".
            sQRDecoded = "server=" & Net.Dns.GetHostName() & "&port=" & ps.ServerPort & "&ssl_port=" & ps.ServerSSLPort & "&reader_id=" & iReaderID &
                         "&name=" & Uri.EscapeDataString(sName) & "&credential=" & Uri.EscapeDataString(sCredential)
            ' The QR payload is the Base64 of the UTF-8 text, which is also returned decoded
            ' through sQRDecoded.
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(sQRDecoded))
        End Function
    End Class

End Namespace
