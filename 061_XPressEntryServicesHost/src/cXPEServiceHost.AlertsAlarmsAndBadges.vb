Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Imports XPressEntry
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.DatabaseSync
Imports XPressReports
Imports ServiceModel.Cancellation
Imports System.ServiceModel.Web
Imports System.Net

Partial Public Class cXPEServiceHost
    Implements XPressEntry.IXPressEntryAPI
    Implements XPressEntry.IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI


    Public Function GetAlerts(ByVal iLimit As Integer, ByVal iOffset As Integer, Optional ByRef sErr As String = "") As List(Of Ralvaria.Models.AlertData) Implements IXPressEntryCommonAPI.GetAlerts
        '///  Get The data from the DB (alert history!)
        WriteLog("GetAlerts Called")
        Dim dt = modDatabase.GetDataTableBySQL(SQL_GetAlerts(iLimit, iOffset), , , sErr)

        'Change table name
        If dt IsNot Nothing Then
            dt.TableName = "alert_history"
        End If

        Dim lstr As New List(Of Ralvaria.Models.AlertData)

        Dim dtime As New Date

        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                If dr("timestamp_local") IsNot DBNull.Value AndAlso String.IsNullOrEmpty(dr("timestamp_local")) = False Then
                    dtime = Convert.ToDateTime(dr("timestamp_local"))
                End If
                lstr.Add(New Ralvaria.Models.AlertData With {
                    .description = NullToString(dr("description"), ""),
                    .name = NullToString(dr("name"), ""),
                    .alert_source = NullToString(dr("alert_source"), ""),
                    .acknowledged_flags = NullToInteger(dr("acknowledged_flags"), -1),
                    .timestamp = NullToString(dtime, "")
                })
            Next
        End If

        Return lstr
    End Function

    Public Function GetAlarms(ByVal searchFilter As Ralvaria.Models.SearchFilterData, Optional ByRef sErr As String = "") As List(Of Ralvaria.Models.AlarmActivityData) Implements IXPressEntryCommonAPI.GetAlarms
        WriteLog("GetAlarms Called " & If(searchFilter Is Nothing, "", searchFilter.ToString))

        Dim sSQL As String = SQL_GetAlarms(searchFilter)

        Dim lstDbParams As New List(Of Common.DbParameter)
        If searchFilter IsNot Nothing AndAlso String.IsNullOrEmpty(searchFilter.sFilterText) = False Then
            lstDbParams.Add(NewDbParameter("description", DbType.String, "%" & searchFilter.sFilterText & "%"))
        End If

        Dim dt = GetDataTableBySQL(sSQL, lstDbParams, , , sErr)

        'Change table name
        If dt IsNot Nothing Then
            dt.TableName = "alarm_activities"
        End If

        Dim lstr As New List(Of Ralvaria.Models.AlarmActivityData)

        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                lstr.Add(New Ralvaria.Models.AlarmActivityData(dr))
            Next
        End If

        Return lstr
    End Function

    Public Function GetAlarmsCount(ByVal bTotal As Boolean, ByVal searchFilter As Ralvaria.Models.SearchFilterData, Optional ByRef sErr As String = "") As Integer Implements IXPressEntryCommonAPI.GetAlarmsCount
        WriteLog("GetAlarmsCount Called")

        Dim sExtraWhere As String = BuildAlarmsActivitySQLWhere(searchFilter)

        If sExtraWhere <> "" Then sExtraWhere = " AND " & sExtraWhere

        If (bTotal = False) Then
            sExtraWhere = sExtraWhere & " AND (acknowledged IS NULL or acknowledged = 0)"
        End If

        Dim lstDbParams As New List(Of Common.DbParameter)
        If searchFilter IsNot Nothing AndAlso String.IsNullOrEmpty(searchFilter.sFilterText) = False Then
            lstDbParams.Add(NewDbParameter("description", DbType.String, "%" & searchFilter.sFilterText & "%"))
        End If

        Return ExecuteScalarQuery("SELECT COUNT(id) FROM alarm_activities WHERE deleted_at IS NULL " & sExtraWhere, lstDbParams)
    End Function


    Public Function SaveOrUpdateBadge(ByVal badgeData As Ralvaria.Models.BadgeData, Optional ByRef sErr As String = "", Optional ByVal bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = -1) As Boolean Implements IXPressEntryCommonAPI.SaveOrUpdateBadge

        WriteLog("SaveOrUpdateBadge Called")

        Dim bStatus As Boolean

        Dim lBadges As List(Of Ralvaria.Models.BadgeData) = Nothing
        Dim lDeletedBadgeNumbers As List(Of String) = Nothing

        '   Logic for saving a badge is a bit more tricky.
        '   1.  Does badge number inuse
        '   2.  If yes, validate sameid
        '   3.,5 If so update or Insert new
        '   4.  If No Fail.,

        If bDeleteBadge = False Then
            If badgeData IsNot Nothing Then

                If IsBadgeNumberInUse(badgeData.badge_no, badgeData.user_id, sErr) = True Then
                    '   Failed Save - Badge Number in Use

                    '   Update Error
                    sErr = "Duplicate badge"
                    SaveOrUpdateBadge = False
                    Exit Function
                Else
                    '   Save Badge
                    Dim lstForUpdate_fields As New List(Of String)
                    Dim lstForUpdate_values As New List(Of Object)

                    lstForUpdate_fields.Add("deleted_at")
                    lstForUpdate_values.Add(Nothing)
                    lstForUpdate_fields.Add("updated_at")
                    lstForUpdate_values.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert)

                    lstForUpdate_fields.Add("user_id") : lstForUpdate_values.Add(badgeData.user_id)
                    lstForUpdate_fields.Add("badge_no") : lstForUpdate_values.Add(badgeData.badge_no)
                    lstForUpdate_fields.Add("invalid") : lstForUpdate_values.Add(badgeData.invalid)
                    If (badgeData.badge_type_id < 1) Then
                        badgeData.badge_type_id = 1
                    End If
                    lstForUpdate_fields.Add("badge_type_id") : lstForUpdate_values.Add(badgeData.badge_type_id)
                    lstForUpdate_fields.Add("activation_date") : lstForUpdate_values.Add(badgeData.activation_date)
                    lstForUpdate_fields.Add("expiration_date") : lstForUpdate_values.Add(badgeData.expiration_date)

                    Dim sSaveBadgeWHERE As String = "WHERE badge_no ='" & If(badgeData.badge_no, "").Replace("'", "''") & "' AND user_id='" & badgeData.user_id & "'"
                    If modDatabase.UpdateRecord(lstForUpdate_fields, lstForUpdate_values, "badges", modDatabase.g_sConn, sSaveBadgeWHERE) = False Then
                        '   Try insert
                        lstForUpdate_fields.Add("created_at") : lstForUpdate_values.Add(Date.Now.ToUniversalTime)

                        If InsertRecord(lstForUpdate_fields, lstForUpdate_values, "badges", g_sConn) = False Then

                            '   Failed on Both
                            SaveOrUpdateBadge = False
                            Exit Function

                        End If

                        lBadges = New List(Of Ralvaria.Models.BadgeData)
                        lBadges.Add(badgeData)

                    End If
                    bStatus = True
                End If


            End If

            Dim sGetBadgeID As String = "SELECT id FROM badges WHERE badge_no = '" & If(badgeData.badge_no, "").Replace("'", "''") & "' AND user_id='" & badgeData.user_id & "'"

            Dim dt As DataTable = GetDataTableBySQL(sGetBadgeID)


            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    iBadgeId = CInt(dt.Rows(0)("id"))
                End If
            End If

        Else
            '   Delete Badge
            Dim sSQL As String = "UPDATE badges set deleted_at=NOW(), updated_at=NOW() WHERE id=" & badgeData.id
            Dim sErrScratch As String = ""
            bStatus = (ExecuteNonQuery(sSQL, sErrScratch) <> 0)
            If (bStatus = True) Then
                lDeletedBadgeNumbers = New List(Of String)
                lDeletedBadgeNumbers.Add(badgeData.badge_no)
            End If

        End If

        If bStatus = True Then
            RFID_NotifyReadersToUpdatePersonel(lBadges, lDeletedBadgeNumbers)
        End If

        '   Update our cached version list
        UpdateCachedVersionsResponse()

        Return bStatus

    End Function

    Public Function UpdateAlerts(Optional ByVal bAcknowledge As Boolean = True, Optional ByVal iID As Integer = -1) As Boolean Implements IXPressEntryCommonAPI.UpdateAlerts
        WriteLog("UpdateAlerts Called")

        If (g_bLicenseValid = True) Then
            Dim sErrss As String = ""
            If CanLoginEditData(sErrss) = False Then
                WriteLog("User does not have permission: " & sErrss, LOG_TYPE.ERROR)
                Return False
            End If
        End If
        '   At present nothing else to update, just turning the active 'acknoweged' flag
        '   By default we will assume they are acknowledging that there is an alert
        '   When it is turned off we need to reset things

        Dim sWHERE As String = ""

        If (iID > -1) Then
            sWHERE = " WHERE id = " & iID
        End If

        Dim iFlagValue As Integer = 1
        If bAcknowledge = False Then
            iFlagValue = 0
        End If

        Dim lstForUpdate_fields As New List(Of String)
        Dim lstForUpdate_values As New List(Of Object)

        lstForUpdate_fields.Add("acknowledged_flags") : lstForUpdate_values.Add(iFlagValue)
        Return UpdateRecord(lstForUpdate_fields, lstForUpdate_values, "alerts", modDatabase.g_sConn, sWHERE)


    End Function


    Public Function GetSettingsData() As XPressEntry.SettingsData Implements IXPressEntryCommonAPI.GetSettingsData
        WriteLog("GetSettingsData Called")

        If (g_Settings Is Nothing) Then
            Return Nothing
        Else
            Return New XPressEntry.SettingsData(g_Settings.AllVariables())
        End If
    End Function

    ' HTTP And SSL Calls redirect here.  
    ' SSL incoming SSL Traffic is decoded and translated back into an HTTP Request
    ' !WARNING CHANGING ANYTHING IN THIS CLASS WILL BREAK HTTP AND SSL PORTS

    Public Function HTTPServerSSLPostOrGet(sURL As String) As System.IO.Stream Implements IXPressEntryCommonAPI.HTTPServerSSLPostOrGet

        Dim http As HttpData = New HttpData()

        ' Use the Raw URL for Better compatability.
        http.Request_Filename = "/" + sURL

        ' if the incoming request is valid 
        If (Not WebOperationContext.Current.IncomingRequest Is Nothing) Then
            ' Incoming Request URI - includes App Path and file name.
            http.Request_Filename = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri.PathAndQuery()
        End If

        ' This is done logically in the middle of a couple of functions. 
        Dim dic = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.QueryParameters

        '   Get the remote address.  This is only available from deep within the call stack
        Dim remoteEndpoint = OperationContext.Current.IncomingMessageProperties.Item(RemoteEndpointMessageProperty.Name)
        Dim propV4 = CType(remoteEndpoint, RemoteEndpointMessageProperty)

        http.Request_RemoteIP = propV4?.Address ' Mono gives no remote endpoint property

        ' Set the Incoming Request Method (GET,POST,DELETE,OPTIONS)
        http.Request_Method = WebOperationContext.Current.IncomingRequest.Method

        ' GET this will be empty. Get the Message Variable And convert
        ' this converts correctly all forms of incoming data (xml, POST, JSON, EncodedURL)
        ' Mono's raw message writes no body to XML: it keeps the request body as its Stream.
        Dim pRawBody = OperationContext.Current.RequestContext.RequestMessage.GetType().GetProperty("Stream", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        If pRawBody IsNot Nothing Then
            Dim msBody As New MemoryStream()
            CType(pRawBody.GetValue(OperationContext.Current.RequestContext.RequestMessage), Stream).CopyTo(msBody)
            http.Request_Body = msBody.ToArray()
        ElseIf (Not String.IsNullOrEmpty(OperationContext.Current.RequestContext.RequestMessage.ToString)) Then
            http.Request_Body = OperationContext.Current.RequestContext.RequestMessage.GetBody(Of Byte())()
        End If

        ' IF Post, GET or Options Then  Make a Header Variable
        If (Not WebOperationContext.Current.IncomingRequest.Headers Is Nothing) Then
            http.Request_Headers = New Hashtable()
            ' Try to put the header values in a variable
            For Each key As String In WebOperationContext.Current.IncomingRequest.Headers.Keys
                Try
                    ' Append the Header Keys to the Request Headers Variable
                    http.Request_Headers(key) = WebOperationContext.Current.IncomingRequest.Headers(key)
                Catch ex As Exception
                End Try
            Next
        End If

        ' Request ID Used to build the Unique Filename
        http.Request_ID = Now.ToString("yyyyMMddHHmmssfff_") & New Random().[Next]

        '   All Traffic is Processed in the Generic API Project and returns a true to a good response
        Try
            If XPressEntryHTTPAPI.ProcessWebRequestFunction(http) Then

                '   These are the only things that change and cause issues
                WebOperationContext.Current.OutgoingResponse.StatusCode = CType(http.Response_Number, HttpStatusCode)
                WebOperationContext.Current.OutgoingResponse.ContentType = http.Response_ContentType

                '   Security Settings
                ' This is hard coded to X frame options every call.

                ' Special Case Handling of the File Deliver

                ' This is not the best way to do this.
                ' A Linux Browser may not like this format.
                ' This is done to preserve Internet Explorer Compatibility
                If String.IsNullOrWhiteSpace(http.Response_Filename) Then
                    http.Response_Filename = http.Request_ID
                End If

                If http.Response_Filename.IndexOf(".") < 0 Then
                    http.Response_Filename += "." + HttpData.GetContentDispositionExtension(http.Response_ContentType)
                End If

                If http.Response_ContentType.Contains("text") Or http.Response_ContentType.Contains("image") Then
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("Content-Disposition", "inline; filename=" + http.Response_Filename)
                Else
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("Content-Disposition", "attachment; filename=" + http.Response_Filename)
                End If

                WebOperationContext.Current.OutgoingResponse.Headers.Add("X-Frame-Options", "SAMEORIGIN")

                'This doesn't need to be limited at all - it should be assumed to be ON
                WebOperationContext.Current.OutgoingResponse.Headers.Add("X-XSS-Protection", "1; mode=block")

                ' We only want to return our actual content types.
                WebOperationContext.Current.OutgoingResponse.Headers.Add("X-Content-Type-Options", "nosniff")

                ' Ensure that browsers only connect via SSL and don't change mid connection.  1 Year Cache 
                WebOperationContext.Current.OutgoingResponse.Headers.Add("Strict-Transport-Security", "max-age=31536000; includeSubDomains")

                If http.Response_Body IsNot Nothing Then
                    WebOperationContext.Current.OutgoingResponse.ContentLength = http.Response_Body.Length

                    Return New MemoryStream(http.Response_Body)
                End If

            End If

            Return Nothing
        Catch ex As Exception
            Debugger.Break()
        End Try

        Return Nothing
    End Function

    Public Function GetBody() As Byte() Implements IXPressEntryCommonAPI.GetBody
        Dim message = OperationContext.Current.RequestContext.RequestMessage

        Dim messageDataPropertyInfo = message.[GetType]().GetProperty("MessageData", CType(33554431, System.Reflection.BindingFlags))
        Dim messageDataValue = messageDataPropertyInfo.GetValue(message)

        Dim bufferPropertyInfo = messageDataValue.[GetType]().GetProperty("Buffer")
        Return DirectCast(bufferPropertyInfo.GetValue(messageDataValue), Byte())
    End Function
End Class
