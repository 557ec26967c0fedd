' Synchronises a remote keypad system's doors, groups, people and credentials into the data
' manager's tables through DMPVirtualKeypadClient. SetSettings builds the client from host and
' login settings and keeps a comma-separated list of panel account numbers. GetStatus logs in
' twice and resolves each account to a panel ID and a site ID, which it hands back to the client.
' UpdateTables then runs four stages in a fixed order: doors, readers and zones; then groups and
' group readers; then users and pictures; then badges and group users. The reader, group and user
' lists are passed forward so that later mappers can link records by external ID or by record
' number. Each stage raises its mapped records as updated, and asks the base class for deleted
' records only while its success flag is still true.
Imports DataManagerBase
Imports DataManagerBase.modDataManagerEnums
Imports Ralvaria.Models
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities
Imports Nito.AsyncEx
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports DataManagerBase.modCommon
Imports System.Data.SqlClient
Imports System.Data.Common


Public Class DMPVirtualKeypadDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' HTTP status codes, compared against the integer results of the client's Login calls and the
    ''' numeric statusCode fields of its JSON responses. Only 200 counts as success, and 404 gets
    ''' its own message only for the Virtual Keypad login.
    ''' </summary>
    Public Const STATUS_CODE_OK As Integer = 200
    Public Const STATUS_CODE_BAD_REQUEST As Integer = 400
    Public Const STATUS_CODE_UNAUTHORIZED As Integer = 401
    Public Const STATUS_CODE_NOT_FOUND As Integer = 404
    Public Const STATUS_CODE_INTERNAL_SERVER_ERROR As Integer = 500
    ''' <summary>
    ''' Created only by SetSettings, and only when all four required settings are present. Until
    ''' then it is Nothing, which GetStatus turns into a settings error message.
    ''' </summary>
    Private _client As DMPVirtualKeypadClient
    Private m_sHostName As String
    Private m_sDealerEmail As String
    Private m_sDealerPassword As String
    Private m_sVirtualKeypadEmail As String
    Private m_sVirtualKeypadPassword As String
    ''' <summary>
    ''' Account numbers from the comma-separated panel_account_numbers setting, kept in setting
    ''' order. The field is left Nothing if that key is absent. GetStatus resolves each entry into a
    ''' panel ID.
    ''' </summary>
    Private m_lstPanelAccounts As List(Of String)

    ''' <summary>
    ''' Rebuilt by every GetStatus call from the panel lookups. It holds one panel ID per account
    ''' that resolved, while the list below holds the distinct site IDs of those panels. Both lists
    ''' are passed on to the client.
    ''' </summary>
    Private m_lstPanelIDs As New List(Of String)
    Private m_lstSiteIDs As New List(Of String)

    Public Overrides Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
        Return DATAMANAGER_TYPE.DMP_Virtual_Keypad
    End Function

    ''' <summary>
    ''' Copies connection settings from the hashtable after the base class has stored them.
    ''' hostname, dealer_email, dealer_password and virtual_keypad_email are required.
    ''' virtual_keypad_password is optional: if it is absent it stays unset and does not block
    ''' client creation.
    ''' </summary>
    Public Overrides Sub SetSettings(ht As Hashtable, dbConn As cDb)
        MyBase.SetSettings(ht, dbConn)

        Dim bHasError As Boolean = False

        If (ht.Contains("hostname")) Then
            m_sHostName = ht("hostname")
        Else
            bHasError = True
        End If

        If (ht.Contains("dealer_email")) Then
            m_sDealerEmail = ht("dealer_email")
        Else
            bHasError = True
        End If

        If (ht.Contains("dealer_password")) Then
            m_sDealerPassword = ht("dealer_password")
        Else
            bHasError = True
        End If

        If (ht.Contains("virtual_keypad_email")) Then
            m_sVirtualKeypadEmail = ht("virtual_keypad_email")
        Else
            bHasError = True
        End If

        If (ht.Contains("virtual_keypad_password")) Then
            m_sVirtualKeypadPassword = ht("virtual_keypad_password")
        End If

        If ht.ContainsKey("panel_account_numbers") Then
            Dim sSplit As String = ht("panel_account_numbers")
            ' Split keeps entries exactly as typed, so "101, 102" yields "101" and " 102". The
            ' second entry is later passed to GetPanels with its leading space.
            m_lstPanelAccounts = Split(sSplit, ",").ToList
        End If

        Try
            ' If any required key was missing, no client is constructed here.
            If Not bHasError Then
                _client = New DMPVirtualKeypadClient(m_sHostName, m_sDealerEmail, m_sDealerPassword, m_sVirtualKeypadEmail, m_sVirtualKeypadPassword, m_lstPanelAccounts)
            End If


        Catch ex As Exception
            ' Constructor failures are only logged, not rethrown.
            RaiseLoggedEvent("Error initializing Virtual Keypad Client", LOG_TYPE.ERROR)

        End Try
    End Sub

    ''' <summary>
    ''' Checks both logins and, when both succeed, resolves the configured accounts to panel and
    ''' site IDs. Any non-200 login or any exception returns False, with a readable reason in sErr.
    ''' UpdateTables calls this before every sync, so the panel and site lists are refreshed on each
    ''' run.
    ''' </summary>
    Public Overrides Function GetStatus(ByRef sErr As String) As Boolean

        Dim bRet As Boolean = True
        Try

            ' AsyncContext.Run blocks until the client's asynchronous Login completes, running it
            ' on a single-threaded context, so this method stays synchronous.
            Dim iStatusCode = AsyncContext.Run(Function()
                                                   Return _client.Login(LoginType.dealer)
                                               End Function)

            If iStatusCode <> STATUS_CODE_OK Then
                bRet = False
                ' Dealer failures overwrite sErr and end with a newline, so a following Virtual
                ' Keypad failure appears on its own line. For example, both logins returning 401
                ' gives two Unauthorized lines.
                Select Case iStatusCode
                    Case STATUS_CODE_UNAUTHORIZED
                        sErr = "Dealer Login: Unauthorized. Check Username And Password"
                    Case STATUS_CODE_INTERNAL_SERVER_ERROR
                        sErr = "Dealer Login: Internal Server Error"
                    Case STATUS_CODE_BAD_REQUEST
                        sErr = "Dealer Login: Missing Request Body"
                    Case Else
                        sErr = "Dealer Login: Unknown Error"
                End Select

                sErr &= Environment.NewLine
            End If

            ' The Virtual Keypad login is attempted even when the dealer login failed, so sErr can
            ' report both problems at once.
            iStatusCode = AsyncContext.Run(Function()
                                               Return _client.Login(LoginType.virtual_keypad)
                                           End Function)

            If iStatusCode <> STATUS_CODE_OK Then
                bRet = False
                Select Case iStatusCode
                    Case STATUS_CODE_UNAUTHORIZED
                        sErr &= "Virtual Keypad Login: Unauthorized. Check Username And Password"
                    Case STATUS_CODE_NOT_FOUND
                        sErr &= "Virtual Keypad Login: Not Found. Check Host Address And Port, and login details"

                    Case STATUS_CODE_INTERNAL_SERVER_ERROR
                        sErr &= "Virtual Keypad Login: Internal Server Error"
                    Case STATUS_CODE_BAD_REQUEST
                        sErr &= "Virtual Keypad Login: Missing Request Body"
                    Case Else
                        sErr &= "Virtual Keypad Login: Unknown Error"
                End Select
            End If

            ' Cleared before the lookup, so a failed login, or a run where fewer accounts resolve,
            ' does not leave IDs from an earlier check.
            m_lstPanelIDs = New List(Of String)
            m_lstSiteIDs = New List(Of String)
            ' Requires the account list to have been set. When it is Nothing, the Count access
            ' throws and the Catch below reports the exception message.
            If bRet AndAlso m_lstPanelAccounts.Count > 0 Then

                For Each sPanel In m_lstPanelAccounts
                    Dim jPanelResult As JObject = AsyncContext.Run(Function()
                                                                       Return _client.GetPanels(sPanel)
                                                                   End Function)
                    ' statusCode arrives as text and is compared with the integer 200 through
                    ' implicit numeric conversion. An account whose lookup returns Nothing or any
                    ' other status is skipped without being reported.
                    If jPanelResult IsNot Nothing AndAlso jPanelResult("statusCode").ToString() = STATUS_CODE_OK Then
                        Dim jPanels As JArray = jPanelResult("response")
                        If jPanels IsNot Nothing Then
                            ' Only the first panel in each account's response is used, and its
                            ' site comes from that panel's first device_informations entry. A site
                            ' shared by several panels is stored once.
                            Dim jPanel As JObject = jPanels.First("panel")
                            m_lstPanelIDs.Add(jPanel("id"))
                            If Not m_lstSiteIDs.Contains(jPanel("device_informations").First("site_id")) Then
                                m_lstSiteIDs.Add(jPanel("device_informations").First("site_id"))
                            End If

                        End If
                    End If
                Next

                ' Both setters are skipped when no account resolved, so the client is never handed
                ' an empty panel or site list.
                If m_lstPanelIDs.Count > 0 Then
                    _client.SetPanels(m_lstPanelIDs)
                End If

                If m_lstSiteIDs.Count > 0 Then
                    _client.SetSites(m_lstSiteIDs)
                End If
            End If

        Catch ex As Exception
            bRet = False
            ' A Nothing client means SetSettings found a required key missing or the client
            ' constructor threw. The resulting null-reference message is replaced with a settings
            ' message.
            If _client Is Nothing Then
                sErr = "Client Not Initialized Because Settings Are Unset"
            Else
                sErr = ex.Message
            End If
            RaiseLoggedEvent("Virtual Keypad Login Attempt Failed: " & sErr, LOG_TYPE.ERROR)
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Opens the settings dialog on the stored settings hashtable and the shared database
    ''' connection, and returns the dialog's result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As DialogResult

        Dim frmDM As New frmDMPVirtualKeypadDataManager
        Return frmDM.ShowVirtualKeypadDataSetup(m_htSettings, g_dbConn)

    End Function

    ''' <summary>
    ''' Runs one full sync in dependency order. Readers come first because group readers look them
    ''' up by record number. Groups come before badges because user-code profiles are matched to
    ''' groups. Users also come before badges because credentials are matched to users by person ID.
    ''' A failing stage stops every later one.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean

        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString(), LOG_TYPE.DEBUG)
        ' Refuses to sync when no accounts are configured, before any network call is made.
        If m_lstPanelAccounts.Count = 0 Then
            RaiseLoggedEvent("No Panels Found. Please add at least one Panel ID to the Data Manager Settings", LOG_TYPE.ERROR)
            Return False
        End If


        Dim sErr As String = ""
        ' Logs in afresh on each run, which also re-sends the panel and site IDs to the client.
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Failed to Connect to Virtual Keypad: " & sErr, LOG_TYPE.ERROR)
            Return False
        End If

        Dim bRet As Boolean = True

        ' lstDoors receives the ReaderData records built from the door list (one per door), not
        ' DoorData. Later mappers copy the id property from objects in these lists after they have
        ' been raised; nothing in this class assigns id.
        Dim lstDoors As New List(Of BaseData)
        Dim lstUsers As New List(Of BaseData)
        Dim lstGroups As New List(Of BaseData)


        If bRet Then
            bRet = UpdateDoorsAndReadersAndZones(lstDoors)
        End If


        If bRet Then
            bRet = UpdateGroupsAndGroupReaders(lstDoors, lstGroups)
        End If

        If bRet Then
            bRet = UpdateUsersAndPictures(lstUsers)
        End If

        If bRet Then
            bRet = UpdateBadgesAndGroupsUsers(lstDoors, lstUsers, lstGroups)
        End If

        RaiseLoggedEvent("Full Table Update Finished", LOG_TYPE.DEBUG)
        Return bRet

    End Function


    ''' <summary>
    ''' Maps every person from GetPersons into lstUsers and raises them, then downloads a photo for
    ''' each user that has a photo UUID. A person that fails to map is left out and switches off
    ''' deletion for both users and pictures, so a partly bad response removes no existing records.
    ''' </summary>
    Private Function UpdateUsersAndPictures(ByRef lstUsers As List(Of BaseData)) As Boolean

        Dim bRet As Boolean = True
        Dim lstPictures As New List(Of BaseData)

        RaiseLoggedEvent("Virtual Keypad Update Users", LOG_TYPE.INFORMATION)
        Dim sErr As String

        Dim jResult As JObject = AsyncContext.Run(Function()
                                                      Return _client.GetPersons()
                                                  End Function)

        If jResult IsNot Nothing Then
            If jResult("statusCode").ToString() = STATUS_CODE_OK Then
                Dim jPersons As JArray = jResult("response")
                If jPersons IsNot Nothing Then
                    For Each jPerson As JObject In jPersons
                        sErr = ""
                        ' MapUser reports failure through sErr, so sErr is reset for each person.
                        ' A mapping error drops that person, but the loop continues.
                        Dim uData As UserData = MapUser(jPerson, sErr)

                        If String.IsNullOrEmpty(sErr) Then
                            lstUsers.Add(uData)
                        Else
                            bRet = False

                        End If

                    Next
                    If lstUsers.Count > 0 Then
                        ' Users that did map are raised even when another failed; only the
                        ' deletion pass below depends on every person mapping.
                        RaiseUsersUpdated(lstUsers, Nothing)
                    End If

                    If bRet Then
                        Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("users", lstUsers, True, Nothing)
                        If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                            RaiseUsersRemoved(lstDeleted)
                        End If
                        RaiseLoggedEvent("Virtual Keypad Users Updated", LOG_TYPE.DEBUG)
                    Else
                        RaiseLoggedEvent("Virtual Keypad Users Update Failed", LOG_TYPE.ERROR)
                    End If

                End If
            End If

            RaiseLoggedEvent("Virtual Keypad Update Pictures", LOG_TYPE.INFORMATION)

            _client.ChangeCommType(commType.logos)
            ' Uses the photo_uuid that MapUser stored in external_data. Users without one, and
            ' photos the client returns as Nothing, are skipped without counting as a failure.
            For Each uData As UserData In lstUsers
                If Not String.IsNullOrEmpty(uData.external_data) Then
                    Dim baImage() As Byte = AsyncContext.Run(Function()
                                                                 Return _client.GetPhoto(uData.external_data)
                                                             End Function)


                    If baImage IsNot Nothing Then
                        Dim pData As PictureData = MapPicture(uData, baImage, sErr)
                        If pData Is Nothing Then
                            bRet = False
                        Else
                            lstPictures.Add(pData)
                        End If
                    End If
                End If


            Next

            If lstPictures.Count > 0 Then
                RaisePicturesUpdated(lstPictures)
            End If

            ' bRet still carries the user-mapping result, so a user failure also suppresses
            ' picture deletions.
            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("pictures", lstPictures, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaisePicturesRemoved(lstDeleted)
                End If
                RaiseLoggedEvent("Virtual Keypad Pictures Updated", LOG_TYPE.DEBUG)
            Else
                RaiseLoggedEvent("Virtual Keypad Pictures Update Failed", LOG_TYPE.ERROR)
            End If

        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Builds badges from credentials, fills in their number and record number from user security
    ''' codes, and collects each user's access profiles into groups-users links. Both requests must
    ''' return 200 or nothing is raised, and a Nothing response returns False immediately.
    ''' </summary>
    Private Function UpdateBadgesAndGroupsUsers(lstReaderData As List(Of BaseData), lstUserData As List(Of BaseData), lstGroupData As List(Of BaseData)) As Boolean

        Dim bRet As Boolean = True

        Dim sErr As String

        Dim lstBadges As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        RaiseLoggedEvent("Virtual Keypad Update Badges", LOG_TYPE.INFORMATION)

        Dim jCredentialsResult As New JObject
        Dim jUserSecurityCodeResult As New JObject
        ' Maps a user's id to the list of non-zero profile numbers from that user's security code.
        ' MapBadgeUserCode fills it, and the groups-users pass reads it.
        Dim htgroupsUsers As New Hashtable
        jCredentialsResult = AsyncContext.Run(Function()
                                                  Return _client.GetCredentials()
                                              End Function)

        If jCredentialsResult Is Nothing Then
            Return False

        End If

        jUserSecurityCodeResult = AsyncContext.Run(Function()
                                                       Return _client.GetUserSecurityCodes()
                                                   End Function)

        If jUserSecurityCodeResult Is Nothing Then
            Return False

        End If

        If jCredentialsResult("statusCode").ToString() = STATUS_CODE_OK AndAlso jUserSecurityCodeResult("statusCode").ToString() = STATUS_CODE_OK Then

            Dim jCredentials As JArray = jCredentialsResult("response")("value")
            Dim jArrayUserCode As JArray = jUserSecurityCodeResult("response")("value")
            For Each jCredential As JObject In jCredentials
                ' A credential whose person matches no mapped user returns Nothing and marks the
                ' stage as failed.
                Dim bData As BadgeData = MapBadgeCredential(jCredential, sErr, lstUserData)
                If bData IsNot Nothing Then
                    lstBadges.Add(bData)
                Else
                    bRet = False
                End If

            Next

            ' Runs after all badges exist, because each user code updates its matching badge
            ' object in lstBadges in place.
            For Each jUsercode As JObject In jArrayUserCode
                bRet = MapBadgeUserCode(jUsercode, sErr, lstBadges, htgroupsUsers)
            Next

            ' Badges are raised only after the user-code pass, so they already carry the badge_no
            ' and external_data taken from the security codes.
            If lstBadges.Count > 0 Then
                RaiseBadgesUpdated(lstBadges)
            End If

            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("badges", lstBadges, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaiseBadgesRemoved(lstDeleted)
                End If
                RaiseLoggedEvent("Virtual Keypad Badges Updated", LOG_TYPE.DEBUG)
            Else
                RaiseLoggedEvent("Virtual Keypad Badges Update Failed", LOG_TYPE.ERROR)
            End If

            RaiseLoggedEvent("Virtual Keypad Update Groups Users", LOG_TYPE.INFORMATION)

            ' The keys are user ids taken from the badges. Each user's profile list becomes one
            ' link per profile that matches a group's record number.
            For Each sKey In htgroupsUsers.Keys
                Dim groupusersdata = MapGroupUser(sKey, htgroupsUsers(sKey), lstGroupData, sErr)
                If groupusersdata.Count > 0 Then
                    lstGroupsUsers.AddRange(groupusersdata)
                End If

            Next

            If lstGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(lstGroupsUsers)
            End If

            If bRet Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupsUsers, True, Nothing)
                If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                    RaiseGroupsUsersRemoved(lstDeleted)
                End If
                RaiseLoggedEvent("Virtual Keypad Groups Users Updated", LOG_TYPE.DEBUG)
            Else
                RaiseLoggedEvent("Virtual Keypad Groups Users Update Failed", LOG_TYPE.ERROR)
            End If

        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Maps each door record three times, into a reader, a zone and a door, all sharing the
    ''' external ID prefix plus the door id. Doors whose site_door_number is "0" are skipped in
    ''' every pass. The readers go back to the caller through lstReaders for the group stage.
    ''' </summary>
    Private Function UpdateDoorsAndReadersAndZones(ByRef lstReaders As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim sErr As String = ""

        Dim lstDoors As New List(Of BaseData)
        Dim lstZones As New List(Of BaseData)
        RaiseLoggedEvent("Virtual Keypad Update Doors and Readers", LOG_TYPE.INFORMATION)

        Dim jResults As New JObject

        jResults = AsyncContext.Run(Function()
                                        Return _client.GetDoors()
                                    End Function)
        If jResults Is Nothing OrElse jResults("statusCode").ToString() <> STATUS_CODE_OK Then
            Return False

        End If

        Dim jDoors As JArray = jResults("response")("value")


        RaiseLoggedEvent("Virtual Keypad Update Readers", LOG_TYPE.INFORMATION)

        For Each jDoor As JObject In jDoors
            If jDoor("site_door_number").ToString() <> "0" Then

                Dim dData As ReaderData = MapReader(jDoor, sErr)
                If dData IsNot Nothing Then
                    lstReaders.Add(dData)

                Else
                    bRet = False
                End If

            End If
        Next

        If lstReaders.Count > 0 Then
            RaiseReadersUpdated(lstReaders)
        End If

        ' bRet accumulates across the reader, zone and door passes, so one failed reader also
        ' suppresses zone and door deletions.
        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("readers", lstReaders, True, Nothing)
            If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                RaiseReadersRemoved(lstDeleted)
            End If
            RaiseLoggedEvent("Virtual Keypad Readers Updated", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Virtual Keypad Readers Update Failed", LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent("Virtual Keypad Update Zones", LOG_TYPE.INFORMATION)

        ' Zones use the same source rows and the same external IDs as readers, so MapDoor can find
        ' both by the door's external_id.
        For Each jDoor As JObject In jDoors

            If jDoor("site_door_number").ToString() <> "0" Then

                Dim dData As ZoneData = MapZone(jDoor, sErr)
                If dData IsNot Nothing Then
                    lstZones.Add(dData)

                Else
                    bRet = False
                End If

            End If
        Next

        If lstZones.Count > 0 Then
            RaiseZonesUpdated(lstZones)
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("zones", lstZones, True, Nothing)
            If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                RaiseZonesRemoved(lstDeleted)
            End If
            RaiseLoggedEvent("Virtual Keypad Zones Updated", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Virtual Keypad Zones Update Failed", LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent("Virtual Keypad Update Doors", LOG_TYPE.INFORMATION)

        For Each jDoor As JObject In jDoors
            If jDoor("site_door_number").ToString() <> "0" Then

                ' Runs last because it links each door to the reader and zone raised above, by
                ' matching external_id.
                Dim dData As DoorData = MapDoor(jDoor, sErr, lstReaders, lstZones)
                If dData IsNot Nothing Then
                    lstDoors.Add(dData)

                Else
                    bRet = False
                End If
            End If
        Next

        If lstDoors.Count > 0 Then
            RaiseDoorsUpdated(lstDoors)
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("doors", lstDoors, True, Nothing)
            If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                RaiseDoorsRemoved(lstDeleted)
            End If
            RaiseLoggedEvent("Virtual Keypad Doors Updated", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Virtual Keypad Doors Update Failed", LOG_TYPE.ERROR)
        End If

        Return bRet

    End Function


    ''' <summary>
    ''' Maps groups from GetGroups into lstGroupData for the caller and raises them. It then turns
    ''' each group's acc_areas list into group-reader links against the readers from the door stage.
    ''' </summary>
    Private Function UpdateGroupsAndGroupReaders(lstReaderData As List(Of BaseData), lstGroupData As List(Of BaseData)) As Boolean
        Dim bRet As Boolean = True
        Dim sErr As String = ""
        Dim lstGroupsReaders As New List(Of BaseData)

        RaiseLoggedEvent("Virtual Keypad Update Groups", LOG_TYPE.INFORMATION)

        Dim jResult As New JObject

        jResult = AsyncContext.Run(Function()
                                       Return _client.GetGroups()
                                   End Function)
        If jResult Is Nothing OrElse jResult("statusCode").ToString() <> STATUS_CODE_OK Then
            Return False

        End If

        Dim jGroups As JArray = jResult("response")("value")


        For Each jGroup As JObject In jGroups

            Dim gData As GroupData = MapGroup(jGroup, sErr)
            If gData IsNot Nothing Then
                lstGroupData.Add(gData)

            Else
                bRet = False
            End If

        Next

        If lstGroupData.Count > 0 Then
            RaiseGroupsUpdated(lstGroupData)
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups", lstGroupData, True, Nothing)
            If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                RaiseGroupsRemoved(lstDeleted)
            End If
            RaiseLoggedEvent("Virtual Keypad Groups Updated", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Virtual Keypad Groups Update Failed", LOG_TYPE.ERROR)
        End If

        RaiseLoggedEvent("Virtual Keypad Update Groups Readers", LOG_TYPE.INFORMATION)

        For Each jGroup As JObject In jGroups


            ' MapGroupReaders returns Nothing for a group with no acc_areas, which counts as a
            ' failure here and suppresses group-reader deletions. A group whose areas match no
            ' reader yields an empty list instead, which is not a failure.
            Dim grData = MapGroupReaders(jGroup, sErr, lstGroupData, lstReaderData)
            If grData IsNot Nothing Then
                lstGroupsReaders.AddRange(grData)

            Else
                bRet = False
            End If
        Next

        If lstGroupsReaders.Count > 0 Then
            RaiseGroupsReadersUpdated(lstGroupsReaders)
        End If

        If bRet Then
            Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups_readers", lstGroupsReaders, True, Nothing)
            If lstDeleted IsNot Nothing AndAlso lstDeleted.Count > 0 Then
                RaiseGroupsReadersRemoved(lstDeleted)
            End If
            RaiseLoggedEvent("Virtual Keypad Groups Readers Updated", LOG_TYPE.DEBUG)
        Else
            RaiseLoggedEvent("Virtual Keypad Groups Readers Update Failed", LOG_TYPE.ERROR)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Splits the display name at its last space, so "First Middle Last" gives first name "First
    ''' Middle" and last name "Last". A name with no space makes LastIndexOf return -1, Substring(0,
    ''' -1) throws, and the Catch returns Nothing with the person's JSON in sErr.
    ''' </summary>
    Private Function MapUser(jPerson As JObject, ByRef sErr As String) As UserData
        Dim uData As New UserData
        If jPerson Is Nothing Then
            Return Nothing
        End If
        Try

            uData.external_id = GetExternalIDPrefix() & jPerson("person_id").ToString()
            uData.external_data = jPerson("photo_uuid").ToString()
            uData.first_name = jPerson("name").ToString().Substring(0, jPerson("name").ToString().LastIndexOf(" "))
            uData.last_name = jPerson("name").ToString().Substring(jPerson("name").ToString().LastIndexOf(" ") + 1)

        Catch ex As Exception
            sErr = "Error Mapping User Data: " & jPerson.ToString() & ex.Message
            uData = Nothing
        End Try
        Return uData
    End Function

    ''' <summary>
    ''' Pairs the image bytes with the user's external_id, so each picture row lines up with its
    ''' user.
    ''' </summary>
    Private Function MapPicture(uData As UserData, baImage As Byte(), ByRef sErr As String) As PictureData
        Dim pData As New PictureData

        pData.external_id = uData.external_id
        pData.picture = baImage


        Return pData

    End Function

    ''' <summary>
    ''' Links the door to the reader and zone built from the same door record, found by identical
    ''' external_id, and both zone slots receive the same zone id. If no match exists, the links are
    ''' left unset rather than failing the door.
    ''' </summary>
    Private Function MapDoor(jDoor As JObject, ByRef sErr As String, lstReaders As List(Of BaseData), lstZones As List(Of BaseData)) As DoorData
        Dim dData As New DoorData
        Try

            dData.external_id = GetExternalIDPrefix() & jDoor("id").ToString()
            dData.external_data = jDoor("record_number").ToString()
            dData.name = jDoor("name").ToString()
            If lstReaders IsNot Nothing AndAlso lstReaders.Count > 0 Then
                Dim rData As ReaderData = lstReaders.FirstOrDefault(Function(x) x.external_id = dData.external_id)
                If rData IsNot Nothing Then
                    dData.external_entry_reader_id = rData.id


                End If
            End If

            If lstZones IsNot Nothing AndAlso lstZones.Count > 0 Then
                Dim zData As ZoneData = lstZones.FirstOrDefault(Function(x) x.external_id = dData.external_id)
                If zData IsNot Nothing Then
                    dData.zone_1_id = zData.id
                    dData.zone_2_id = zData.id

                End If
            End If

        Catch ex As Exception
            dData = Nothing
        End Try
        Return dData
    End Function

    ''' <summary>
    ''' external_data holds the door's record_number, which MapGroupReaders matches against a
    ''' group's acc_areas entries.
    ''' </summary>
    Private Function MapReader(jDoor As JObject, ByRef sErr As String) As ReaderData
        Dim rData As New ReaderData
        Try

            rData.external_id = GetExternalIDPrefix() & jDoor("id").ToString()
            rData.external_data = jDoor("record_number").ToString()
            rData.name = jDoor("name").ToString()

        Catch ex As Exception
            rData = Nothing
        End Try
        Return rData
    End Function


    ''' <summary>
    ''' Every zone is created as an inside, non-muster hazard area. These flags are fixed and are
    ''' not read from the door record.
    ''' </summary>
    Private Function MapZone(jDoor As JObject, ByRef sErr As String) As ZoneData
        Dim zData As New ZoneData
        Try

            zData.external_id = GetExternalIDPrefix() & jDoor("id").ToString()
            zData.external_data = jDoor("record_number").ToString()
            zData.name = jDoor("name").ToString()
            zData.zone_outside = False
            zData.is_muster_point = False
            zData.is_hazard_area = True
        Catch ex As Exception
            zData = Nothing
        End Try
        Return zData
    End Function

    ''' <summary>
    ''' Group external_data holds record_number, which MapGroupUser matches against a user code's
    ''' profile numbers.
    ''' </summary>
    Private Function MapGroup(jGroup As JObject, ByRef sErr As String) As GroupData
        Dim gData As New GroupData
        Try
            gData.external_id = GetExternalIDPrefix() & jGroup("id").ToString()
            gData.name = jGroup("name").ToString()
            gData.external_data = jGroup("record_number").ToString()
        Catch ex As Exception
            gData = Nothing
        End Try
        Return gData
    End Function
    ''' <summary>
    ''' For acc_areas "1,4" it looks up the readers whose record numbers are "1" and "4" and emits
    ''' one link per match. Each link's external_id is the prefix followed by the group id, a colon
    ''' and the reader id; group 5 and reader 9 give the prefix plus "5:9". Entries are compared
    ''' exactly, so a space after a comma prevents a match.
    ''' </summary>
    Private Function MapGroupReaders(jGroup As JObject, ByRef sErr As String, lstGroupData As List(Of BaseData), lstReaderData As List(Of BaseData)) As List(Of BaseData)
        Dim lstReturnData As New List(Of BaseData)

        Try
            Dim AreaIDs = CType(jGroup("acc_areas"), String)
            If String.IsNullOrEmpty(AreaIDs) Then
                Return Nothing
            End If
            Dim lstAreaIDs = AreaIDs.Split(","c).ToList()
            For Each sID In lstAreaIDs
                Dim rData As ReaderData = lstReaderData.FirstOrDefault(Function(x) x.external_data = sID)
                If rData IsNot Nothing Then
                    Dim gRData As New GroupReaderData
                    gRData.reader_id = rData.id
                    Dim gData As GroupData = lstGroupData.FirstOrDefault(Function(x) x.external_id = GetExternalIDPrefix() & CType(jGroup("id"), String))
                    If gData IsNot Nothing Then
                        gRData.group_id = gData.id
                        gRData.external_id = GetExternalIDPrefix() & gRData.group_id & ":" & gRData.reader_id
                    End If

                    lstReturnData.Add(gRData)
                End If
            Next

        Catch ex As Exception
            lstReturnData = Nothing
        End Try

        Return lstReturnData
    End Function
    ''' <summary>
    ''' Links a credential to its user through person_id, using the same prefixed external_id that
    ''' MapUser builds. Without a matching user, no badge is produced.
    ''' </summary>
    Private Function MapBadgeCredential(jCredential As JObject, ByRef sErr As String, lstUserData As List(Of BaseData)) As BadgeData
        Dim bData As New BadgeData
        Try

            bData.external_id = GetExternalIDPrefix() & jCredential("id").ToString()

            Dim uData As UserData = lstUserData.FirstOrDefault(Function(x) x.external_id = GetExternalIDPrefix() & jCredential("person_id").ToString())
            If uData IsNot Nothing Then
                bData.user_id = uData.id
            Else
                bData = Nothing
            End If

        Catch ex As Exception
            bData = Nothing
        End Try

        Return bData
    End Function

    ''' <summary>
    ''' Fills the badge for this code's credential_id with its record number and code. It records
    ''' profile1 to profile4, skipping any equal to "0", under the badge's user id. A later code for
    ''' the same user replaces the earlier profile list, and the method returns False if any step
    ''' throws.
    ''' </summary>
    Private Function MapBadgeUserCode(jUsercode As JObject, ByRef sErr As String, lstBadgeData As List(Of BaseData), ByRef htGroupsUsers As Hashtable) As Boolean

        Dim nextArray = jUsercode
        Dim bRet = True
        Try


            Dim bData As BadgeData = lstBadgeData.FirstOrDefault(Function(x) x.external_id = GetExternalIDPrefix() & jUsercode("credential_id").ToString())
            If bData IsNot Nothing Then
                bData.external_data = nextArray("record_number")
                bData.badge_no = nextArray("code")
            End If
            Dim lstProfiles As New List(Of String)

            For i = 1 To 4
                Dim nextProfile As String = CType(nextArray("profile" & i), String)
                If nextProfile <> "0" Then
                    lstProfiles.Add(nextProfile)
                End If
            Next
            If lstProfiles.Count > 0 Then
                htGroupsUsers(bData.user_id) = lstProfiles
            End If

        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Unlike the group-reader links, these external IDs carry no prefix: group id 12 and user key
    ''' 40 give "12:40". Profiles with no group of that record number are dropped.
    ''' </summary>
    Private Function MapGroupUser(sKey As String, lstProfiles As List(Of String), lstGroupData As List(Of BaseData), ByRef sErr As String) As List(Of BaseData)

        Dim gData As New List(Of BaseData)

        For Each sProfile In lstProfiles

            Dim gD As GroupData = lstGroupData.FirstOrDefault(Function(x) x.external_data = sProfile)
            If gD IsNot Nothing Then
                Dim gUdata As New GroupUserData
                gUdata.group_id = gD.id
                gUdata.user_id = sKey
                gUdata.external_id = gUdata.group_id & ":" & sKey
                gData.Add(gUdata)
            End If
        Next

        Return gData
    End Function
End Class
