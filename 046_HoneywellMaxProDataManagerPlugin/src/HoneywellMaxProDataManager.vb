' Connects to a cloud HTTP API through WebClient and Newtonsoft JSON: GetStatus fetches an OAuth
' bearer token, NewClient puts that token and the API key on each request, and GetJson wraps every
' read. UpdateTables gets a fresh token, pages through the selected site's cardholders, raises
' users and then badges built from their cards, and raises removals for records no longer
' returned. Photos are then downloaded per user and raised in batches. SetSettings clears the
' token, so the next request logs in again with the new settings.
Imports System.Net
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

' The MaxPro cloud's HTTP API at server_url: an OAuth token (user, password, client id/secret, API key), its sites and
' the cardholders (with cards and photos) of the chosen site.
Public Class HoneywellMaxProDataManager
    Inherits cBaseDataManager

    Dim m_sServerURL As String = ""
    Dim m_sUserID As String = ""
    Dim m_sPassword As String = ""
    Dim m_sAPIKey As String = ""
    Dim m_sClientID As String = ""
    Dim m_sSecret As String = ""
    Dim m_bVerbose As Boolean = False
    Dim m_iPageSize As Integer = 100
    Dim m_iPicturesPerUpdate As Integer = 100
    Dim m_iStartIndex As Integer = 0
    Dim m_bDownloadPictures As Boolean = True
    Dim m_sSelectedSite As String = ""
    Dim m_sToken As String = ""

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.HONEYWELL_MAXPRO
    End Function

    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)
        ' Protection counts as on when the key is absent. Only the password and API key pass
        ' through LoadPasswordField; the client secret is read as stored.
        Dim bProtect As Boolean = Not ht.ContainsKey("enable_data_protect") OrElse CBool(ht("enable_data_protect"))
        If ht.ContainsKey("server_url") Then m_sServerURL = CStr(ht("server_url"))
        If ht.ContainsKey("userid") Then m_sUserID = CStr(ht("userid"))
        If ht.ContainsKey("password") Then m_sPassword = LoadPasswordField(bProtect, CStr(ht("password")), Me)
        If ht.ContainsKey("apikey") Then m_sAPIKey = LoadPasswordField(bProtect, CStr(ht("apikey")), Me)
        If ht.ContainsKey("client_id") Then m_sClientID = CStr(ht("client_id"))
        If ht.ContainsKey("secret") Then m_sSecret = CStr(ht("secret"))
        If ht.ContainsKey("verbose_api_data") Then m_bVerbose = CBool(ht("verbose_api_data"))
        If ht.ContainsKey("pagesize") Then m_iPageSize = CInt(ht("pagesize"))
        If ht.ContainsKey("pictures_per_update") Then m_iPicturesPerUpdate = CInt(ht("pictures_per_update"))
        ' "Apply start index only for custom sync" keeps a full sync starting at the first record.
        m_iStartIndex = If(ht.ContainsKey("start_index") AndAlso Not (ht.ContainsKey("apply_index_for_custom_sync") AndAlso CBool(ht("apply_index_for_custom_sync"))), CInt(ht("start_index")), 0)
        If ht.ContainsKey("download_pictures") Then m_bDownloadPictures = CBool(ht("download_pictures"))
        If ht.ContainsKey("selected_site") Then m_sSelectedSite = CStr(ht("selected_site"))
        ' A token from the old credentials is dropped, so GetJson or UpdateTables logs in again.
        m_sToken = ""
    End Sub

    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmHoneywellMaxProDataManager
        ' The form shows the password and API key as they stand in the table and protects them again on OK.
        Dim ht As Hashtable = m_htSettings.Clone()
        ht("password") = m_sPassword
        ht("apikey") = m_sAPIKey
        Dim res As DialogResult = frm.ShowMaxproDataSetup(ht, g_dbConn)
        ' The form hands back a new table: dm_guid and the table states are kept from the one it was given.
        If res = DialogResult.OK Then
            For Each k In m_htSettings.Keys
                If Not ht.ContainsKey(k) Then ht(k) = m_htSettings(k)
            Next
            SetSettings(ht, g_dbConn)
        End If
        Return res
    End Function

    Private Function BaseURL() As String
        ' A value without "://" gets an https scheme. Trailing slashes are trimmed so the paths
        ' below, which start with "/", never produce a double slash.
        Return If(m_sServerURL.Contains("://"), m_sServerURL, "https://" & m_sServerURL).TrimEnd("/"c)
    End Function

    Private Function NewClient() As WebClient
        Dim wc As New WebClient
        wc.Headers("apikey") = m_sAPIKey
        ' Before the first login only the API key header is sent.
        If m_sToken <> "" Then wc.Headers(HttpRequestHeader.Authorization) = "Bearer " & m_sToken
        Return wc
    End Function

    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Try
            Using wc = NewClient()
                Dim frm As New Specialized.NameValueCollection From {{"grant_type", "password"}, {"username", m_sUserID}, {"password", m_sPassword}, {"client_id", m_sClientID}, {"client_secret", m_sSecret}}
                Dim jo = JObject.Parse(Text.Encoding.UTF8.GetString(wc.UploadValues(BaseURL() & "/oauth/token", frm)))
                ' A missing access_token gives an empty string, so the method returns False
                ' without throwing.
                m_sToken = NullToString(jo("access_token"))
            End Using
        Catch ex As Exception
            ' Clearing the token on failure makes the next GetJson try to log in again.
            m_sToken = ""
            sErr = ex.Message
        End Try
        Return m_sToken <> ""
    End Function

    Private Function GetJson(sPath As String) As JToken
        ' The login error text is discarded here. Callers must handle a Nothing result.
        If m_sToken = "" AndAlso Not GetStatus("") Then Return Nothing
        Using wc = NewClient()
            Dim s = wc.DownloadString(BaseURL() & sPath)
            If m_bVerbose Then RaiseLoggedEvent("MaxPro " & sPath & ": " & s, LOG_TYPE.DEBUG)
            Return JToken.Parse(s)
        End Using
    End Function

    Public Function GetAllSites() As List(Of ItemWithID)
        Dim lst As New List(Of ItemWithID)
        Try
            Dim jSites = GetJson("/api/sites")
            If jSites Is Nothing Then Return lst
            For Each j In jSites
                ' Each item carries the site name as its text and the site id as its value; the id
                ' is what selected_site holds.
                lst.Add(New ItemWithID(NullToString(j("name")), NullToString(j("id"))))
            Next
        Catch ex As Exception
            RaiseLoggedEvent("MaxPro: failed to load sites: " & ex.Message, LOG_TYPE.ERROR)
        End Try
        Return lst
    End Function

    ' Users with their cards (and photos) of the selected site, page by page.
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim lstUsers As New List(Of BaseData), lstBadges As New List(Of BaseData)
        Dim lstCards As New List(Of KeyValuePair(Of String, JToken))
        Dim sErr As String = ""
        ' A new token for each sync: one kept from before may have run out.
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("MaxPro: " & sErr, LOG_TYPE.CRITICAL)
            Return False
        End If
        Try
            Dim iStart As Integer = m_iStartIndex
            Do
                ' Example with start index 0, page size 100 and a total of 250: pages are
                ' requested at 0, 100 and 200. After the third page iStart is 250, which reaches
                ' the total and ends the loop.
                Dim jPage = GetJson("/api/sites/" & Uri.EscapeDataString(m_sSelectedSite) & "/cardholders?start=" & iStart & "&count=" & m_iPageSize)
                ' Returning here raises nothing, so a failed page leaves the earlier pages unsent.
                If jPage Is Nothing Then Return False
                Dim jHolders As JArray = jPage("cardholders")
                For Each j In jHolders
                    ' This prefixed id is the key for the card pairs, for the users mapping lookup
                    ' and for the photo URL after RemoveDMPrefix.
                    Dim sExt As String = GetExternalIDPrefix() & NullToString(j("id"))
                    lstUsers.Add(New UserData With {.external_id = sExt, .first_name = NullToString(j("firstName")), .last_name = NullToString(j("lastName")), .active = True})
                    For Each c In j("cards")
                        lstCards.Add(New KeyValuePair(Of String, JToken)(sExt, c))
                    Next
                Next
                iStart += jHolders.Count
                ' An empty page also ends the loop, so a total larger than the real count cannot
                ' loop forever.
                If jHolders.Count = 0 OrElse iStart >= CInt(jPage("total")) Then Exit Do
            Loop
        Catch ex As Exception
            RaiseLoggedEvent("MaxPro: failed to download cardholders: " & ex.Message, LOG_TYPE.CRITICAL)
            Return False
        End Try

        RaiseUsersUpdated(lstUsers)
        ' The mapping is read after the users are raised. Cards whose holder has no entry in it
        ' are skipped.
        Dim htUsers As Hashtable = GetTableMappingsIntoHashTable("users")
        For Each kv In lstCards
            If Not htUsers.ContainsKey(kv.Key) Then Continue For
            ' Badge ids join the user id and the card number, for example a user key with card
            ' 1234 becomes key_1234. A card that is not active is marked "Invalid".
            lstBadges.Add(New BadgeData With {.user_id = CInt(htUsers(kv.Key)), .badge_no = NullToString(kv.Value("cardNumber")), .external_id = kv.Key & "_" & NullToString(kv.Value("cardNumber")), .invalid = If(NullToBoolean(kv.Value("active")), "", "Invalid")})
        Next
        RaiseBadgesUpdated(lstBadges)
        ' Removals run only after a complete download, so a partial page set never deletes
        ' records.
        RemoveMissing("users", lstUsers)
        RemoveMissing("badges", lstBadges)
        If m_bDownloadPictures Then UpdatePictures(lstUsers, htUsers)
        Return True
    End Function

    Private Sub RemoveMissing(sTable As String, lst As List(Of BaseData))
        Dim lstRemoved As List(Of BaseData) = GetDeletedRecords(sTable, lst)
        If lstRemoved Is Nothing OrElse lstRemoved.Count = 0 Then Return
        ' Any table other than "users" is treated as badges.
        If sTable = "users" Then RaiseUsersRemoved(lstRemoved) Else RaiseBadgesRemoved(lstRemoved)
    End Sub

    Private Sub UpdatePictures(lstUsers As List(Of BaseData), htUsers As Hashtable)
        Dim lstPictures As New List(Of BaseData)
        For Each u As UserData In lstUsers
            Try
                Using wc = NewClient()
                    ' The prefix is stripped because the API expects its own cardholder id.
                    Dim b = wc.DownloadData(BaseURL() & "/api/cardholders/" & Uri.EscapeDataString(RemoveDMPrefix(u.external_id)) & "/photo")
                    If b.Length > 0 Then lstPictures.Add(New PictureData With {.user_id = CInt(htUsers(u.external_id)), .picture = b, .external_id = u.external_id})
                End Using
            Catch ex As WebException
                ' A cardholder without a photo.
            End Try
            ' With a limit of 100 and 250 photos found, batches of 100, 100 and then 50 are
            ' raised; the last one is raised after the loop.
            If lstPictures.Count >= m_iPicturesPerUpdate Then
                RaisePicturesUpdated(lstPictures)
                lstPictures = New List(Of BaseData)
            End If
        Next
        If lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures)
    End Sub

End Class
