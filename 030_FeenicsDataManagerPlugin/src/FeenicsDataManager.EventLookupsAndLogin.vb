' Turns Feenics change payloads and person records into the plugin's BaseData rows, and logs in to
' the Feenics API. Activity events are read from a JSON "AfterData" object, deserialized as
' EventMessageData and mapped using user, badge and reader lookups. A person record yields a user
' row, one badge row per card assignment and, when access levels changed, group membership rows,
' all appended to the caller's lstOut. Pictures never go into lstOut; they are reported through
' the picture update and removal events. Database reads use the caller's connection and
' transaction where passed, and exceptions are logged rather than rethrown.
Imports Feenics.Keep.WebApi.Model
Imports Feenics.Keep.WebApi.Wrapper
Imports FeenicsMQTT
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Nito.AsyncEx
Imports System.Net.Mail
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Partial Public Class FeenicsDataManager
    Inherits DataManagerBase.cBaseDataManager


    ''' <summary>
    ''' Only payloads whose AfterData "_t" list names "EventMessageData" produce a row. Any
    ''' exception, such as a missing "_t" key or a non-array value, is logged and swallowed, so
    ''' lstOut keeps whatever was already in it.
    ''' </summary>
    Private Sub LookUpActivityEventData(ByRef jsonObject As JObject, ByRef lstOut As List(Of BaseData), ByRef conn As System.Data.Common.DbConnection, ByRef trans As System.Data.Common.DbTransaction)
        Try

            If jsonObject.ContainsKey("AfterData") Then

                Dim joAfterData = CType(jsonObject("AfterData"), JObject)

                If joAfterData.Count < 1 Then
                    ' No events
                    Exit Sub
                End If

                ' "_t" holds the list of type names for the payload; ToObject throws if it is not
                ' an array, which the outer Catch logs.
                Dim LstTypes As JArray = joAfterData("_t").ToObject(Of JArray)()

                For Each tmp As JToken In LstTypes

                    ' The lookups are reloaded for each matching entry, so a "_t" list naming the
                    ' type twice maps the same AfterData twice and adds two rows.
                    If CType(tmp, JValue).Value.ToString() = "EventMessageData" Then ' We look for event data only...

                        ' Get the mapping of internal key <-> external key
                        Dim hshUsersMap = GetTableMappingsIntoHashTable("users", "external_id", False, conn, trans)
                        Dim hshBadgesMap = GetTableMappingsIntoHashTable("badges", "external_id", False, conn, trans)
                        Dim strSQLForReader = sSQLReadersXPE
                        ' The reader table is read on conn with no transaction passed, unlike the
                        ' two mapping lookups above.
                        Dim dtReaders = g_dbConn.GetDataTableBySQL(strSQLForReader, conn, Nothing, "")
                        ' The whole AfterData object is deserialized, not just one property, so
                        ' its field names must match EventMessageData.
                        Dim oActivityData = JsonConvert.DeserializeObject(Of EventMessageData)(joAfterData.ToString())

                        If oActivityData Is Nothing = False Then
                            Dim returnedObject = MapActivityData(oActivityData, hshUsersMap, hshBadgesMap, dtReaders, conn)
                            If returnedObject Is Nothing = False Then
                                lstOut.Add(returnedObject)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            RaiseLoggedEvent("Error in Feenics Event Parsing:" & ex.Message, Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' The user row is added first, then pictures are raised as events, then badges and group links
    ''' are added. Any exception is logged and ends the method, leaving the rows already added in
    ''' lstOut.
    ''' </summary>
    Private Sub lookupUserData(personInfo As PersonInfo, ByRef lstOut As List(Of BaseData), isAccessLevelUpdated As Boolean, ByRef conn As System.Data.Common.DbConnection, ByRef trans As System.Data.Common.DbTransaction)
        Dim hshBadgeTypes As New Hashtable
        Dim hshGroups As New Hashtable
        Try

            ' These hashtables map external ids to internal ids and are passed to the badge and
            ' group mappers below.
            hshBadgeTypes = GetTableMappingsIntoHashTable("badge_types", "external_id", False, conn, trans)
            hshGroups = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, trans)


            Dim u As UserData = MapUsers(personInfo)
            If Not u Is Nothing Then
                lstOut.Add(u)
            End If

            If m_bDownloadPictures Then
                ' Get the image of the user
                Try
                    Dim image As ImageInfo
                    RaiseLoggedEvent("FeenicsUpdateUserImage for : " & u.first_name & " " & u.last_name, Logging.LOG_TYPE.INFORMATION)
                    ' AsyncContext.Run blocks this thread until GetImage finishes, so the caller
                    ' stays synchronous.
                    image = AsyncContext.Run(Function() GetImage(personInfo))

                    If Not image Is Nothing Then
                        Dim p As PictureData = MapPictureData(image, personInfo.Key)
                        If Not p Is Nothing Then
                            Dim lstPictures As New List(Of BaseData)
                            lstPictures.Add(p)
                            RaisePicturesUpdated(lstPictures)
                        End If
                    End If
                Catch ex As FailedOutcomeException

                    ' A failed image fetch is treated as no picture. A PictureData carrying only
                    ' the user's external_id is raised for removal.
                    RaiseLoggedEvent("No Image found for user " & personInfo.CommonName, Logging.LOG_TYPE.INFORMATION)
                    Dim lstPicturesToDelete As New List(Of BaseData)
                    Dim delPicture As New PictureData
                    delPicture.external_id = u.external_id
                    lstPicturesToDelete.Add(delPicture)
                    RaisePicturesRemoved(lstPicturesToDelete)

                End Try
            Else
                RaiseLoggedEvent("Download pictures is disabled", Logging.LOG_TYPE.INFORMATION)
            End If

            RaiseLoggedEvent("FeenicsUpdateBadges for : " & u.first_name & " " & u.last_name, Logging.LOG_TYPE.INFORMATION)
            Dim strbadgeType As String = ""
            Dim badgeAssignmentsList = personInfo.ObjectLinks.ToList()

            ' The first link whose Relation is "BadgeType" gives the badge type key. With none,
            ' strbadgeType stays empty for every badge.
            For Each badgeAssignment In badgeAssignmentsList
                If badgeAssignment.Relation = "BadgeType" Then
                    strbadgeType = badgeAssignment.LinkedObjectKey
                    Exit For
                End If
            Next

            ' Grab the internal user id based on the external id VERY IMPORTANT - DO NOT REMOVE
            Dim userInternalId As Integer = g_dbConn.ExecuteScalarQuery("SELECT id FROM users where external_id = '" & Replace(personInfo.Key, "'", "''") & "'", "", conn, trans, "")

            ' Each card assignment is mapped with the user's external id and the internal id
            ' fetched just above. A null result is skipped.
            Dim listCardAssignmentInfo = personInfo.CardAssignments.ToList
            For Each itemcardInfo In listCardAssignmentInfo
                Dim b As BadgeData = MapBadgeData(itemcardInfo, u.external_id, strbadgeType, hshBadgeTypes, userInternalId)

                If Not b Is Nothing Then
                    lstOut.Add(b)
                End If
            Next

            If isAccessLevelUpdated Then
                ' The person's access levels are fetched as the BADGE_ACCESS list; the zero and
                ' Nothing arguments are passed as-is.
                Dim alDevicesFromAPI As IEnumerable(Of AccessLevelInfo) = AsyncContext.Run(Function() GetFeenicsDataAsync(DataManagerBase.modDataManagerEnums.LISTS.BADGE_ACCESS, 0, 0, Nothing, Nothing, personInfo, Nothing))
                If Not alDevicesFromAPI Is Nothing Then

                    Dim alDevices As List(Of AccessLevelInfo) = alDevicesFromAPI.ToList
                    If Not alDevices Is Nothing Then
                        If alDevices.Count > 0 Then
                            For Each item In alDevices
                                g_dbConn.ExecuteScalarQuery("SELECT id FROM groups where external_id = '" & Replace(personInfo.Key, "'", "''") & "'", "", Nothing, Nothing, "")
                                ' Each access level becomes a group-user row, resolved through
                                ' hshGroups and tied to the internal user id.
                                Dim b As BaseData = MapGroupUsersData(item, personInfo.Key, Nothing, hshGroups, userInternalId)
                                If Not b Is Nothing Then
                                    lstOut.Add(b)
                                End If
                            Next
                        End If
                    Else
                        RaiseLoggedEvent("Failed to Update Groups for user: " & u.first_name & " " & u.last_name, Logging.LOG_TYPE.ERROR)
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Error in Feenics parsing user data:" & ex.Message, Logging.LOG_TYPE.ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the binary digits by prepending dec Mod 2 and halving. For example, 6 gives "0", then
    ''' "10", then "110". Zero or negative input returns "0".
    ''' </summary>
    Private Function convertIntegerToBinary(dec As Integer) As String
        If dec < 1 Then
            Return "0"
        End If

        Dim str As String = String.Empty
        While dec > 0
            str = str.Insert(0, (dec Mod 2).ToString())
            dec = Int(dec / 2)
        End While

        Return str
    End Function

    ''' <summary>
    ''' Each call replaces m_client with a new client for the base address. Item1 reports success.
    ''' </summary>
    Private Async Function GetLoginAsync() As Task(Of Tuple(Of Boolean, String, String))
        m_client = New Client(m_sBaseAdrress, Nothing, Nothing)
        Dim loginResult As Tuple(Of Boolean, String, String) = Await m_client.LoginAsync(m_sInstanceName, m_sUserName, m_sPassword, Nothing, Nothing, False)
        ' Only on success are m_currentInstance and m_folderInfo set; a failed login leaves their
        ' previous values. The tuple is returned unchanged, so the caller reads the outcome from
        ' Item1.
        If loginResult.Item1 Then
            m_currentInstance = Await m_client.GetCurrentInstanceAsync()
            m_folderInfo = Await m_client.GetFolderAsync(m_currentInstance.Href)
            m_folderInfo = m_currentInstance
        End If
        Return loginResult
    End Function
End Class
