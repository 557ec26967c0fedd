' Keeps local access-control tables in step with a remote REST API, and also sends locally
' recorded badge activity back to it. SetSettings loads the host, credentials, flags and the last
' seen modification timestamps per model into htLastVersions. UpdateTables and UpdatePartialTables
' then sync doors and readers, then groups, then people, in that order. Each model is pulled in
' two stages: GetFrontierAPIData follows syncToken pages to get an index list, and
' GetFrontierAPIDetails fetches detail records for that list in batches. The Map* functions turn
' the JSON into model objects, which are handed to the base class through Raise* events. Every
' request goes through one cookie-holding RestClient, so a single login session is shared by all
' calls. A 401 on a GET triggers LoginToFrontierAPI and a repeat of the request.
Imports DataManagerBase
Imports RestSharp
Imports RestSharp.Authenticators

Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports System.Data.Common
Imports Ralvaria
Imports Ralvaria.Models
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class FrontierDataManager
    Inherits cBaseDataManager

    Private m_sIPAddress As String = ""
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    ''' <summary>
    ''' When True, full response bodies from list and detail queries are written to the debug log.
    ''' </summary>
    Private m_bOverlyVerboseAPIData As Boolean = False
    ''' <summary>
    ''' Read only inside GetRestClientWithCookies, at the moment the shared client is first built;
    ''' only then is the certificate callback installed.
    ''' </summary>
    Private m_bIgnoreSSLErrors As Boolean = False
    ''' <summary>
    ''' When True, full people pulls add status=Active to the query, and partial pulls drop people
    ''' whose status is not Active.
    ''' </summary>
    Private m_bOnlyActivePeople As Boolean = False '*1769
    ''' <summary>
    ''' When False, RunPartialupdate skips the people step, so partial runs touch only doors,
    ''' readers and groups.
    ''' </summary>
    Private m_bPartialDoesPeople As Boolean = True '*1769
    Private m_bGetPictures As Boolean = True
    ''' <summary>
    ''' Size of the look-back window, in hours, for pulling activity; a stored activity cutoff older
    ''' than this is replaced by now minus this many hours.
    ''' </summary>
    Private m_iOldestActivityHours As Integer = 24
    ''' <summary>
    ''' Holds the last seen modifiedDateTime text for each model, keyed by model name, for example
    ''' "doors" or "people"; partial pulls send it as the lower bound.
    ''' </summary>
    Private htLastVersions As New Hashtable

    ''' <summary>
    ''' Number of index entries handled per batch. Detail fetching, mapping, events and version
    ''' saving all happen once per batch.
    ''' </summary>
    Private m_iDetailProcessingSize As Integer = 200
    ''' <summary>
    ''' Number of asynchronous requests started together before waiting for all of them; used for
    ''' both detail and photo requests.
    ''' </summary>
    Private m_iConcurrentThreads As Integer = 10
    ''' <summary>
    ''' When False, the doors query adds onlyAPITransAllowed=true, limiting the pull to doors the
    ''' API marks with that flag.
    ''' </summary>
    Private m_bPullAllDoors As Boolean = False

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE.FRONTIER
    End Function

    ''' <summary>
    ''' Each known key is read when present and reset to its default when absent, so calling this
    ''' again with a smaller table does not leave older values behind. Values are assigned from
    ''' Object with implicit conversion, so a value that cannot be converted to the field's type
    ''' raises an exception here.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As System.Collections.Hashtable, dbConn As Ralvaria.Utilities.cDb)
        If ht IsNot Nothing Then
            MyBase.SetSettings(ht, dbConn)
            If ht.Contains("ip_address") Then
                m_sIPAddress = ht("ip_address")
            Else
                m_sIPAddress = ""
            End If
            If ht.Contains("username") Then
                m_sUserName = ht("username")
            Else
                m_sUserName = ""
            End If
            If ht.Contains("password") Then
                m_sPassword = ht("password")
            Else
                m_sPassword = ""
            End If
            If ht.Contains("verbose_api_data") Then
                m_bOverlyVerboseAPIData = ht("verbose_api_data")
            Else
                m_bOverlyVerboseAPIData = False
            End If


            ' Copies every "<model>_last_version" setting into htLastVersions under the bare model
            ' name; for example "people_last_version" is stored under "people". This is the same
            ' key UpdateUsers reads back.
            For Each sKey As String In ht.Keys
                If sKey.EndsWith("_last_version") Then
                    htLastVersions(sKey.Replace("_last_version", "")) = ht(sKey)
                End If
            Next

            If ht.Contains("only_active_people") Then
                m_bOnlyActivePeople = ht("only_active_people")
            Else
                m_bOnlyActivePeople = False
            End If
            If ht.Contains("partial_does_people") Then
                m_bPartialDoesPeople = ht("partial_does_people")
            Else
                m_bPartialDoesPeople = True
            End If
            If ht.Contains("get_pictures") Then
                m_bGetPictures = ht("get_pictures")
            Else
                m_bGetPictures = True
            End If

            If ht.Contains("oldest_activity_hours") Then
                m_iOldestActivityHours = ht("oldest_activity_hours")
            Else
                m_iOldestActivityHours = 24
            End If
            If ht.Contains("detail_processing_size") Then
                m_iDetailProcessingSize = ht("detail_processing_size")
            Else
                m_iDetailProcessingSize = 200
            End If
            If ht.Contains("concurrent_threads") Then
                m_iConcurrentThreads = ht("concurrent_threads")
            Else
                m_iConcurrentThreads = 10
            End If

            ' Hashtable.ContainsKey behaves the same as the Contains calls above; an absent key
            ' resets to pulling only API-enabled doors.
            If ht.ContainsKey("pull_all_doors") Then m_bPullAllDoors = ht("pull_all_doors") Else m_bPullAllDoors = False

        End If
    End Sub

    ''' <summary>
    ''' Opens the setup dialog with the settings table kept by the base class and the global
    ''' database connection, and returns the dialog result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim frm As New frmFrontierDataManager
        Return frm.ShowFrontierDataSetup(m_htSettings, g_dbConn)
    End Function

    ''' <summary>
    ''' Turns one local activity into a credential transaction and posts it to the remote API. The
    ''' external door id comes from the muster reader for muster activities, and from the door row
    ''' and direction for badge activities. Results: a failed door query gives NOT_CONNECTED; a
    ''' missing door or non-positive door id gives NO_RESULT; an empty external id gives AT_VERSION
    ''' with sErr set. Otherwise the result is whatever PostFrontierAPIData reports.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, oSessionArgument As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT

        Dim sExternalDoorID As String = ""

        ' Muster activities use the reader returned by getExternalMusterReaderId; when that reader
        ' is Nothing, the id stays empty and the check below returns early.
        If TypeOf (obj) Is MusterActivityData Then
            Dim reader = getExternalMusterReaderId(obj, conn, trans, sErr)
            If reader IsNot Nothing Then
                sExternalDoorID = RemoveDMPrefix(reader.external_id)
            End If
        End If


        ' Starts as True, so for any activity that is not a badge activity, egress below comes out
        ' False.
        Dim bASZone1Returning As Boolean = True
        If TypeOf (obj) Is BadgeActivityData Then
            Dim sqlDoors = "SELECT * from doors where id=" & obj.door_id
            Dim doors As DataRowCollection
            Dim sSQLErr As String = ""
            doors = g_dbConn.GetDataRowsBySQL(sqlDoors, conn, trans, sSQLErr)
            ' GetDataRowsBySQL returning Nothing is treated as a lost database connection. A
            ' result with zero rows, or more than one, is treated as a missing door.
            If doors Is Nothing Then
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.NOT_CONNECTED
            ElseIf doors.Count <> 1 Then
                sErr = "Door Not Found from Activity"
                Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.NO_RESULT
            Else

                ' Direction is decided by comparing the activity's end zone with the door's
                ' zone_2_id; a match selects the entry reader, anything else selects the exit
                ' reader. For example, zone_2_id 5 with zone_end_id 5 uses
                ' external_entry_reader_id and sets egress False. A null zone_2_id becomes -1 and
                ' therefore picks the exit reader.
                bASZone1Returning = Ralvaria.Utilities.modGeneral.NullToInteger(doors(0)("zone_2_id"), -1) = obj.zone_end_id
                'Is this an entry door?
                Dim iReaderID As Integer = -1
                If bASZone1Returning Then
                    iReaderID = Ralvaria.Utilities.modGeneral.NullToInteger(doors(0)("external_entry_reader_id"), -1)
                Else
                    iReaderID = Ralvaria.Utilities.modGeneral.NullToInteger(doors(0)("external_exit_reader_id"), -1)
                End If
                ' Looks up the chosen reader's external_id by its local id and strips the data
                ' manager prefix, leaving the bare remote id.
                sExternalDoorID = RemoveDMPrefix(g_dbConn.GetFieldFromID(iReaderID, "readers", "external_id", "", conn, trans, "id", "", True))
            End If


        End If


        ' With no remote door to name, nothing is posted; AT_VERSION is returned with an
        ' explanatory error text.
        If String.IsNullOrEmpty(sExternalDoorID) Then
            sErr = "External DoorID is empty"
            Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.AT_VERSION
        End If

        ' Here we need to send the activity to the external system, if the DM we are looking at is a DM that sends out activity data.
        ' We are writing this DM to push activity data, so lets do this.

        Dim oTrans As New CredentialTransactionModel
        ' doorID is an Integer, so the stripped id text is converted implicitly; a converted value
        ' of zero or less is rejected before any request is made.
        oTrans.doorID = sExternalDoorID
        If oTrans.doorID <= 0 Then
            sErr = "Could not find Door ID in external_data_2"
            Return Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.NO_RESULT
        End If
        ' Granted activities post type 0 and denied ones type 1; the same flag decides whether a
        ' reject reason is worked out below.
        If obj.entry_granted = True Then
            oTrans.type = 0
        Else
            oTrans.type = 1
        End If
        oTrans.egress = Not bASZone1Returning

        ' The badge's external_id is read by local badge id, stripped of its prefix and converted
        ' implicitly into the Integer credentialID.
        Dim extID As String = g_dbConn.GetFieldFromDB("badges", "id = " & obj.badge_id, g_dbConn.ConnectionString(), "external_id", Nothing, conn, trans)

        oTrans.credentialID = RemoveDMPrefix(extID)
        ' TryParse sets the field to 0 when the text is not a whole number, so a non-numeric badge
        ' number or user id is posted as 0 rather than failing.
        Long.TryParse(obj.badge_no, oTrans.credentialNum)

        Dim strPeople As String = g_dbConn.GetFieldFromDB("users", "id = " & obj.user_id, g_dbConn.ConnectionString(), "external_id", Nothing, conn, trans)
        strPeople = RemoveDMPrefix(strPeople)
        Long.TryParse(strPeople, oTrans.peopleID)

        oTrans.dateTime = obj.timestamp

        If obj.entry_granted = True Then
            oTrans.rejectReasonType = 0
        Else
            Dim strReason As String = Ralvaria.Utilities.modGeneral.NullToString(obj.notes, "")
            ' The notes are matched against the phrases in the order listed, and the first match
            ' wins. For example, notes reading "Card expired and inactive" contain EXPIRED first
            ' and map to 3. Notes that are empty or match no phrase fall through to 2.
            If strReason.ToUpper.Contains("EXPIRED") Then
                'Expired
                oTrans.rejectReasonType = 3
            ElseIf strReason.ToUpper.Contains("INACTIVE") Then
                'Inactive
                oTrans.rejectReasonType = 4
            ElseIf strReason.ToUpper.Contains("NOT ACTIVE YET") Then
                'Not Yet Active
                oTrans.rejectReasonType = 14
            ElseIf strReason.ToUpper.Contains("NOT AT THIS TIME") Then
                'Schedule
                oTrans.rejectReasonType = 12
            ElseIf strReason.ToUpper.Contains("DENY ANTIPASSBACK") Then
                'Antipassback
                oTrans.rejectReasonType = 8
            ElseIf strReason.ToUpper.Contains("INVALID FACILITY CODE") Then
                'Wrong Facility Code (Privilege)
                oTrans.rejectReasonType = 7
            Else
                'Generic Denial
                oTrans.rejectReasonType = 2
            End If
        End If


        ' Newtonsoft serializes the public fields of CredentialTransactionModel under their
        ' declared names, so renaming a field changes the JSON key the API receives.
        Dim sPostData = JsonConvert.SerializeObject(oTrans)
        RaiseLoggedEvent("Sending Activity to Frontier: " & vbCrLf & sPostData, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

        'Do the post
        Dim aRet As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT = Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT.FAIL_TO_POST
        ' aRet starts at FAIL_TO_POST; PostFrontierAPIData overwrites it through ByRef on each of
        ' its success, server-error, other-status and exception paths.
        PostFrontierAPIData("transaction/credential", Nothing, sPostData, aRet, sErr)

        Return aRet

    End Function

    ''' <summary>
    ''' Pulls accepted-credential events newer than a cutoff, maps them to badge activities, and
    ''' resolves local user, reader and door ids. It raises them in a single ActivitiesAdded event
    ''' and saves the newest event time as the next cutoff. Returns False only when activity pulling
    ''' is switched off in the base class, and True otherwise.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        'Single Final Insert for all activities
        If m_bActivitiesFromDM = False Then Return False

        Dim bSend As Boolean = True
        ' This route is both the query path and the prefix of the version key used for the cutoff.
        Dim sAPIModel As String = "credentials/events/CredentialAccept"

        Dim sNewestLastVersion As String = ""
        Dim sLastVersion As String
        Dim bNewLastVersion As Boolean = False

        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

        '3.6.70221 - Dynamic Activity Cutoff Parameter
        sLastVersion = htLastVersions(sAPIModel & "_last_version")

        ' A zero or negative window is corrected to 24 hours; the correction is kept in the field
        ' for later calls.
        If m_iOldestActivityHours <= 0 Then m_iOldestActivityHours = 24
        Dim bUpdateVersion As Boolean = True
        If String.IsNullOrEmpty(sLastVersion) = False Then
            Dim lastDate As DateTime
            ' The stored cutoff is kept only if it parses after trimming the trailing Z and is
            ' newer than the window. For example, with a 24 hour window, a cutoff 30 hours old, or
            ' one that does not parse, is replaced by now minus 24 hours.
            If DateTime.TryParse(sLastVersion.TrimEnd("Z"c), lastDate) AndAlso Now.ToUniversalTime - lastDate < New TimeSpan(m_iOldestActivityHours, 0, 0) Then
                bUpdateVersion = False
            End If
        End If

        If bUpdateVersion AndAlso m_iOldestActivityHours > 0 Then
            'The last version is either empty or is older than the defined oldest count, use the oldest
            Dim oldestDate As DateTime = Now.ToUniversalTime.AddHours(-m_iOldestActivityHours)
            ' The fixed-width UTC pattern keeps the T and Z as literal characters, so later
            ' cutoffs compare correctly as plain strings.
            Dim sOldestVersion As String = oldestDate.ToString("yyyy-MM-ddTHH:mm:ssZ")
            htLastVersions(sAPIModel & "_last_version") = sOldestVersion
            sLastVersion = sOldestVersion
        End If

        ' For credentials/events routes, GetFrontierAPIData sends this cutoff as the startDate
        ' query parameter with quotes and Z removed.
        Dim jArray = GetFrontierAPIData(sAPIModel, Nothing, sLastVersion)
        Dim lstBadgeActives As New List(Of BaseData)

        If jArray IsNot Nothing Then
            For Each jt As JObject In jArray
                ' MapBadgeActivity always returns a new object, so every returned event is added
                ' to the list.
                Dim ba As BadgeActivityData = MapBadgeActivity(jt)
                If ba IsNot Nothing Then
                    lstBadgeActives.Add(ba)
                End If
            Next

            'Translate People and Doors/Readers to correct IDs
            If lstBadgeActives.Count > 0 Then

                ' Each table maps a prefixed external_id to the local id. A missing key yields
                ' Nothing, which becomes 0 when assigned to the Integer id fields below.
                Dim htPeople = GetTableMappingsIntoHashTable("users", "external_id", False, Nothing, Nothing)

                Dim htReaders = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
                Dim htDoors = GetTableMappingsIntoHashTable("doors", "external_id", False, Nothing, Nothing)
                For Each ba As BadgeActivityData In lstBadgeActives
                    ba.user_id = htPeople(GetExternalIDPrefix() & ba.external_data)
                    ba.reader_id = htReaders(GetExternalIDPrefix() & ba.reader_name)
                    ' The door is looked up with the same sourceID as the reader. This works
                    ' because MapReaderData and MapDoorData both take their external_id from the
                    ' same doorID.
                    ba.door_id = htDoors(GetExternalIDPrefix() & ba.reader_name)
                    Dim sDTString As String = ba.timestamp.ToString("yyyy-MM-ddTHH:mm:ssZ")
                    ' The newest event time is found by ordinal string comparison, which matches
                    ' chronological order because every value uses the same fixed-width format.
                    If String.IsNullOrEmpty(sNewestLastVersion) OrElse sDTString > sNewestLastVersion Then
                        sNewestLastVersion = sDTString
                        bNewLastVersion = True
                    End If
                Next

            End If
        End If


        If bNewLastVersion Then
            If bSend AndAlso String.IsNullOrEmpty(sNewestLastVersion) = False Then
                ' The new cutoff is stored locally and raised as table state, so the next run
                ' starts from the newest event already delivered.
                htLastVersions(sAPIModel & "_last_version") = sNewestLastVersion
                RaiseTableStateChangedFromDataManager(sAPIModel & "_last_version", sNewestLastVersion)
            End If
        End If

        If lstBadgeActives.Count > 0 Then
            RaiseActivitiesAdded(lstBadgeActives)
        End If

        RaiseLoggedEvent("Activity Update Finish:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

        Return True
    End Function

    ''' <summary>
    ''' Copies the event fields straight from the JSON tokens through implicit conversion and keeps
    ''' the whole event text in full_text. Every mapped event is marked as granted, since the query
    ''' route is the accept-event route.
    ''' </summary>
    Private Function MapBadgeActivity(jObj As JObject) As BadgeActivityData
        Dim oRet As New BadgeActivityData
        oRet.external_id = jObj("eventID")

        oRet.timestamp = jObj("eventDateTime")
        oRet.badge_no = jObj("credentialNumber")
        oRet.external_data = jObj("peopleID")
        oRet.reader_name = jObj("sourceID")
        oRet.user_name = jObj("objectName")
        oRet.entry_granted = True
        oRet.full_text = jObj.ToString

        Return oRet
    End Function

    ''' <summary>
    ''' Runs the partial chain, which only asks for records modified since each stored version, and
    ''' logs its start and finish. It returns True whatever RunPartialupdate returns; the error text
    ''' stays local.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean

        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Dim sErr As String = ""

        Dim bRet As Boolean = RunPartialupdate(True, sErr)

        RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Return True

    End Function

    ''' <summary>
    ''' Order matters: UpdateGroups reads readers from the database to build group-reader links, and
    ''' UpdateUsers maps memberships through the synced groups table. Each step runs only if the
    ''' previous one returned True. People are handled here only when bPartial is True, because
    ''' UpdateTables runs its own full people sync afterwards.
    ''' </summary>
    Private Function RunPartialupdate(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        If bRet Then bRet = UpdateDoorsAndReaders(bPartial, sErr)
        If bRet Then bRet = UpdateGroups(bPartial, sErr)

        If bRet AndAlso m_bPartialDoesPeople Then
            If bPartial Then
                'Only partial update people
                If bRet Then bRet = UpdateUsers(True, sErr)
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' A full pass runs the same chain without version filters, then a full people pull. Deletions
    ''' are detected only on this path, by comparing the complete pulled lists with the local
    ''' tables. It returns True whatever the steps return.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim errText As String = ""
        Dim bRet As Boolean
        Dim lstDeletedGroupReaders As New List(Of BaseData)
        Dim lstDeletedGroupUsers As New List(Of BaseData)

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

        bRet = RunPartialupdate(False, errText)

        If bRet Then
            bRet = UpdateUsers(False, errText)
        End If

        RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)
        Return True
    End Function

    ''' <summary>
    ''' Readers and doors come from the same remote records, so both list types run the same
    ''' combined sync. Any other list type returns False without a request.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As DataManagerBase.modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Dim bRet As Boolean = False
        Select Case listName
            Case modDataManagerEnums.LISTS.GROUPS
                bRet = UpdateGroups(bPartial, sErr)
            Case modDataManagerEnums.LISTS.USERS
                bRet = UpdateUsers(bPartial, sErr)
            Case modDataManagerEnums.LISTS.READERS
                bRet = UpdateDoorsAndReaders(bPartial, sErr)
            Case modDataManagerEnums.LISTS.DOORS
                bRet = UpdateDoorsAndReaders(bPartial, sErr)
            Case Else
                Return False
        End Select

        Return bRet
    End Function


    ''' <summary>
    ''' Checks the connection with a lightweight request to the languages route. A 401 triggers a
    ''' login, and the result is whether that login succeeded. Any other success returns True. A
    ''' non-401 failure or an exception returns False, with sErr set only in the exception and login
    ''' cases. For example, a 401 followed by a successful login returns True.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
        Dim bNeedToLogin As Boolean = False
        Try
            Dim rc As RestClient = GetRestClientWithCookies()
            Dim rcRequest = BuildRestRequest("languages")
            Dim rr As IRestResponse = rc.Execute(rcRequest)
            If rr.IsSuccessful = False AndAlso rr.StatusCode = HttpStatusCode.Unauthorized Then
                bNeedToLogin = LoginToFrontierAPI(sErr)
                If bNeedToLogin = False Then
                    Return False
                End If
            ElseIf rr.IsSuccessful = True Then
                bNeedToLogin = True
            End If
        Catch ex As Exception
            sErr = ex.Message
            bNeedToLogin = False
        End Try
        Return bNeedToLogin

    End Function

    ''' <summary>
    ''' Used as the certificate validation callback result, so every server certificate is accepted
    ''' when that callback is installed.
    ''' </summary>
    Public Function IgnoreSSL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each door detail record produces both a ReaderData and a DoorData sharing the remote doorID
    ''' as external_id. The door is attached to the reader as a dependency under
    ''' external_entry_reader_id. Partial runs pass the stored version as a modified-since filter;
    ''' full runs pass nothing and then work out deletions. Returns True only if the index query
    ''' returned an array.
    ''' </summary>
    Private Function UpdateDoorsAndReaders(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sAPIModel As String = "doors"
        Dim lstReaders As New List(Of Models.BaseData)
        Dim lstDoors As New List(Of Models.BaseData)
        Dim lstAdditionalParams As New List(Of Parameter)
        If m_bPullAllDoors = False Then lstAdditionalParams.Add(New Parameter("onlyAPITransAllowed", "true", ParameterType.QueryString))

        ' Read under the bare model key "doors", which matches how SetSettings strips
        ' "_last_version" from stored setting names.
        Dim sLastVersion As String = htLastVersions(sAPIModel)

        Dim sPassToLastVersion As String = ""
        ' On a full run the empty string means no modifiedGTE parameter is sent, so the whole door
        ' list comes back.
        If bPartial Then
            sPassToLastVersion = sLastVersion
        End If
        Dim bNewLastVersion As Boolean = False

        Dim jArray = GetFrontierAPIData(sAPIModel, lstAdditionalParams, sPassToLastVersion)
        If jArray IsNot Nothing Then
            Dim ht = GetTableMappingsIntoHashTable("readers", "external_id", False, Nothing, Nothing)
            'Grab the details on these
            bRet = True
            ' Walks the index in slices of m_iDetailProcessingSize. For example, 450 entries with
            ' size 200 give i = 0, 200 and 400, and Take returns 200, 200 and 50 entries.
            For i As Integer = 0 To jArray.Count - 1 Step m_iDetailProcessingSize
                RaiseLoggedEvent("Getting Details for " & sAPIModel & " " & i & "-" & Math.Min(jArray.Count, i + m_iDetailProcessingSize) & "/" & jArray.Count, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                Dim currentLines = jArray.Skip(i).Take(m_iDetailProcessingSize)

                'Record the Current Version while we pull off the index, they come descending
                For Each jt As JObject In currentLines
                    ' Serializing the token and stripping the quotes gives its JSON text form,
                    ' which is compared as a string to keep the largest modification time seen.
                    Dim sn As String = JsonConvert.SerializeObject(jt("modifiedDateTime")).Replace("""", "")
                    If sn > sLastVersion Then
                        sLastVersion = sn
                    End If
                Next

                ' Details are requested only for this slice, so memory and request count per step
                ' stay limited to one batch.
                Dim jArrDetails As JArray = GetFrontierAPIDetails(sAPIModel, currentLines)

                For Each jt As JObject In jArrDetails
                    'Map the Reader
                    Dim oReader As ReaderData = MapReaderData(jt)
                    If oReader IsNot Nothing Then
                        lstReaders.Add(oReader)
                    End If
                    Dim oDoor As DoorData = MapDoorData(jt)
                    If oDoor IsNot Nothing Then
                        lstDoors.Add(oDoor)
                    End If
                    'Is it Entry or Exit?
                    oReader.lstDependencies.Add(New BaseDataDependency("external_entry_reader_id", oDoor, ""))

                Next
            Next

        End If

        ' Deletions are computed only on full runs, where lstReaders and lstDoors hold every
        ' remote record; on a partial run they hold only changed ones.
        If bRet AndAlso bPartial = False Then
            Dim ohRet As List(Of Models.BaseData)
            ohRet = GetDeletedRecords("readers", lstReaders, True, Nothing)
            If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                RaiseReadersRemoved(ohRet)
            End If
            ohRet = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                RaiseDoorsRemoved(ohRet)
            End If

        End If


        If bNewLastVersion Then
            If bRet AndAlso String.IsNullOrEmpty(sLastVersion) = False Then
                htLastVersions(sAPIModel) = sLastVersion
                RaiseTableStateChangedFromDataManager(sAPIModel & "_last_version", sLastVersion)
            End If

        End If

        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
        End If
        If lstDoors.Count > 0 Then
            ' Doors are raised after readers, so the reader each door depends on has already been
            ' passed on.
            RaiseDoorsUpdated(lstDoors, New List(Of String)({"zone_1_id", "zone_2_id", "external_exit_reader_id"}))
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Takes the door access group id from the last path segment of the first link whose path
    ''' contains "dooraccessgroups"; for example, ".../dooraccessgroups/17" gives "17". It then
    ''' makes one GroupReaderData for each reader whose external_data equals that id, with external
    ''' id "accessGroupDoorGroupID_doorGroupID_readerExternalId". Returns Nothing when no such link
    ''' exists.
    ''' </summary>
    Private Function MapGroupReaderData(jObj As JObject, lstReaders As List(Of Models.BaseData)) As List(Of Models.GroupReaderData)
        Dim oRet As New List(Of Models.GroupReaderData)
        Dim sDoorGroupID As String = ""

        If jObj("links") IsNot Nothing Then
            For Each s As JObject In jObj("links")
                Dim sValue As Uri = s("href")
                If sValue.PathAndQuery.Contains("dooraccessgroups") Then
                    sDoorGroupID = sValue.PathAndQuery.Substring(sValue.PathAndQuery.LastIndexOf("/") + 1)
                    Exit For
                End If
            Next
        End If

        If String.IsNullOrEmpty(sDoorGroupID) Then Return Nothing

        Dim sAccessGroupID As String = jObj("accessGroupDoorGroupID")

        ' The readers passed in come from the database in UpdateGroups, so the match uses the
        ' doorAccessGroupID that MapReaderData stored in external_data during an earlier door
        ' sync.
        For Each rd As Models.ReaderData In lstReaders
            If rd.external_data = sDoorGroupID Then
                Dim grd As New Models.GroupReaderData
                grd.external_id = sAccessGroupID & "_" & sDoorGroupID & "_" & rd.external_id
                grd.reader_id = rd.id
                oRet.Add(grd)
            End If
        Next

        Return oRet
    End Function
    ''' <summary>
    ''' Syncs access groups and their reader links batch by batch. Group-reader links are built
    ''' against readers already saved locally, which is why doors and readers run first. Each batch
    ''' raises its groups and links, removes stale links for those groups on partial runs, and saves
    ''' the version right away. A full run then removes groups and links that were not pulled.
    ''' Returns False when the reader lookup fails, and True when the index query returned an array.
    ''' </summary>
    Private Function UpdateGroups(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sAPIModel As String = "accessgroups"
        Dim lstAll As New List(Of Models.BaseData)
        Dim lstGroupUsers As New List(Of Models.BaseData)


        Dim sLastVersion As String = htLastVersions(sAPIModel)
        Dim sPassToLastVersion As String = ""
        If bPartial Then
            sPassToLastVersion = sLastVersion
        End If

        Dim jArray = GetFrontierAPIData(sAPIModel, Nothing, sPassToLastVersion)
        If jArray IsNot Nothing Then
            Dim lstGroupReaderReaders As New List(Of BaseData)
            Dim sSQLErr As String = ""
            ' Loads only undeleted readers whose external_ID starts with this manager's prefix;
            ' single quotes in the prefix are doubled so it stays inside the LIKE literal.
            Dim dr = g_dbConn.GetDataRowsBySQL("SELECT * from readers where deleted_at IS NULL AND external_ID  LIKE '" & GetExternalIDPrefix().Replace("'", "''") & "%'", Nothing, Nothing, sSQLErr)
            If dr IsNot Nothing Then
                For Each drr As DataRow In dr
                    lstGroupReaderReaders.Add(New ReaderData(drr))
                Next
            Else
                RaiseLoggedEvent("Database Lookup Failed Getting Readers for Mapping. " & sErr, Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL)
                Return False
            End If

            bRet = True
            For i As Integer = 0 To jArray.Count - 1 Step m_iDetailProcessingSize
                Dim lstGroupFamily As New List(Of Models.BaseData)
                Dim lstGroupFamilyUsers As New List(Of Models.BaseData)
                Dim bNeedsUpdate As Boolean = False
                RaiseLoggedEvent("Getting Details for " & sAPIModel & " " & i & "-" & Math.Min(jArray.Count, i + m_iDetailProcessingSize) & "/" & jArray.Count, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                'Get Current 100
                Dim currentLines = jArray.Skip(i).Take(m_iDetailProcessingSize)

                'Record the Current Version while we pull off the index, they come descending

                For Each jt As JObject In currentLines
                    ' bNeedsUpdate is reset for each batch, so the version is saved only after a
                    ' batch that actually advanced it.
                    Dim sn As String = JsonConvert.SerializeObject(jt("modifiedDateTime")).Replace("""", "")
                    If sn > sLastVersion Then
                        sLastVersion = sn
                        bNeedsUpdate = True
                    End If
                Next

                'Get detail for current 100
                Dim jArrDetails As JArray = GetFrontierAPIDetails(sAPIModel, currentLines)

                For Each jt As JObject In jArrDetails
                    'MapGroup
                    Dim lstDoorAccessGroups As New List(Of JObject)
                    ' MapGroupData fills lstDoorAccessGroups with the group's doorAccessGroups
                    ' objects; each one is then expanded into reader links.
                    Dim og As GroupData = MapGroupData(jt, lstDoorAccessGroups)
                    If og IsNot Nothing Then
                        lstGroupFamily.Add(og)
                        lstAll.Add(og)
                        If lstDoorAccessGroups IsNot Nothing Then
                            For Each dag In lstDoorAccessGroups
                                Dim lstGroupDoorGroup = MapGroupReaderData(dag, lstGroupReaderReaders)
                                If lstGroupDoorGroup IsNot Nothing Then
                                    For Each doorAccessGroup In lstGroupDoorGroup
                                        ' Each link is attached to its group as a group_id
                                        ' dependency and is also collected per batch and overall.
                                        og.lstDependencies.Add(New BaseDataDependency("group_id", doorAccessGroup, ""))
                                        lstGroupFamilyUsers.Add(doorAccessGroup)
                                        lstGroupUsers.Add(doorAccessGroup)
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next

                If lstGroupFamily.Count > 0 Then RaiseGroupsUpdated(lstGroupFamily)
                If lstGroupFamilyUsers.Count > 0 Then RaiseGroupsReadersUpdated(lstGroupFamilyUsers)

                If bPartial Then
                    Dim ohRet As List(Of Models.BaseData)

                    ' On partial runs, stale links are found per batch by comparing the local
                    ' groups_readers rows of these groups with the links just pulled.
                    ohRet = GetChildDeletedRecordsCorrect("groups", "groups_readers", lstGroupFamily, lstGroupFamilyUsers, "group_id", False, True, Nothing)
                    If ohRet.Count > 0 Then
                        RaiseGroupsReadersRemoved(ohRet)
                    End If

                End If

                If bNeedsUpdate Then
                    If bRet AndAlso String.IsNullOrEmpty(sLastVersion) = False Then
                        ' The version is saved after each batch's events, so a failure in a later
                        ' batch still leaves earlier batches recorded as processed.
                        htLastVersions(sAPIModel) = sLastVersion
                        RaiseTableStateChangedFromDataManager(sAPIModel & "_last_version", sLastVersion)
                    End If

                End If

                lstGroupFamily.Clear()
                lstGroupFamilyUsers.Clear()

            Next

        End If


        ' Only a full run holds every group and link in lstAll and lstGroupUsers, so only then can
        ' missing rows be treated as deleted.
        If bPartial = False Then
            If bRet Then
                Dim ohRet As List(Of Models.BaseData)
                ohRet = GetDeletedRecords("groups", lstAll, True, Nothing)
                If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                    RaiseGroupsRemoved(ohRet)
                End If

                ohRet = GetDeletedRecords("groups_readers", lstGroupUsers, True, Nothing)
                If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                    RaiseGroupsReadersRemoved(ohRet)
                End If
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Pulls people, then per batch maps each person with their badges and group memberships and
    ''' optionally their photos. It raises those updates and saves the version. Partial runs remove
    ''' badges and memberships that are no longer present for the people in the batch, plus people
    ''' no longer active when filtering is on. Full runs remove missing memberships, badges and
    ''' people at the end. Returns True when the index query returned an array.
    ''' </summary>
    Private Function UpdateUsers(bPartial As Boolean, ByRef sErr As String) As Boolean
        Dim bRet As Boolean = False
        Dim sAPIModel As String = "people"
        Dim lstAdditionalParams As New List(Of Parameter)
        'Filter to Active People Only
        If m_bOnlyActivePeople AndAlso Not bPartial Then
            lstAdditionalParams.Add(New Parameter("status", "Active", ParameterType.QueryString))
        End If
        Dim lstUsers As New List(Of Models.BaseData)
        Dim lstBadgeUsers As New List(Of Models.BaseData)
        Dim lstGroupUsers As New List(Of Models.BaseData)


        Dim sLastVersion As String = htLastVersions(sAPIModel)
        Dim sPassToLastVersion As String = ""
        If bPartial Then
            sPassToLastVersion = sLastVersion
        End If

        ' The same shared client is passed to GetPictures for the photo requests.
        Dim rc As RestClient = GetRestClientWithCookies()
        Dim jArray = GetFrontierAPIData("people", lstAdditionalParams, sPassToLastVersion)
        Dim bNeedsUpdate As Boolean = False
        If jArray IsNot Nothing Then
            ' Maps prefixed group external ids to local group ids; MapGroupUserData drops any
            ' membership whose group is not in this table.
            Dim groupsHT = GetTableMappingsIntoHashTable("groups", "external_id", False, Nothing, Nothing)
            bRet = True
            For i As Integer = 0 To jArray.Count - 1 Step m_iDetailProcessingSize
                Dim lstGroupFamily As New List(Of Models.BaseData)
                RaiseLoggedEvent("Getting Details for " & sAPIModel & " " & i & "-" & Math.Min(jArray.Count, i + m_iDetailProcessingSize) & "/" & jArray.Count, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                'Get Current 100
                Dim currentLines = jArray.Skip(i).Take(m_iDetailProcessingSize)

                'Get detail for current 100
                Dim jArrDetails As JArray = GetFrontierAPIDetails("people", currentLines)
                If jArrDetails IsNot Nothing Then
                    bRet = True
                End If

                'Record the Current Version while we pull off the index, they come descending
                For Each jt As JObject In currentLines
                    Dim sn As String = JsonConvert.SerializeObject(jt("modifiedDateTime")).Replace("""", "")
                    If sn > sLastVersion Then
                        sLastVersion = sn
                        bNeedsUpdate = True
                    End If
                Next

                Dim lstRemove As New List(Of Models.BaseData)
                Dim lstAllUsers As New List(Of Models.BaseData)
                Dim lstAllUserBadges As New List(Of Models.BaseData)
                Dim lstPictures As New List(Of BaseData)
                Dim lstAllGroupUsers As New List(Of Models.BaseData)
                For Each jt As JObject In jArrDetails

                    'Map 100 Happy People
                    Dim iPersonID As Integer = jt("personID")
                    Dim oUser As UserData = MapUserData(jt)
                    If oUser IsNot Nothing Then
                        Dim bNotInGroups As Boolean = False

                        If m_bOnlyActivePeople Then

                            If bPartial Then
                                'The deletes for partials are in the main table update.
                                If CStr(jt("status")) <> "Active" Then
                                    bNotInGroups = True
                                    lstRemove.Add(oUser)
                                End If
                            End If
                        End If
                        If bNotInGroups = False Then
                            lstUsers.Add(oUser)
                            lstAllUsers.Add(oUser)
                            Dim lstFamilyGroupUsers As New List(Of JObject)
                            Dim lstBadges As List(Of Models.BaseData)

                            ' MapUserBadges returns the person's badges and appends each
                            ' credential's access-group objects to lstFamilyGroupUsers through
                            ' ByRef.
                            lstBadges = MapUserBadges(jt, lstFamilyGroupUsers)

                            For Each b As Models.BaseData In lstBadges
                                lstAllUserBadges.Add(b)
                                lstBadgeUsers.Add(b)
                                ' Badges and memberships become user_id dependencies of the user,
                                ' and are also kept in per-batch lists and in run-wide lists for
                                ' full-run deletion.
                                oUser.lstDependencies.Add(New BaseDataDependency("user_id", b, ""))

                            Next
                            For Each fguo As JObject In lstFamilyGroupUsers
                                Dim oGroupUser As GroupUserData = MapGroupUserData(fguo, groupsHT)
                                If oGroupUser IsNot Nothing Then
                                    lstAllGroupUsers.Add(oGroupUser)
                                    lstGroupUsers.Add(oGroupUser)
                                    oUser.lstDependencies.Add(New BaseDataDependency("user_id", oGroupUser, ""))
                                End If

                            Next
                        End If
                    End If

                Next

                'Spend the extra time to pull the Picture
                If m_bGetPictures Then
                    RaiseLoggedEvent("Getting Photos for " & sAPIModel & " " & i & "-" & Math.Min(jArray.Count, i + m_iDetailProcessingSize) & "/" & jArray.Count, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    ' Photos cost one request per person in the batch, so they are fetched only
                    ' when m_bGetPictures is on.
                    lstPictures = GetPictures(rc, jArrDetails)
                End If

                ' Users are raised before pictures, badges and memberships, which all refer to
                ' them.
                If lstAllUsers.Count > 0 Then RaiseUsersUpdated(lstAllUsers, Nothing)
                If lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures)
                If lstAllUserBadges.Count > 0 Then RaiseBadgesUpdated(lstAllUserBadges)
                If lstAllGroupUsers.Count > 0 Then RaiseGroupsUsersUpdated(lstAllGroupUsers)

                'If we are partial, it's possible we deleted some users from being active.  If we set them inactive, they go away.
                If bPartial AndAlso lstRemove.Count > 0 Then RaiseUsersRemoved(lstRemove)

                If bPartial Then

                    'No People getting deleted on Partial Hit
                    Dim ohRet As List(Of Models.BaseData)

                    ' Partial removal of child rows is limited to the users in this batch: their
                    ' local badges and memberships not in the pulled lists are raised as removed.
                    ohRet = GetChildDeletedRecordsCorrect("users", "badges", lstAllUsers, lstAllUserBadges, "user_id", False, True, Nothing)
                    If ohRet.Count > 0 Then
                        RaiseBadgesRemoved(ohRet)
                    End If

                    ohRet = GetChildDeletedRecordsCorrect("users", "groups_users", lstAllUsers, lstAllGroupUsers, "user_id", False, True, Nothing)
                    If ohRet.Count > 0 Then
                        RaiseGroupsUsersRemoved(ohRet)
                    End If
                End If

                lstAllUsers.Clear()
                lstAllUserBadges.Clear()
                lstPictures.Clear()
                lstAllGroupUsers.Clear()

                If bNeedsUpdate Then
                    If bRet AndAlso String.IsNullOrEmpty(sLastVersion) = False Then
                        ' People versions are saved per batch under "people" and
                        ' "people_last_version", matching the keys used by SetSettings.
                        htLastVersions("people") = sLastVersion
                        RaiseTableStateChangedFromDataManager("people_last_version", sLastVersion)
                    End If

                End If


            Next

        End If


        ' lstUsers, lstBadgeUsers and lstGroupUsers build up across all batches, so on a full run
        ' they hold everything pulled and can be compared with the local tables.
        If bPartial = False AndAlso bRet Then
            Dim ohRet As List(Of Models.BaseData)
            ohRet = GetDeletedRecords("groups_users", lstGroupUsers, True, Nothing)
            If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                RaiseGroupsUsersRemoved(ohRet)
            End If
            ohRet = GetDeletedRecords("badges", lstBadgeUsers, True, Nothing)
            If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                RaiseBadgesRemoved(ohRet)
            End If
            ohRet = GetDeletedRecords("users", lstUsers, True, Nothing)
            If ohRet IsNot Nothing AndAlso ohRet.Count > 0 Then
                RaiseUsersRemoved(ohRet)
            End If

        End If

        Return bRet

    End Function

    ''' <summary>
    ''' Requests photos in groups of m_iConcurrentThreads, starting each request asynchronously and
    ''' waiting for the whole group before reading results. Only successful responses become
    ''' PictureData, holding the raw response bytes; failed ones are dropped without logging.
    ''' </summary>
    Private Function GetPictures(rc As RestClient, jarDetails As JArray) As List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        For i As Integer = 0 To jarDetails.Count - 1 Step m_iConcurrentThreads
            Dim tasks As New List(Of Task(Of IRestResponse))
            Dim currentLines = jarDetails.Skip(i).Take(m_iConcurrentThreads)
            'grab the pictures
            For Each jo As JObject In currentLines
                Dim personID As Integer = jo("personID")
                Dim sAPIModel As String = "people/" & personID & "/photo"
                Dim rcRequest = BuildRestRequest(sAPIModel)
                Dim r = rc.ExecuteAsync(rcRequest)
                tasks.Add(r)
            Next
            Task.WaitAll(tasks.ToArray)

            For Each t As Task(Of IRestResponse) In tasks
                Dim rr As RestResponse = t.Result
                If rr.IsSuccessful Then
                    ' The person id is recovered from the request path. For example,
                    ' "/api/v1/people/42/photo" becomes "42" and parses to 42. The picture's
                    ' external_id is the bare id, without the prefix that user external ids carry.
                    Dim personID As Integer = Integer.Parse(rc.BuildUri(rr.Request).PathAndQuery.Replace("/api/v1/people/", "").Replace("/photo", ""))
                    Dim p As New PictureData
                    p.external_id = personID
                    p.picture = rr.RawBytes

                    lstPictures.Add(p)
                End If

            Next

        Next
        Return lstPictures
    End Function

    ''' <summary>
    ''' Takes the access group id from the last path segment of the first link whose path contains
    ''' "accessgroups". Returns Nothing when there is no such link, or when the prefixed id is not
    ''' in htGroups. The membership's external id is prefix + credentialID + "_" + group id; for
    ''' example, credentialID 9 and group 3 give prefix + "9_3".
    ''' </summary>
    Private Function MapGroupUserData(jObj As JObject, htGroups As Hashtable) As Models.GroupUserData
        Dim oRet As New Models.GroupUserData
        Dim sGroupID As String = ""
        If jObj("links") IsNot Nothing Then
            For Each s As JObject In jObj("links")
                Dim sValue As Uri = s("href")
                If sValue.PathAndQuery.Contains("accessgroups") Then
                    sGroupID = sValue.PathAndQuery.Substring(sValue.PathAndQuery.LastIndexOf("/") + 1)
                    Exit For
                End If
            Next
        End If
        If String.IsNullOrEmpty(sGroupID) Then Return Nothing

        If htGroups.ContainsKey(GetExternalIDPrefix() & sGroupID) = False Then Return Nothing
        oRet.group_id = htGroups(GetExternalIDPrefix() & sGroupID)
        oRet.external_id = GetExternalIDPrefix() & jObj("credentialID").ToString & "_" & sGroupID

        Return oRet
    End Function

    ''' <summary>
    ''' The reader keeps the remote doorID as external_id, the door access group id in external_data
    ''' for MapGroupReaderData, and deviceID in external_data_2.
    ''' </summary>
    Private Function MapReaderData(jObj As JObject) As Models.ReaderData
        Dim oRet As New Models.ReaderData

        oRet.external_id = jObj("doorID")
        oRet.name = jObj("name")
        oRet.external_data = jObj("doorAccessGroupID")
        oRet.external_data_2 = jObj("deviceID")

        Return oRet
    End Function
    ''' <summary>
    ''' Uses the same doorID as MapReaderData, so a door and its reader share an external id and can
    ''' be found with the same key.
    ''' </summary>
    Private Function MapDoorData(jObj As JObject) As Models.DoorData
        Dim oRet As New Models.DoorData

        oRet.external_id = jObj("doorID")
        oRet.name = jObj("name")

        Return oRet
    End Function


    ''' <summary>
    ''' Builds one BadgeData per entry in the person's "credentials" array, with the prefixed
    ''' credentialID as external_id. The status text goes into invalid, except "Valid", which
    ''' becomes empty. Each credential's credentialAccessGroups objects are appended to
    ''' lstUserGroups. Returns an empty list when there are no credentials.
    ''' </summary>
    Private Function MapUserBadges(jObj As JObject, ByRef lstUserGroups As List(Of JObject)) As List(Of Models.BaseData)

        Dim oRet As New List(Of Models.BaseData)
        Dim jArrBadges As JArray

        jArrBadges = jObj("credentials")
        If jArrBadges IsNot Nothing Then
            If jArrBadges.Count > 0 Then
                For Each jBadge As JObject In jArrBadges
                    Dim ob As New BadgeData
                    ob.external_id = GetExternalIDPrefix() & CStr(jBadge("credentialID"))
                    ob.badge_no = jBadge("credentialNumber")
                    ob.activation_date = jBadge("activationDate")
                    ob.expiration_date = jBadge("expirationDate")
                    'Possibile Blank, Valid, Invalid, Expired, Inactive, NotActiveYet
                    ob.invalid = jBadge("status")
                    If ob.invalid = "Valid" Then ob.invalid = ""
                    If jBadge("credentialAccessGroups") IsNot Nothing Then


                        For Each t As JObject In jBadge("credentialAccessGroups")
                            lstUserGroups.Add(t)
                        Next
                    End If

                    oRet.Add(ob)
                Next
            End If
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Returns Nothing only for a null input; missing fields become empty strings, and the remote
    ''' status text is kept in external_data.
    ''' </summary>
    Private Function MapUserData(jObj As JObject) As Models.UserData
        If jObj IsNot Nothing Then
            Dim u As New UserData
            u.external_id = GetExternalIDPrefix() & Ralvaria.Utilities.modGeneral.NullToString(jObj("personID"), "")
            u.external_data = Ralvaria.Utilities.modGeneral.NullToString(jObj("status"), "")
            u.first_name = Ralvaria.Utilities.modGeneral.NullToString(jObj("firstName"), "")
            u.mi = Ralvaria.Utilities.modGeneral.NullToString(jObj("middleName"), "")
            u.last_name = Ralvaria.Utilities.modGeneral.NullToString(jObj("lastName"), "")

            Return u
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores accessGroupID unprefixed as external_id and appends each doorAccessGroups object to
    ''' the caller's list through ByRef.
    ''' </summary>
    Private Function MapGroupData(jObj As JObject, ByRef lstdoorAccessGroups As List(Of JObject)) As Models.GroupData
        If jObj IsNot Nothing Then
            Dim g As New GroupData
            g.external_id = Ralvaria.Utilities.modGeneral.NullToString(jObj("accessGroupID"), "")
            g.name = Ralvaria.Utilities.modGeneral.NullToString(jObj("name"), "")
            If jObj("doorAccessGroups") IsNot Nothing Then
                For Each t As JObject In jObj("doorAccessGroups")
                    lstdoorAccessGroups.Add(t)
                Next
            End If

            Return g
        Else
            Return Nothing
        End If
    End Function

    Private Function BuildBaseAPIRoute() As String
        Return "https://" & m_sIPAddress & "/api/v1/"
    End Function

    ''' <summary>
    ''' The Static locals keep one client and one cookie container for this instance, so the session
    ''' cookie set by LoginToFrontierAPI is sent with every later request. The client is built on
    ''' the first call, with the address and SSL flag in effect at that moment.
    ''' </summary>
    Private Function GetRestClientWithCookies() As IRestClient
        Static rc As RestClient = Nothing
        Static cc As New CookieContainer
        If rc Is Nothing Then
            rc = New RestClient(BuildBaseAPIRoute())
            rc.CookieContainer = cc
            rc.Timeout = -1
            If m_bIgnoreSSLErrors Then
                ' The lambda ignores all four callback arguments and returns IgnoreSSL's result.
                rc.RemoteCertificateValidationCallback = Function(a1, a2, a3, a4) As Boolean
                                                             Return IgnoreSSL()
                                                         End Function
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Every GET and POST is built here with JSON accept and no-cache headers; the method defaults
    ''' to GET.
    ''' </summary>
    Private Function BuildRestRequest(sURL As String, Optional rType As Method = RestSharp.Method.GET) As RestRequest
        Dim rcRequest As New RestRequest(sURL, rType)
        rcRequest.AddHeader("Connection", "keep-alive")
        rcRequest.AddHeader("Pragma", "no-cache")
        rcRequest.AddHeader("Cache-Control", "no-cache")
        rcRequest.AddHeader("Accept", "application/json")
        Return rcRequest
    End Function

    ''' <summary>
    ''' Posts to authentication/login with basic credentials set on the shared client; the server's
    ''' session cookie lands in the shared container. Returns True on any successful status.
    ''' Otherwise it returns False, with serr built from the status description, the error message
    ''' and the exception text.
    ''' </summary>
    Private Function LoginToFrontierAPI(ByRef serr As String) As Boolean
        LoginToFrontierAPI = False

        Dim sw As New Stopwatch
        sw.Start()

        Dim rc As RestClient = GetRestClientWithCookies()
        Dim request = New RestRequest("authentication/login", Method.POST)
        ' The authenticator stays on the shared client, so later requests also carry the basic
        ' credentials.
        rc.Authenticator = New HttpBasicAuthenticator(m_sUserName, m_sPassword)

        Dim response As IRestResponse = rc.Execute(request)

        If response.IsSuccessful Then
            Return True
        Else

            If response.IsSuccessful Then
                serr = "Bad UserName/Password"
            Else
                Dim sError = "Error Getting API Data: " & response.StatusDescription & " : " & response.StatusDescription
                If String.IsNullOrEmpty(response.ErrorMessage) = False Then
                    sError += vbCrLf & response.ErrorMessage
                End If
                If response.ErrorException IsNot Nothing Then
                    sError += vbCrLf & Ralvaria.Utilities.modGeneral.GetExceptionText(response.ErrorException, 25)
                End If
                serr = sError
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Requests "&lt;model&gt;/&lt;id&gt;/details" for each index entry in groups of
    ''' m_iConcurrentThreads and copies every item of each response's "results" array into one
    ''' array. A 401 in a group triggers a login and moves j back one step, so the loop's Step
    ''' repeats that group. For example, with a step of 10, j = 20 becomes 10 and then 20 again.
    ''' Returns Nothing if that login fails. Other failed responses are logged and skipped.
    ''' </summary>
    Private Function GetFrontierAPIDetails(sAPIModel As String, lstIndex As IEnumerable(Of JToken)) As JArray
        Dim rc As RestClient = GetRestClientWithCookies()

        Dim rcRequest = BuildRestRequest("languages")
        Dim fullResults As New JArray
        Dim results As New JArray
        'Not possible to grab each record as it costs license activation
        Dim page As Integer = 0
        Dim pagesize As Integer = lstIndex.Count

        ' The bound is inclusive, so when the count is an exact multiple of the step, the last
        ' pass takes an empty slice and starts no requests.
        For j As Integer = 0 To pagesize Step m_iConcurrentThreads
            Dim currentLines = lstIndex.Skip(j).Take(m_iConcurrentThreads)

            Dim tasks As New List(Of Task)
            For i As Integer = 0 To currentLines.Count - 1
                ' Each index entry must carry a numeric "id"; it forms the details route for that
                ' record.
                Dim iTipID As Integer = currentLines(i)("id")
                Dim sAPIRoute = sAPIModel & "/" & iTipID & "/details"

                rcRequest = BuildRestRequest(sAPIRoute)

                Dim resp = rc.ExecuteAsync(rcRequest)
                tasks.Add(resp)
            Next

            Task.WaitAll(tasks.ToArray)
            Dim bNeedsLogin As Boolean = False

            For Each t As Task(Of IRestResponse) In tasks
                Dim rr As RestResponse = t.Result
                If rr.IsSuccessful = False AndAlso rr.StatusCode = HttpStatusCode.Unauthorized Then
                    'Need to login Each loop
                    bNeedsLogin = True
                    Exit For
                ElseIf rr.IsSuccessful = True Then

                    Dim jObj As Newtonsoft.Json.Linq.JObject
                    jObj = Newtonsoft.Json.Linq.JObject.Parse(rr.Content)

                    If m_bOverlyVerboseAPIData Then
                        RaiseLoggedEvent("Detail Response: " & rr.Content, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    End If
                    ' Each details response is an object whose "results" array is flattened into
                    ' the combined output.
                    For Each r As JObject In jObj("results")
                        results.Add(r)
                    Next
                Else
                    RaiseLoggedEvent("ERROR GETTING DETAIL FOR QUERY: " & rr.ErrorMessage, Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL)
                End If
            Next
            If bNeedsLogin Then

                Dim sErr As String = ""
                If LoginToFrontierAPI(sErr) = False Then
                    RaiseLoggedEvent("LOGIN FAILURE DURING DETAIL QUERY", Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL)
                    Return Nothing
                End If
                j = j - m_iConcurrentThreads
            End If
            page += 1

        Next

        Return results
    End Function

    ''' <summary>
    ''' Posts JSON data to a route of the Frontier API.
    ''' </summary>
    Private Sub PostFrontierAPIData(sRoute As String, additionalParams As List(Of Parameter), sPostData As String, ByRef aRet As Ralvaria.Models.modXPEModelDataTypes.ACTIVITY_RESULT, ByRef sErr As String)
        Try
            Dim rc As RestClient = GetRestClientWithCookies()
            Dim rcRequest = BuildRestRequest(sRoute)
            rcRequest.Method = Method.POST

            ' Add JSON POST data
            rcRequest.AddParameter("application/json", sPostData, ParameterType.RequestBody)

            Dim sAdditionalParams As String = ""
            If additionalParams IsNot Nothing AndAlso additionalParams.Count > 0 Then
                rcRequest.AddOrUpdateParameters(additionalParams)
            End If

            rcRequest.AddParameter("useSync", "true") ' GETS needs them like this.
            rcRequest.AddParameter("syncToken", sAdditionalParams)

            RaiseLoggedEvent("Making API POST Query: " & rc.BuildUri(rcRequest).PathAndQuery, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim rr As IRestResponse = rc.Execute(rcRequest)

            If rr.IsSuccessful = True Then
                Dim jArr As JArray

                ' Succeeded!
                Dim jObj As JObject = JObject.Parse(rr.Content)
                jArr = jObj("results")
                aRet = Models.modXPEModelDataTypes.ACTIVITY_RESULT.AT_VERSION
            ElseIf rr.StatusCode = HttpStatusCode.InternalServerError Then
                ' Failed.  Handle it.
                sErr = "Internal server error"
                aRet = Models.modXPEModelDataTypes.ACTIVITY_RESULT.SERVER_ERROR
            Else
                sErr = "Failed to post activity with status code: " & rr.StatusCode & " and message: " & rr.Content
                aRet = Models.modXPEModelDataTypes.ACTIVITY_RESULT.FAIL_TO_POST
            End If
        Catch ex As Exception
            sErr = Ralvaria.Utilities.modGeneral.GetExceptionText(ex, 25)
            aRet = Models.modXPEModelDataTypes.ACTIVITY_RESULT.FAIL_TO_POST
        End Try

    End Sub


    ''' <summary>
    ''' Sends a GET for the model with any extra parameters and an optional timestamp filter.
    ''' credentials/events routes use startDate and other routes use modifiedGTE, with quotes and
    ''' every Z removed. It then keeps calling while the response says moreData, sending back each
    ''' returned syncToken, and merges every page's "results". A 401 logs in and repeats the same
    ''' request. A failed login returns Nothing. Any other failure is logged and ends the loop,
    ''' returning the pages gathered so far, possibly an empty array.
    ''' </summary>
    Private Function GetFrontierAPIData(sAPIModel As String, additionalParams As List(Of Parameter), sPartialTimestamp As String) As JArray
        Dim sw As New Stopwatch
        sw.Start()

        Dim rc As RestClient = GetRestClientWithCookies()
        Dim rcRequest = BuildRestRequest(sAPIModel)
        Dim sPartialSyncToken As String = ""

        If additionalParams IsNot Nothing AndAlso additionalParams.Count > 0 Then
            rcRequest.AddOrUpdateParameters(additionalParams)
        End If
        If String.IsNullOrEmpty(sPartialTimestamp) = False Then
            If sAPIModel.StartsWith("credentials/events") Then
                ' Replace removes every Z in the value, not just the trailing one; the stored
                ' versions use the form yyyy-MM-ddTHH:mm:ssZ.
                rcRequest.AddParameter("startDate", sPartialTimestamp.Replace("""", "").Replace("Z", ""))
            Else
                rcRequest.AddParameter("modifiedGTE", sPartialTimestamp.Replace("""", "").Replace("Z", ""))
            End If


        End If

        rcRequest.AddParameter("useSync", "true") ' GETS needs them like this.
        rcRequest.AddParameter("syncToken", sPartialSyncToken)
        Dim jArr As New JArray
        Dim bMoreDataToGet As Boolean = True
        Do While bMoreDataToGet = True
            bMoreDataToGet = False
            RaiseLoggedEvent("Making API Query: " & rc.BuildUri(rcRequest).PathAndQuery, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            Dim rr As IRestResponse = rc.Execute(rcRequest)
            If rr.IsSuccessful = False AndAlso rr.StatusCode = HttpStatusCode.Unauthorized Then
                Dim sErr As String = ""
                If LoginToFrontierAPI(sErr) = False Then
                    RaiseLoggedEvent("LOGIN FAILURE DURING QUERY", Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL)
                    Return Nothing
                End If
                bMoreDataToGet = True
            ElseIf rr.IsSuccessful = True Then

                Dim jObj As Newtonsoft.Json.Linq.JObject
                jObj = Newtonsoft.Json.Linq.JObject.Parse(rr.Content)
                bMoreDataToGet = jObj("moreData")
                sPartialSyncToken = jObj("syncToken")
                ' The same request object is reused, so updating syncToken in place makes the next
                ' pass ask for the following page with every other parameter unchanged.
                rcRequest.AddOrUpdateParameter("syncToken", sPartialSyncToken)

                If m_bOverlyVerboseAPIData Then
                    RaiseLoggedEvent("Api Success in (" & sw.ElapsedMilliseconds & "ms):" & vbCrLf & rr.Content, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                End If
                Dim results As JArray = jObj("results")
                RaiseLoggedEvent("results:" & results.Count & ", moreData:" & bMoreDataToGet & ", syncToken:" & sPartialSyncToken, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                ' Merge appends the page's items to the running array in the order they arrive.
                jArr.Merge(results)

            Else

                Dim sError As String
                sError = "Error Getting API Data: " & rr.StatusDescription & " : " & rr.StatusDescription
                If String.IsNullOrEmpty(rr.ErrorMessage) = False Then
                    sError += vbCrLf & rr.ErrorMessage
                End If
                If rr.ErrorException IsNot Nothing Then
                    sError += vbCrLf & Ralvaria.Utilities.modGeneral.GetExceptionText(rr.ErrorException, 25)
                End If

                RaiseLoggedEvent(sError, Ralvaria.Utilities.Logging.LOG_TYPE.CRITICAL)

                bMoreDataToGet = False
            End If
        Loop

        Return jArr
    End Function

    ''' <summary>
    ''' The JSON payload for a credential transaction, serialized by field name. AddActivity sets
    ''' every field except isOnline and eventID, which are posted as False and 0.
    ''' </summary>
    Private Class CredentialTransactionModel

        Public type As Integer
        Public dateTime As Date
        Public doorID As Integer
        Public credentialNum As Long
        Public credentialID As Integer
        Public peopleID As Integer
        Public rejectReasonType As Integer
        Public egress As Boolean
        Public isOnline As Boolean
        Public eventID As Long
    End Class

End Class
