' Pulls records from a cloud access-control REST API into local tables and takes in access events
' that the service pushes. Every update entry point first renews the OAuth tokens through
' DoAPIAuthentication. It then pages JSON through GetAPIData and GetAPIRawData and flattens it
' with DeserializeTable. The rows are turned into BaseData records by the Map functions, and
' deletions are found with GetDeletedRecords before the base-class events are raised. All requests
' share m_sAccessToken and m_sRefreshToken, and access-event pulls share the m_sLastActivityUpdate
' watermark. For pushed events, StartWatchingTables hosts a local listener and registers
' subscriptions, and ReceivePostData turns each posted XML message into an ExpandoObject for
' MapActivityXML.
Imports System.ServiceModel
Imports System.Data.Common
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Networking


''' <summary>
''' The Overrides are the hooks the base data manager calls. Everything else here supports them, and
''' most of it runs in a fixed order because later steps look up local ids written by earlier ones.
''' </summary>
Public Class BrivoDataManager
    Inherits DataManagerBase.cBaseDataManager


    ''' <summary>
    ''' Matched case-insensitively as a substring of subscription names to find the subscriptions
    ''' this manager owns, both when deleting them and when checking that they still exist. A
    ''' per-site subscription, named from m_sEventServerName, is found this way only if that
    ''' configured name contains this text.
    ''' </summary>
    Private Const EVENT_SERVER_NAME_DEFAULT As String = "XPressEntry"
    Private Const JOURNAL_HOURS_LOOKUP As Integer = 24

#Region "Fields"

    ''' <summary>
    ''' Filled by SetSettings from the settings hashtable and left empty until a matching key is
    ''' present. The API key goes out as the api-key header on token requests and on data requests.
    ''' </summary>
    Private m_sAPIKey As String = ""
    Private m_sAdminUsername As String = ""
    Private m_sAdminPassword As String = ""
    Private m_bVerboseData As Boolean = False

    ''' <summary>
    ''' The client id and secret are sent as HTTP basic credentials on the token request. The two
    ''' URL defaults stay in force unless the settings contain auth_url or api_url.
    ''' </summary>
    Private m_sClientID As String = ""
    Private m_sClientSecret As String = ""
    Private m_sAuthURL As String = "https://auth.brivo.com/"
    Private m_sAPIURL As String = "https://api.brivo.com/v1/api/"

    ''' <summary>
    ''' Only DoAPIAuthentication writes these, and only when the token response has no error. Every
    ''' data request builds a new BrivoAPIAuthenicator from the current access token. The refresh
    ''' token feeds UpdateRefreshToken.
    ''' </summary>
    Private m_sAccessToken As String = ""
    Private m_sRefreshToken As String = ""

    ''' <summary>
    ''' UTC watermark in the form written by SetLastUpdateTime. While it is empty
    ''' GetFilterForAccessEvents sends no filter, so the first pull asks for all access events.
    ''' </summary>
    Private m_sLastActivityUpdate As String = ""

    ''' <summary>
    ''' The external name followed by the route forms the callback URL that the subscriptions
    ''' register. The route and port are used to host the local listener, and the HTTPS flag picks
    ''' which StartHost overload is used.
    ''' </summary>
    Private m_sEventServerExternalName As String = ""
    Private m_sEventServerRoute As String = ""
    Private m_sEventServerPort As String = ""
    Private m_sEventServerName As String = ""
    Private m_sEventServerErrorEmails As String = ""
    Private m_bEventServerHTTPS As Boolean = False
    ''' <summary>
    ''' Set by StartWatchingTables from the result of CreateEventSubscriptions. While it is False,
    ''' CheckEventSubscriptions reports success without calling the API.
    ''' </summary>
    Private m_bEventServerEnabled As Boolean = False


    Private m_iJournalHours As Integer = 0

    ''' <summary>
    ''' m_sSites is the raw comma-separated text, and lsSites holds its non-blank pieces without
    ''' trimming. For example "12, ,34" gives "12" and "34". Each entry becomes one SITE
    ''' subscription, and an empty list means one subscription for all sites.
    ''' </summary>
    Private m_sSites As String = ""
    Private lsSites As New List(Of String)

    ''' <summary>
    ''' Created by StartWebService and set back to Nothing by StopWebService, so Nothing means no
    ''' listener is running.
    ''' </summary>
    Private m_SimpleWebService As cBrivoPOSTHandler = Nothing

#End Region

#Region "Delegates"

    ''' <summary>
    ''' Shapes of the callbacks that UpdateGenericTable takes. This one maps a single DataRow to one
    ''' record without database access, and returning Nothing drops the row.
    ''' </summary>
    Public Delegate Function BaseDataDelegateMapData(ByVal dr As DataRow) As BaseData
    ''' <summary>
    ''' Mapper that also gets the open connection UpdateGenericTable creates for lookups.
    ''' </summary>
    Public Delegate Function BaseDataLookupTableDelegateMapData(ByVal dr As DataRow, ByVal conn As DbConnection) As BaseData
    ''' <summary>
    ''' Mapper that can produce two records from one row through the ByRef arguments, and either one
    ''' may be left as Nothing.
    ''' </summary>
    Public Delegate Sub BaseDataLookupTableTwoResultsDelegateMapData(ByVal dr As DataRow, ByVal conn As DbConnection, ByRef d1 As BaseData, ByRef d2 As BaseData)
    ''' <summary>
    ''' Post-step that receives the raw API table after the updated records have been raised.
    ''' </summary>
    Public Delegate Function CreatedRecordsDelegate(ByVal dt As DataTable, ByVal conn As DbConnection) As Boolean
    Public Delegate Sub DelegateRecordDeleted(ByVal lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordsUpdated(ByVal lst As List(Of BaseData))

#End Region

#Region "DatamanagerOverrides"
    ''' <summary>
    ''' Tells the base class which data manager kind this is.
    ''' </summary>
    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.Brivo
    End Function

    ''' <summary>
    ''' Set the appropriate class level variables from the setting table
    ''' </summary>
    ''' <param name="ht"></param>
    ''' <param name="dbConn"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As Ralvaria.Utilities.cDb)
        ' The base settings are applied first, and the keys below then override only the fields
        ' this class owns.
        MyBase.SetSettings(ht, dbConn)

        ' Every key is optional, and a missing key keeps the current value or the default. Values
        ' come out of the hashtable as Object and are converted late-bound, so a stored value that
        ' cannot convert to the field type, such as non-boolean text for event_server_https,
        ' throws here.
        If ht.ContainsKey("api_key") Then m_sAPIKey = ht("api_key")
        If ht.ContainsKey("admin_username") Then m_sAdminUsername = ht("admin_username")
        If ht.ContainsKey("admin_password") Then m_sAdminPassword = ht("admin_password")
        If ht.ContainsKey("client_id") Then m_sClientID = ht("client_id")
        If ht.ContainsKey("client_secret") Then m_sClientSecret = ht("client_secret")
        If ht.ContainsKey("auth_url") Then m_sAuthURL = ht("auth_url")
        If ht.ContainsKey("api_url") Then m_sAPIURL = ht("api_url")

        If ht.ContainsKey("event_server_external_name") Then m_sEventServerExternalName = ht("event_server_external_name")
        If ht.ContainsKey("event_server_route") Then m_sEventServerRoute = ht("event_server_route")
        If ht.ContainsKey("event_server_port") Then m_sEventServerPort = ht("event_server_port")
        If ht.ContainsKey("event_server_name") Then m_sEventServerName = ht("event_server_name")
        If ht.ContainsKey("event_server_emails") Then m_sEventServerErrorEmails = ht("event_server_emails")
        If ht.ContainsKey("event_server_https") Then m_bEventServerHTTPS = ht("event_server_https")

        If ht.ContainsKey("events_hours") Then m_iJournalHours = ht("events_hours")
        ' SetLastUpdateTime reports new watermarks under this same key, which lets incremental
        ' pulls resume from a stored value.
        If ht.ContainsKey("last_activity_update") Then m_sLastActivityUpdate = ht("last_activity_update")

        If ht.ContainsKey("verbose_data") Then m_bVerboseData = ht("verbose_data")

        ' The site list is rebuilt only when the key exists, and a blank value clears it, so the
        ' next CreateEventSubscriptions makes a single all-sites subscription.
        If ht.ContainsKey("sites") Then
            m_sSites = ht("sites")
            lsSites = New List(Of String)
            If Not String.IsNullOrWhiteSpace(m_sSites) Then
                For Each s As String In m_sSites.Split(","c)
                    If Not String.IsNullOrWhiteSpace(s) Then
                        lsSites.Add(s)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes the shared settings hashtable and database to the dialog, which writes edited values
    ''' back into that same hashtable and into the datamanagers table.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frmBrivo As New frmBrivoDataManager
        Return frmBrivo.ShowBrivoDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Renews the token, then pulls only access events newer than the watermark and raises them as
    ''' added activities. No delete callback is passed, so activities are never removed. iUpdated
    ''' holds the number of API rows, and the watermark moves forward only when the pull succeeded
    ''' and returned at least one row. An empty pull keeps the old watermark.
    ''' </summary>
    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean
        Dim bRet As Boolean
        Dim sErr As String = ""

        bRet = UpdateRefreshToken(sErr)
        Dim iUpdated As Integer = -1
        If bRet Then
            bRet = UpdateGenericTable("events/access", "activites", GetFilterForAccessEvents, AddressOf Me.MapActivityData, Nothing, Nothing, AddressOf RaiseActivitiesAdded, Nothing, Nothing, Nothing, Nothing, iUpdated)
        End If
        If bRet And iUpdated > 0 Then
            SetLastUpdateTime()
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Reads the same access-event stream as UpdateActivities but maps each event to the user's
    ''' last zone. Both methods read and advance one shared watermark, so events taken by one of
    ''' them are past the filter the next time the other runs.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        Dim bRet As Boolean
        Dim sErr As String = ""

        bRet = UpdateRefreshToken(sErr)
        Dim iUpdated As Integer = -1
        If bRet Then
            bRet = UpdateGenericTable("events/access", "users_last_zones", GetFilterForAccessEvents, AddressOf Me.MapUserLastZoneData, Nothing, Nothing, AddressOf RaiseUsersLastZoneUpdated, Nothing, Nothing, Nothing, Nothing, iUpdated)
        End If
        If bRet And iUpdated > 0 Then
            SetLastUpdateTime()
        End If
        Return bRet
    End Function

    Private Function BuildSiteIDFilter(ByVal sFieldName As String) As String

        Dim colIDs As New List(Of Integer)
        Dim sFilters As String = ""
        If colIDs IsNot Nothing Then
            Dim iCount As Integer = colIDs.Count
        End If

        Return sFilters

    End Function

    ''' <summary>
    ''' Raises the door records together with a fixed list of the two zone column names. Static
    ''' locals are built on the first call and reused by later calls on the same instance.
    ''' </summary>
    Private Sub BrivoRaiseDoorsUpdated(ByVal lst As List(Of BaseData))

        Dim baAllDoors As New DoorData
        Static asDoor() As String = {"zone_1_id", "zone_2_id"}
        Static lsDoors As New List(Of String)(asDoor)

        RaiseDoorsUpdated(lst, lsDoors)

    End Sub

    ''' <summary>
    ''' Each step runs only if every earlier step returned True, so the first failure skips the
    ''' rest. The order carries dependencies: timezones must exist before their intervals are read,
    ''' readers before doors are mapped, and groups, readers and timezones before group-reader links
    ''' are built. UpdateCustomTables returns True in every path, so it never stops the chain.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim bRet As Boolean = False
        Dim sErr As String = ""
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Try

            ' If the token cannot be renewed, no table is touched, and sErr carries the token
            ' error into the final log line.
            bRet = UpdateRefreshToken(sErr)

            If bRet Then bRet = UpdateCustomTables(sender)

            If bRet Then
                bRet = UpdateGenericTable("groups", "groups", "", AddressOf Me.MapGroupData, Nothing, Nothing, AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved)
            End If

            'get sites before zones
            If bRet Then
                ' Each site from the API becomes a zone row, and activity and occupancy mapping
                ' later resolve zones by that site id.
                bRet = UpdateGenericTable("sites", "zones", "", AddressOf Me.MapZoneData, Nothing, Nothing, AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)
            End If

            If bRet Then
                ' Schedules become timezone rows. UpdateTimezoneIntervals then walks the timezone
                ' external ids in the local table, so this step has to run first.
                bRet = UpdateGenericTable("schedules", "timezones", "", AddressOf Me.MapTimezoneData, Nothing, Nothing, AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved)
            End If

            If bRet Then
                ' Reads one schedule at a time and replaces the interval rows derived from every
                ' local timezone.
                bRet = UpdateTimezoneIntervals()
            End If

            If bRet Then
                ' Readers and doors both come from a single access-points pull.
                bRet = UpdateReadersAndDoors()

            End If

            If bRet Then
                ' Needs groups, readers and timezones already mapped locally, because links
                ' without a local group or reader are dropped.
                bRet = UpdateGroupsReadersTable()
            End If

        Catch Ex As Exception
            ' The step functions log their own failures, so sErr here only holds a token error or
            ' the text of an exception thrown out of a step.
            sErr = GetExceptionText(Ex)
            RaiseLoggedEvent("Error In Partial Update:" & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            bRet = False
        End Try
        If Not bRet Then
            RaiseLoggedEvent("Partial Table Update Finished with error" & vbCrLf & sErr & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Else
            RaiseLoggedEvent("Partial Table Update Finished.  " & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        End If
        Return bRet
    End Function


    ''' <summary>
    ''' A full refresh is the partial refresh plus badge types, users, group memberships,
    ''' credentials and photos. The token is renewed here and again inside UpdatePartialTables.
    ''' Users must be written before memberships and credentials, because both of those read the
    ''' users table to resolve local ids.
    ''' </summary>
    Public Overrides Function UpdateTables(ByVal sender As Object) As Boolean
        RaiseLoggedEvent("Full Table Update Begin:  " & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Try

            bRet = UpdateRefreshToken(sErr)

            If bRet Then
                bRet = UpdatePartialTables(sender)
            End If

            If bRet Then
                ' Credential formats become badge types, and UpdateUsersRelatedData uses them to
                ' set badge_type_id.
                bRet = UpdateGenericTable("credentials/formats", "badge_types", "", AddressOf Me.MapBadgeType, Nothing, Nothing, AddressOf RaiseBadgeTypesUpdated, AddressOf RaiseBadgeTypesRemoved)
            End If

            If bRet Then
                bRet = UpdateGenericTable("users", "users", "", AddressOf Me.MapUserData, Nothing, Nothing, AddressOf RaiseUsersUpdated, AddressOf RaiseUsersRemoved)
            End If

            ' Resolves each member's local user id from the users table just refreshed.
            If bRet Then bRet = UpdateGroupsUserData()

            If bRet Then
                bRet = UpdateUsersRelatedData()

            End If

            ' Only the non-exception path logs this connection error. The exception path goes
            ' straight to the finishing log below.
            If Not bRet Then
                RaiseLoggedEvent("Error Connecting " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
            End If

        Catch Ex As Exception
            bRet = False
            sErr = GetExceptionText(Ex)
        End Try
        If Not bRet Then
            RaiseLoggedEvent("Full Table Update Finished with error" & vbCrLf & sErr & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Else
            RaiseLoggedEvent("Full Table Update Finished:  " & Now().ToLongTimeString(), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' Confirms that the database is connected and tables exist
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        ' Runs a full password grant rather than a refresh, so a True result proves the stored
        ' credentials work and also replaces both tokens.
        Return DoAPIAuthentication(True, sErr)
    End Function

#End Region

    ''' <summary>
    ''' Makes sure the push subscription still exists and restarts the listener and subscriptions
    ''' when it is gone. The result of that restart is not returned: the method reports True either
    ''' way.
    ''' </summary>
    Public Overrides Function UpdateCustomTables(ByVal sender As Object) As Boolean

        RaiseLoggedEvent("Checking Event Subscriptions", LOG_TYPE.DEBUG)
        Dim bRet As Boolean = CheckEventSubscriptions()

        If Not bRet Then
            RaiseLoggedEvent("Event Subscription Had Failed! Restarting...", LOG_TYPE.ERROR)
            StartWatchingTables()
        End If

        RaiseLoggedEvent("Event Subscription OK!", LOG_TYPE.DEBUG)

        Return True

    End Function


#Region "API_Functions"

    ''' <summary>
    ''' Uses the refresh_token grant with the stored refresh token and no user credentials.
    ''' </summary>
    Public Function UpdateRefreshToken(ByRef sErr As String) As Boolean
        Return DoAPIAuthentication(False, sErr)
    End Function

    ''' <summary>
    ''' Asks the OAuth endpoint for tokens, using basic client credentials plus the api-key header.
    ''' Success means the JSON reply has no "error" member, and both stored tokens are then
    ''' replaced. On an error reply sErr gets error_description, or failing that error. An empty or
    ''' non-object body fails inside the try, so the result is False with the exception message.
    ''' </summary>
    Public Function DoAPIAuthentication(bFullAuth As Boolean, ByRef sErr As String) As Boolean
        Dim blRet As Boolean = False
        sErr = ""

        Try

            Dim restClient As New RestSharp.RestClient(m_sAuthURL)
            restClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(m_sClientID, m_sClientSecret)

            Dim postBody As String = ""

            If bFullAuth Then
                postBody = "grant_type=password&username=" & m_sAdminUsername & "&password=" & m_sAdminPassword
            Else
                postBody = "grant_type=refresh_token&refresh_token=" & m_sRefreshToken
            End If

            ' The grant parameters are put in the query string of the POST, and no body is added.
            Dim restRequest As New RestSharp.RestRequest("oauth/token?" & postBody, RestSharp.Method.POST)
            restRequest.AddHeader("api-key", m_sAPIKey)
            restRequest.AddHeader("Content-Type", "application/x-www-form-urlencoded")

            Dim response As RestSharp.RestResponse = restClient.Execute(restRequest)

            Dim ret As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(response.Content)

            If ret("error") IsNot Nothing Then
                If ret("error_description") IsNot Nothing Then
                    sErr = ret("error_description").ToString & vbCrLf & sErr
                Else
                    sErr = ret("error").ToString & vbCrLf & sErr
                End If
                blRet = False
            Else
                m_sAccessToken = ret("access_token")
                m_sRefreshToken = ret("refresh_token")
                blRet = True
            End If

        Catch ex As Exception
            sErr = sErr & ex.Message
            blRet = False
        End Try

        Return blRet

    End Function

    ''' <summary>
    ''' Expects an object whose "data" array holds one object per record. Each record becomes a row
    ''' and each property a text column, added the first time it is seen, so rows without that
    ''' property hold DBNull. Values are stored with ToString, so nested objects stay JSON text that
    ''' mappers later parse again. For a table name ending in "credentials",
    ''' {"id":7,"credentialFormat":{"id":3},"fieldValues":[{"name":"facility_code","value":"10"},{"name":"card_number","value":"555"}]}
    ''' gives id=7, credentialFormatID=3, facility_code=10, card_number=555.
    ''' </summary>
    Private Function DeserializeTable(sTable As String, sContent As String) As DataTable

        Dim dt As New DataTable(sTable)

        ' A reply without a "data" array throws here. GetAPIData catches that and keeps going with
        ' the next page.
        Dim jsonarray As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JObject.Parse(sContent)("data")
        For i = 0 To jsonarray.Count - 1
            ' Walks the object's properties in document order, starting at the first one and
            ' following Next until there are none left. MapGroupReaderData relies on this order
            ' when it reads columns by position.
            Dim token As Newtonsoft.Json.Linq.JToken = CType(jsonarray(i), Newtonsoft.Json.Linq.JObject).First
            Dim dr As DataRow = dt.NewRow
            While token IsNot Nothing
                Dim [property] As Newtonsoft.Json.Linq.JProperty = token

                Dim prop As String = [property].Name.ToString
                Dim bSkipCol As Boolean = False


                ' fieldValues gets no column of its own. Instead, the two columns it is split into
                ' are made sure to exist.
                If sTable.EndsWith("credentials") And prop = "fieldValues" Then
                    bSkipCol = True
                    If Not dt.Columns.Contains("facility_code") Then
                        dt.Columns.Add(New DataColumn("facility_code"))
                    End If
                    If Not dt.Columns.Contains("card_number") Then
                        dt.Columns.Add(New DataColumn("card_number"))
                    End If
                ElseIf sTable.EndsWith("credentials") And prop = "credentialFormat" Then
                    ' The renamed column takes the format object's id in place of the whole
                    ' object.
                    prop = "credentialFormatID"
                End If

                If Not bSkipCol Then
                    If Not dt.Columns.Contains(prop) Then
                        dt.Columns.Add(New DataColumn(prop))
                    End If
                End If


                Dim propValue As Object = [property].Value.ToString
                If sTable.EndsWith("credentials") And prop = "fieldValues" Then
                    bSkipCol = True
                    Dim sFacilityCode As String = ""
                    Dim sCardNumber As String = ""

                    Dim JsonFieldArray As Newtonsoft.Json.Linq.JArray = Nothing
                    Try
                        ' A fieldValues value that does not parse is ignored, and the row simply
                        ' has no facility or card values.
                        JsonFieldArray = Newtonsoft.Json.Linq.JArray.Parse(propValue)
                        For Each fieldObj As Newtonsoft.Json.Linq.JObject In JsonFieldArray
                            If fieldObj("name") IsNot Nothing AndAlso fieldObj("name").ToString = "facility_code" Then
                                sFacilityCode = fieldObj("value")
                            ElseIf fieldObj("name") IsNot Nothing AndAlso fieldObj("name").ToString = "card_number" Then
                                sCardNumber = fieldObj("value")
                            End If

                        Next
                    Catch ex As Exception
                        JsonFieldArray = Nothing
                    End Try
                    ' Both columns are filled only when a facility code was found. A card number
                    ' without a facility code leaves both as DBNull, and MapBadgeData then falls
                    ' back to the encoded credential.
                    If sFacilityCode <> "" Then
                        dr("facility_code") = sFacilityCode
                        dr("card_number") = sCardNumber
                    End If
                ElseIf sTable.EndsWith("credentials") And prop = "credentialFormatID" Then
                    ' Parses the format object a second time and keeps only its "id".
                    Dim jsonFormat As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(propValue)
                    prop = "credentialFormatID"
                    propValue = jsonFormat("id")
                End If

                If Not bSkipCol Then
                    dr(prop) = propValue
                End If


                token = token.Next
            End While
            ' Every array element adds a row, even if it had no properties.
            dt.Rows.Add(dr)
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Get all the pages of data for a given end point and filter
    ''' </summary>
    ''' <param name="sTable"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetAPIData(ByVal sTable As String, ByVal sFilter As String, ByRef sErr As String) As DataTable
        ' Pages through an endpoint with a page size of 50 and merges every page into one table.
        ' Returns Nothing if no page produced data, and sErr carries the reason.
        Dim dt As DataTable = Nothing

        Dim sJonString As String = ""
        Dim baData As Byte() = Nothing


        Dim iOffset As Integer = 0
        Dim iPageSize As Integer = 50
        ' Starts at the largest Integer so the first request always goes out. After each page the
        ' reply's "count" takes its place, or 0 when count is missing, which ends the loop after
        ' one page. With count 120 the offsets are 0, 50 and 100, so three requests are made, and
        ' the loop stops at 150.
        Dim iTotal As Integer = Integer.MaxValue
        Dim bOK As Boolean = True

        While bOK And iOffset < iTotal

            RaiseLoggedEvent("Getting API Data for Table: " & sTable & IIf(String.IsNullOrWhiteSpace(sFilter), "", " Filter: " & sFilter), LOG_TYPE.DEBUG)
            ' A page that fails ends the loop, but pages already merged into dt are still returned
            ' to the caller.
            bOK = GetAPIRawData(sTable, iOffset, iPageSize, sFilter, sErr, baData)

            If bOK Then
                If baData IsNot Nothing Then

                    sJonString = System.Text.Encoding.UTF8.GetString(baData, 0, baData.Length)

                    Dim ret As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(sJonString)

                    If ret.ContainsKey("count") Then
                        iTotal = ret("count")
                    Else
                        iTotal = 0
                    End If

                    Try

                        Dim dtTemp As DataTable = DeserializeTable(sTable, sJonString)

                        If dt Is Nothing Then
                            dt = dtTemp
                        Else
                            ' Merge on tables without a primary key appends the rows and adds any
                            ' columns that only appear in later pages.
                            dt.Merge(dtTemp)
                        End If

                    Catch ex As Exception
                        ' A page that cannot be turned into a table only records the message, and
                        ' paging goes on with the next offset.
                        sErr = ex.Message
                    End Try

                End If
            End If
            iOffset = iOffset + iPageSize
        End While

        ' Tries to build a readable error from sJonString, which holds the last page body that was
        ' read. A body that cannot be parsed, including the empty string when no page succeeded,
        ' is ignored and sErr is left as it was.
        If Not bOK AndAlso sJonString IsNot Nothing Then

            Try

                Dim ret As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(sJonString)

                If ret("error") IsNot Nothing Then
                    If ret("error_description") IsNot Nothing Then
                        sErr = ret("error_description").ToString & vbCrLf & sErr
                    ElseIf ret("message") IsNot Nothing Then
                        sErr = ret("message").ToString & vbCrLf & sErr
                    Else
                        sErr = ret("error").ToString & vbCrLf & sErr
                    End If
                End If

            Catch ex As Exception

            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Sends one request with a JSON body, using the bearer token and api-key header. A completed
    ''' 200 or 201 puts the body in sRet and returns True. Any other reply also puts the body in
    ''' sRet and a status line in sErr. If the body mentions an expired refresh or access token, the
    ''' token is renewed and the call retried. iRecurseCount goes 1, then 2, then 3, so there are at
    ''' most two retries.
    ''' </summary>
    Function RunApiRESTCommand(sRequest As String, restMeth As RestSharp.Method, sBody As String, ByRef sRet As String, ByRef sErr As String, Optional ByRef iRecurseCount As Integer = 0) As Boolean

        Dim bRet As Boolean = False

        sErr = ""


        Try

            Dim restClient As New RestSharp.RestClient(m_sAPIURL)
            ' A new client and authenticator are built on every call. That way the recursive retry
            ' carries the access token that was just renewed.
            restClient.Authenticator = New BrivoAPIAuthenicator(m_sAccessToken, m_sAPIKey)

            Dim restRequest As New RestSharp.RestRequest(sRequest, restMeth)
            restRequest.AddParameter("Content-type", "application/json", RestSharp.ParameterType.HttpHeader)
            restRequest.AddParameter("application/json", sBody, RestSharp.ParameterType.RequestBody)
            restRequest.RequestFormat = RestSharp.DataFormat.Json

            Dim restResp As RestSharp.RestResponse = restClient.Execute(restRequest)

            If restResp.ResponseStatus = RestSharp.ResponseStatus.Completed And (restResp.StatusCode = System.Net.HttpStatusCode.OK Or restResp.StatusCode = System.Net.HttpStatusCode.Created) Then
                Dim sContent As String = restResp.Content
                sRet = sContent
                bRet = True
            Else
                sErr = "Bad Response: " & restResp.ResponseStatus & " Code " & restResp.StatusCode & " " & restResp.StatusDescription & vbCrLf & restResp.Content
                sRet = restResp.Content
                Dim bExpired As Boolean = False
                If restResp.Content.ToLower.Contains("refresh token expired") Then
                    ' UpdateRefreshToken clears sErr first, so after a renewal attempt only the
                    ' renewal error or the retry's own error is left.
                    bRet = UpdateRefreshToken(sErr)
                    bExpired = True
                ElseIf restResp.Content.ToLower.Contains("access token expired") Then
                    bRet = UpdateRefreshToken(sErr)
                    bExpired = True
                Else
                    bRet = False
                End If

                If bRet And bExpired Then
                    iRecurseCount = iRecurseCount + 1
                    If iRecurseCount < 3 Then
                        bRet = RunApiRESTCommand(sRequest, restMeth, sBody, sRet, sErr, iRecurseCount)
                    Else
                        bRet = False
                    End If
                End If

            End If
        Catch ex As Exception
            sErr = sErr & ex.Message
            bRet = False
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Retrieve one page of data from an end point
    ''' </summary>
    ''' <param name="sTable"></param>
    ''' <param name="iOffset"></param>
    ''' <param name="iPageSize"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="sErr"></param>
    ''' <param name="baRet"></param>
    ''' <param name="iRecurseCount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetAPIRawData(sTable As String, iOffset As Integer, iPageSize As Integer, sFilter As String, ByRef sErr As String, ByRef baRet As Byte(), Optional iRecurseCount As Integer = 0) As Boolean
        Dim bRet As Boolean = False

        sErr = ""

        Try

            Dim restClient As New RestSharp.RestClient(m_sAPIURL)
            restClient.Authenticator = New BrivoAPIAuthenicator(m_sAccessToken, m_sAPIKey)

            ' The endpoint path is relative to m_sAPIURL, and the filter goes out as a "filter"
            ' query parameter.
            Dim restRequest As New RestSharp.RestRequest(sTable, RestSharp.Method.GET)
            If iOffset > 0 Then restRequest.AddParameter("offset", iOffset)
            If iPageSize > 0 Then restRequest.AddParameter("pageSize", iPageSize)
            If Not String.IsNullOrWhiteSpace(sFilter) Then restRequest.AddParameter("filter", sFilter)
            restRequest.RequestFormat = RestSharp.DataFormat.Json

            If m_bVerboseData Then
                RaiseLoggedEvent("Getting API Data for Table: " & sTable & IIf(String.IsNullOrWhiteSpace(sFilter), "", " Filter: " & sFilter) & " O:" & iOffset & " P:" & iPageSize, LOG_TYPE.VERBOSE)
            End If

            Dim restResp As RestSharp.RestResponse = restClient.Execute(restRequest)

            If restResp.ResponseStatus = RestSharp.ResponseStatus.Completed And (restResp.StatusCode = System.Net.HttpStatusCode.OK Or restResp.StatusCode = System.Net.HttpStatusCode.Created) Then
                If m_bVerboseData Then
                    If restResp.Content IsNot Nothing AndAlso TypeOf (restResp.Content) Is String Then
                        RaiseLoggedEvent("API Data: " & restResp.Content, LOG_TYPE.VERBOSE)
                    Else
                        RaiseLoggedEvent("API Data: Non String Content", LOG_TYPE.VERBOSE)
                    End If
                End If
                baRet = restResp.RawBytes
                bRet = True
            Else
                sErr = "Bad Response: " & restResp.ResponseStatus & " Code " & restResp.StatusCode & " " & restResp.StatusDescription & vbCrLf & restResp.Content
                Dim bExpired As Boolean = False
                ' A transport error with no HTTP status sets bExpired, but bRet stays False, so no
                ' retry happens and the call fails.
                If restResp.ResponseStatus = RestSharp.ResponseStatus.Error And restResp.StatusCode = 0 Then
                    bExpired = True
                ElseIf restResp.Content.ToLower.Contains("refresh token expired") Then
                    bRet = UpdateRefreshToken(sErr)
                    bExpired = True
                ElseIf restResp.Content.ToLower.Contains("access token expired") Then
                    bRet = UpdateRefreshToken(sErr)
                    bExpired = True
                Else
                    bRet = False
                End If

                ' The retry count is passed ByVal here and each level adds one, so a page gets at
                ' most two retries after a token renewal.
                If bRet And bExpired Then
                    iRecurseCount = iRecurseCount + 1
                    If iRecurseCount < 3 Then
                        bRet = GetAPIRawData(sTable, iOffset, iPageSize, sFilter, sErr, baRet, iRecurseCount)
                    Else
                        bRet = False
                    End If
                End If

            End If
        Catch ex As Exception
            sErr = sErr & ex.Message
            bRet = False
        End Try

        Return bRet

    End Function

#End Region

#Region "Support Functions"


    ''' <summary>
    ''' Rebuilds group memberships. For every active local group with an external id it fetches that
    ''' group's users from the API and makes one record per member. All user ids are then resolved
    ''' over a single connection, and deletions are computed against groups_users. Events are raised
    ''' only after the connection is closed and only on success.
    ''' </summary>
    Private Function UpdateGroupsUserData() As Boolean

        Dim bOK As Boolean = True
        Dim colResults As New List(Of BaseData)
        Dim colDeleted As List(Of BaseData) = Nothing
        Dim sErr As String = ""

        Dim dbConn As DbConnection = Nothing
        Try

            Dim drGroups As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from groups where (external_id IS NOT NULL AND external_id <> '') and deleted_at IS NULL ")

            For Each drGroup As DataRow In drGroups
                Dim lGroupID As Integer = NullToInteger(drGroup("id"), -1)
                Dim sGroupExternalID As String = NullToString(drGroup("external_id"))
                ' RemoveDMPrefix strips the local external-id prefix to get the id the API expects
                ' in its path.
                Dim dtUsers As DataTable = GetAPIData("groups/" & RemoveDMPrefix(sGroupExternalID) & "/users", "", sErr)
                ' A group whose member list fails to load adds no rows, so none of its existing
                ' memberships are in colResults when deletions are computed.
                If dtUsers IsNot Nothing Then
                    For Each drUser As DataRow In dtUsers.Rows
                        Dim gDt As New GroupUserData
                        gDt.group_id = lGroupID
                        gDt.external_data = drUser("id")
                        ' The key combines the local group id and the remote user id, so the same
                        ' membership keeps the same external_id between runs. Group 12 with user
                        ' 345 gives "12_345".
                        gDt.external_id = lGroupID.ToString & "_" & drUser("id")
                        gDt.user_id = -1
                        colResults.Add(gDt)
                    Next
                End If
            Next

            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            For Each gDt As GroupUserData In colResults
                ' The remote user id is prefixed because MapUserData stores users.external_id with
                ' that prefix. An unknown user resolves to -1.
                gDt.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & gDt.external_data, "users", "external_id", -1, False, dbConn)
            Next
            colDeleted = GetDeletedRecords("groups_users", colResults, True, dbConn)
            bOK = True

        Catch ex As Exception
            RaiseLoggedEvent("Error Mapping GroupsUserData Related Data: " & GetExceptionText(ex), LOG_TYPE.ERROR)
            bOK = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        If bOK Then
            If colDeleted IsNot Nothing AndAlso colDeleted.Count > 0 Then
                RaiseGroupsUsersRemoved(colDeleted)
            End If
            If colResults.Count > 0 Then
                RaiseGroupsUsersUpdated(colResults)
            End If
        End If
        Return bOK

    End Function

    ''' <summary>
    ''' For each active local user, fetches credentials and the photo from the API. Credentials
    ''' become badges tied to the local user and badge type, and photos become pictures keyed by the
    ''' user's external id. Deletions for badges and pictures are computed only after every user has
    ''' been processed, and all four events are raised only when the whole pass succeeded.
    ''' </summary>
    Private Function UpdateUsersRelatedData() As Boolean

        Dim bOK As Boolean = True
        Dim colUserAuthResults As New List(Of BaseData)
        Dim colImageResults As New List(Of BaseData)
        Dim colDeletedBadges As List(Of BaseData) = Nothing
        Dim colDeletedPictures As List(Of BaseData) = Nothing
        Dim sErr As String = ""
        Dim htBadgeTypes As New Hashtable

        Dim dbConn As DbConnection = Nothing
        Try
            ' Builds a lookup from badge_types.external_id to local id. If that query returns
            ' nothing the whole method fails before any API call.
            Dim drBadgeTypes As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT external_id, id from badge_types where (external_id IS NOT NULL AND external_id <> '') and deleted_at IS NULL ")
            If drBadgeTypes Is Nothing Then
                bOK = False
            Else
                For Each dr As DataRow In drBadgeTypes
                    htBadgeTypes(NullToString(dr("external_id"))) = dr("id")
                Next
            End If

            If bOK Then

                Dim drUsers As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT external_id, id, external_data_2 from users where (external_id IS NOT NULL AND external_id <> '') and deleted_at IS NULL ")

                If drUsers Is Nothing Then
                    bOK = False
                End If

                If bOK Then
                    For Each drUser As DataRow In drUsers

                        Dim lBDUserID As Integer = NullToInteger(drUser("id"), -1)
                        Dim sExtID As String = NullToString(drUser("external_id"))
                        Dim sStatus As String = ""
                        Dim sSuspended As String = NullToString(drUser("external_data_2"))

                        ' MapUserData copies the API's "suspended" value into external_data_2. A
                        ' case-insensitive "true" marks every badge of that user with the
                        ' suspended status text in invalid.
                        If sSuspended IsNot Nothing AndAlso sSuspended.ToLower = "true" Then
                            sStatus = "User Suspended"
                        End If


                        ' Get all credentials for a users (user can have multiple card with different card types)
                        Dim dtBadges As DataTable = GetAPIData("users/" & RemoveDMPrefix(sExtID) & "/credentials", "", sErr)
                        If dtBadges IsNot Nothing Then
                            For Each drBadge As DataRow In dtBadges.Rows
                                Dim bdgData = CType(MapBadgeData(drBadge, sStatus), BadgeData)
                                If bdgData IsNot Nothing Then
                                    ' The format id is looked up with the external-id prefix
                                    ' added. A format with no matching badge type leaves
                                    ' badge_type_id unset.
                                    If htBadgeTypes.ContainsKey(GetExternalIDPrefix() & drBadge("credentialFormatID")) Then
                                        bdgData.badge_type_id = htBadgeTypes(GetExternalIDPrefix() & drBadge("credentialFormatID"))
                                    End If
                                    bdgData.user_id = lBDUserID
                                    colUserAuthResults.Add(bdgData)
                                End If
                            Next
                        Else
                            ' If one doesn't work then the whole thing fails, otherwise the thing can clear out 
                            bOK = False
                            Exit For
                        End If

                        Dim pd As PictureData = Nothing
                        Dim baImage() As Byte = Nothing

                        RaiseLoggedEvent("Getting User Photo: users/" & RemoveDMPrefix(sExtID) & "/photo", Logging.LOG_TYPE.VERBOSE)
                        ' Requests the photo as a single object with no paging, so the raw bytes
                        ' are the image itself.
                        bOK = GetAPIRawData("users/" & RemoveDMPrefix(sExtID) & "/photo", 0, 0, "", sErr, baImage)
                        If bOK Then
                            If baImage IsNot Nothing Then
                                pd = New PictureData
                                pd.external_id = sExtID
                                pd.external_data = sExtID
                                pd.picture = baImage
                                colImageResults.Add(pd)
                            End If
                        ElseIf baImage Is Nothing Then
                            RaiseLoggedEvent("Photo Retrieval Error. Blank Error Message " & sErr, Logging.LOG_TYPE.ERROR)
                            bOK = True
                            bOK = True
                        End If
                        If Not bOK Then Exit For
                    Next
                End If
            End If

            If bOK Then
                ' These run only when every user's credentials loaded. Otherwise a partial list
                ' would flag the unloaded users' badges as deleted.
                colDeletedBadges = GetDeletedRecords("badges", colUserAuthResults, True, dbConn)
                colDeletedPictures = GetDeletedRecords("pictures", colImageResults, False, dbConn)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error Mapping Users Related Data: " & GetExceptionText(ex), LOG_TYPE.ERROR)
            bOK = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try
        If bOK Then

            If colDeletedBadges IsNot Nothing AndAlso colDeletedBadges.Count > 0 Then
                RaiseBadgesRemoved(colDeletedBadges)
            End If
            If colDeletedPictures IsNot Nothing AndAlso colDeletedPictures.Count > 0 Then
                RaisePicturesRemoved(colDeletedPictures)
            End If

            If colUserAuthResults.Count > 0 Then
                RaiseBadgesUpdated(colUserAuthResults)
            End If
            If colImageResults.Count > 0 Then
                RaisePicturesUpdated(colImageResults)
            End If
        Else
            RaiseLoggedEvent("Error In UpdateUsersRelatedData: " & sErr, Logging.LOG_TYPE.ERROR)
        End If
        Return bOK

    End Function

    ''' <summary>
    ''' One access-points pull feeds two tables. Each access point becomes a reader and a door with
    ''' the same external id, and that one reader serves as both the entry and the exit reader.
    ''' Readers are raised first because MapDoorData looks up each reader's local id in the
    ''' database. A failed pull leaves dt as Nothing, which throws at the loop and returns False.
    ''' </summary>
    Private Function UpdateReadersAndDoors() As Boolean
        Dim bOK As Boolean = True
        Dim colReaderResults As New List(Of BaseData)
        Dim colDoorResults As New List(Of BaseData)
        Dim sErr As String = ""

        Dim dbConn As DbConnection = Nothing
        Dim dt As DataTable = Nothing

        Try
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()

            dt = GetAPIData("access-points", "", sErr)

            For Each dr As DataRow In dt.Rows
                colReaderResults.Add(MapReaderData(dr))
            Next

            ' Reader deletions and updates are raised while doors are still being prepared, so a
            ' later door failure does not undo them.
            Dim colDeleted As List(Of BaseData) = GetDeletedRecords("readers", colReaderResults, True)

            If colDeleted.Count > 0 Then
                RaiseReadersRemoved(colDeleted)
            End If
            RaiseReadersUpdated(colReaderResults)

            ' Build the doors now

            'First create a lookup table of readers
            Dim htReaders As Hashtable = GetTableMappingsIntoHashTable("readers", "external_id", False, dbConn, Nothing)
            For Each dr As DataRow In dt.Rows
                Dim l1 As Integer = htReaders(dr("id"))
                ' The door is mapped from the same row as its reader, and MapDoorData resolves
                ' that reader's local id.
                colDoorResults.Add(MapDoorData(dr))
            Next

        Catch ex As Exception
            RaiseLoggedEvent("Error Building Readers And Doors: " & GetExceptionText(ex), LOG_TYPE.ERROR)
            bOK = False
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        If bOK Then
            ' Door deletions and updates happen only when readers and every door mapped without an
            ' exception.
            Dim colDeleted As List(Of BaseData) = GetDeletedRecords("doors", colDoorResults, True)
            If colDeleted.Count > 0 Then
                RaiseDoorsRemoved(colDeleted)
            End If
            BrivoRaiseDoorsUpdated(colDoorResults)
        End If

        Return bOK
    End Function

    ''' <summary>
    ''' Rebuilds group-to-reader links. For every group in the local table it fetches that group's
    ''' access points and their schedules, then maps each pair to a link keyed by group, door and
    ''' schedule. The first group whose fetch fails stops the loop. The updated event still gets the
    ''' links collected before it, but deletions are computed only on full success.
    ''' </summary>
    Private Function UpdateGroupsReadersTable() As Boolean
        Dim bOK As Boolean = False
        Dim ht_Groups As Hashtable = Nothing
        Dim ht_Readers As Hashtable = Nothing
        Dim ht_TimeZones As Hashtable = Nothing

        Dim lsRet As New List(Of BaseData)

        Try

            ' The hashtables map each table's external_id to its local id and are used only for
            ' lookups.
            ht_Groups = GetTableMappingsIntoHashTable("groups", "external_id", False)
            ht_Readers = GetTableMappingsIntoHashTable("readers", "external_id", False)
            ht_TimeZones = GetTableMappingsIntoHashTable("timezones", "external_id", False)

            If ht_Readers IsNot Nothing AndAlso ht_Groups IsNot Nothing Then

                bOK = True
                For Each sID As String In ht_Groups.Keys

                    Dim sErr As String = ""
                    Dim sXpeID As String = RemoveDMPrefix(sID)
                    Dim dt As DataTable = GetAPIData("groups/" & sXpeID & "/access/access-points", "", sErr)

                    If dt Is Nothing Then
                        bOK = False
                        RaiseLoggedEvent("Error getting access points for group " & sXpeID & vbCrLf & sErr, LOG_TYPE.ERROR)
                        Exit For
                    End If

                    For Each dr As DataRow In dt.Rows
                        ' Rows whose group or reader is not known locally come back as Nothing and
                        ' are skipped.
                        Dim grd = CType(MapGroupReaderData(sXpeID, dr, ht_Groups, ht_Readers, ht_TimeZones), GroupReaderData)
                        If grd IsNot Nothing Then
                            lsRet.Add(grd)
                        End If
                    Next

                Next

            Else
                RaiseLoggedEvent("Could not Get Groups or Readers from the DB", LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            bOK = False
            RaiseLoggedEvent("Error in UpdateGroupsReadersTable: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try

        If bOK AndAlso lsRet IsNot Nothing Then
            Dim colDeleted As List(Of BaseData) = GetDeletedRecords("groups_readers", lsRet, True)
            If colDeleted.Count > 0 Then
                RaiseGroupsReadersRemoved(colDeleted)
            End If
        End If

        If lsRet IsNot Nothing Then RaiseGroupsReadersUpdated(lsRet)

        Return bOK

    End Function

    ''' <summary>
    ''' Rebuilds the weekday intervals of every local timezone by fetching each schedule as a single
    ''' object and splitting its blocks by day. As in UpdateGroupsReadersTable, the first failed
    ''' fetch stops the loop, deletions need full success, and the updated event still gets the
    ''' intervals collected so far.
    ''' </summary>
    Private Function UpdateTimezoneIntervals() As Boolean
        Dim bOK As Boolean = False
        Dim ht_Times As Hashtable = Nothing

        Dim lsRet As New List(Of BaseData)

        Try

            ht_Times = GetTableMappingsIntoHashTable("timezones", "external_id", False)

            If ht_Times IsNot Nothing Then
                bOK = True
                For Each sID As String In ht_Times.Keys

                    Dim sErr As String = ""
                    Dim sXpeID As String = RemoveDMPrefix(sID)
                    Dim by() As Byte = Nothing
                    bOK = GetAPIRawData("schedules/" & sXpeID, 0, 0, "", sErr, by)

                    ' A schedule that fails or has an empty body counts as an error for the whole
                    ' method.
                    If Not bOK OrElse by Is Nothing Then
                        bOK = False
                        RaiseLoggedEvent("Error getting details for schedule " & sXpeID & vbCrLf & sErr, LOG_TYPE.ERROR)
                        Exit For
                    End If

                    Dim sScheduleJSON As String = System.Text.Encoding.UTF8.GetString(by, 0, by.Length)

                    Dim dtT As List(Of BaseData) = MapTimeZoneintervalData(sXpeID, sScheduleJSON, ht_Times)
                    If dtT IsNot Nothing Then
                        lsRet.AddRange(dtT)
                    End If

                Next

            Else
                RaiseLoggedEvent("Could not Get Timezones from the DB", LOG_TYPE.ERROR)
            End If

        Catch ex As Exception
            bOK = False
            RaiseLoggedEvent("Error in UpdateTimezoneIntervals: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try

        If bOK AndAlso lsRet IsNot Nothing Then
            Dim colDeleted As List(Of BaseData) = GetDeletedRecords("timezone_intervals", lsRet, True)
            If colDeleted.Count > 0 Then
                RaiseTimezoneIntervalsRemoved(colDeleted)
            End If
        End If

        If lsRet IsNot Nothing Then RaiseTimezoneIntervalsUpdated(lsRet)

        Return bOK

    End Function

    Private Function BuildAccessEventsFilters() As String


        Dim sFilters As String = ""

        Return sFilters

    End Function


    ''' <summary>
    ''' Does all the work of going to the API, then doing the data mapping to XPE tables and calling the appropriate events
    ''' </summary>
    ''' <param name="sRemoteType"></param>
    ''' <param name="sXPETableName"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="mapDataFunction"></param>
    ''' <param name="mapRelatedDataFunction"></param>
    ''' <param name="updatedFunction"></param>
    ''' <param name="deletedFunction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UpdateGenericTable(ByVal sRemoteType As String,
                                ByVal sXPETableName As String,
                                ByVal sFilter As String,
                                ByVal mapDataFunction As BaseDataDelegateMapData,
                                ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData,
                                ByVal mapDualDataFunction As BaseDataLookupTableTwoResultsDelegateMapData,
                                ByVal updatedFunction As DelegateRecordsUpdated,
                                ByVal deletedFunction As DelegateRecordDeleted,
                                Optional sWhere As String = Nothing,
                                Optional aArgs() As String = Nothing,
                                Optional linkedDataFunction As CreatedRecordsDelegate = Nothing,
                                Optional ByRef iRecordsCollected As Integer = -1) As Boolean

        ' Runs one pull-map-raise cycle. The mapper is chosen in this order: the related mapper,
        ' then the dual mapper, then the plain one. A mapper that returns Nothing drops that row.
        ' Deletions are computed only when a delete callback is given and sWhere is empty. The
        ' updated callback and linkedDataFunction run only when at least one record was mapped.
        Dim bRet As Boolean = True
        Dim colResults As New List(Of BaseData)
        Dim colDeleted As List(Of BaseData) = New List(Of BaseData)
        Dim dbConn As DbConnection = Nothing

        Dim sErr As String = ""
        Dim dt As DataTable = Nothing
        Try
            dt = GetAPIData(sRemoteType, sFilter, sErr)

            If dt IsNot Nothing Then
                ' A connection is opened only for mappers that take one, and only when there are
                ' rows to map.
                If mapRelatedDataFunction IsNot Nothing OrElse mapDualDataFunction IsNot Nothing Then
                    ' We only create a connection if we are going to do the lookups
                    If dt.Rows.Count > 0 Then
                        dbConn = g_dbConn.CreateDbConnection()
                        dbConn.Open()
                    End If
                End If
                ' Counts API rows rather than mapped records, so 40 rows of which 3 map to Nothing
                ' still report 40. If the fetch fails, the caller's value is left unchanged.
                iRecordsCollected = dt.Rows.Count
                For Each dr As DataRow In dt.Rows
                    Dim g As BaseData = Nothing
                    If mapRelatedDataFunction IsNot Nothing Then
                        g = mapRelatedDataFunction.Invoke(dr, dbConn)
                    ElseIf mapDualDataFunction IsNot Nothing Then
                        Dim g2 As BaseData = Nothing
                        mapDualDataFunction.Invoke(dr, dbConn, g, g2)
                        If g2 IsNot Nothing Then colResults.Add(g2)
                    Else
                        g = mapDataFunction.Invoke(dr)
                    End If
                    If g IsNot Nothing Then colResults.Add(g)
                Next
            Else
                ' Nothing from GetAPIData means failure. An empty table is a success with no
                ' records.
                bRet = False
            End If

        Catch ex As Exception
            bRet = False
            RaiseLoggedEvent("Error in UpdateGenericTable: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.ERROR)
        Finally
            If dbConn IsNot Nothing Then
                If dbConn.State = ConnectionState.Open Then
                    dbConn.Close()
                End If
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        If bRet Then
            If deletedFunction IsNot Nothing AndAlso String.IsNullOrEmpty(sWhere) Then
                colDeleted = GetDeletedRecords(sXPETableName, colResults, True)
                If colDeleted.Count > 0 Then
                    deletedFunction.Invoke(colDeleted)
                End If
            End If
            If colResults.Count > 0 Then
                updatedFunction.Invoke(colResults)

                If linkedDataFunction IsNot Nothing Then
                    ' By this point the Finally block has disposed dbConn and set it to Nothing,
                    ' so the linked step always receives Nothing for the connection.
                    bRet = linkedDataFunction.Invoke(dt, dbConn)
                End If
            End If

        End If

        Return bRet

    End Function

#End Region

#Region "MappingFunctions"

    ''' <summary>
    ''' Keyed by the credential format id, which UpdateUsersRelatedData later matches against
    ''' credentialFormatID.
    ''' </summary>
    Private Function MapBadgeType(ByVal c As Object) As BaseData

        Dim item As New BadgeTypeData
        item.external_id = c("id")
        item.name = NullToString(c("name"))
        Return item

    End Function

    Private Function MapGroupData(ByVal c As Object) As BaseData

        Dim item As New GroupData
        item.external_id = c("id")
        item.name = NullToString(c("name"))
        Return item

    End Function

    ''' <summary>
    ''' Reads the access-point object from column 0 and the schedule object from column 1 by
    ''' position, which depends on the property order DeserializeTable kept. The key joins group,
    ''' door and schedule ids, so group 4, door 17, schedule 9 gives "4_17_9". Returns Nothing when
    ''' the group or reader has no local row. A missing timezone still yields a link, with
    ''' timezone_id left unset.
    ''' </summary>
    Private Function MapGroupReaderData(sID As String, drAccessPoint As Object, htGroups As Hashtable, htReaders As Hashtable, htTimeZones As Hashtable) As BaseData

        Dim item As New GroupReaderData
        Dim jsonAccessPoint As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(NullToString(drAccessPoint(0)))
        Dim jsonSchedule As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(NullToString(drAccessPoint(1)))

        Dim sDoorID As String = RemoveDMPrefix(NullToString(jsonAccessPoint("id")))
        Dim sTimeZoneID As String = RemoveDMPrefix(NullToString(jsonSchedule("id")))

        item.external_id = sID & "_" & sDoorID & "_" & sTimeZoneID
        If htGroups.ContainsKey(GetExternalIDPrefix() & sID) Then
            item.group_id = htGroups(GetExternalIDPrefix() & sID)
        Else
            Return Nothing
        End If
        If htReaders.ContainsKey(GetExternalIDPrefix() & sDoorID) Then
            item.reader_id = htReaders(GetExternalIDPrefix() & sDoorID)
        Else
            Return Nothing
        End If

        If htTimeZones.ContainsKey(GetExternalIDPrefix() & sTimeZoneID) Then
            item.timezone_id = htTimeZones(GetExternalIDPrefix() & sTimeZoneID)
        End If

        Return item

    End Function

    ''' <summary>
    ''' Produces every interval of one schedule, visiting the days Monday through Sunday, and stamps
    ''' each one with the local timezone id. A missing "scheduleBlocks" member gives an empty list.
    ''' A schedule with no local mapping gets Nothing from the Hashtable, which converts to timezone
    ''' id 0.
    ''' </summary>
    Private Function MapTimeZoneintervalData(sID As String, sScheduleJSOnString As String, htTimezones As Hashtable) As List(Of BaseData)

        Dim lsRet As New List(Of BaseData)

        Dim jsonSchedule As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(sScheduleJSOnString)
        Dim lTimeZoneID As Integer = htTimezones(GetExternalIDPrefix() & sID)

        If jsonSchedule("scheduleBlocks") IsNot Nothing Then

            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "monday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "tuesday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "wednesday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "thursday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "friday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "saturday", sID))
            lsRet.AddRange(ParseTimezoneInterval(jsonSchedule("scheduleBlocks"), "sunday", sID))

            For Each i As TimezoneIntervalData In lsRet
                i.timezone_id = lTimeZoneID
            Next

        End If

        Return lsRet

    End Function

    ''' <summary>
    ''' Turns each block in one day's array into an interval that has only that weekday flag set.
    ''' The external_id is the schedule id, the day and the block's index, such as "9_monday0" and
    ''' "9_monday1", so reordering the blocks changes their ids. Start "08:30" parses to 8 h 30 min.
    ''' A value that does not parse leaves that time at its default.
    ''' </summary>
    Private Function ParseTimezoneInterval(schedulBlock As Newtonsoft.Json.Linq.JObject, sDay As String, sScheduleID As String) As List(Of BaseData)
        Dim lsRet As New List(Of BaseData)

        If schedulBlock(sDay) IsNot Nothing Then

            Dim lidx As Integer = 0
            For Each dayBlock As Newtonsoft.Json.Linq.JObject In schedulBlock(sDay)

                Dim ti As New TimezoneIntervalData
                ti.external_id = sScheduleID & "_" & sDay & CStr(lidx)

                Select Case sDay
                    Case "monday"
                        ti.monday = True
                    Case "tuesday"
                        ti.tuesday = True
                    Case "wednesday"
                        ti.wednesday = True
                    Case "thursday"
                        ti.thursday = True
                    Case "friday"
                        ti.friday = True
                    Case "saturday"
                        ti.saturday = True
                    Case "sunday"
                        ti.sunday = True
                End Select

                Dim tsStart As New TimeSpan
                If TimeSpan.TryParse(NullToString(dayBlock("start"), ""), tsStart) Then
                    ' The parsed time is added to a fixed calendar day, so only the time of day in
                    ' start_time and end_time carries meaning.
                    ti.start_time = New DateTime(2025, 1, 1).Add(tsStart)
                End If
                Dim tsEnd As New TimeSpan
                If TimeSpan.TryParse(NullToString(dayBlock("end"), ""), tsEnd) Then
                    ti.end_time = New DateTime(2025, 1, 1).Add(tsEnd)
                End If

                lsRet.Add(ti)

                lidx = lidx + 1
            Next

        End If

        Return lsRet

    End Function

    ''' <summary>
    ''' The schedule's site name is kept as the timezone description.
    ''' </summary>
    Private Function MapTimezoneData(ByVal c As Object) As BaseData
        Dim timeZone As New TimezoneData
        timeZone.external_id = c("id")
        timeZone.name = NullToString(c("name"))
        timeZone.description = NullToString(c("siteName"))
        Return timeZone
    End Function

    ''' <summary>
    ''' A site is stored as a zone named after siteName, with an empty description.
    ''' </summary>
    Private Function MapZoneData(ByVal c As Object) As BaseData

        Dim item As New ZoneData
        item.external_id = c("id")
        item.name = NullToString(c("siteName"))
        item.description = ""
        Return item

    End Function

    ''' <summary>
    ''' Resolves the reader with the same external id through a database lookup on each row, getting
    ''' -1 if none is found. That reader is used for both entry and exit.
    ''' </summary>
    Private Function MapDoorData(ByVal c As Object) As BaseData
        Dim door As New DoorData

        Dim sReaderExternalID As String = c("id")
        Dim lReaderID As Integer = g_dbConn.GetIDFromField(GetExternalIDPrefix() & sReaderExternalID, "readers", "external_id", -1)

        door.external_id = c("id")
        door.name = NullToString(c("name"))
        door.external_entry_reader_id = lReaderID
        door.external_exit_reader_id = lReaderID

        Return door

    End Function

    ''' <summary>
    ''' Unlike the other mappers, this one puts the external-id prefix on the stored id itself. The
    ''' "suspended" value is kept in external_data_2 for UpdateUsersRelatedData.
    ''' </summary>
    Private Function MapUserData(ByVal c As Object) As BaseData

        Dim item As New UserData
        item.external_id = GetExternalIDPrefix() & c("id")
        item.first_name = NullToString(c("firstName"))
        item.last_name = NullToString(c("lastName"))
        item.mi = NullToString(c("middleName"))
        item.external_data_2 = NullToString(c("suspended"))

        Return item

    End Function

    ''' <summary>
    ''' The badge number is the card number taken from fieldValues. When that is empty and the
    ''' credential has a format, the encoded credential is used instead. sInvalid is the suspension
    ''' text worked out per user, or empty.
    ''' </summary>
    Private Function MapBadgeData(ByVal c As Object, sInvalid As String) As BaseData
        Dim badge As New BadgeData
        badge.external_id = c("id")
        badge.badge_no = NullToString(c("card_number"))
        If String.IsNullOrEmpty(badge.badge_no) AndAlso Not String.IsNullOrEmpty(NullToString(c("credentialFormatID"))) Then
            badge.badge_no = NullToString(c("encodedCredential"))
        End If
        badge.facility_code = NullToString(c("facility_code"))
        badge.invalid = sInvalid
        Return badge
    End Function

    Private Function MapReaderData(ByVal c As Object) As BaseData
        Dim reader As New ReaderData
        reader.external_id = c("id")
        reader.name = NullToString(c("name"))
        Return reader
    End Function

    ''' <summary>
    ''' Re-parses the nested JSON columns that DeserializeTable stored as text. Each section is
    ''' applied only if it parsed to an object. Local ids are resolved by the prefixed remote id,
    ''' with -1 when no row matches. Entry counts as granted only for the one security action id
    ''' tested below, and only when its exception flag is false.
    ''' </summary>
    Private Function MapActivityData(ByVal c As Object) As BaseData

        Dim activity As New BadgeActivityData
        activity.external_id = c("uuid")
        activity.timestamp = NullToDate(c("occurred"))

        Dim actor As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("actor")))
        Dim event_data As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("eventData")))
        Dim security As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("securityAction")))
        Dim event_object As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("eventObject")))
        Dim site As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("site")))

        If actor IsNot Nothing Then
            activity.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(actor("id")), "users", "external_id", -1)
            activity.user_name = actor("name")
        End If
        If event_data IsNot Nothing Then
            activity.badge_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(event_data("credentialObjectId")), "badges", "external_id", -1)
            activity.badge_no = g_dbConn.GetFieldFromID(activity.badge_id, "badges", "badge_no")
        End If
        If security IsNot Nothing Then
            Dim iSecCode As Integer = security("securityActionId")
            Dim bException As Boolean = security("exception")
            activity.entry_granted = (iSecCode = 2004 AndAlso bException = False)
            activity.notes = security("action")
        End If
        If event_object IsNot Nothing Then
            activity.door_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(event_object("id")), "doors", "external_id", -1)
        End If
        If site IsNot Nothing Then
            activity.zone_end_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(site("id")), "zones", "external_id", -1)
            activity.zone_end_name = site("siteName")
            activity.zone_start_id = -1
        End If

        Return activity

    End Function

    ''' <summary>
    ''' Keyed by the prefixed actor id, so every event for the same user carries the same
    ''' external_id. Events without an actor id return Nothing and are dropped by
    ''' UpdateGenericTable.
    ''' </summary>
    Private Function MapUserLastZoneData(ByVal c As Object) As BaseData

        Dim item As New UserLastZoneData
        Dim site As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("site")))
        Dim actor As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(NullToString(c("actor")))

        If actor IsNot Nothing AndAlso actor.ContainsKey("id") Then
            item.external_id = GetExternalIDPrefix() & NullToString(actor("id"))
        Else
            Return Nothing
        End If

        If site IsNot Nothing Then
            item.current_zone_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & NullToString(site("id")), "zones", "external_id", -1)
            item.current_zone_timestamp = NullToDate(c("occurred"))
        End If

        Return item

    End Function

#End Region

#Region "Ingress Events"

    ''' <summary>
    ''' Works late-bound on the ExpandoObject built by ExpandoObjectHelper, whose top level holds a
    ''' single member named after the root element, and whose leaf values are trimmed strings. Only
    ''' ACCESS_POINT events are mapped. Ids that are missing stay -1 and are looked up as the prefix
    ''' followed by -1. Any exception, including a non-numeric id, returns Nothing and the event is
    ''' dropped.
    ''' </summary>
    Public Function MapActivityXML(ByVal xmlContent As Object) As ActivityData

        Dim activity As New BadgeActivityData

        Dim l_SiteID As Integer = -1
        Dim l_UserID As Integer = -1
        Dim l_DoorID As Integer = -1
        Dim l_BadgeID As Integer = -1

        Try

            Dim obj As Object = xmlContent.root

            If Not obj.objectType = "ACCESS_POINT" Then Return Nothing

            activity.external_id = obj.uuid

            Dim sTime As String = obj.occurred
            activity.timestamp = CDate(sTime)
            activity.timestamp = activity.timestamp.ToUniversalTime()
            ' The value is turned into UTC and then its kind is set to Unspecified, keeping the
            ' UTC ticks.
            activity.timestamp = New DateTime(activity.timestamp.Ticks, DateTimeKind.Unspecified)

            If PropertyExists(obj, "site") Then
                l_SiteID = obj.site.id
            End If

            If PropertyExists(obj, "actor") Then
                If PropertyExists(obj.actor, "id") Then l_UserID = obj.actor.id
                If PropertyExists(obj.actor, "name") Then
                    activity.user_name = obj.actor.name
                Else
                    activity.user_name = "Unknown User"
                End If
            End If

            If PropertyExists(obj, "eventData") Then
                If PropertyExists(obj.eventData, "credentialObjectId") Then l_BadgeID = obj.eventData.credentialObjectId
            End If

            If PropertyExists(obj, "eventObject") Then
                l_DoorID = obj.eventObject.id
            End If

            If PropertyExists(obj, "securityAction") Then
                ' Granted means this one security action id with no exception flag set, matching
                ' the rule MapActivityData uses for pulled events.
                activity.entry_granted = (obj.securityAction.securityActionId = 2004)
                activity.notes = obj.securityAction.action
                If PropertyExists(obj.securityAction, "exception") Then
                    If obj.securityAction.exception = True Then
                        activity.entry_granted = False
                    End If
                End If
            End If

            activity.user_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & l_UserID, "users", "external_id")
            activity.door_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & l_DoorID, "doors", "external_id")
            activity.badge_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & l_BadgeID, "badges", "external_id")

            If activity.badge_id <> -1 Then
                activity.badge_no = g_dbConn.GetFieldFromID(activity.badge_id, "badges", "badge_no")
            End If

            activity.zone_end_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & l_SiteID, "zones", "external_id")
            activity.zone_start_id = -1

        Catch ex As Exception
            Return Nothing
        End Try

        Return activity
    End Function

    ''' <summary>
    ''' Builds the "occurred greater than" filter from the watermark, or returns an empty filter
    ''' when there is no watermark yet.
    ''' </summary>
    Private Function GetFilterForAccessEvents() As String


        Dim sFilter As String
        If String.IsNullOrEmpty(m_sLastActivityUpdate) Then
            sFilter = ""
        Else
            sFilter = "occurred__gt:" & m_sLastActivityUpdate
        End If

        Return sFilter

    End Function

    ''' <summary>
    ''' Sets the watermark to the current UTC time minus 5 seconds and reports it for storage. If
    ''' the update finished at 10:00:07 UTC, the next pull asks for events after 10:00:02, so events
    ''' in that overlap can come back a second time.
    ''' </summary>
    Private Sub SetLastUpdateTime()
        Dim sNewTime As String
        Dim dt As DateTime = DateTime.UtcNow
        dt = dt.AddSeconds(-5)
        sNewTime = dt.ToString("yyyy-MM-ddTHH:mm:ssZ")
        m_sLastActivityUpdate = sNewTime
        RaiseTableStateChangedFromDataManager("last_activity_update", m_sLastActivityUpdate)
    End Sub

    ''' <summary>
    ''' Returns True only for an ExpandoObject that has the member. Leaf values are strings, so
    ''' checking a member under a leaf returns False.
    ''' </summary>
    Private Function PropertyExists(obj As Object, ByVal sPropName As String) As Boolean
        Dim bRet As Boolean = False
        If TypeOf obj Is System.Dynamic.ExpandoObject Then
            If CType(obj, IDictionary(Of String, Object)).ContainsKey(sPropName) Then

                bRet = True

            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Called by the listener for each POST. The request message text is loaded as XML, turned into
    ''' an ExpandoObject, and mapped once. The result becomes an added activity when activities come
    ''' from this data manager, and otherwise an occupancy update if occupancy is pulled. The two
    ''' branches never both fire. Invalid XML throws out of this handler before anything is raised
    ''' or logged.
    ''' </summary>
    Public Sub ReceivePostData(ByVal content As String)

        ' Convert the string into a byte array.
        Dim sContent As String = content
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sContent)

        Dim lsParentList As New List(Of String)
        Dim expando As New System.Dynamic.ExpandoObject
        Using ms As New System.IO.MemoryStream(byteArray)
            Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(ms)

            BrivoDataManager.ExpandoObjectHelper.Parse(expando, doc.Root, lsParentList)

        End Using

        If m_bActivitiesFromDM Then
            Dim activity As BadgeActivityData = MapActivityXML(expando)
            If activity IsNot Nothing Then
                Dim lst1 As New List(Of BaseData)
                lst1.Add(activity)
                RaiseActivitiesAdded(lst1)
            End If
        End If

        If m_bPullOccupancy And Not m_bActivitiesFromDM Then
            Dim activity As BadgeActivityData = MapActivityXML(expando)
            If activity IsNot Nothing Then
                Dim lst1 As New List(Of BaseData)
                lst1.Add(New UserLastZoneData(activity))
                RaiseUsersLastZoneUpdated(lst1)
            End If
        End If

        RaiseLoggedEvent("Brivo Event Raw Data: " & content, LOG_TYPE.VERBOSE)
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly, because it does nothing once the listener is Nothing.
    ''' </summary>
    Private Sub StopWebService()

        If m_SimpleWebService IsNot Nothing Then

            m_SimpleWebService.StopHost()
            m_SimpleWebService = Nothing

        End If

    End Sub

    ''' <summary>
    ''' The handler is wired before the host starts, so the first post cannot be missed. A port that
    ''' does not parse throws before any host is started. The HTTPS path calls the three-argument
    ''' StartHost with -1 in the second position.
    ''' </summary>
    Private Sub StartWebService()

        m_SimpleWebService = New cBrivoPOSTHandler
        AddHandler m_SimpleWebService.PostDataReceived, AddressOf ReceivePostData

        Dim iPort As Integer = -1

        If Not Integer.TryParse(m_sEventServerPort, iPort) Then
            Throw New Exception("Invalid Server Port")
        End If

        If m_bEventServerHTTPS Then
            m_SimpleWebService.StartHost(Of IBrivoPOSTInterface)(m_sEventServerRoute, -1, iPort)
        Else
            m_SimpleWebService.StartHost(Of IBrivoPOSTInterface)(m_sEventServerRoute, iPort)
        End If

    End Sub

    ''' <summary>
    ''' Always stops any running listener before starting a new one. Any exception, such as a bad
    ''' port, becomes False with its message in sErr.
    ''' </summary>
    Public Function CreateEventServer(ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Try
            StopWebService()
            StartWebService()
            bRet = True
        Catch ex As Exception
            sErr = ex.Message
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Deletes every subscription whose name contains EVENT_SERVER_NAME_DEFAULT,
    ''' case-insensitively. The result of each DELETE is not checked, so the method returns True
    ''' whenever the list itself could be read.
    ''' </summary>
    Public Function RemoveEventSubscriptions(ByRef sErr As String) As Boolean

        Dim dt As DataTable = GetAPIData("event-subscriptions", "", sErr)

        If dt Is Nothing Then
            RaiseLoggedEvent("Error Getting Event Subscriptions List :" & sErr, Logging.LOG_TYPE.ERROR)
            sErr = "Error Getting Event Subscriptions List :" & sErr
            Return False
        Else

            Dim sRet As String = ""
            Dim sCheckName As String = m_sEventServerExternalName & m_sEventServerRoute

            For Each dr As DataRow In dt.Rows
                Dim sName As String = NullToString(dr("name"), "")
                If sName.ToLower.Contains(EVENT_SERVER_NAME_DEFAULT.ToLower()) Then
                    Dim sUri As String = "event-subscriptions" & "/" & NullToInteger(dr("id"), -1)
                    Dim bOK As Boolean = RunApiRESTCommand(sUri, RestSharp.Method.DELETE, "", sRet, sErr)
                End If

            Next

            Return True

        End If

    End Function


    ''' <summary>
    ''' Order matters here. The listener must be up before subscriptions point at it. A full
    ''' authentication runs only if no access token has been obtained yet. If the listener fails,
    ''' subscriptions are left untouched and the enabled flag keeps its earlier value.
    ''' </summary>
    Public Overrides Sub StartWatchingTables()
        MyBase.StartWatchingTables()

        Dim sErr As String = ""
        Dim bRet As Boolean = CreateEventServer(sErr)

        If Not bRet Then
            RaiseLoggedEvent("Error Creating Event Server for Watching Tables", LOG_TYPE.ERROR)
            Return
        End If

        If String.IsNullOrEmpty(m_sAccessToken) Then
            GetStatus(sErr)
        End If

        bRet = CreateEventSubscriptions(sErr)
        m_bEventServerEnabled = bRet

    End Sub

    ''' <summary>
    ''' Deletes the old subscriptions and then creates new ones. With no configured sites it creates
    ''' a single subscription using an AUDIT criterion. Otherwise it creates one subscription per
    ''' site with a SITE criterion, so sites "5,7" give two POSTs named with " Site:5" and "
    ''' Site:7". lId is never changed from -1, so the POST branches are the ones that run. The
    ''' result reflects only the last request made.
    ''' </summary>
    Public Function CreateEventSubscriptions(ByRef sErr As String) As Boolean

        Dim sNewURL As String = m_sEventServerExternalName & m_sEventServerRoute
        Dim sUri As String = "event-subscriptions"

        Dim bOK As Boolean
        Dim lId As Integer = -1
        bOK = RemoveEventSubscriptions(sErr)

        If Not bOK Then
            RaiseLoggedEvent("Error Removing Old Event Subscriptions: " & sErr, Logging.LOG_TYPE.ERROR)
            Return False
        End If

        If lsSites.Count = 0 Then

            Dim jsonSub As New Newtonsoft.Json.Linq.JObject
            Dim jsonArray As New Newtonsoft.Json.Linq.JArray
            Dim jsonCriteria As New Newtonsoft.Json.Linq.JObject
            jsonCriteria.Add("criteriaType", "AUDIT")
            jsonCriteria.Add("criteriaOperationType", "EQ")
            jsonCriteria.Add("criteriaValue", "0")
            jsonArray.Add(jsonCriteria)
            ' Includes the EVENT_SERVER_NAME_DEFAULT text in the name, so CheckEventSubscriptions
            ' and RemoveEventSubscriptions can find this subscription.
            jsonSub.Add("name", m_sEventServerName & " Site: All Sites For XPressEntry")
            jsonSub.Add("url", sNewURL)
            jsonSub.Add("errorEmail", m_sEventServerErrorEmails)
            jsonSub.Add("criteria", jsonArray)

            Dim sRet As String = ""
            If lId <> -1 Then ' Update existing 
                sUri = "event-subscriptions/" & lId
                bOK = RunApiRESTCommand(sUri, RestSharp.Method.PUT, jsonSub.ToString, sRet, sErr)
                If bOK Then
                    RaiseLoggedEvent("Event Subscription Updated: " & jsonSub.ToString, Logging.LOG_TYPE.INFORMATION)
                    RaiseLoggedEvent("Event Subscription Ret: " & sRet, Logging.LOG_TYPE.VERBOSE)
                Else
                    RaiseLoggedEvent("Error updating event subscription:" & jsonSub.ToString & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
                End If
            Else
                sUri = "event-subscriptions"
                bOK = RunApiRESTCommand(sUri, RestSharp.Method.POST, jsonSub.ToString, sRet, sErr)
                If bOK Then
                    RaiseLoggedEvent("Event Subscription Created: " & jsonSub.ToString, Logging.LOG_TYPE.INFORMATION)
                    RaiseLoggedEvent("Event Subscription Ret: " & sRet, Logging.LOG_TYPE.VERBOSE)
                Else
                    RaiseLoggedEvent("Error creating event subscription:" & jsonSub.ToString & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
                End If
            End If

        Else

            For Each sSite As String In lsSites

                Dim jsonSub As New Newtonsoft.Json.Linq.JObject
                Dim jsonArray As New Newtonsoft.Json.Linq.JArray
                Dim jsonCriteria As New Newtonsoft.Json.Linq.JObject
                jsonCriteria.Add("criteriaType", "SITE")
                jsonCriteria.Add("criteriaOperationType", "EQ")
                ' The site value is sent as a number. A site entry that CLng cannot convert throws
                ' out of this method, and no later sites are registered.
                jsonCriteria.Add("criteriaValue", CLng(sSite))
                jsonArray.Add(jsonCriteria)
                jsonSub.Add("name", m_sEventServerName & " Site:" & sSite)
                jsonSub.Add("url", sNewURL)
                jsonSub.Add("errorEmail", m_sEventServerErrorEmails)
                jsonSub.Add("criteria", jsonArray)

                Dim sRet As String = ""
                If lId <> -1 Then ' Update existing 
                    sUri = "event-subscriptions/" & lId
                    bOK = RunApiRESTCommand(sUri, RestSharp.Method.PUT, jsonSub.ToString, sRet, sErr)
                    If bOK Then
                        RaiseLoggedEvent("Event Subscription Updated: " & jsonSub.ToString, Logging.LOG_TYPE.INFORMATION)
                        RaiseLoggedEvent("Event Subscription Ret: " & sRet, Logging.LOG_TYPE.VERBOSE)
                    Else
                        RaiseLoggedEvent("Error updating event subscription:" & jsonSub.ToString & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
                    End If
                Else
                    sUri = "event-subscriptions"
                    bOK = RunApiRESTCommand(sUri, RestSharp.Method.POST, jsonSub.ToString, sRet, sErr)
                    If bOK Then
                        RaiseLoggedEvent("Event Subscription Created: " & jsonSub.ToString, Logging.LOG_TYPE.INFORMATION)
                        RaiseLoggedEvent("Event Subscription Ret: " & sRet, Logging.LOG_TYPE.VERBOSE)
                    Else
                        RaiseLoggedEvent("Error creating event subscription:" & jsonSub.ToString & vbCrLf & sErr, Logging.LOG_TYPE.ERROR)
                    End If
                End If
            Next
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Removes the remote subscriptions before stopping the listener and ignores any error from the
    ''' removal.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()

        MyBase.StopWatchingTables()

        Dim sErr As String = ""
        RemoveEventSubscriptions(sErr)

        StopWebService()

    End Sub

    ''' <summary>
    ''' Returns True when push events are not enabled. Otherwise returns True only if a subscription
    ''' whose name contains EVENT_SERVER_NAME_DEFAULT still exists. If the subscription list cannot
    ''' be fetched, dt is Nothing and the loop throws to the caller.
    ''' </summary>
    Private Function CheckEventSubscriptions()

        If Not m_bEventServerEnabled Then Return True

        Dim dt As DataTable = GetAPIData("event-subscriptions", "", "")
        Dim bFound As Boolean = False

        For Each dr As DataRow In dt.Rows
            Dim sName As String = NullToString(dr("name"), "")
            If sName.ToLower.Contains(EVENT_SERVER_NAME_DEFAULT.ToLower) Then
                bFound = True
                Exit For
            End If
        Next

        Return bFound

    End Function

#End Region

#Region "Nested Classes"

    ''' <summary>
    ''' Adds a bearer Authorization header and an api-key header, each only if the request has no
    ''' parameter with that name, compared case-insensitively. The token is fixed when the object is
    ''' created, which is why callers build a new one for every request.
    ''' </summary>
    Private Class BrivoAPIAuthenicator
        Implements RestSharp.Authenticators.IAuthenticator

        Private sAuthToken As String = ""
        Private sAPIKey As String = ""

        Public Sub New(ByVal sToken As String, ByVal sKey As String)
            sAuthToken = "Bearer " & sToken
            sAPIKey = sKey
        End Sub

        Public Sub Authenticate(ByVal client As RestSharp.IRestClient, ByVal request As RestSharp.IRestRequest) Implements RestSharp.Authenticators.IAuthenticator.Authenticate
            Dim bHasAuth As Boolean = False
            Dim bHasKey As Boolean = False

            For Each param As RestSharp.Parameter In request.Parameters
                If param.Name.Equals("Authorization", StringComparison.OrdinalIgnoreCase) Then
                    bHasAuth = True
                End If
            Next
            If Not bHasAuth Then
                request.AddParameter("Authorization", sAuthToken, RestSharp.ParameterType.HttpHeader)
            End If

            For Each param As RestSharp.Parameter In request.Parameters
                If param.Name.Equals("api-key", StringComparison.OrdinalIgnoreCase) Then
                    bHasKey = True
                End If
            Next
            If Not bHasKey Then
                request.AddParameter("api-key", sAPIKey, RestSharp.ParameterType.HttpHeader)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Converts an XElement tree into nested ExpandoObjects. A leaf element becomes a trimmed
    ''' string member, and attributes become string members of their element's object. Children are
    ''' sorted by local name. List mode starts only when the alphabetically first child name
    ''' repeats, or a child is named in knownLists. Recursive calls pass Nothing, so knownLists
    ''' affects only the top level.
    ''' </summary>
    Public Class ExpandoObjectHelper

        Private m_KnownLists As List(Of String)

        Public Shared Sub Parse(ByRef parent As Object, ByVal node As XElement, Optional ByVal knownLists As List(Of String) = Nothing)
            If knownLists IsNot Nothing Then
                knownLists = knownLists
            End If

            Dim sortedElements As New List(Of XElement)
            For Each child As XElement In node.Elements()
                sortedElements.Add(child)
            Next
            sortedElements.Sort(Function(x As XElement, y As XElement)
                                    Return String.CompareOrdinal(x.Name.LocalName, y.Name.LocalName)
                                End Function)
            Dim elements As IEnumerable(Of XElement) = sortedElements

            If node.HasElements Then
                Dim firstGroup As New List(Of XElement)
                ' Only the first sorted name is counted. For <n><a/><b>1</b><b>2</b></n>, "a"
                ' occurs once, so b is parsed as a plain member and the later value "2" overwrites
                ' "1".
                For Each child As XElement In node.Elements(sortedElements(0).Name.LocalName)
                    firstGroup.Add(child)
                Next
                Dim iCount As Integer = firstGroup.Count
                Dim bKnownList As Boolean = False

                If knownLists IsNot Nothing AndAlso knownLists.Count > 0 Then
                    For Each child As XElement In node.Elements()
                        If knownLists.Contains(child.Name.LocalName) Then
                            bKnownList = True
                            Exit For
                        End If
                    Next
                End If

                ' In list mode, child elements that have children of their own, and known-list
                ' names, go into a list stored under their name. The list is restarted each time
                ' the name changes, which works because the elements are sorted. Repeated leaves
                ' are still written straight into the item, so only the last value survives.
                If iCount > 1 Or bKnownList Then
                    Dim item As New System.Dynamic.ExpandoObject
                    Dim list As List(Of System.Dynamic.ExpandoObject) = Nothing
                    Dim elementName As String = String.Empty

                    For Each element As XElement In elements
                        If element.Name.LocalName <> elementName Then
                            list = New List(Of System.Dynamic.ExpandoObject)
                            elementName = element.Name.LocalName
                        End If

                        If element.HasElements Or (knownLists IsNot Nothing AndAlso knownLists.Contains(element.Name.LocalName)) Then
                            Parse(list, element, Nothing)
                            AddProperty(item, element.Name.LocalName, list)
                        Else
                            Parse(item, element, Nothing)
                        End If
                    Next

                    For Each attribute As XAttribute In node.Attributes()
                        AddProperty(item, attribute.Name.ToString(), attribute.Value.Trim())
                    Next

                    ' Member names use Name.ToString(), which includes a namespace in braces when
                    ' the element has one. Grouping, however, uses LocalName.
                    AddProperty(parent, node.Name.ToString(), item)
                Else
                    Dim item As New System.Dynamic.ExpandoObject

                    For Each attribute As XAttribute In node.Attributes()
                        AddProperty(item, attribute.Name.ToString(), attribute.Value.Trim())
                    Next

                    For Each element As XElement In elements
                        Parse(item, element, Nothing)
                    Next

                    AddProperty(parent, node.Name.ToString(), item)
                End If
            Else
                AddProperty(parent, node.Name.ToString(), node.Value.Trim())
            End If
        End Sub

        ''' <summary>
        ''' Adding to a list parent appends the value and ignores the name. Adding to a dictionary
        ''' parent sets the member, replacing any earlier value with the same name.
        ''' </summary>
        Private Shared Sub AddProperty(ByRef parent As Object, ByVal name As String, ByVal value As Object)
            If TypeOf parent Is List(Of System.Dynamic.ExpandoObject) Then
                parent.Add(value)
            Else
                CType(parent, IDictionary(Of String, Object))(name) = value
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One shared instance serves every request, and it accepts messages sent to any address.
    ''' </summary>
    <ServiceBehavior(AddressFilterMode:=AddressFilterMode.Any, InstanceContextMode:=InstanceContextMode.Single)>
    Private Class cBrivoPOSTHandler
        Inherits cSimpleWebService
        Implements IBrivoPOSTInterface

        Public Event PostDataReceived(ByVal sXML As String)

        ''' <summary>
        ''' The content argument is not used. The whole request message text is raised instead, and
        ''' ReceivePostData loads it as XML. Empty messages are not raised.
        ''' </summary>
        Public Sub PostSimpleData(ByVal content As String) Implements IBrivoPOSTInterface.PostSimpleData
            Dim sContent As String = OperationContext.Current.RequestContext.RequestMessage.ToString()
            If Not String.IsNullOrEmpty(sContent) Then
                RaiseEvent PostDataReceived(sContent)
            End If
        End Sub

        ''' <summary>
        ''' Hides the base member and forwards to it, so the interface member is implemented by the
        ''' base behaviour.
        ''' </summary>
        Public Shadows Function FavIcon() As System.IO.Stream Implements IBrivoPOSTInterface.FavIcon
            Return MyBase.FavIcon()
        End Function

    End Class

#End Region

End Class
