' Keeps a local access-control database in step with a remote REST access-control API, and pushes
' local door activity back to that API. GetStatus reads the API root and fills m_APIDictionary
' with the feature URLs. Every later download and post builds on that dictionary, so a status
' check must succeed first. Table updates page through each list by following "next" links and map
' each JSON item to a model object whose external id comes from GetExternalIDPrefix. They raise
' update events, then raise removal events for whatever GetDeletedRecords returns for the mapped
' list. Activity and occupancy polling instead walk change and event feeds from a stored "next"
' URL, which is persisted after every page. AddActivity posts an event and a cardholder location
' update built from local door, zone and user rows.
Imports System.Data.Common
Imports System.Text
Imports System.Windows.Forms
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Models.modXPEModelDataTypes
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Ralvaria.Utilities

''' <summary>
''' Results leave this class through the inherited Raise... events. Local ids come back in through
''' GetTableMappingsIntoHashTable maps keyed by external id and through g_dbConn queries, so the
''' order in which lists are raised decides which ids a later list can resolve.
''' </summary>
Public Class GallagherDataManager
    Inherits cBaseDataManager
    Private m_sFullImportName As String = "DEFAULT"
    Private m_sPartialImportName As String = ""
    Private m_sActivityImportName As String = ""

    Private m_sServerHost As String = "localhost"
    Private m_iPort As Integer = "8904"
    Private m_sAPIKey As String = ""
    Private m_iPaginationSize As Integer = "1000"
    Private m_sPhotoFieldName As String = ""
    Private m_sCompanyFieldName As String = ""
    ''' <summary>
    ''' Resume cursors for the change feed and the event feed. An empty value makes the poller seed
    ''' it from the feed's first "next" link. Otherwise polling continues from the stored URL, and
    ''' each new value is reported through RaiseTableStateChangedFromDataManager so the following
    ''' run starts where this one stopped.
    ''' </summary>
    Private m_sEventChangeURL As String = ""
    Private m_sEventOccupancyURL As String = ""

    ''' <summary>
    ''' m_bEnableVerboseDMLogs decides whether mapping errors carry the raw JSON; m_bVerboseApiData
    ''' logs every query URL and response body. The send-event and occupancy flags decide which of
    ''' the two posts AddActivity makes.
    ''' </summary>
    Private m_bEnableVerboseDMLogs As Boolean = False
    Private m_bEnableSendEvent As Boolean = True
    Private m_bEnableOccupancyUpdate As Boolean = True
    Private m_bVerboseApiData As Boolean = False
    ''' <summary>
    ''' Maps a remote personal data field name (key) to a local field name (value). It stays Nothing
    ''' unless the settings hold a Hashtable under customFields.
    ''' </summary>
    Private m_htCustomUserFields As Hashtable = Nothing
    ''' <summary>
    ''' Column handed to GetTableMappingsIntoHashTable so that the lookup maps built below are keyed
    ''' by external id.
    ''' </summary>
    Private m_sExternalIDField As String = "external_id"
    ''' <summary>
    ''' Sent as the priority of every event AddActivity posts.
    ''' </summary>
    Private Const PRIORITY_ALARM_VALUE = 1

    ''' <summary>
    ''' Route table keyed by feature name. Every key starts as an empty string, and
    ''' FillURLDictionary overwrites the ones it finds in the API root. In VB an empty string
    ''' compares equal to Nothing, so the "= Nothing" checks in the Update methods treat a route
    ''' that was never filled as unknown and return False with an error text.
    ''' </summary>
    Private m_APIDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"accessGroups", ""},
        {"accessZones", ""},
        {"cardholders", ""},
        {"doors", ""},
        {"cardTypes", ""},
        {"personalDataFields", ""},
        {"events", ""},
        {"schedules", ""},
        {"cardholder_changes", ""},
        {"personal_data_fields", ""}
    }

    Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.GALLAGHER
    End Function

    ''' <summary>
    ''' The base class stores the hashtable first; then each known key overrides the matching field,
    ''' and keys that are absent leave the current value in place.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        ' Assignments rely on implicit conversion: a "port" value of "8904" becomes the Integer
        ' 8904, while a non-numeric string raises InvalidCastException out of SetSettings.
        If ht.ContainsKey("hostname") Then m_sServerHost = ht("hostname")
        If ht.ContainsKey("port") Then m_iPort = ht("port")
        If ht.ContainsKey("apiKey") Then m_sAPIKey = ht("apiKey")
        If ht.ContainsKey("paginationSize") Then m_iPaginationSize = ht("paginationSize")
        If ht.ContainsKey("photoFieldName") Then m_sPhotoFieldName = ht("photoFieldName")
        If ht.ContainsKey("companyFieldName") Then m_sCompanyFieldName = ht("companyFieldName")
        If ht.ContainsKey("eventChangeURL") Then m_sEventChangeURL = ht("eventChangeURL")
        If ht.ContainsKey("eventOccupancyURL") Then m_sEventOccupancyURL = ht("eventOccupancyURL")
        If ht.ContainsKey("debugLogging") Then m_bEnableVerboseDMLogs = ht("debugLogging")
        If ht.ContainsKey("chkSendEvent") Then m_bEnableSendEvent = ht("chkSendEvent")
        If ht.ContainsKey("chkUpdateLocation") Then m_bEnableOccupancyUpdate = ht("chkUpdateLocation")
        If ht.ContainsKey("verboseApiData") Then m_bVerboseApiData = ht("verboseApiData")

        ' A customFields value that is not a Hashtable is ignored, leaving m_htCustomUserFields as
        ' it was.
        If ht.ContainsKey("customFields") Then
            If TypeOf ht("customFields") Is Hashtable Then
                m_htCustomUserFields = ht("customFields")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The form gets the base class's settings table and the shared database connection, and its
    ''' dialog result is returned unchanged.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult
        Dim frm As New frmGallagherDataManager
        Return frm.ShowGallagherDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Runs one pass over the event feed. It reports True even when GetEventsOccupancy returns
    ''' False, so failures show up only in the log.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(sender As Object) As Boolean
        RaiseLoggedEvent("Occupancy Update Begin:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)

        'Events Occupancy  API and Event Message Processing
        GetEventsOccupancy()


        RaiseLoggedEvent("Occupancy Update Finish:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Return True
    End Function

    ''' <summary>
    ''' Runs one pass over the cardholder change feed, and like UpdateOccupancy it reports True
    ''' whatever the pass did.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        RaiseLoggedEvent("Activity Update Begin:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        'Events Change API and Data Processing
        UpdateChangedCardholderEvents()

        RaiseLoggedEvent("Activity Update Finish:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Return True
    End Function

    ''' <summary>
    ''' Same sequence as UpdateTables without the cardholder download. A failed GetStatus stops the
    ''' run before any route is used, and sErr then carries the error text.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        RaiseLoggedEvent("Partial Table Update Begin:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Dim sErr As String = ""

        'Check status
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Partial Table Update Finish With Error:  " + Now.ToLongTimeString() + ": " + sErr, Logging.LOG_TYPE.DEBUG)
            Return False
        End If

        ' After the status check, the steps run in sequence regardless of each one's result. Badge
        ' types and zones come first so that their rows exist before anything resolves them.
        UpdateBadgeTypes(sErr)

        'Update Zones
        UpdateZones(sErr)

        ' Zone map, keyed by external id, loaded after UpdateZones has raised its events. Groups
        ' and doors need it to turn remote zone ids into local zone ids.
        Dim htZones As Hashtable = GetTableMappingsIntoHashTable(LISTS.zones.ToString)
        'Update Groups and their zones
        UpdateGroupsAndGroupsZones(htZones, sErr, False)

        'Update Doors
        UpdateDoors(htZones, sErr, False)

        RaiseLoggedEvent("Partial Table Update Finish:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Return True
    End Function

    ''' <summary>
    ''' Full refresh. It checks status so the route dictionary is filled, then updates badge types,
    ''' zones, groups with their zones, doors, and finally cardholders with their badges and group
    ''' memberships.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent("Full Table Update Begin:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Dim sErr As String = ""

        'Check status
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Full Table Update Finish With Error:  " + Now.ToLongTimeString() + ": " + sErr, Logging.LOG_TYPE.DEBUG)
            Return False
        End If

        UpdateBadgeTypes(sErr)

        'Update Zones
        UpdateZones(sErr)

        Dim htZones As Hashtable = GetTableMappingsIntoHashTable(LISTS.zones.ToString)
        'Update Groups and their zones
        UpdateGroupsAndGroupsZones(htZones, sErr, False)

        ' Users, badges and memberships run last because UpdateUsersBadgesGroupsUsers loads the
        ' group and badge type maps from the database itself. Those maps only contain rows raised
        ' by the earlier steps.
        Dim htGroups As Hashtable = GetTableMappingsIntoHashTable(LISTS.groups.ToString)
        'Update Doors
        UpdateDoors(htZones, sErr, False)

        'Update Users, Badges and Group Users
        UpdateUsersBadgesGroupsUsers(sErr, False)

        RaiseLoggedEvent("Full Table Update Finish:  " + Now.ToLongTimeString(), Logging.LOG_TYPE.DEBUG)
        Return True
    End Function

    ''' <summary>
    ''' Refreshes one list on demand. No status check runs here, so m_APIDictionary must already
    ''' hold routes from an earlier GetStatus. Otherwise the chosen Update method returns False with
    ''' an "Unknown URL" error.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        'The fewer tables behind the data the better.  This way inserts and updates are done as fast as possible due to fewer checks needing to be made.

        Dim bReturn As Boolean = False
        Select Case listName
            Case LISTS.badge_types
                bReturn = UpdateBadgeTypes(sErr)
            Case LISTS.BADGES
                bReturn = UpdateBadgesSingleTable(sErr, bPartial)
            Case LISTS.zones
                bReturn = UpdateZones(sErr)
            Case LISTS.groups
                ' groups and groups_zones share one method, which raises both lists; the zone map
                ' is read fresh from the database each time.
                Dim htZones As Hashtable = GetTableMappingsIntoHashTable(LISTS.zones.ToString)
                bReturn = UpdateGroupsAndGroupsZones(htZones, sErr, bPartial)
            Case LISTS.groups_zones
                Dim htZones As Hashtable = GetTableMappingsIntoHashTable(LISTS.zones.ToString)
                bReturn = UpdateGroupsAndGroupsZones(htZones, sErr, bPartial)
            Case LISTS.doors
                Dim htZones As Hashtable = GetTableMappingsIntoHashTable(LISTS.zones.ToString)
                bReturn = UpdateDoors(htZones, sErr, bPartial)
            ' timezones and timezone_intervals likewise share one method that raises both lists.
            Case LISTS.timezones
                bReturn = UpdateTimeZonesAndIntervals(sErr)
            Case LISTS.timezone_intervals
                bReturn = UpdateTimeZonesAndIntervals(sErr)

            ' Lists without a single-table path return False, with the list name put into sErr.
            Case Else
                bReturn = False
                sErr = "Single Table Update not supported for " + listName.ToString()
        End Select

        Return bReturn
    End Function

    ''' <summary>
    ''' Verifies the connection and API key are valid
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        ' On success the route call writes the API's version text into sErr, so callers see a
        ' version string rather than an error. Exceptions from parsing or routing are appended to
        ' sErr and turn into False.
        Dim bReturn As Boolean = False
        Try
            bReturn = GetGallagherApiRoutes("", sErr)
        Catch ex As Exception
            sErr = sErr + vbCrLf + GetExceptionText(ex)
            bReturn = False
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Every request shares this construction: the URL comes from BuildBaseAPIRoute, and the
    ''' configured API key is sent as the Authorization header exactly as stored, with no scheme
    ''' word added.
    ''' </summary>
    Private Function BuildRestClient(Optional sAPIURL As String = "", Optional sFilters As String = "") As IRestClient
        Dim client As New RestClient(BuildBaseAPIRoute(sAPIURL:=sAPIURL, sFilters:=sFilters))
        client.AddDefaultHeader("Authorization", m_sAPIKey)
        Return client
    End Function

    Private Function BuildBaseAPIRoute(Optional sAPIURL As String = "", Optional sFilters As String = "") As String
        Dim sURL As String
        If sAPIURL = "" Then
            sURL = "https://" + m_sServerHost &
            (IIf(String.IsNullOrEmpty(m_iPort), "", ":" & m_iPort)) & "/api"
        Else
            sURL = sAPIURL + sFilters
        End If

        ' Verbose mode logs the full query URL at information level before the request is made.
        If m_bVerboseApiData Then
            RaiseLoggedEvent("API Query: " & sURL, Logging.LOG_TYPE.INFORMATION)
        End If

        Return sURL
    End Function

    ''' <summary>
    ''' Fetches the API root (empty route) or another route and, on a 2xx reply, fills the route
    ''' dictionary from its "features" object. It returns True only for a successful reply. On
    ''' success the version text goes out through sErr; on failure the error text does.
    ''' </summary>
    Private Function GetGallagherApiRoutes(sAPIRoute As String, Optional ByRef sErr As String = "") As Boolean
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim bReturn As Boolean = False
        Dim sVersion As String = ""

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sAPIRoute)

        Dim rRequest = New RestRequest(Method.GET)
        ' With redirects off, a 3xx reply is not followed; it fails RestSharp's IsSuccessful test
        ' and goes through the error branch.
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            bReturn = True
            ' JObject.Parse throws if the body is not a JSON object; GetStatus catches that and
            ' reports False.
            Dim jResponse As JObject = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

            'Create API routes to various end points using features and a sanity check on the API
            FillURLDictionary(jResponse, sVersion)
            sErr = sVersion
        Else
            ' The error text gathers the status description, RestSharp's error message and any
            ' transport exception, so a connection failure with no HTTP status still produces
            ' something to log.
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)
            sErr = sErrMessage
            bReturn = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True unconditionally; it takes no part in the request setup above.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reads the version and then walks features/&lt;name&gt;/&lt;name&gt;/href for each feature;
    ''' cardholder_changes comes from features/cardholders/changes/href.
    ''' </summary>
    Public Sub FillURLDictionary(jObj As JObject, ByRef sVersion As String)
        sVersion = jObj("version")

        ' Lookups run in order inside one Try. If a feature is missing, indexing Nothing throws,
        ' and every later assignment is skipped. Routes set before that point keep their new
        ' values, and the rest keep whatever they held before.
        Try
            m_APIDictionary("cardholders") = jObj("features")("cardholders")("cardholders")("href")
            m_APIDictionary("cardholder_changes") = jObj("features")("cardholders")("changes")("href")
            m_APIDictionary("accessGroups") = jObj("features")("accessGroups")("accessGroups")("href")
            m_APIDictionary("accessZones") = jObj("features")("accessZones")("accessZones")("href")
            m_APIDictionary("cardTypes") = jObj("features")("cardTypes")("cardTypes")("href")
            m_APIDictionary("schedules") = jObj("features")("schedules")("schedules")("href")
            m_APIDictionary("doors") = jObj("features")("doors")("doors")("href")
            m_APIDictionary("personalDataFields") = jObj("features")("personalDataFields")("personalDataFields")("href")
            m_APIDictionary("events") = jObj("features")("events")("events")("href")

        Catch ex As Exception
            RaiseLoggedEvent("Error Adding Gallagher API Routes: " & ex.Message, Logging.LOG_TYPE.ERROR)

        End Try
    End Sub

    ''' <summary>
    ''' Used to build a base dictionary of urls from dictionary of objects for minimal calling calls
    ''' Can be extended as more calls are made and more filters honestly
    ''' </summary>
    ''' <param name="sAPICall"></param>
    Private Function GetGenericGallagherAPIData(sAPICall As String, Optional sFields As String = "", Optional bCheckNext As Boolean = False) As JObject
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim jResponse As JObject = Nothing
        Dim lBaseData As New List(Of Ralvaria.Models.BaseData)

        'Verfies Call exists in dictionary otherwise return nothing
        Dim sApiRequest As String = m_APIDictionary.Item(sAPICall)
        If sApiRequest = Nothing Then
            Return Nothing
        End If

        'Adds pagination options to API Call
        Dim sFilter = "?sort=id"
        ' With page size 1000 and fields "id,name" the suffix becomes
        ' ?sort=id&top=1000&fields=id,name. With no fields, as for the change and event feeds, it
        ' ends in "&fields=".
        sFilter += "&top=" & m_iPaginationSize
        sFilter += "&fields=" + sFields

        ' The suffix is appended to the stored route by BuildBaseAPIRoute, so the route itself
        ' must carry no query string.
        Dim rClient = BuildRestClient(sAPIURL:=sApiRequest, sFilters:=sFilter)

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        ' Callers index the result straight away, such as jData("results"), so a failed first page
        ' shows up to them as a Nothing to be indexed.
        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)

        End If

        Return jResponse
    End Function
    ''' <summary>
    ''' Function does a basic get on a sURL(Provided by Gallagher in this case)
    ''' It also will not modify the data(adding externalIDs, filters) that
    ''' the gallagher data manager class appends on API call
    ''' </summary>
    ''' <param name="sURL"></param>
    Private Function GetGenericGallagherAPIDataFromURL(sURL As String) As JObject
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim jResponse As JObject = Nothing

        'Verfies Call exists in dictionary otherwise return nothing
        If sURL = Nothing Then
            ' In VB an empty sURL also equals Nothing, so an empty link returns Nothing without a
            ' request.
            Return Nothing
        End If

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sURL)

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)

        End If

        Return jResponse
    End Function

    'Need to get Changes as well.  URL changes each time as paging is continuously called. Not same as apiRoutes
    Private Function GetChangedEventCardholder(sURL As String) As JObject
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim jResponse As JObject = Nothing
        Dim sCustomPhotoFilter As String = ""

        'Verfies Call exists in dictionary otherwise return nothing
        If sURL = Nothing Then
            Return Nothing
        End If

        'Add filters to query
        Dim iPDFID As Integer = -1
        ' The photo field is requested under its id. When the name lookup finds several matches,
        ' the loop keeps the id of the last one. With no match iPDFID stays -1 and the photo field
        ' is left out of the filter.
        Dim pdfResponse As JObject = GetGallagherPDFID(m_sPhotoFieldName)
        If pdfResponse IsNot Nothing Then

            Dim results As JArray = pdfResponse("results")
            If results.Count > 0 Then
                For Each x As JObject In results
                    iPDFID = x("id")
                Next
            End If
        End If
        ' The cursor URL returned by the feed may already carry a fields option. The option is
        ' added only when it is absent, and oldValues is appended when that name is missing, since
        ' revoked cards and removed memberships are read from oldValues.
        If Not sURL.Contains("&fields") Then
            sCustomPhotoFilter = sCustomPhotoFilter & "&fields=type,item,newValues,oldValues"
        Else
            If Not sURL.Contains("oldValues") Then
                sCustomPhotoFilter = sCustomPhotoFilter & ",oldValues"
            End If
        End If

        ' When the URL lacks a filter option, the filter lists the cardholder attributes whose
        ' changes matter here. With a photo field id of 42 it ends in ",cards,pdf_42".
        If Not sURL.Contains("&filters") Then
            If iPDFID = -1 Then
                sCustomPhotoFilter = sCustomPhotoFilter & "&filter=accessgroups,firstname,lastname,shortname,cards"
            Else
                sCustomPhotoFilter = sCustomPhotoFilter & "&filter=accessgroups,firstname,lastname,shortname,cards,pdf_" & iPDFID
            End If

        End If

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sURL, sFilters:=sCustomPhotoFilter)

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)

        End If

        Return jResponse
    End Function

    'Need to get Changes as well.  URL changes each time as paging is continuously called. Not same as apiRoutes
    Private Function GetEventOccupancy(sURL As String) As JObject
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' Fetches one page of the event feed from the stored cursor, requesting the cardholder,
        ' time and zone fields that MapUserLastZone reads.
        Dim jResponse As JObject = Nothing
        Dim sCustomFilters As String = ""

        'Verfies Call exists in dictionary otherwise return nothing
        If sURL = Nothing Then
            Return Nothing
        End If

        'Add filters to query
        If Not sURL.Contains("&fields") Then
            sCustomFilters = sCustomFilters & "&fields=cardholder,card,time,id,type,source,entryAccessZone,exitAccessZone"
        End If
        ' Restricts the feed to the two event type ids in the literal unless the cursor URL
        ' already names a type.
        If Not sURL.Contains("&type") Then
            sCustomFilters = sCustomFilters & "&type=20001,20003"
        End If

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sURL, sFilters:=sCustomFilters)

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)

        End If

        Return jResponse
    End Function

    ''' <summary>
    ''' Used to find the ID for a Gallagher user custom field
    ''' ID is used in pagination to call the field
    ''' </summary>
    ''' <param name="PDFName"></param>
    Private Function GetGallagherPDFID(PDFName As String) As JObject
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' Looks up a personal data field by name and returns the raw reply. Callers read its
        ' "results" array and take the "id" of an entry to build the "pdf_<id>" field name.
        Dim jResponse As JObject = Nothing

        'Verfies Call exists in dictionary otherwise return nothing
        Dim sApiRequest As String = m_APIDictionary.Item("personalDataFields")
        ' An empty field name equals Nothing here, so an unset photo field name returns Nothing
        ' without a request. Callers then keep their -1 default or catch the failed index.
        If sApiRequest = Nothing OrElse PDFName = Nothing Then
            Return Nothing
        End If

        'Adds filters to API Call
        Dim sFilter = "?name=" + PDFName

        Dim rClient = BuildRestClient(sAPIURL:=sApiRequest, sFilters:=sFilter)

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If

        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)

        End If
        Return jResponse
    End Function

    ''' <summary>
    ''' Downloads a photo from the href given in a cardholder's photo field and returns the raw body
    ''' bytes, or Nothing on an empty URL or a failed request.
    ''' </summary>
    Private Function GetGallagherImage(sURL As String) As Byte()
        'Set Security Protocol so connections don't drop due to undetermined protocol choice 
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        'Verfies Call exists in dictionary otherwise return nothing
        If sURL = Nothing Then
            Return Nothing
        End If

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sURL, sFilters:="")

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            Return rResponse.RawBytes
        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fetches one schedule by its own href. The reply carries the description and dayCategories
    ''' that MapTimeZoneIntervalData reads.
    ''' </summary>
    Private Function GetGallagherTimeZoneIntervals(sURL As String) As JObject
        Dim jResponse As JObject = Nothing
        'Set Security Protocol so connections don't drop due to undetermined protocol choice
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        'Verfies Call exists in dictionary otherwise return nothing
        If sURL = Nothing Then
            Return Nothing
        End If

        'Must pass filters as param as the client adds it to the base route and executes the get request
        Dim rClient = BuildRestClient(sAPIURL:=sURL, sFilters:="")

        Dim rRequest = New RestRequest(Method.GET)
        rClient.FollowRedirects = False

        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            jResponse = JObject.Parse(rResponse.Content)
            If m_bVerboseApiData Then
                RaiseLoggedEvent("API Response: " & jResponse.ToString, Logging.LOG_TYPE.INFORMATION)
            End If
        Else
            Dim sErrMessage = "Error Getting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
            If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
            End If

            If Not rResponse.ErrorException Is Nothing Then
                sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
            End If
            RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)
        End If

        Return jResponse
    End Function

    ''' <summary>
    ''' Full cardholder sync. It builds the field list, downloads every page, then makes four passes
    ''' over the same results: users, photos, badges and group memberships. Users are raised before
    ''' the other three so the user map built from them can give badges and memberships their
    ''' user_id.
    ''' </summary>
    Private Function UpdateUsersBadgesGroupsUsers(ByRef sErr As String, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean
        Dim lUsers As New List(Of Ralvaria.Models.BaseData)
        Dim lBadges As New List(Of Ralvaria.Models.BaseData)
        Dim lGroupsUsers As New List(Of Ralvaria.Models.BaseData)
        Dim lPictures As New List(Of Ralvaria.Models.BaseData)
        Dim lPicturesFinal As New List(Of Ralvaria.Models.BaseData)
        Dim htUsersGets As New Hashtable
        Dim htBadgeTypes As New Hashtable
        Dim htGroupsUsers As New Hashtable
        Dim conn As DbConnection = Nothing
        Dim idCounter = -1

        ' Needs routes from a prior GetStatus; an unfilled cardholders route ends the sync with an
        ' error text.
        If m_APIDictionary("cardholders") = Nothing Then
            sErr = "Unknown URL for Cardholders"
            Return False
        End If

        'UPDATE USERS
        Dim pdfResponse As JObject = GetGallagherPDFID(m_sPhotoFieldName)
        Dim sFields As String
        ' As in the change feed, the last matching photo field id wins. Example: id 42 makes the
        ' field list end in ",cards,pdf_42"; no match leaves the photo field out.
        If pdfResponse IsNot Nothing Then

            Dim results As JArray = pdfResponse("results")
            If results.Count > 0 Then
                For Each x As JObject In results
                    idCounter = x("id")
                Next
            End If
        End If
        If idCounter = -1 Then
            sFields = "id,firstname,lastname,personalDataFields,accessGroups,cards"
        Else
            sFields = "id,firstname,lastname,personalDataFields,accessGroups,cards,pdf_" & idCounter
        End If

        ' Set once any configured custom field resolves to an id. MapUserData reads custom values
        ' only when it is True.
        Dim bCustomField As Boolean = False
        Try
            ' One connection serves both map loads and is closed in the Finally before any
            ' download starts.
            conn = g_dbConn.CreateDbConnection()
            conn.Open()
            ' Group and badge type maps are keyed by external id and read from tables that earlier
            ' steps of UpdateTables have already raised.
            htGroupsUsers = GetTableMappingsIntoHashTable(modDataManagerEnums.LISTS.groups.ToString,
                                                  m_sExternalIDField, False, conn)
            htBadgeTypes = GetTableMappingsIntoHashTable(modDataManagerEnums.LISTS.badge_types.ToString,
                                                  m_sExternalIDField, False, conn)


            If m_htCustomUserFields IsNot Nothing Then
                If m_htCustomUserFields.Count > 0 Then

                    For Each sFieldName As String In (m_htCustomUserFields.Keys)
                        ' A mapping is skipped when either its remote or local name is empty.
                        If Not String.IsNullOrEmpty(m_htCustomUserFields(sFieldName)) Then
                            If Not String.IsNullOrEmpty(sFieldName) Then
                                Try
                                    Dim jCustomFieldID As Newtonsoft.Json.Linq.JArray
                                    ' A lookup that returns Nothing throws on the ("results")
                                    ' index, and the inner Catch logs the field as not found and
                                    ' moves on to the next field.
                                    jCustomFieldID = GetGallagherPDFID(sFieldName)("results")
                                    Dim idNumber As Integer = -1
                                    If jCustomFieldID.Count > 0 Then
                                        bCustomField = True
                                        ' Only the first matching field id is used, so with id 77
                                        ' the field list gains ",pdf_77".
                                        idNumber = jCustomFieldID.First("id")
                                        sFields = sFields & ",pdf_" & idNumber
                                    End If
                                Catch ex As Exception
                                    RaiseLoggedEvent("Gallagher custom field not found: " + sFieldName, Logging.LOG_TYPE.ERROR)
                                End Try
                            End If
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error on getting Gallagher custom field : " & vbCrLf & ex.Message, Logging.LOG_TYPE.ERROR)
        Finally
            ' A connection is closed and disposed only when it is not already closed, and the
            ' variable is cleared either way.
            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                    conn.Dispose()
                End If
            End If
            conn = Nothing
        End Try

        RaiseLoggedEvent("Downloading Cardholders", Logging.LOG_TYPE.DEBUG)

        ' bCheckNext is not read by the callee; further pages come from the "next" loop below.
        Dim jData As JObject = GetGenericGallagherAPIData("cardholders", sFields, bCheckNext:=True)
        Dim jResults As Newtonsoft.Json.Linq.JArray = jData("results")

        RaiseLoggedEvent("Cardholders Downloaded: " & jResults.Count, Logging.LOG_TYPE.DEBUG)
        'New: Adds all results and appends them together before mapping.
        While jData.ContainsKey("next")
            ' Each "next" href is fetched as is and its results are appended to the first page's
            ' array, so all cardholders are in memory before any mapping starts. An empty page
            ' ends the loop even if it still carries a "next" link.
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jarrayNext As Newtonsoft.Json.Linq.JArray = jData("results")
            If jarrayNext Is Nothing OrElse jarrayNext.Count = 0 Then
                Exit While
            End If
            For Each jItemNext As JObject In jarrayNext
                jResults.Add(jItemNext)
            Next
            RaiseLoggedEvent("Cardholders Downloaded: " & jResults.Count, Logging.LOG_TYPE.DEBUG)
        End While

        RaiseLoggedEvent("Processing Cardholders", Logging.LOG_TYPE.DEBUG)
        For Each jItem As JObject In jResults
            'Map To User Data
            Dim user As Ralvaria.Models.UserData = MapUserData(jItem, bCustomField)
            ' A cardholder that fails to map is logged and left out. Since it is then missing from
            ' lUsers, GetDeletedRecords may report its local row for removal.
            If user IsNot Nothing Then
                lUsers.Add(user)
            End If
        Next

        If lUsers.Count > 0 Then
            RaiseUsersUpdated(lUsers)
        End If

        'Get the deleted users
        Dim lDeletedUserData = GetDeletedRecords(LISTS.users.ToString, lUsers)
        ' Removals are computed against the full mapped list, so this step relies on the download
        ' above having covered every page.
        If lDeletedUserData IsNot Nothing AndAlso lDeletedUserData.Count > 0 Then
            RaiseUsersRemoved(lDeletedUserData)
        End If

        ' Maps each user's external id to the id field of the same object as it stands after
        ' RaiseUsersUpdated. The badge and membership passes take their user_id from this map.
        For Each u As Ralvaria.Models.UserData In lUsers
            htUsersGets(u.external_id) = u.id
        Next

        ' The user objects are no longer needed once the id map holds their ids.
        lUsers.Clear()

        'Get user pictures
        RaiseLoggedEvent("Processing Cardholder Photos", Logging.LOG_TYPE.DEBUG)
        ' Photos are downloaded one request per cardholder that has the photo field, inside
        ' CheckGallagherImage.
        Dim iPicCount = 0
        For Each jItem As JObject In jResults
            'Map To User Data
            Dim Picture As Ralvaria.Models.PictureData = CheckGallagherImage(jItem)
            If Picture IsNot Nothing Then

                ' lPicturesFinal keeps a placeholder with only the external id for every photo
                ' found. lPictures can then be flushed and cleared, and the full list is still
                ' there for the removal check.
                Dim PicturePlace As New Ralvaria.Models.PictureData
                PicturePlace.external_id = Picture.external_id
                lPictures.Add(Picture)
                lPicturesFinal.Add(PicturePlace)

                iPicCount += 1
            End If
            ' A batch is raised when more than one page size of photos has built up. With 1000
            ' that means batches of 1001, so 2500 photos go out as 1001, 1001 and then 498 after
            ' the loop.
            If lPictures.Count > 0 AndAlso lPictures.Count > m_iPaginationSize Then
                RaiseLoggedEvent("Processing Cardholder Photos Count:" & iPicCount, Logging.LOG_TYPE.DEBUG)
                RaisePicturesUpdated(lPictures)
                lPictures.Clear()
            End If
        Next
        If lPictures.Count > 0 Then
            RaiseLoggedEvent("Processing Cardholder Photos Count:" & iPicCount, Logging.LOG_TYPE.DEBUG)
            RaisePicturesUpdated(lPictures)
        End If

        ' Compared against the placeholder list, so a local picture whose cardholder no longer has
        ' a photo is reported for removal.
        Dim lPicture As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.pictures.ToString, lPicturesFinal)
        If lPicture IsNot Nothing AndAlso lPicture.Count > 0 Then
            RaisePicturesRemoved(lPicture)
        End If

        If m_bEnableVerboseDMLogs Then
            For Each sKey As String In htUsersGets.Keys
                Dim sLog As String = "First HT Record: " & sKey & " = " & htUsersGets(sKey)
                Exit For
            Next
            RaiseLoggedEvent("Users Mappings Loaded: " & htUsersGets.Count, Logging.LOG_TYPE.DEBUG)
        End If

        RaiseLoggedEvent("Processing Badges", Logging.LOG_TYPE.DEBUG)
        'Get badge numbers and build a list
        Dim iCounter As Integer = 0
        ' Each cardholder can yield several badges; they are all collected and raised together
        ' after the loop.
        For Each jItem As JObject In jResults
            Dim lBadge As List(Of Ralvaria.Models.BadgeData)
            'Map To Badge Data
            lBadge = MapBadgeData(jItem, htUsersGets, htBadgeTypes)
            lBadges.AddRange(lBadge)
            iCounter += lBadge.Count
            ' Progress is logged only when the running total hits an exact multiple of the page
            ' size. A jump from 999 to 1002 logs nothing, and cardholders with no cards at the
            ' start log a count of 0.
            If iCounter Mod m_iPaginationSize = 0 Then
                RaiseLoggedEvent("Processing Badges Count:" & iCounter, Logging.LOG_TYPE.DEBUG)
            End If
        Next
        RaiseLoggedEvent("Processing Badges Count:" & iCounter, Logging.LOG_TYPE.DEBUG)
        If lBadges.Count > 0 Then
            RaiseBadgesUpdated(lBadges)
        End If
        'Get Removed Badges
        Dim lBadgesRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("badges", lBadges)
        ' Badge removals are computed against the full badge list, so cards dropped in the remote
        ' system disappear locally.
        If lBadgesRemove IsNot Nothing AndAlso lBadgesRemove.Count > 0 Then
            RaiseBadgesRemoved(lBadgesRemove)
        End If

        RaiseLoggedEvent("Processing Groups Users", Logging.LOG_TYPE.DEBUG)

        Dim iCounterGroupsUsers As Integer = 0
        ' Membership external ids pair the prefixed group id with the prefixed user id, the same
        ' form the change feed builds, so both paths match the same local rows.
        For Each jItem As JObject In jResults
            Dim lGroupsUser As List(Of Ralvaria.Models.GroupUserData)
            lGroupsUser = MapGroupUsers(jItem, htUsersGets, htGroupsUsers)
            lGroupsUsers.AddRange(lGroupsUser)

            iCounterGroupsUsers += lGroupsUser.Count
            If iCounterGroupsUsers Mod m_iPaginationSize = 0 Then
                RaiseLoggedEvent("Processing Groups Users Count:" & iCounterGroupsUsers, Logging.LOG_TYPE.DEBUG)
            End If
        Next
        RaiseLoggedEvent("Processing Groups Users Count:" & iCounterGroupsUsers, Logging.LOG_TYPE.DEBUG)
        If lGroupsUsers.Count > 0 Then
            RaiseGroupsUsersUpdated(lGroupsUsers)
        End If

        'Get Removed GroupUser
        Dim lGroupsUserRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.groups_users.ToString, lGroupsUsers)
        If lGroupsUserRemove IsNot Nothing AndAlso lGroupsUserRemove.Count > 0 Then
            RaiseGroupsUsersRemoved(lGroupsUserRemove)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Badge-only refresh. It downloads just id and cards, and resolves users from the local users
    ''' table rather than from a fresh cardholder download.
    ''' </summary>
    Private Function UpdateBadgesSingleTable(ByRef sErr As String, bPartial As Boolean) As Boolean
        Dim lBadges As New List(Of Ralvaria.Models.BaseData)
        Dim htUsersGets As New Hashtable
        Dim htBadgeTypes As New Hashtable
        Dim conn As DbConnection = Nothing

        If m_APIDictionary("cardholders") = Nothing Then
            sErr = "Unknown URL for Cardholders via Badges Download"
            Return False
        End If

        ' Without the user fields only badges are mapped, so a card whose cardholder has no local
        ' user row gets whatever the user map holds for a missing key.
        Dim sFields As String = "id,cards"
        RaiseLoggedEvent("Downloading Badges Single Table", Logging.LOG_TYPE.DEBUG)
        Dim jData As JObject = GetGenericGallagherAPIData("cardholders", sFields, bCheckNext:=True)
        Dim jResults As Newtonsoft.Json.Linq.JArray = jData("results")
        RaiseLoggedEvent("Badges Downloaded: " & jResults.Count, Logging.LOG_TYPE.DEBUG)

        'New: Adds all results and appends them together before mapping.
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jarrayNext As Newtonsoft.Json.Linq.JArray = jData("results")
            If jarrayNext Is Nothing OrElse jarrayNext.Count = 0 Then
                Exit While
            End If
            For Each jItemNext As JObject In jarrayNext
                jResults.Add(jItemNext)
            Next
            RaiseLoggedEvent("Badges Downloaded: " & jResults.Count, Logging.LOG_TYPE.DEBUG)
        End While

        ' conn is Nothing here, so each map load works without a caller-owned connection.
        htUsersGets = GetTableMappingsIntoHashTable(modDataManagerEnums.LISTS.users.ToString,
                                              m_sExternalIDField, False, conn)
        htBadgeTypes = GetTableMappingsIntoHashTable(modDataManagerEnums.LISTS.badge_types.ToString,
                                              m_sExternalIDField, False, conn)
        'Get badge numbers and build a list

        RaiseLoggedEvent("Processing Badges", Logging.LOG_TYPE.DEBUG)
        Dim iCounter As Integer = 0
        For Each jItem As JObject In jResults
            Dim lBadge As List(Of Ralvaria.Models.BadgeData)
            'Map To Badge Data
            lBadge = MapBadgeData(jItem, htUsersGets, htBadgeTypes)
            lBadges.AddRange(lBadge)
            iCounter += lBadge.Count
            If iCounter Mod m_iPaginationSize = 0 Then
                RaiseLoggedEvent("Processing Badges Count:" & iCounter, Logging.LOG_TYPE.DEBUG)
            End If
        Next
        RaiseLoggedEvent("Processing Badges Count:" & iCounter, Logging.LOG_TYPE.DEBUG)
        If lBadges.Count > 0 Then
            RaiseBadgesUpdated(lBadges)
        End If
        'Get Removed Badges
        Dim lBadgesRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("badges", lBadges)
        If lBadgesRemove IsNot Nothing AndAlso lBadgesRemove.Count > 0 Then
            RaiseBadgesRemoved(lBadgesRemove)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs a check to see if the Gallagher User has an Image attached
    ''' </summary>
    ''' <param name="jItem"></param>
    Private Function CheckGallagherImage(jItem As JObject, Optional bChangeEvent As Boolean = False, Optional externalUserIDWithPrefix As String = "") As Ralvaria.Models.PictureData
        Dim picture As Ralvaria.Models.PictureData
        Try
            ' Personal data field values appear in the JSON under their name with an "@" in front,
            ' so "Photo" is read from "@Photo".
            If jItem.ContainsKey("@" & m_sPhotoFieldName) Then

                Dim sURL As String
                Dim imageByes As Byte()
                Dim sUserID As String = ""

                sURL = jItem("@" & m_sPhotoFieldName)("href")

                imageByes = GetGallagherImage(sURL)

                ' Change-feed items carry no id of their own, so the caller's prefixed user id is
                ' stripped here. MapPictureData then adds the prefix back, and the picture's
                ' external id matches the user's.
                If bChangeEvent Then
                    sUserID = RemoveDMPrefix(externalUserIDWithPrefix)
                End If


                ' imageByes can be Nothing after a failed download, and the picture is still
                ' mapped with Nothing as its image.
                picture = MapPictureData(jItem, imageByes, sUserID)

                Return picture

            End If
        Catch ex As Exception
            Dim sbText As New StringBuilder
            sbText.Append("Failed to retrieve image for:")
            sbText.Append(jItem("first_name"))
            sbText.Append(" ")
            sbText.Append(jItem("last_name"))
            RaiseLoggedEvent(sbText.ToString, Logging.LOG_TYPE.DEBUG)
        End Try
        'No image so not a problem. 
        Return Nothing
    End Function

    ''' <summary>
    ''' Syncs access groups, then derives group-to-zone links from each group's "access" array.
    ''' Groups must be raised before the links because the links need the local group ids that only
    ''' exist after that.
    ''' </summary>
    Private Function UpdateGroupsAndGroupsZones(ByRef htZones As Hashtable, ByRef sErr As String, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean = False
        Dim lGroups = New List(Of Ralvaria.Models.BaseData)
        Dim lGroupsZones = New List(Of Ralvaria.Models.BaseData)
        Dim jResults As Newtonsoft.Json.Linq.JArray = Nothing

        'Add API Route Check
        If m_APIDictionary("accessGroups") = Nothing Then
            sErr = "Unknown URL for accessGroups"
            Return False
        End If

        'Updating Groups Logic
        Dim sFields = "id,name,access"

        ' Requests each group's access list in the same download, so the links need no extra
        ' request per group.
        Dim jData = GetGenericGallagherAPIData("accessGroups", sFields, bCheckNext:=True)
        jResults = jData("results")

        'Check for Next Link
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jNextResults As Newtonsoft.Json.Linq.JArray = jData("results")
            If jNextResults Is Nothing OrElse jNextResults.Count = 0 Then
                Exit While
            End If

            For Each jItemNext As JObject In jNextResults
                jResults.Add(jItemNext)
            Next
        End While


        For Each jItem As JObject In jResults
            'Map To Group Data
            Dim group As Ralvaria.Models.GroupData = MapGroupData(jItem)
            If group IsNot Nothing Then
                lGroups.Add(group)
            End If
        Next

        bReturn = True

        'Get the deleted groups
        Dim lDeletedGroupsData = GetDeletedRecords(LISTS.groups.ToString, lGroups)
        ' Unlike the other lists, removed groups are raised before updated ones.
        If lDeletedGroupsData.Count > 0 Then
            RaiseGroupsRemoved(lDeletedGroupsData)
        End If

        If lGroups.Count > 0 Then
            RaiseGroupsUpdated(lGroups)
        End If

        'Updating groupszones
        'Gallagher doesn't just have a groupzone which can be pulled easily.
        'Called Access Zones the Zones under each group filtered by accessID
        'So we must pull each instance and pull from the collection
        If jResults IsNot Nothing Then
            ' Reloaded after RaiseGroupsUpdated so groups created in this run already have local
            ' ids; passing Nothing lets the loader manage its own connection.
            Dim htGroups As Hashtable = GetTableMappingsIntoHashTable(modDataManagerEnums.LISTS.groups.ToString,
                                        m_sExternalIDField, False, Nothing)

            For Each jItem As JObject In jResults

                'Check for Access
                If jItem("access") IsNot Nothing Then
                    ' The local group id is found under the prefixed remote id; a group missing
                    ' from the map passes Nothing as its id to MapGroupZones.
                    Dim sGroupID As String = GetExternalIDPrefix() & jItem("id").ToString
                    Dim iGroupID As Object = htGroups(sGroupID)

                    ' Each access entry names one zone through an accessZone href; entries without
                    ' one are dropped by MapGroupZones.
                    Dim jGroupZoneArray As Newtonsoft.Json.Linq.JArray = jItem("access")
                    'Sub Group Loop
                    For Each jItemSub As JObject In jGroupZoneArray
                        'Map to GroupZoneData 
                        Dim groupsZone As Ralvaria.Models.GroupZoneData = MapGroupZones(jItemSub, htZones, iGroupID)
                        'Add to the list
                        If groupsZone IsNot Nothing Then
                            lGroupsZones.Add(groupsZone)
                        End If
                    Next
                End If
            Next

        Else
            bReturn = False

        End If

        ' Link removals and updates are raised only when a results array was present, after the
        ' full link list is known.
        If bReturn Then
            'Get Removed Group Zones
            Dim lGroupsZonesRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords("groups_zones", lGroupsZones)
            If lGroupsZonesRemove.Count > 0 Then
                RaiseGroupsZonesRemoved(lGroupsZonesRemove)
            End If

            'raise GroupsZonesUpdated event
            If lGroupsZones.Count > 0 Then
                RaiseGroupsZonesUpdated(lGroupsZones)
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads card types by id and name across all pages and raises removals before updates. The
    ''' badge maps built later resolve against these rows.
    ''' </summary>
    Private Function UpdateBadgeTypes(ByRef sErr As String) As Boolean
        Dim bReturn As Boolean = False
        'Add API Route Check
        If m_APIDictionary("cardTypes") = Nothing Then
            sErr = "Unknown URL for cardTypes"
            Return False
        End If

        'This works
        Dim lBadgeTypes As New List(Of Ralvaria.Models.BaseData)
        Dim jResults As Newtonsoft.Json.Linq.JArray
        Dim sFields = "id,name"

        Dim jData = GetGenericGallagherAPIData("cardTypes", sFields, bCheckNext:=True)
        jResults = jData("results")
        'Check for Next Link
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jNextResults As Newtonsoft.Json.Linq.JArray = jData("results")
            If jNextResults Is Nothing OrElse jNextResults.Count = 0 Then
                Exit While
            End If

            For Each jItemNext As JObject In jNextResults
                jResults.Add(jItemNext)
            Next
        End While

        ' Items that fail to map are logged and left out of the list handed to GetDeletedRecords.
        For Each jItem As JObject In jResults
            'Map To Badge Type Data
            Dim badgeType As Ralvaria.Models.BadgeTypeData = MapBadgeTypesData(jItem)
            If badgeType IsNot Nothing Then
                lBadgeTypes.Add(badgeType)
            End If
        Next
        bReturn = True

        Dim lBadgeTypesRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.badge_types.ToString, lBadgeTypes)
        If lBadgeTypesRemove.Count > 0 Then
            RaiseBadgeTypesRemoved(lBadgeTypesRemove)
        End If

        If lBadgeTypes.Count > 0 Then
            RaiseBadgeTypesUpdated(lBadgeTypes)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Syncs schedules as time zones. Each schedule's detail is fetched with its own request to
    ''' build one interval record, and the time zones are raised with their intervals attached as
    ''' dependencies.
    ''' </summary>
    Private Function UpdateTimeZonesAndIntervals(ByRef sErr As String) As Boolean

        'The fewer tables behind the data the better.  This way inserts and updates are done as fast as possible due to fewer checks needing to be made.
        Dim lTimeZones = New List(Of Ralvaria.Models.BaseData)
        Dim lTimeZoneIntervals = New List(Of Ralvaria.Models.BaseData)
        Dim jResults As Newtonsoft.Json.Linq.JArray

        'Add API Route Check
        If m_APIDictionary("schedules") = Nothing Then
            sErr = "Unknown URL for schedules"
            Return False
        End If

        'This works
        'schedules only return name and href, not an ID that you can add fields to(like cardholders)
        Dim sFields = "id,name,href"

        ' The list reply gives each schedule's href. The detail behind that href holds the times,
        ' so the second request per item cannot be skipped.
        Dim jData = GetGenericGallagherAPIData("schedules", sFields, bCheckNext:=True)
        jResults = jData("results")
        'Check for Next Link
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jNextResults As Newtonsoft.Json.Linq.JArray = jData("results")
            If jNextResults Is Nothing OrElse jNextResults.Count = 0 Then
                Exit While
            End If

            For Each jItemNext As JObject In jNextResults
                jResults.Add(jItemNext)
            Next
        End While


        For Each jItem As JObject In jResults
            'Map To Time Zone Data
            Dim tzData As Ralvaria.Models.TimezoneData = MapTimezoneData(jItem)
            If tzData IsNot Nothing Then
                Dim sDescription As String = ""
                Dim sHref As String = jItem("href").ToString
                'Get Timezone Intervals from Gallagher
                Dim jData2 = GetGallagherTimeZoneIntervals(sHref)
                ' A schedule whose detail request fails is not added to lTimeZones, so
                ' GetDeletedRecords does not see it among the current records.
                If jData2 IsNot Nothing Then
                    Dim timezoneIntervals As Ralvaria.Models.TimezoneIntervalData =
                        MapTimeZoneIntervalData(jData2, tzData.external_id, sDescription)
                    tzData.description = sDescription
                    lTimeZones.Add(tzData)
                    If timezoneIntervals IsNot Nothing Then
                        lTimeZoneIntervals.Add(timezoneIntervals)
                        ' The mapper set the interval's external id to the prefix plus the time
                        ' zone's already-prefixed id. This line replaces that with the time zone's
                        ' own external id, so both records share one id.
                        timezoneIntervals.external_id = tzData.external_id
                        ' Registers the interval under the column name timezone_id as a dependency
                        ' of its time zone.
                        tzData.lstDependencies.Add(New BaseDataDependency("timezone_id", timezoneIntervals))
                    End If
                End If
            End If
        Next

        Dim bReturn As Boolean = True

        'Then get a list of any removed ones and raise the associated events
        Dim lTimezoneRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.timezones.ToString, lTimeZones)
        ' Time zones and intervals are each checked for removal against their own lists before
        ' either is raised as updated.
        If lTimezoneRemove IsNot Nothing AndAlso lTimezoneRemove.Count > 0 Then
            RaiseTimezonesRemoved(lTimezoneRemove)
        End If

        Dim lTimezoneIntervalRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.timezone_intervals.ToString, lTimeZoneIntervals)
        If lTimezoneIntervalRemove IsNot Nothing AndAlso lTimezoneIntervalRemove.Count > 0 Then
            RaiseTimezoneIntervalsRemoved(lTimezoneIntervalRemove)
        End If

        If lTimeZones.Count > 0 Then
            RaiseTimezonesUpdated(lTimeZones)
        End If
        If lTimeZoneIntervals.Count > 0 Then
            RaiseTimezoneIntervalsUpdated(lTimeZoneIntervals)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads access zones by id and name across all pages. Groups and doors later resolve
    ''' against the local rows, which is why both UpdateTables and UpdatePartialTables run this
    ''' before them.
    ''' </summary>
    Private Function UpdateZones(ByRef sErr As String) As Boolean
        Dim bReturn As Boolean = False

        If m_APIDictionary("accessZones") = Nothing Then
            sErr = "Unknown URL for accessZones"
            Return False
        End If

        'This works
        Dim lZones As New List(Of Ralvaria.Models.BaseData)
        Dim jResults As Newtonsoft.Json.Linq.JArray
        Dim sFields = "id,name"

        Dim jData = GetGenericGallagherAPIData("accessZones", sFields, bCheckNext:=True)
        jResults = jData("results")
        'Check for Next Link
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jNextResults As Newtonsoft.Json.Linq.JArray = jData("results")
            If jNextResults Is Nothing OrElse jNextResults.Count = 0 Then
                Exit While
            End If

            For Each jItemNext As JObject In jNextResults
                jResults.Add(jItemNext)
            Next
        End While

        For Each jItem As JObject In jResults
            'Map To Access Zone Data
            Dim zone As Ralvaria.Models.ZoneData = MapZoneData(jItem)
            If zone IsNot Nothing Then
                lZones.Add(zone)
            End If
        Next
        bReturn = True

        'Get Removed Zones
        Dim lZonesRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.zones.ToString, lZones)
        ' Removals go out before updates, as in the other simple lists.
        If lZonesRemove.Count > 0 Then
            RaiseZonesRemoved(lZonesRemove)
        End If
        If lZones.Count > 0 Then
            RaiseZonesUpdated(lZones)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Downloads doors with their entry and exit zones and resolves both against the zone map
    ''' passed in. Zones must therefore be raised first, or a door gets Nothing for a zone id.
    ''' </summary>
    Private Function UpdateDoors(ByRef htZones As Hashtable, ByRef sErr As String, bPartial As Boolean) As Boolean
        Dim bReturn As Boolean = False

        If m_APIDictionary("doors") = Nothing Then
            sErr = "Unknown URL for doors"
            Return False
        End If

        'This works
        Dim lDoors As New List(Of Ralvaria.Models.BaseData)
        Dim jResults As Newtonsoft.Json.Linq.JArray
        ' The lowercase field names are what the request sends; MapDoorData reads the replies
        ' under entryAccessZone and exitAccessZone.
        Dim sFields = "id,name,entryaccesszone,exitaccesszone"

        Dim jData = GetGenericGallagherAPIData("doors", sFields, bCheckNext:=True)
        jResults = jData("results")

        'Check for Next Link
        While jData.ContainsKey("next")
            jData = GetGenericGallagherAPIDataFromURL(sURL:=jData("next")("href"))

            Dim jNextResults As Newtonsoft.Json.Linq.JArray = jData("results")
            If jNextResults Is Nothing OrElse jNextResults.Count = 0 Then
                Exit While
            End If

            For Each jItemNext As JObject In jNextResults
                jResults.Add(jItemNext)
            Next
        End While

        For Each jItem As JObject In jResults
            'Map Door Data
            Dim door As Ralvaria.Models.DoorData = MapDoorData(jItem, htZones)
            If door IsNot Nothing Then
                lDoors.Add(door)
            End If
        Next
        bReturn = True

        'Get Removed Doors
        Dim lDoorsRemove As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(LISTS.doors.ToString, lDoors)
        If lDoorsRemove.Count > 0 Then
            RaiseDoorsRemoved(lDoorsRemove)
        End If
        If lDoors.Count > 0 Then
            RaiseDoorsUpdated(lDoors)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Incremental cardholder sync from the change feed. Each change item can add or update a user
    ''' and bring new cards, memberships and a photo, plus old cards and memberships to remove.
    ''' Everything a change produces is raised before the next change is handled, so later changes
    ''' see the local ids that earlier ones created.
    ''' </summary>
    Private Function UpdateChangedCardholderEvents() As Boolean
        Dim jData As JObject

        Dim newUsers As New List(Of Ralvaria.Models.BaseData)
        Dim newBadges As New List(Of Ralvaria.Models.BaseData)
        Dim newGroupUser As New List(Of Ralvaria.Models.BaseData)
        Dim pictures As New List(Of Ralvaria.Models.BaseData)
        Dim updateMainData As Boolean = False
        Dim badgesDelete As New List(Of Ralvaria.Models.BaseData)
        Dim groupUsersDelete As New List(Of Ralvaria.Models.BaseData)
        ' Maps from external id to local id, loaded once up front; the user map is reloaded
        ' whenever a user is raised below.
        Dim htUsers As Hashtable = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                                 False,
                                                                 Nothing)
        Dim htGroups As Hashtable = GetTableMappingsIntoHashTable(LISTS.groups.ToString, m_sExternalIDField,
                                                                  False,
                                                                  Nothing)

        ' With no stored cursor, the first page of the feed is requested only to take its "next"
        ' link as the starting point. The results of that first page are not processed.
        If m_sEventChangeURL = "" Then
            jData = GetGenericGallagherAPIData("cardholder_changes")
            If jData.ContainsKey("next") Then
                m_sEventChangeURL = jData("next")("href")
                RaiseTableStateChangedFromDataManager("eventChangeURL", m_sEventChangeURL)

            End If
        End If

        Dim bContinue As Boolean = True
        ' Each pass reads one page from the cursor and processes its items. The loop ends on the
        ' first page with no results.
        While bContinue
            updateMainData = False
            jData = (GetChangedEventCardholder(m_sEventChangeURL))

            ' The cursor is advanced and persisted before the page's items are processed, so a
            ' failure while processing does not replay the same page on the next run.
            m_sEventChangeURL = (jData("next")("href"))
            RaiseTableStateChangedFromDataManager("eventChangeURL", m_sEventChangeURL)
            Dim jResults As Newtonsoft.Json.Linq.JArray = jData("results")

            'End the loop
            If jResults Is Nothing OrElse jResults.Count = 0 Then
                ' An empty page means the feed is caught up; the cursor just stored points past it
                ' for the next poll.
                bContinue = False
            Else

                For Each results As JObject In jResults
                    Dim newBadgeDictionary As New Hashtable
                    Dim newGroupUserDictionary As New Hashtable
                    Dim sType As String = results("type")
                    Dim newValues As JObject = results("newValues")
                    Dim oldValues As JObject = results("oldValues")
                    Dim sCardholderURL As String = results("item")("href")
                    Dim sExternalUserID As String = GetExternalIDPrefix() & sCardholderURL.Substring(m_APIDictionary("cardholders").Length + 1)
                    Dim newUser As New Ralvaria.Models.UserData
                    Dim badge As Ralvaria.Models.BadgeData = Nothing
                    Dim groupUser As Ralvaria.Models.GroupUserData = Nothing

                    ' An add builds the user only from names in newValues.
                    If sType = "add" Then
                        newUser.first_name = newValues("firstName")
                        newUser.last_name = newValues("lastName")

                        newUser.external_id = sExternalUserID

                        updateMainData = True
                    ElseIf sType = "update" Then

                        ' An update starts from the local row when one exists, so fields the
                        ' change does not mention keep their stored values. Without a row the user
                        ' is created from the external id and names alone.
                        Dim PriorityDataUser As DataRow = GetUserbyExternalID(sExternalUserID, Nothing, Nothing)
                        If PriorityDataUser Is Nothing Then
                            If htUsers Is Nothing Then
                                'Reload the hashtable map for new updates
                                htUsers = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                                        False,
                                                                        Nothing)
                            End If
                            newUser.external_id = sExternalUserID
                            updateMainData = True
                        Else
                            newUser.Fill(PriorityDataUser)
                        End If

                        ' Only names present in newValues overwrite the stored ones.
                        If newValues.ContainsKey("firstName") Then

                            newUser.first_name = newValues("firstName")
                            updateMainData = True
                        End If
                        If newValues.ContainsKey("lastName") Then

                            newUser.last_name = newValues("lastName")
                            updateMainData = True
                        End If

                    End If

                    If updateMainData Then
                        newUsers.Add(newUser)
                        ' A new or changed user is raised at once and the user map is reloaded. Its
                        ' cards and memberships further down in this same change need its local id
                        ' from htUsers.
                        If newUsers.Count > 0 Then
                            RaiseUsersUpdated(newUsers)
                            newUsers.Clear()
                            htUsers = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                              False,
                                                              Nothing)
                        End If
                    End If

                    'Process group users
                    If newValues.ContainsKey("accessGroups") Then

                        ' Each new membership entry yields a group-user record, built from the
                        ' group id in its accessGroup href and the membership's own id from the
                        ' last segment of its href.
                        Dim accessGroups As JArray = newValues("accessGroups")

                        For Each jo As JObject In accessGroups
                            groupUser = New Ralvaria.Models.GroupUserData
                            ' The group id is the accessGroup href minus the accessGroups route
                            ' and slash. With route R and href R/12 it is "12".
                            Dim accessGroupID As String = CStr(jo("accessGroup")("href")).ToString.Substring(
                                m_APIDictionary("accessGroups").Length + 1)

                            ' The membership's own id is kept in external_data. Removals read from
                            ' oldValues find the local row through this value.
                            Dim sURLLastID As String = jo("href").ToString
                            Dim iLocationOfLastSlash As Integer = sURLLastID.LastIndexOf("/") + 1
                            Dim sGroupUserID As String = sURLLastID.Substring(iLocationOfLastSlash)
                            groupUser.external_data = sGroupUserID
                            If htUsers Is Nothing Then
                                htUsers = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                                            False,
                                                                            Nothing)
                            End If
                            If htGroups Is Nothing Then
                                GetTableMappingsIntoHashTable(LISTS.groups.ToString, m_sExternalIDField,
                                                                        False,
                                                                        Nothing)
                            End If
                            Dim groupIDHash As String = htGroups(GetExternalIDPrefix() & accessGroupID)
                            Dim userIDHash As String = htUsers(sExternalUserID)
                            Dim sbText As New StringBuilder
                            sbText.Append(accessGroupID)
                            sbText.Append("_")
                            sbText.Append(sExternalUserID)
                            groupUser.group_id = groupIDHash
                            groupUser.user_id = userIDHash
                            ' The external id joins the prefixed group id with the prefixed user
                            ' id. Group "12" and user "325" become prefix+"12_"+prefix+"325", the
                            ' same form MapGroupUsers builds in the full sync.
                            groupUser.external_id = GetExternalIDPrefix() & sbText.ToString
                            newGroupUserDictionary(groupUser.external_id) = groupUser
                            newGroupUser.Add(groupUser)
                        Next
                    End If
                    'Process Badges
                    If newValues.ContainsKey("cards") Then

                        ' Each card in newValues becomes a badge. Its user_id comes from the user
                        ' map reloaded after the user was raised above.
                        Dim cards As JArray = newValues("cards")
                        If htUsers Is Nothing Then
                            htUsers = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                                    False,
                                                                    Nothing)
                        End If

                        For Each jo As JObject In cards

                            badge = New Ralvaria.Models.BadgeData
                            Dim sBadgeURL As String = (jo("href"))
                            ' The badge id is the text after "cards/" in the card href, so
                            ' .../cards/9f gives prefix+"9f", the same form MapBadgeData uses.
                            Dim sBadgeExtenalID As String = GetExternalIDPrefix() & sBadgeURL.Substring(sBadgeURL.IndexOf("cards/") + 6)
                            If sType = "add" Then
                                badge.external_id = sBadgeExtenalID
                                badge.user_id = htUsers(sExternalUserID)
                                badge.external_data = (sExternalUserID)
                                badge.badge_no = (jo("number"))
                            ElseIf sType = "update" Then
                                ' For an update, an existing badge row is loaded whole; otherwise
                                ' a new badge is built from the card's number and the user's local
                                ' id.
                                Dim PriorityDataBadge As DataRow = GetBadgebyExternalID(sBadgeExtenalID)
                                If PriorityDataBadge Is Nothing Then
                                    badge.external_id = sBadgeExtenalID
                                    badge.user_id = htUsers(sExternalUserID)
                                    badge.badge_no = (jo("number"))
                                Else
                                    badge.Fill(PriorityDataBadge)
                                End If
                            End If

                            ' A missing or empty from/until sets the date to Nothing instead of
                            ' leaving any earlier value; present values are converted to local
                            ' time.
                            If jo.ContainsKey("from") AndAlso Not String.IsNullOrEmpty(jo("from")) Then
                                badge.activation_date = Convert.ToDateTime(jo("from")).ToLocalTime
                            Else
                                badge.activation_date = Nothing
                            End If
                            If jo.ContainsKey("until") AndAlso Not String.IsNullOrEmpty(jo("until")) Then
                                badge.expiration_date = Convert.ToDateTime(jo("until")).ToLocalTime
                            Else
                                badge.expiration_date = Nothing
                            End If

                            Dim statusResult As JToken = Nothing
                            ' An active status clears invalid; any other status stores its value
                            ' text. A status that is not an object leaves invalid as it was.
                            If jo.TryGetValue("status", statusResult) Then
                                If TypeOf (statusResult) Is JObject Then
                                    If CType(statusResult, JObject).ContainsKey("type") AndAlso CStr(jo("status")("type")) = "active" Then
                                        badge.invalid = ""
                                    Else
                                        badge.invalid = jo("status")("value")
                                    End If
                                End If
                            End If

                            ' Recorded so that a card appearing in both new and old values of the
                            ' same change is not queued for deletion below.
                            newBadgeDictionary(badge.external_id) = badge

                            newBadges.Add(badge)

                        Next

                    End If

                    'Pictures
                    If newValues.ContainsKey("@" & m_sPhotoFieldName) Then
                        ' A changed photo field is read from newValues, and the picture is keyed
                        ' to this change's user.
                        Dim picture As Ralvaria.Models.PictureData
                        picture = CheckGallagherImage(newValues, True, newUser.external_id)
                        'Add to the List
                        If picture IsNot Nothing Then
                            pictures.Add(picture)
                        End If

                    End If

                    'Revoked Badge Processing
                    'Check Database for this number.  No number. Badge is revoked and go ahead and delete otherwise(newBadge Events)
                    'If Number then add to badgedict
                    If oldValues IsNot Nothing Then
                        ' An old card is deleted only if this change did not re-add it and the old
                        ' entry has no number. Otherwise the new-badge path above handles it.
                        If oldValues.ContainsKey("cards") Then

                            For Each jo As JObject In oldValues("cards")
                                Dim badge2 As Ralvaria.Models.BadgeData = New Ralvaria.Models.BadgeData
                                Dim sBadgeURL As String = (jo("href"))
                                Dim sBadgeExtenalID As String = GetExternalIDPrefix() & sBadgeURL.Substring(sBadgeURL.IndexOf("cards/") + 6)
                                Dim sBadgeNumber As String = jo("number")
                                badge2.external_id = sBadgeExtenalID
                                If Not newBadgeDictionary.ContainsKey(sBadgeExtenalID) Then
                                    If String.IsNullOrEmpty(sBadgeNumber) Then
                                        badgesDelete.Add(badge2)
                                    End If
                                End If

                            Next
                        End If
                    End If

                    'Handle group users
                    If oldValues IsNot Nothing Then
                        If oldValues.ContainsKey("accessGroups") Then
                            For Each joGroup As JObject In oldValues("accessGroups")
                                Dim groupUser2 As New Ralvaria.Models.GroupUserData
                                Dim accessGroupID As String = joGroup("href")
                                Dim sExternalIDGroups As String = GetExternalIDPrefix() & accessGroupID.ToString.Substring(accessGroupID.IndexOf("access_groups/") + 14)
                                Dim sURLLastID As String = joGroup("href").ToString
                                Dim iLocationOfLastSlash As Integer = sURLLastID.LastIndexOf("/") + 1

                                groupUser2.external_data = sURLLastID.Substring(iLocationOfLastSlash)

                                If htUsers Is Nothing Then
                                    htUsers = GetTableMappingsIntoHashTable(LISTS.users.ToString, m_sExternalIDField,
                                                                                False,
                                                                                Nothing)
                                End If
                                If htGroups Is Nothing Then
                                    htGroups = GetTableMappingsIntoHashTable(LISTS.groups.ToString, m_sExternalIDField,
                                                                                False,
                                                                                Nothing)
                                End If
                                ' Reads the external_id of the groups_users row whose
                                ' external_data equals that membership id. An empty result means
                                ' no local row, so nothing is queued for deletion.
                                Dim sgroupUserExternalID As String = g_dbConn.GetFieldFromField(groupUser2.external_data, LISTS.groups_users.ToString, "external_id", "", Nothing, Nothing, "external_data", "")
                                If Not String.IsNullOrEmpty(sgroupUserExternalID) Then

                                    groupUser2.external_id = sgroupUserExternalID

                                    ' A membership re-added in the same change is kept rather than
                                    ' deleted.
                                    If Not newGroupUserDictionary.ContainsKey(groupUser2.external_id) Then

                                        groupUsersDelete.Add(groupUser2)
                                    End If
                                End If

                            Next

                        End If

                    End If

                    ' Everything this change produced is raised and cleared here, before the next
                    ' change item is read.
                    If pictures.Count > 0 Then
                        RaisePicturesUpdated(pictures)
                        pictures.Clear()
                    End If
                    If newBadges.Count > 0 Then
                        RaiseBadgesUpdated(newBadges)
                        newBadges.Clear()
                    End If
                    If badgesDelete.Count > 0 Then
                        RaiseBadgesRemoved(badgesDelete)
                        badgesDelete.Clear()
                    End If
                    If newGroupUser.Count > 0 Then
                        RaiseGroupsUsersUpdated(newGroupUser)
                        newGroupUser.Clear()
                    End If
                    If groupUsersDelete.Count > 0 Then
                        RaiseGroupsUsersRemoved(groupUsersDelete)
                        groupUsersDelete.Clear()
                    End If

                Next

            End If
        End While
        ' Final flush after the loop. The per-item flush has usually emptied these lists already.
        If pictures.Count > 0 Then
            RaisePicturesUpdated(pictures)
        End If
        If newBadges.Count > 0 Then
            RaiseBadgesUpdated(newBadges)
        End If
        If badgesDelete.Count > 0 Then
            RaiseBadgesRemoved(badgesDelete)
        End If
        If newGroupUser.Count > 0 Then
            RaiseGroupsUsersUpdated(newGroupUser)
        End If
        If groupUsersDelete.Count > 0 Then
            RaiseGroupsUsersRemoved(groupUsersDelete)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Polls the event feed from the stored cursor and turns each entry event into a user's last
    ''' zone. Collected results are raised once after the loop, including those gathered before an
    ''' exception stopped it.
    ''' </summary>
    Private Function GetEventsOccupancy() As Boolean
        Dim jData As JObject
        Dim lUserLastZones As New List(Of Ralvaria.Models.BaseData)
        Dim bReturn As Boolean = True
        Dim conn As DbConnection = Nothing

        ' As with the change feed, an empty cursor is seeded from the first page's "next" link,
        ' and that first page's events are not processed.
        If m_sEventOccupancyURL = "" Then
            jData = GetGenericGallagherAPIData("events")
            If jData.ContainsKey("next") Then
                m_sEventOccupancyURL = jData("next")("href")
                RaiseTableStateChangedFromDataManager("eventOccupancyURL", m_sEventOccupancyURL)

            End If
        End If

        Dim bContinue As Boolean = True

        Try
            'Open a single database connection for this message... Find ID From The Field is VERY resource heavy... According to DB Monitor
            conn = g_dbConn.CreateDbConnection()
            ' One connection is shared by every MapUserLastZone call in this run, because each
            ' call runs a zone lookup.
            conn.Open()

            While bContinue
                jData = (GetEventOccupancy(m_sEventOccupancyURL))

                ' The cursor is stored and persisted before the page's events are mapped, so a
                ' mapping failure does not replay the page.
                m_sEventOccupancyURL = (jData("next")("href"))
                RaiseTableStateChangedFromDataManager("eventOccupancyURL", m_sEventOccupancyURL)
                ' Events come under "events" in this feed, not "results".
                Dim jResults As Newtonsoft.Json.Linq.JArray = jData("events")

                'End the loop
                If jResults Is Nothing OrElse jResults.Count = 0 Then
                    bContinue = False
                Else

                    For Each jItem As JObject In jResults
                        'Map To UserLastZone Data
                        Dim userLastZone As Ralvaria.Models.UserLastZoneData = MapUserLastZone(jItem, conn)
                        ' Events whose zone cannot be resolved come back as Nothing and are
                        ' dropped.
                        If userLastZone IsNot Nothing Then
                            lUserLastZones.Add(userLastZone)
                        End If
                    Next
                End If
            End While


        Catch ex As Exception
            ' Any failure, including a failed page that leaves jData as Nothing, ends polling and
            ' makes the method return False. The connection is closed in the Finally.
            RaiseLoggedEvent("Failed to Get Occupancy: " & ex.Message, Logging.LOG_TYPE.DEBUG)
            bReturn = False
        Finally

            If conn IsNot Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        'update user last zone
        If lUserLastZones.Count > 0 Then
            RaiseUsersLastZoneUpdated(lUserLastZones)
        End If


        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a user from names and the prefixed cardholder id. When bMapCustomField is set, it
    ''' also copies each configured custom field either onto a typed user property or into a
    ''' numbered UDF slot.
    ''' </summary>
    Private Function MapUserData(jObj As JObject, bMapCustomField As Boolean) As Ralvaria.Models.UserData
        Dim user As New Ralvaria.Models.UserData
        Try

            user.first_name = jObj("firstName")
            user.last_name = jObj("lastName")

            ' A missing id throws, so the user becomes Nothing and the caller leaves it out.
            user.external_id = GetExternalIDPrefix() + (jObj("id")).ToString

        Catch ex As Exception
            user = Nothing
            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping User Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping User Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        'Check for Custom Fields
        If bMapCustomField AndAlso user IsNot Nothing Then
            Dim htUserCustomFields As New Hashtable
            Try

                'build the custom user field hash table
                If m_htCustomUserFields IsNot Nothing Then
                    If m_htCustomUserFields.Count > 0 Then

                        For Each sFieldName As String In (m_htCustomUserFields.Keys)
                            ' The key is the remote field name and the value is the local target
                            ' name; entries with either part empty are skipped.
                            Dim sDMFieldName As String = m_htCustomUserFields.Item(sFieldName)

                            'Verify that a name was passed
                            If Not String.IsNullOrEmpty(sDMFieldName) Then
                                'Check for valid datamanager field
                                If Not String.IsNullOrEmpty(sFieldName) Then
                                    'Add to the hashtable, but first get the value of XPE
                                    Dim sFieldValue As String = Nothing
                                    Try
                                        ' Custom values are read under "@"+name, the same way the
                                        ' photo field is read.
                                        If jObj.ContainsKey("@" & sFieldName) Then
                                            sFieldValue = jObj("@" & sFieldName)
                                        End If
                                    Catch ex As Exception
                                        'Reset the field to nothing
                                        sFieldValue = Nothing
                                    End Try
                                    ' A local name containing "(UDF" means a numbered user-defined
                                    ' field. The number parsed from it becomes the key in
                                    ' htCustomFields, and empty values are not stored.
                                    If sDMFieldName.Contains("(UDF") Then
                                        Dim sUDFText As String = cBaseDataManager.ParseUDFText(sDMFieldName)
                                        If Not String.IsNullOrEmpty(sUDFText) Then
                                            Dim iUDF As Integer = -1
                                            ' If the parsed text is not a number, TryParse sets
                                            ' iUDF to 0, so the value is stored under key 0.
                                            Integer.TryParse(sUDFText, iUDF)
                                            If Not String.IsNullOrEmpty(sFieldValue) Then
                                                htUserCustomFields.Item(iUDF) = sFieldValue
                                            End If
                                        End If
                                    Else
                                        'Set the user field
                                        If Not String.IsNullOrEmpty(sFieldValue) Then
                                            ' Other local names are set by name on the UserData
                                            ' type through SetUserCustomField.
                                            SetUserCustomField(GetType(UserData), user, sDMFieldName, sFieldValue)
                                        End If
                                    End If
                                End If

                            End If
                        Next

                        'Add to the main user object
                        If htUserCustomFields.Count > 0 Then
                            user.htCustomFields = htUserCustomFields
                        End If
                    End If
                End If
            Catch ex As Exception

                RaiseLoggedEvent("Failed to set Custom field for user: " & user.first_name & " " & user.last_name, Logging.LOG_TYPE.ERROR)
            End Try

        End If

        Return user
    End Function


    ''' <summary>
    ''' Builds a picture keyed like a user, the prefix plus the cardholder id, so the local side can
    ''' pair it with its user.
    ''' </summary>
    Private Function MapPictureData(jObj As JObject, baPic As Byte(), Optional sUserID As String = "") As Ralvaria.Models.PictureData
        Dim pic As New Ralvaria.Models.PictureData
        Try
            ' With no id passed in, the id is read from the JSON item, which is the full-sync
            ' case.
            If sUserID = "" Then
                sUserID = (jObj("id"))
            End If

            pic.external_id = GetExternalIDPrefix() + sUserID
            pic.picture = (baPic)
        Catch ex As Exception
            pic = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Picture Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Picture Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return pic
    End Function

    ''' <summary>
    ''' Builds a time zone from the prefixed schedule id and its name; a missing id makes the result
    ''' Nothing.
    ''' </summary>
    Private Function MapTimezoneData(jObj As JObject) As Ralvaria.Models.TimezoneData
        Dim lTZ As New Ralvaria.Models.TimezoneData
        Try
            lTZ.external_id = GetExternalIDPrefix() + (jObj("id")).ToString
            lTZ.name = (jObj("name"))
        Catch ex As Exception
            lTZ = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Timezone Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Timezone Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return lTZ
    End Function


    ''' <summary>
    ''' Builds one interval from a schedule's detail and returns its description through
    ''' sDescription. A schedule with no dayCategories gives Nothing.
    ''' </summary>
    Private Function MapTimeZoneIntervalData(jObj As JObject, timezoneExternalId As String, Optional ByRef sDescription As String = "") As Ralvaria.Models.TimezoneIntervalData
        Dim retVal As New Ralvaria.Models.TimezoneIntervalData
        Try
            sDescription = (jObj("description"))

            Dim schedules As JArray = jObj("dayCategories")
            ' Returns Nothing here, and the caller then skips the interval but still adds the time
            ' zone.
            If schedules Is Nothing OrElse schedules.Count = 0 Then
                Return Nothing
            End If
            retVal.external_id = GetExternalIDPrefix() + timezoneExternalId

            'Not sure what improvement would be for this as I could have 5 therefore 5 intervals?  
            For Each schedule As JObject In schedules

                ' Start and end come from the first two entries of each category's times. When
                ' several categories carry times, the last one processed supplies the final
                ' values.
                Dim times As JArray = schedule("times")
                If times IsNot Nothing Then
                    If times.Count > 0 Then
                        Dim StartTime As String = (times(0)("time"))
                        ' The time text is anchored to the fixed date in the literal so only the
                        ' time of day matters; "08:30" becomes 08:30 on that day.
                        Dim t1 As DateTime = DateTime.Parse("1970-01-01 " & StartTime)
                        retVal.start_time = t1
                    End If
                    If times.Count > 1 Then
                        Dim EndTime As String = (times(1)("time"))
                        Dim t1 As DateTime = DateTime.Parse("1970-01-01 " & EndTime)
                        retVal.end_time = t1
                    End If
                End If
                Dim sdayCategoryName As JObject = jObj("dayCategory")
                If sdayCategoryName IsNot Nothing Then
                    Dim sdayCategory As String = (sdayCategoryName("name"))
                End If
            Next

            Dim sbText As New StringBuilder

            Dim scheduledItems As JArray = jObj("scheduledItems")
            'Building a string of comma delimited ID's for Access level association
            If scheduledItems IsNot Nothing AndAlso scheduledItems.Count = 0 Then
                For Each schedule As JObject In schedules
                    Dim sHref As String = (jObj("href"))
                    If sHref IsNot Nothing Then
                        Dim segments As String() = sHref.Split("/"c)
                        Dim sID = segments(segments.Length - 1)
                        If sHref.Contains("access_groups") Then
                            sbText.Append(sID)
                            sbText.Append(",")
                        ElseIf sHref.Contains("access_zones") Then

                        End If
                    End If
                Next
                retVal.external_data = sbText.ToString
            End If

        Catch ex As Exception
            retVal = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Timezone Interval Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Timezone Interval Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Builds a badge type from the prefixed card type id and its name. UpdateBadgeTypes leaves out
    ''' types whose mapping failed.
    ''' </summary>
    Private Function MapBadgeTypesData(jObj As JObject) As Ralvaria.Models.BadgeTypeData
        Dim bt As New Ralvaria.Models.BadgeTypeData
        Try
            bt.external_id = GetExternalIDPrefix() & jObj("id").ToString
            bt.name = (jObj("name"))
        Catch ex As Exception
            bt = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Badge Types Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Badge Types Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return bt
    End Function

    ''' <summary>
    ''' Returns one badge per card in the cardholder's "cards" array, each linked to its local user
    ''' and, when known, its local badge type. It returns an empty list when the array is missing.
    ''' </summary>
    Private Function MapBadgeData(jObj As JObject, ByRef htUsers As Hashtable, ByRef htBadgeTypes As Hashtable) As List(Of Ralvaria.Models.BadgeData)
        Dim xLib As New List(Of Ralvaria.Models.BadgeData)
        Try

            Dim jaBadges As JArray = jObj("cards")

            If jaBadges IsNot Nothing Then
                Dim sUserID As String = ""
                Dim badgeTypeExternalId As String = ""
                Try
                    ' Cards are mapped inside one Try. An exception on one card skips the rest of
                    ' that cardholder's cards, while the badges already added are kept.
                    For Each jItem As JObject In jaBadges
                        Dim badgeEntity As New Ralvaria.Models.BadgeData
                        'Pull from the DB if needed
                        sUserID = GetExternalIDPrefix() & jObj("id").ToString
                        badgeEntity.badge_no = jItem("number")
                        Dim sHref As String = (jItem("href"))
                        ' The badge id is the text after "cards/" in the card href, so
                        ' .../cards/9f gives prefix+"9f".
                        Dim sBadgeExtenalID As String = GetExternalIDPrefix() & sHref.Substring(sHref.IndexOf("cards/") + 6)
                        badgeEntity.external_id = sBadgeExtenalID
                        badgeEntity.user_id = htUsers(sUserID)
                        ' The badge type is the last segment of the type href; it is set only when
                        ' that prefixed id is in the map, otherwise badge_type_id keeps its
                        ' default.
                        Dim badgeTypeSegments As String() = CStr(DirectCast(jItem("type"), JObject)("href")).Split("/"c)
                        Dim sID = badgeTypeSegments(badgeTypeSegments.Length - 1)
                        If htBadgeTypes IsNot Nothing AndAlso htBadgeTypes.ContainsKey(GetExternalIDPrefix() & sID) Then
                            badgeTypeExternalId = GetExternalIDPrefix() + sID
                            badgeEntity.badge_type_id = CInt(htBadgeTypes(badgeTypeExternalId))
                        End If

                        If m_bEnableVerboseDMLogs Then
                            RaiseLoggedEvent("Badge No: " & badgeEntity.badge_no & " External ID: " & badgeEntity.external_id & " User ID: " & badgeEntity.user_id & " User External ID: " & sUserID & " Badge Type ID: " & badgeEntity.badge_type_id & " Badge Type External ID: " & badgeTypeExternalId, Logging.LOG_TYPE.INFORMATION)
                        End If

                        ' Dates are converted to local time. If a conversion fails, the card ends
                        ' the loop through the Catch below.
                        badgeEntity.activation_date = Convert.ToDateTime(jItem("from")).ToLocalTime
                        badgeEntity.expiration_date = Convert.ToDateTime(jItem("until")).ToLocalTime
                        ' An active status clears invalid; any other status stores its value text.
                        If CStr(jItem("status")("type")) = "active" Then
                            badgeEntity.invalid = ""
                        Else
                            badgeEntity.invalid = (jItem("status")("value"))
                        End If

                        xLib.Add(badgeEntity)
                    Next
                Catch ex As Exception
                    ' With verbose logging, the failing user id is logged together with whether
                    ' the user map holds it.
                    If m_bEnableVerboseDMLogs Then
                        RaiseLoggedEvent("Failed to map Badge: Could not parse card info: User ID:" & sUserID & ex.Message, Logging.LOG_TYPE.INFORMATION)
                        If sUserID <> "" Then
                            RaiseLoggedEvent("Failed Gallagher User ID:" & sUserID, Logging.LOG_TYPE.INFORMATION)
                            If htUsers.ContainsKey(sUserID) Then
                                RaiseLoggedEvent("Failed XPE User ID:" & htUsers(sUserID), Logging.LOG_TYPE.INFORMATION)
                            Else
                                RaiseLoggedEvent("Failed XPE User ID.  Hash does not contian key: " & sUserID, Logging.LOG_TYPE.INFORMATION)
                            End If
                        End If
                    End If
                End Try
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Failed to map Badge: Could not parse card array" & ex.Message, Logging.LOG_TYPE.DEBUG)
        End Try

        Return xLib
    End Function

    ''' <summary>
    ''' Builds a group from the raw remote id and name; the id is stored as returned, without
    ''' GetExternalIDPrefix.
    ''' </summary>
    Private Function MapGroupData(jObj As JObject) As Ralvaria.Models.GroupData
        Dim groupEntity As New Ralvaria.Models.GroupData
        Try

            groupEntity.external_id = (jObj("id"))
            groupEntity.name = (jObj("name"))

        Catch ex As Exception
            groupEntity = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Group Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Group Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return groupEntity
    End Function

    ''' <summary>
    ''' Returns one membership per accessGroups entry. Each has the prefixed group id, the prefixed
    ''' user id, and the membership id kept as external_data.
    ''' </summary>
    Private Function MapGroupUsers(jObj As JObject, ByRef htUsers As Hashtable, ByRef htGroups As Hashtable) As List(Of Ralvaria.Models.GroupUserData)
        Dim xLib As New List(Of Ralvaria.Models.GroupUserData)
        Try
            Dim jaGroupUser As JArray = jObj("accessGroups")

            If jaGroupUser IsNot Nothing Then
                For Each jItem As JObject In jaGroupUser
                    Dim entity As New Ralvaria.Models.GroupUserData
                    'Pull from the DB if needed
                    Dim sGroupID As String = ""
                    ' Entries without an accessGroup are skipped, and a failing entry is logged
                    ' and skipped without stopping the rest.
                    If jItem("accessGroup") IsNot Nothing Then
                        Try
                            sGroupID = (jItem("accessGroup")("href"))
                            Dim iLocationOfLastSlash As Integer = sGroupID.LastIndexOf("/") + 1
                            ' The group id is the last segment of the accessGroup href. For
                            ' .../access_groups/12 it is prefix+"12".
                            sGroupID = GetExternalIDPrefix() & sGroupID.Substring(iLocationOfLastSlash)
                            Dim sUserID As String = GetExternalIDPrefix() & jObj("id").ToString()
                            ' The external id joins the prefixed group id and the prefixed user id
                            ' with "_", the same form the change feed builds.
                            Dim sGroupUsersExternalID = sGroupID & "_" & sUserID
                            entity.external_id = sGroupUsersExternalID
                            Dim sURLLastID As String = jItem("href").ToString
                            Dim iLocationOfLastSlash2 As Integer = sURLLastID.LastIndexOf("/") + 1
                            Dim sSecondGroupUserID As String = sURLLastID.Substring(iLocationOfLastSlash2)
                            entity.external_data = sSecondGroupUserID
                            ' Local ids come from the maps; a group or user missing there leaves
                            ' the field as Nothing.
                            entity.group_id = htGroups(sGroupID)
                            entity.user_id = htUsers(sUserID)
                            xLib.Add(entity)
                        Catch ex As Exception
                            RaiseLoggedEvent("Error mapping Group User Data: " & jItem.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Group User Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Group User Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return xLib
    End Function

    ''' <summary>
    ''' Builds a zone from the prefixed remote id and name.
    ''' </summary>
    Private Function MapZoneData(jObj As JObject) As Ralvaria.Models.ZoneData
        Dim zone As New Ralvaria.Models.ZoneData
        Try
            zone.external_id = GetExternalIDPrefix() + (jObj("id")).ToString
            zone.name = (jObj("name"))
        Catch ex As Exception
            zone = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Zone Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Zone Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return zone
    End Function

    ''' <summary>
    ''' Builds a door and resolves its entry and exit zones through the zone map. A missing id makes
    ''' the result Nothing, and a missing zone leaves that side unset.
    ''' </summary>
    Private Function MapDoorData(jObj As JObject, ByRef htZones As Hashtable) As Ralvaria.Models.DoorData
        Dim door As New Ralvaria.Models.DoorData
        Dim sZone1 As String = ""
        Dim sZone2 As String = ""
        Try
            door.external_id = GetExternalIDPrefix() + (jObj("id")).ToString
            door.name = (jObj("name"))
            ' The entry zone goes into zone_2_id and the exit zone into zone_1_id; AddActivity
            ' reads these same two columns when it picks an end zone.
            If jObj("entryAccessZone") IsNot Nothing Then
                sZone1 = (jObj("entryAccessZone")("href"))
                Dim iLocationOfLastSlash As Integer = sZone1.LastIndexOf("/") + 1
                door.zone_2_id = htZones(GetExternalIDPrefix() & sZone1.Substring(iLocationOfLastSlash))
            End If
            If jObj("exitAccessZone") IsNot Nothing Then
                sZone2 = (jObj("exitAccessZone")("href"))
                Dim iLocationOfLastSlash As Integer = sZone2.LastIndexOf("/") + 1
                door.zone_1_id = htZones(GetExternalIDPrefix() & sZone2.Substring(iLocationOfLastSlash))
            End If
        Catch ex As Exception
            door = Nothing

            If m_bEnableVerboseDMLogs Then
                RaiseLoggedEvent("Error mapping Door Data: " & jObj.ToString & vbCrLf & ex.Message, Logging.LOG_TYPE.INFORMATION)
            Else
                RaiseLoggedEvent("Error mapping Door Data. Error shown with verbose logging enabled", Logging.LOG_TYPE.ERROR)
            End If
        End Try

        Return door
    End Function

    ''' <summary>
    ''' Builds one group-zone link from an access entry. The group id is the local id passed in, and
    ''' the zone id is resolved through the zone map.
    ''' </summary>
    Private Function MapGroupZones(jObj As JObject, ByRef htZones As Hashtable, sGroupID As String) As Ralvaria.Models.GroupZoneData
        Dim groupZone As New Ralvaria.Models.GroupZoneData
        Dim sZoneNumber As String = ""
        Try
            If jObj("accessZone") IsNot Nothing Then
                sZoneNumber = (jObj("accessZone")("href"))

                If sZoneNumber IsNot Nothing Then
                    Dim iLocationOfLastSlash As Integer = sZoneNumber.LastIndexOf("/") + 1
                    ' The last segment of the zone href, prefixed, is the key into the zone map.
                    sZoneNumber = GetExternalIDPrefix() & sZoneNumber.Substring(iLocationOfLastSlash)
                    groupZone.group_id = (sGroupID)
                    groupZone.zone_id = (htZones(sZoneNumber))
                    ' The link's external id joins the local group id with the local zone id.
                    ' Group 7 and zone 12 give prefix+"7_12", so a local id change shows up as a
                    ' new link.
                    groupZone.external_id = GetExternalIDPrefix() & sGroupID & "_" & htZones(sZoneNumber)
                    Return groupZone
                Else
                    Return Nothing
                End If
            Else
                Return Nothing

            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns one event into a user's current zone. It uses the prefixed cardholder id, the event
    ''' time, and the local id of the event's entry zone, and returns Nothing whenever a field is
    ''' missing or the zone is unknown locally.
    ''' </summary>
    Private Function MapUserLastZone(jObj As JObject, conn As DbConnection) As Ralvaria.Models.UserLastZoneData
        Dim userLastZone As New Ralvaria.Models.UserLastZoneData

        Try
            Dim sZone As String = ""
            userLastZone.external_id = ((jObj("cardholder")("id")))
            userLastZone.external_id = GetExternalIDPrefix() & userLastZone.external_id
            userLastZone.current_zone_timestamp = (jObj("time"))
            ' The timestamp's kind is cleared to Unspecified, so the stored time is not converted
            ' again on its way out.
            userLastZone.current_zone_timestamp = DateTime.SpecifyKind(userLastZone.current_zone_timestamp,
                                                                       DateTimeKind.Unspecified)
            userLastZone.last_seen_timestamp = userLastZone.current_zone_timestamp
            ' iType is read but does not change the result. An event without a type throws,
            ' though, and is dropped.
            Dim iType As Integer = (jObj("type")("id"))
            'Add the entry access zone for all events, FS-436
            sZone = (jObj("entryAccessZone")("id"))
            sZone = GetExternalIDPrefix() & sZone

            If sZone IsNot "" Then
                'ID already complete
                Dim zoneID As Integer = g_dbConn.GetIDFromField(sZone, LISTS.zones.ToString, "external_id", -1, True, conn, Nothing, False)

                ' The zone lookup returns the -1 default when no row matches, and the event is
                ' then dropped.
                If zoneID > 0 Then
                    userLastZone.current_zone_id = zoneID
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return userLastZone
    End Function
    ''' <summary>
    ''' Sends a local access event to the remote API and/or moves the cardholder's location there.
    ''' It reads the door, end zone and user rows to build the hrefs, and returns an ACTIVITY_RESULT
    ''' the caller can act on.
    ''' </summary>
    Public Overrides Function AddActivity(activityData As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT

        'Check to see if the door is in XPE.
        Dim doorExists = g_dbConn.GetFieldFromID(activityData.door_id, LISTS.doors.ToString, "external_id")
        If String.IsNullOrEmpty(doorExists) Then
            sErr = "Activity not sent: Door is local to XPressEntry"
            Return ACTIVITY_RESULT.RESULT_SKIP
        End If

        RaiseLoggedEvent("Sending Activity", Logging.LOG_TYPE.DEBUG)
        ' Starts as OK, so with event sending disabled the location update still runs.
        Dim iResult As ACTIVITY_RESULT = ACTIVITY_RESULT.RESULT_OK
        Dim iDoorID As String = activityData.door_id
        Dim iUserID As String = activityData.user_id
        Dim sEndZoneID As String = activityData.zone_end_id
        Dim sAccessGranted As String = activityData.entry_granted
        Dim sZone2ID As String = ""
        Dim sZone2ExternalID As String = ""
        Dim sZone2Name As String = ""
        Dim sZone1ID As String = ""
        Dim sZone1ExternalID As String = ""
        Dim sZone1Name As String = ""
        Dim sDoorExternalID As String = ""
        Dim sDoorName As String = ""
        Dim sEndZoneExternalID As String = ""
        Dim sEndZoneName As String = ""
        Dim sUserExternalID As String = ""
        Dim sUserFirstName As String = ""
        Dim sUserLastName As String = ""
        Dim sBadgeNo As String = activityData.badge_no
        Dim sSQL As String = ""

        Dim activityTimestamp As DateTime = activityData.timestamp.ToLocalTime

        Try
            ' With both posts disabled the method returns OK without querying anything.
            If m_bEnableSendEvent OrElse m_bEnableOccupancyUpdate Then
                'Setting Entry Zone. If two zones not equal, not always a 2 zone door
                'Translation: Pull Door and Card Reader Zones as End Zone is not always correct
                If activityData.zone_start_id <> activityData.zone_end_id Then

                    ' Door data is read only when start and end zones differ. Otherwise the door
                    ' name and external id stay empty and the end zone is the activity's own.
                    sSQL = "SELECT * from doors where id=" & activityData.door_id
                    RaiseLoggedEvent("DB Query: " & sSQL, Logging.LOG_TYPE.INFORMATION)
                    'Retrieve and update the card data
                    Dim drDoor As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)

                    'Check the result
                    If drDoor Is Nothing Then
                        Return ACTIVITY_RESULT.RESULT_DB_ERR
                    ElseIf drDoor.Count <> 1 Then
                        sErr = "Activity invalid doors data."
                        Return ACTIVITY_RESULT.RESULT_CONTENT_ERR
                    Else
                        'Pick the zone other than the End Zone
                        If modGeneral.NullToInteger(drDoor(0)("zone_2_id"), -1) = activityData.zone_end_id Then
                            sEndZoneID = modGeneral.NullToString(drDoor(0)("zone_2_id"), "")
                        Else
                            sEndZoneID = modGeneral.NullToString(drDoor(0)("zone_1_id"), "")
                        End If
                        sDoorExternalID = modGeneral.NullToString(drDoor(0)("external_id"), "")
                        sDoorName = modGeneral.NullToString(drDoor(0)("name"), "")
                    End If
                End If


                ' A DB error yields RESULT_DB_ERR; zero or several rows yield RESULT_CONTENT_ERR,
                ' and the same holds for the user query below.
                sSQL = "Select * from zones where id = " & sEndZoneID
                Dim zData As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If zData Is Nothing Then
                    Return ACTIVITY_RESULT.RESULT_DB_ERR
                ElseIf zData.Count <> 1 Then
                    sErr = "Invalid End Zone"
                    Return ACTIVITY_RESULT.RESULT_CONTENT_ERR
                Else
                    sEndZoneExternalID = modGeneral.NullToString(zData(0)("external_id"), "")
                    sEndZoneName = modGeneral.NullToString(zData(0)("name"), "")
                End If

                sSQL = "Select * from users where id = " & activityData.user_id

                Dim uData As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)
                If uData Is Nothing Then
                    Return ACTIVITY_RESULT.RESULT_DB_ERR
                ElseIf uData.Count <> 1 Then
                    sErr = "User not Found"
                    Return ACTIVITY_RESULT.RESULT_CONTENT_ERR
                Else
                    'uData(0) will include all the user fields
                    sUserExternalID = modGeneral.NullToString(uData(0)("external_id"), "")
                    sUserFirstName = modGeneral.NullToString(uData(0)("first_name"), "")
                    sUserLastName = modGeneral.NullToString(uData(0)("last_name"), "")
                End If

                ' sAccessGranted is a string tested as a Boolean, so it must convert, as "True" or
                ' "False" do.
                Dim sAccess As String
                If sAccessGranted Then
                    sAccess = "Access Granted"
                Else
                    sAccess = "Access Denied"
                End If

                'Hold the end access zone as it is used for the event and occupancy link
                Dim endAccessZone As New GallagherGenericPostData.genereicHref
                ' Remote hrefs are rebuilt as route + "/" + the external id without its prefix.
                ' Zone "P12" under route R gives R/12.
                endAccessZone.href = m_APIDictionary("accessZones") & "/" & RemoveDMPrefix(sEndZoneExternalID)

                'BEGIN New Event Generation
                If m_bEnableSendEvent Then
                    'Set the Event type Manually for now
                    Dim eventType As New GallagherGenericPostData.genereicHref
                    ' The event type id is fixed in the href literal.
                    eventType.href = m_APIDictionary("events") & "/types/4000"

                    'Set the source door
                    Dim sourceDoor As New GallagherGenericPostData.genereicHref
                    sourceDoor.href = m_APIDictionary("doors") & "/" & RemoveDMPrefix(sDoorExternalID)

                    'Set the source Cardholder
                    Dim sourceCardholder As New GallagherGenericPostData.genereicHref
                    sourceCardholder.href = m_APIDictionary("cardholders") & "/" & RemoveDMPrefix(sUserExternalID)

                    'Access granted description
                    Dim sAccessDescription As String = $"{sAccess} to {sEndZoneName} through Door {sDoorName} for cardholder {sUserLastName}, {sUserFirstName} with Badge ({sBadgeNo})"
                    ' The timestamp goes back to UTC, and the letters T and Z are copied literally
                    ' by the format string.
                    Dim body As New GallagherEventPostData With {
                        .time = activityTimestamp.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ssZ"),
                        .type = eventType,
                        .source = sourceDoor,
                        .cardholder = sourceCardholder,
                        .entryAccessZone = endAccessZone,
                        .priority = PRIORITY_ALARM_VALUE,
                        .message = sAccessDescription
                    }

                    'Serialize the object to be passed to the Gallagher API
                    Dim sSerialPostBody As String = JsonConvert.SerializeObject(body)
                    ' The event post's result decides whether the location update runs.
                    iResult = PostGallagherAPIData("events", sSerialPostBody, sErr)
                End If

                'BEGIN location update
                If iResult = ACTIVITY_RESULT.RESULT_OK AndAlso m_bEnableOccupancyUpdate Then
                    'Set the location body as there is only one parameter and that is zone(Location)
                    Dim bodyID As New GallagherCardholderLocationPostData With {
                        .accessZone = endAccessZone
                    }

                    'Serialize the object to be passed to the Gallagher API
                    Dim sSerialPostBodyID As String = JsonConvert.SerializeObject(bodyID)
                    ' The location update posts to cardholders/<id>/update_location with only the
                    ' end zone in the body.
                    iResult = PostGallagherAPIData("cardholders", sSerialPostBodyID, sErr, "/" & RemoveDMPrefix(sUserExternalID) & "/update_location")
                End If
            Else
                RaiseLoggedEvent("Sending Activity Events and Location Disabled", Logging.LOG_TYPE.DEBUG)
                ' Nothing was sent, and the result is still OK.
                Return iResult
            End If
        Catch ex As Exception
            ' Any exception, including one rethrown from PostGallagherAPIData, becomes RESULT_SKIP
            ' with the exception text in sErr.
            sErr = "Error in send activity: " & GetExceptionText(ex)
            iResult = ACTIVITY_RESULT.RESULT_SKIP
            RaiseLoggedEvent("Send Activity Failed", Logging.LOG_TYPE.ERROR)
        End Try


        Return iResult
    End Function
    ''' <summary>
    ''' IRestResponse gives back useful error data for troubleshooting
    ''' </summary>
    ''' <param name="sAPIRoute"></param>
    ''' <param name="sJsonBody"></param>
    ''' <param name="sErr"></param>
    Private Function PostGallagherAPIData(sAPIRoute As String, sJsonBody As String, ByRef sErr As String, Optional sAdditonalAPIRoute As String = "") As ACTIVITY_RESULT

        ' The route key must be one of the seeded keys, and the suffix is appended as given, for
        ' example "/325/update_location".
        Dim sApiRequest As String = m_APIDictionary(sAPIRoute) & sAdditonalAPIRoute
        Dim rClient As IRestClient
        'Must pass filters as param as the client adds it to the base route and executes the Post request
        Try
            ' A URL that cannot be parsed raises UriFormatException while the client is built. It
            ' is reported as a likely bad port; any other exception is rethrown to AddActivity.
            rClient = BuildRestClient(sAPIURL:=sApiRequest, sFilters:="")
        Catch urlex As UriFormatException
            sErr = "Possible Invalid port: " & m_iPort.ToString
            Return ACTIVITY_RESULT.RESULT_CONNECTION_ERR
        Catch ex As Exception
            Throw
        End Try

        Dim rRequest = New RestRequest(Method.POST)
        rClient.FollowRedirects = False

        ' The body is already serialized JSON text and is handed to RestSharp's AddJsonBody as is.
        rRequest.AddJsonBody(sJsonBody)
        RaiseLoggedEvent("API Post Route:" & sAPIRoute, Logging.LOG_TYPE.INFORMATION)
        RaiseLoggedEvent("API Post Data:" & sJsonBody, Logging.LOG_TYPE.INFORMATION)
        Dim rResponse = rClient.Execute(rRequest)

        If rResponse.IsSuccessful Then
            Return ACTIVITY_RESULT.RESULT_OK
        Else
            'Determine specific action is needed
            If rResponse.StatusCode = Net.HttpStatusCode.InternalServerError OrElse rResponse.StatusCode = Net.HttpStatusCode.NotFound Then
                sErr = "Internal server error: " + rResponse.StatusCode.ToString
                Return ACTIVITY_RESULT.RESULT_CONNECTION_ERR
            ElseIf rResponse.StatusCode = 0 Then
                sErr = "Cannot connect to server"
                Return ACTIVITY_RESULT.RESULT_CONNECTION_ERR
            Else
                ' Any other failing status is logged and the activity is skipped.
                Dim sErrMessage = "Error Posting API Data: " & rResponse.StatusDescription & " : " & rResponse.StatusDescription
                If Not String.IsNullOrEmpty(rResponse.ErrorMessage) Then
                    sErrMessage = sErrMessage & vbCrLf & rResponse.ErrorMessage
                End If

                If Not rResponse.ErrorException Is Nothing Then
                    sErrMessage = sErrMessage & vbCrLf & GetExceptionText(rResponse.ErrorException)
                End If
                RaiseLoggedEvent(sErrMessage, Logging.LOG_TYPE.ERROR)
                Return ACTIVITY_RESULT.RESULT_SKIP
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the first users row with this external id, or Nothing. Single quotes are doubled
    ''' before the id is placed in the SQL text, and a Nothing id is treated as empty.
    ''' </summary>
    Private Function GetUserbyExternalID(sExternalID As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow

        Dim sSQL As String = "SELECT * FROM users where external_id = '" & If(sExternalID, "").Replace("'", "''") & "'"

        Dim drRow As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
        If drRow IsNot Nothing AndAlso drRow.Count > 0 Then
            Return drRow(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Same lookup against badges; the change feed uses it to decide whether an updated card
    ''' already exists locally.
    ''' </summary>
    Private Function GetBadgebyExternalID(sExternalID As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow

        Dim sSQL As String = "SELECT * FROM badges where external_id = '" & If(sExternalID, "").Replace("'", "''") & "'"

        Dim drRow As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
        If drRow IsNot Nothing AndAlso drRow.Count > 0 Then
            Return drRow(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Looks up a groups_users row whose external id is the user id, "_", then the group id,
    ''' quoting both parts the same way.
    ''' </summary>
    Private Function GetGroupsUsersbyExternalID(sGroupExternalID As String, sUserExternalID As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow

        Dim sSQL As String = "SELECT * FROM groups_users where external_id = '" & If(sUserExternalID, "").Replace("'", "''") & "_" & If(sGroupExternalID, "").Replace("'", "''") & "'"

        Dim drRow As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans)
        If drRow IsNot Nothing AndAlso drRow.Count > 0 Then
            Return drRow(0)
        Else
            Return Nothing
        End If

    End Function

End Class
