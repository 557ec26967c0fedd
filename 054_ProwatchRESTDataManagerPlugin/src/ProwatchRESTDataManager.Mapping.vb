Imports Newtonsoft.Json.Linq
Imports System.Collections.Concurrent
Imports System.Reflection
Imports Ralvaria
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class ProwatchRESTDataManager
    Inherits DataManagerBase.cBaseDataManager

#Region "Data Classes"

#End Region

#Region "Mapping"

    Public Function MapReaderData(ByVal jsonObject As JObject) As List(Of Ralvaria.Models.BaseData)
        Dim lstReaders As New List(Of BaseData)
        If jsonObject.ContainsKey("LogDevHardware") Then
            If jsonObject("LogDevHardware").Count > 0 Then
                For Each myHWObject As JObject In jsonObject("LogDevHardware")
                    If NullToInteger(myHWObject("HardwareType"), -1) = pwHardwareType.Reader Then
                        Dim oReaderData As New Models.ReaderData
                        ' The reader id is prefix & LogDevID & ":" & HardwareID. LogDevID "12"
                        ' with HardwareID "3" gives prefix & "12:3", under door prefix & "12".
                        oReaderData.external_id = Me.GetExternalIDPrefix & NullToString(jsonObject("LogDevID")) & ":" & NullToString(myHWObject("HardwareID"))
                        oReaderData.external_data = NullToString(myHWObject("HardwareID"))
                        oReaderData.name = NullToString(myHWObject("HardwareDesc"))
                        oReaderData.external_data_2 = NullToString(jsonObject("LogDevID")) '31652 added for the rule read name in getData. to check the logdev name in exAmag 
                        oReaderData.external_data_3 = NullToString(myHWObject("DeviceTypeDesc"))  '33145
                        lstReaders.Add(oReaderData)
                    End If
                Next
            End If
        End If

        'given a logdev, sometimes the readers are not defined in AMAG. they are considered "0:".
        'this narrows the scope to those logdevs. if a logdev has no hardware IDs
        If lstReaders.Count = 0 Then
            If jsonObject("HWClass") IsNot Nothing Then
                If CType(jsonObject("HWClass"), JObject)("Description") = "Readers" Then
                    Dim oReaderData As New Models.ReaderData
                    ' A reader-class logical device with no reader hardware gets one reader with
                    ' an empty hardware part, for example prefix & "12:".
                    oReaderData.external_id = Me.GetExternalIDPrefix & NullToString(jsonObject("LogDevID")) & ":"
                    oReaderData.name = NullToString(jsonObject("Description"))
                    oReaderData.external_data_2 = NullToString(jsonObject("LogDevID")) '31652 added for the rule read name in getData. to check the logdev name in exAmag
                    oReaderData.external_data_3 = NullToString(CType(jsonObject("HWClass"), JObject)("Description")) '33145
                    lstReaders.Add(oReaderData)
                End If
            End If
        End If
        ' Callers get Nothing rather than an empty list when no reader was found.
        If lstReaders.Count = 0 Then
            Return Nothing
        Else
            Return lstReaders
        End If
    End Function

    Public Function MapDoorData(ByVal ld As JObject) As Models.DoorData
        Dim nDoor As New Models.DoorData
        Dim iDoorType As Integer = NullToInteger(ld("InOut"), -1)
        ' Only logical devices configured as single- or double-sided readers become doors. Every
        ' other InOut value, including a missing one read as -1, is skipped.
        If iDoorType <> pwInOutConfiguration.DoubleSidedReader AndAlso iDoorType <> pwInOutConfiguration.SingleSidedReader Then
            Return Nothing
        End If
        If ld("LogDev") Is Nothing OrElse String.IsNullOrEmpty(NullToString(ld("LogDev")("LogDevID"))) Then
            Return Nothing
        End If
        Dim nNewDoor As Models.DoorData = New Models.DoorData
        nNewDoor.name = NullToString(ld("LogDev")("Description")) & " Door"
        ' The door id is prefix plus LogDevID, the same text its readers' ids start with before
        ' the colon.
        nNewDoor.external_id = Me.GetExternalIDPrefix() & NullToString(ld("LogDev")("LogDevID"))
        nNewDoor.external_data = NullToString(ld("LogDev")("LogDevID"))
        Return nNewDoor
    End Function

    Public Function MapTimezoneData(ByVal jsonObject As JObject) As Ralvaria.Models.TimezoneData
        Dim tzNew As New Ralvaria.Models.TimezoneData
        If jsonObject IsNot Nothing Then
            Dim String1 = Me.GetExternalIDPrefix() & NullToString(jsonObject("TimeZoneID"))
            Dim fieldMap2 As String = jsonObject("Description")

            tzNew.external_id = String1
            tzNew.name = fieldMap2

            Return tzNew
        Else
            Return Nothing

        End If
    End Function

    Public Function MapTimezoneIntervalData(ByVal jsonObject As JObject, ByVal token As Integer) As Ralvaria.Models.TimezoneIntervalData
        Dim tzItemNew As New Ralvaria.Models.TimezoneIntervalData
        If jsonObject IsNot Nothing Then
            Dim bInUse As Boolean
            If jsonObject.ContainsKey("InUse") Then bInUse = NullToBoolean(jsonObject("InUse"))
            ' A missing or false InUse drops the interval entirely.
            If bInUse = True Then
                ' token keeps intervals of one time zone apart: TimeZoneID "4" with token 2 gives
                ' prefix & "4_2".
                tzItemNew.external_id = Me.GetExternalIDPrefix() & NullToString(jsonObject("TimeZoneID")) & "_" & token
                ' When the parsed time has no kind, ToUniversalTime treats it as local time.
                If jsonObject.ContainsKey("StartTime") Then tzItemNew.start_time = NullToDate(jsonObject("StartTime")).ToUniversalTime
                If jsonObject.ContainsKey("StopTime") Then tzItemNew.end_time = NullToDate(jsonObject("StopTime")).ToUniversalTime
                If jsonObject.ContainsKey("Monday") Then tzItemNew.monday = NullToBoolean(jsonObject("Monday"))
                If jsonObject.ContainsKey("Tuesday") Then tzItemNew.tuesday = NullToBoolean(jsonObject("Tuesday"))
                If jsonObject.ContainsKey("Wednesday") Then tzItemNew.wednesday = NullToBoolean(jsonObject("Wednesday"))
                If jsonObject.ContainsKey("Thursday") Then tzItemNew.thursday = NullToBoolean(jsonObject("Thursday"))
                If jsonObject.ContainsKey("Friday") Then tzItemNew.friday = NullToBoolean(jsonObject("Friday"))
                If jsonObject.ContainsKey("Saturday") Then tzItemNew.saturday = NullToBoolean(jsonObject("Saturday"))
                If jsonObject.ContainsKey("Sunday") Then tzItemNew.sunday = NullToBoolean(jsonObject("Sunday"))
            Else
                Return Nothing
            End If

            Return tzItemNew
        Else
            Return Nothing
        End If
    End Function

    Private Function MapUser(ByVal userJsonObject As JObject, Optional ByVal customFields As JArray = Nothing) As Ralvaria.Models.BaseData
        Dim tcaUser As New Ralvaria.Models.UserData '33320
        If userJsonObject IsNot Nothing Then
            tcaUser.first_name = userJsonObject("FirstName")
            tcaUser.last_name = userJsonObject("LastName")

            tcaUser.external_id = GetExternalIDPrefix() & NullToString(userJsonObject("BadgeID"))

            If Not String.IsNullOrEmpty(NullToString(userJsonObject("IssueDate"))) Then
                'fieldmaps on both sides truncate string values to 255 characters, and varchar(255)
                'in the event that we are sending the RE:DP anything larger than 255 we get an error on the data pump.
                tcaUser.start_date = NullToDate(userJsonObject("IssueDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            End If
            If Not String.IsNullOrEmpty(NullToString(userJsonObject("ExpireDate"))) Then
                'fieldmaps on both sides truncate string values to 255 characters, and varchar(255)
                'in the event that we are sending the RE:DP anything larger than 255 we get an error on the data pump.
                tcaUser.end_date = NullToDate(userJsonObject("ExpireDate")).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF")
            End If
            'end_date set and in the past then set active to false
            Dim dteTemp As DateTime = Date.Now
            ' A user expiring before the current local time is inactive, and every other user is
            ' active.
            If tcaUser.end_date < dteTemp Then
                tcaUser.active = False
            Else
                tcaUser.active = True
            End If

            Dim htCustomFields As New Hashtable
            Dim realFieldName As String = ""
            Try
                'this is tricky. we don't know in advanced whether the custom fields and the normal fields will collide with one another
                'so we clone the field list from the config file. each time we find a match, we both remove it
                'from the clone list and set it in our cardholder record. When there are no more mappings in the 
                'clone list we don't want to waste the effort of iterating the properties without exiting early.
                'if the clone list has items by the time we exit the property list we can have certainty that we did 
                'not find all of the mappings that need to be set.
                If m_htUserCustomFields.Count > 0 AndAlso customFields IsNot Nothing Then
                    Dim clsUserType As Type = GetType(UserData)
                    ' Each user works on a shallow clone, so removing matched entries never
                    ' shrinks m_htUserCustomFields and the next user starts from the full mapping
                    ' list.
                    Dim htTempRemainingUDFFieldMaps As Hashtable = m_htUserCustomFields.Clone()
                    For Each mytoken As JObject In customFields
                        If htTempRemainingUDFFieldMaps.ContainsKey(NullToString(mytoken("ColumnName"))) Then
                            Dim myValue As String = htTempRemainingUDFFieldMaps(NullToString(mytoken("ColumnName"))).ToString()
                            If myValue.Contains("(UDF") Then
                                'Append our value to the Custom Field array which holds an id and value
                                Dim udfIdStr As String = ParseUDFText(myValue)
                                If Not String.IsNullOrEmpty(udfIdStr) Then
                                    Dim udfId As Integer = -1
                                    ' When the parsed text is not a number, TryParse resets udfId
                                    ' to 0, so the value is stored under key 0, not -1.
                                    Integer.TryParse(udfIdStr, udfId)
                                    htCustomFields(udfId) = mytoken("TextValue")
                                End If
                            Else
                                'Only populate builtin user fields here for performance reasons - CustomFields will be picked up by the next foreach loop
                                '(UDFs feel free to map to these fields causing a perf hit - please don't)
                                Dim fieldInfo As FieldInfo = clsUserType.GetField(htTempRemainingUDFFieldMaps(NullToString(mytoken("ColumnName"))))
                                fieldInfo.SetValue(tcaUser, NullToString(mytoken("TextValue")))
                                ' Only built-in field mappings are removed once used. A UDF
                                ' mapping stays in the clone, so the early exit below fires only
                                ' when every mapping is a built-in field, and a UDF column matched
                                ' here can be matched again in the property loop.
                                htTempRemainingUDFFieldMaps.Remove(NullToString(mytoken("ColumnName")))
                            End If
                        End If
                        If htTempRemainingUDFFieldMaps.Count = 0 Then
                            Exit For 'rare case
                        End If
                    Next
                    'if we get here, it's because we processed every field in customfields, but we still have field maps that were not processed, so
                    'we will loop through the actual user properties next to see if we can find data there
                    If htTempRemainingUDFFieldMaps.Count > 0 Then
                        For Each jprop As JProperty In userJsonObject.Properties()
                            If htTempRemainingUDFFieldMaps.ContainsKey(jprop.Name) Then
                                Dim myValue As String = htTempRemainingUDFFieldMaps(jprop.Name).ToString()
                                If myValue.Contains("(UDF") Then
                                    Dim udfIdStr As String = ParseUDFText(myValue)
                                    If Not String.IsNullOrEmpty(udfIdStr) Then
                                        Dim udfId As Integer = -1
                                        Integer.TryParse(udfIdStr, udfId)
                                        'exposed by 2020.R1 where UDF fields returns the following json for Badge Type: "BadgeType": { "Description": "Employee" }
                                        'we will assume here that the particular property we are accessing is the one we expect and we will use specific code for handling BadgeType
                                        If jprop.Name = "BadgeType" Then
                                            'end result here is we want to assign the BadgeType field with the value of Description and not the entire badgetype child Jobject
                                            'do some error checking here and log an error if we don't find the inner json we expect
                                            Dim jobjBadgeType As JObject = CType(jprop.Value, JObject)
                                            If jobjBadgeType IsNot Nothing Then
                                                htCustomFields(udfId) = jobjBadgeType("Description")
                                            Else
                                                RaiseLoggedEvent("BadgeType Value Not Found for " & NullToString(userJsonObject("BadgeID")), LOG_TYPE.ERROR)
                                            End If
                                        Else 'not badgetypes, do the normal thing. we negotiate this bug for now. 28681 will resolve bt
                                            ' A UDF found again among the user's properties
                                            ' overwrites the value stored under the same id in the
                                            ' custom-field loop, because htCustomFields is keyed
                                            ' by UDF id.
                                            htCustomFields(udfId) = jprop.Value
                                        End If
                                    End If
                                Else
                                    Dim fieldInfo As FieldInfo = clsUserType.GetField(myValue)
                                    If jprop.Name = "BadgeType" Then
                                        'end result here is we want to assign the BadgeType field with the value of Description and not the entire badgetype child Jobject
                                        'do some error checking here and log an error if we don't find the inner json we expect
                                        Dim jobjBadgeType As JObject = CType(jprop.Value, JObject)
                                        If jobjBadgeType IsNot Nothing Then
                                            fieldInfo.SetValue(tcaUser, NullToString(jobjBadgeType("Description")))
                                        Else
                                            RaiseLoggedEvent("BadgeType Value Not Found for " & NullToString(userJsonObject("BadgeID")), LOG_TYPE.ERROR)
                                        End If
                                    Else 'not badgetypes, do the normal thing. we negotiate this bug for now. 28681 will resolve bt
                                        fieldInfo.SetValue(tcaUser, NullToString(jprop.Value))
                                    End If
                                    htTempRemainingUDFFieldMaps.Remove(jprop.Name)
                                End If
                            End If
                            If htTempRemainingUDFFieldMaps.Count = 0 Then
                                Exit For 'rare case
                            End If
                        Next
                    End If
                    ' Custom fields are attached only when at least one UDF value was collected,
                    ' so a user with none keeps its default htCustomFields.
                    If htCustomFields.Count > 0 Then tcaUser.htCustomFields = htCustomFields
                End If
            Catch ex As Exception
                'this is exactly what we were concerned about. if our custom field collides with a database property
                'end now before we assign the proper value to it
                RaiseLoggedEvent("Failed to set Custom field for user: " & tcaUser.id & ". " & realFieldName & " field may not exist. Please Check AMAG database view columns to verify that field exists", LOG_TYPE.ERROR)
            End Try
            ' The user is returned even after a custom-field failure. Fields set before the
            ' failure are kept, but htCustomFields is not attached because its assignment was
            ' skipped.
            Return tcaUser
        Else
            Return Nothing
        End If
    End Function

    Private Function MapSingleProwatchBadge(pw As JObject, ByRef lstUserData As List(Of BaseData), ByRef lstAllUserExternalIDs As List(Of BaseData),
                                            ByRef lsPictures As List(Of BaseData), ByRef lstBadges As List(Of BaseData),
                                            ByRef lstAllBadgeExternalIDs As List(Of BaseData),
                                            ByRef lstAllGroupUserExternalIDs As List(Of BaseData), ByRef lstGroupUserRecords As List(Of BaseData),
                                            ByVal bMissingCardholder As Boolean,
                                            Optional ByVal bUpdatePicture As Boolean = True, Optional ByVal htCompanies As Hashtable = Nothing) As Boolean
        If pw Is Nothing Then Return False
        If pw("BadgeID") Is Nothing Then
            RaiseLoggedEvent("Badge ID Was Empty!", LOG_TYPE.INFORMATION)
            Return False
        End If
        ' The badge-level exclusion applies only when both the filter and the field name are set.
        ' Returning False adds no user, picture, badge or group membership for this badge holder.
        If Not String.IsNullOrEmpty(Me.m_sExcludeBadgeFilter) AndAlso
                Not String.IsNullOrEmpty(Me.m_sExcludeBadgeFieldName) Then
            Dim bMatchBadge As Boolean = False
            If pw("CustomBadgeFields") IsNot Nothing Then
                For Each cf As JObject In pw("CustomBadgeFields")
                    If cf IsNot Nothing AndAlso cf("ColumnName") IsNot Nothing AndAlso cf("TextValue") IsNot Nothing Then
                        ' Only the first custom field whose name matches decides. The loop stops
                        ' there whether or not its value matches.
                        If cf("ColumnName").ToString = Me.m_sExcludeBadgeFieldName Then
                            ' This is a case-sensitive prefix test: filter "TMP" excludes "TMP123"
                            ' but not "tmp123".
                            If cf("TextValue").ToString.StartsWith(m_sExcludeBadgeFilter) Then
                                bMatchBadge = True
                                Exit For
                            Else
                                Exit For
                            End If

                        End If
                    End If
                Next
            End If
            If bMatchBadge = True Then
                Return False
            End If
        End If

        ' customFields is not passed, so MapUser skips all custom-field mapping for users built
        ' here.
        Dim btNewUser As Models.UserData = MapUser(pw)
        lstUserData.Add(btNewUser)
        lstAllUserExternalIDs.Add(btNewUser)

        If bUpdatePicture AndAlso Not Me.m_bDisablePictures Then
            ' Pictures are fetched per badge only when they are not loaded with the other
            ' pictures, or when this cardholder was found missing. Each fetch is one request.
            If Not m_bPicturesOutsideUsers OrElse bMissingCardholder Then
                'search for the picture we just loaded.
                Dim sPicture As String = Nothing
                sPicture = Me.GetAPIDataAsString(String.Format("/badges/{0}/photo", pw("BadgeID").ToString), 0, 0)

                If Not String.IsNullOrEmpty(sPicture) Then
                    ' The photo comes back as a quoted JSON string, so the quotes are trimmed
                    ' before Base64 decoding. Text that is not valid Base64 makes FromBase64String
                    ' throw, and nothing here catches it.
                    sPicture = sPicture.Trim(""""c)
                    Dim btNewPicture As New Models.PictureData
                    ' The picture shares the user's external id, which is prefix plus BadgeID.
                    btNewPicture.external_id = Me.GetExternalIDPrefix() & pw("BadgeID").ToString
                    btNewPicture.picture = System.Convert.FromBase64String(sPicture)
                    lsPictures.Add(btNewPicture)
                    btNewPicture.lstDependencies.Add(New BaseDataDependency("picture_id", btNewUser, ""))
                End If
            End If

        End If

        Dim lstThisUsersGroupUserRecords As New List(Of BaseData)
        If pw.ContainsKey("Cards") Then
            For Each singleCard As JObject In pw("Cards")
                If singleCard Is Nothing Then
                    RaiseLoggedEvent("Single Card Was NULL!", LOG_TYPE.INFORMATION)
                    Continue For
                End If

                If singleCard("CardNumber") Is Nothing OrElse singleCard("CardNumber") = "" Then
                    RaiseLoggedEvent("Single Card NUMBER was NULL!", LOG_TYPE.INFORMATION)
                    Continue For
                Else
                    ' The card-level filter needs only the filter text, not the field name, and
                    ' skips just this card while the user stays.
                    If Not String.IsNullOrEmpty(Me.m_sExcludeBadgeFilter) Then
                        If singleCard("CardNumber").ToString.StartsWith(Me.m_sExcludeBadgeFilter) Then
                            Continue For
                        End If
                    End If
                End If
                'add badge

                Dim companyid As Integer = -1
                Dim btNewBadge As Models.BadgeData = MapBadge(singleCard, Nothing, htCompanies, companyid)
                If btNewBadge IsNot Nothing Then
                    lstBadges.Add(btNewBadge)
                    lstAllBadgeExternalIDs.Add(btNewBadge)
                    ' With several cards, the last card whose company resolves to a positive id
                    ' sets the user's company.
                    If companyid > 0 Then btNewUser.company_id = companyid
                    btNewUser.lstDependencies.Add(New BaseDataDependency("user_id", btNewBadge, ""))
                End If

                ' Group memberships are built only for cards that map to a badge with an empty
                ' invalid value, and only when group data is enabled.
                If m_bNoGroupsData = False AndAlso btNewBadge IsNot Nothing AndAlso String.IsNullOrEmpty(btNewBadge.invalid) Then
                    If singleCard("ClearanceCodes") IsNot Nothing AndAlso singleCard("ClearanceCodes").Count > 0 Then
                        For Each clearCodeRecord As JToken In singleCard("ClearanceCodes")
                            If clearCodeRecord Is Nothing Then
                                RaiseLoggedEvent("Card ClearanceCode is Empty", LOG_TYPE.INFORMATION)
                                Continue For
                            End If

                            If clearCodeRecord("ClearCode") Is Nothing OrElse String.IsNullOrEmpty(clearCodeRecord("ClearCode")("ClearCodeID")) Then
                                RaiseLoggedEvent("Card ClearanceCode.ClearCode is Empty", LOG_TYPE.INFORMATION)
                                Continue For
                            End If
                            If String.IsNullOrEmpty(clearCodeRecord("BadgeID")) Then
                                RaiseLoggedEvent("Card ClearanceCode.BadgeID is Empty", LOG_TYPE.INFORMATION)
                                Continue For
                            End If

                            If String.IsNullOrEmpty(clearCodeRecord("CardNumber")) Then
                                RaiseLoggedEvent("Card ClearanceCode.CardNumber is Empty", LOG_TYPE.INFORMATION)
                                Continue For
                            End If

                            Dim btNewGroupUser As New Models.GroupUserData
                            ' The id is ClearCodeID_BadgeID_CardNumber. For example, code "7",
                            ' badge "B100" and card "5555" give prefix & "7_B100_5555". The same
                            ' code on two cards of one badge holder therefore yields two records.
                            btNewGroupUser.external_id = Me.GetExternalIDPrefix() & clearCodeRecord("ClearCode")("ClearCodeID").ToString & "_" & clearCodeRecord("BadgeID").ToString & "_" & clearCodeRecord("CardNumber").ToString  '33156  CHANGE for 33294
                            btNewGroupUser.external_data_2 = clearCodeRecord("ClearCode")("ClearCodeID").ToString
                            btNewGroupUser.external_data = clearCodeRecord("BadgeID").ToString
                            lstAllGroupUserExternalIDs.Add(btNewGroupUser)
                            lstGroupUserRecords.Add(btNewGroupUser)
                            btNewUser.lstDependencies.Add(New BaseDataDependency("user_id", btNewGroupUser, ""))
                        Next
                    End If
                End If
            Next
        End If
        Return True
    End Function

    Private Function MapPicture(ByVal jObjBlobData As JObject, ByVal htUsers As Hashtable, ByVal userExternalId As String) As Ralvaria.Models.BaseData
        Dim btPicture As New Models.PictureData
        If jObjBlobData IsNot Nothing Then
            'This call actually only returns one item. It kludges together a response in a list
            'in order to be like other BaseData calls.
            btPicture.external_id = Me.GetExternalIDPrefix() & NullToString(userExternalId)
            btPicture.picture = jObjBlobData("BlobValue")
            'Not sending download_on/updated back so we can track and do the Datapump ourselves.
            btPicture.user_id = htUsers(Me.GetExternalIDPrefix() & userExternalId)
            Return btPicture
        Else
            Return Nothing
        End If
    End Function

    Private Function MapBadge(ByVal cardJsonObject As JObject, Optional ByVal htBadgeTypes As Hashtable = Nothing, Optional htCompanies As Hashtable = Nothing, Optional ByRef companyId As Integer = -1) As Ralvaria.Models.BaseData
        Dim btBadge As New Models.BadgeData
        If cardJsonObject IsNot Nothing Then
            btBadge.external_id = Me.GetExternalIDPrefix() & NullToString(cardJsonObject("CardNumber"))

            btBadge.external_data = NullToString(cardJsonObject("BadgeID")) '
            btBadge.badge_no = NullToString(cardJsonObject("CardNumber"))

            Dim cardStatus As pwCardStatus = NullToInteger(cardJsonObject("CardStatus"), -1)
            Dim issueDate As String = NullToString(cardJsonObject("IssueDate"))
            Dim expiredate As String = NullToString(cardJsonObject("ExpireDate"))
            ' DateTime.Parse uses the current culture and throws on an empty string, so a card
            ' without IssueDate or ExpireDate fails here.
            btBadge.activation_date = DateTime.Parse(issueDate)
            btBadge.expiration_date = DateTime.Parse(expiredate)

            If htCompanies IsNot Nothing AndAlso cardJsonObject.ContainsKey("Company") Then
                ' A company id missing from htCompanies converts Nothing to 0, which the caller
                ' ignores because it keeps only ids above 0.
                companyId = htCompanies(NullToString(cardJsonObject("Company")("CompanyID")))
            End If
            If cardStatus <> pwCardStatus.Active Then
                ' A status with no matching enum member makes GetName return Nothing, leaving
                ' invalid empty, so the badge counts as valid when group memberships are built.
                btBadge.invalid = [Enum].GetName(GetType(pwCardStatus), cardStatus)
            End If
            ' Badge type is resolved only when a type table is passed. Badges built from
            ' cardholder records get none.
            If cardJsonObject("CardType") IsNot Nothing AndAlso htBadgeTypes IsNot Nothing Then
                Dim id As String = Me.GetExternalIDPrefix() & NullToString(cardJsonObject("CardType")("BadgeTypeId"))
                btBadge.badge_type_id = htBadgeTypes(id)
            End If
            Return btBadge
        Else
            Return Nothing
        End If
    End Function
    Private Function MapGroupUser(ByVal groupUserJsonObject As JObject, ByVal htGroups As Hashtable) As Ralvaria.Models.BaseData
        Dim btGroupUser As New Models.GroupUserData
        If groupUserJsonObject IsNot Nothing Then
            ' This id is BadgeID_ClearCodeID with no card number, so it never equals the id built
            ' for clearance codes while mapping badges.
            btGroupUser.external_id = Me.GetExternalIDPrefix() & NullToString(groupUserJsonObject("BadgeID")) & "_" & NullToString(groupUserJsonObject("ClearCode")("ClearCodeID"))
            Dim sGroupExtID As String = groupUserJsonObject("ClearCode")("ClearCodeID")
            If Not String.IsNullOrEmpty(sGroupExtID) Then
                ' A clearance code missing from htGroups converts Nothing to group_id 0.
                btGroupUser.group_id = CType(htGroups(Me.GetExternalIDPrefix() & sGroupExtID), Integer)
            Else
                Return Nothing
            End If
            Return btGroupUser
        Else
            Return Nothing
        End If
    End Function

#End Region
    ''' <summary>
    ''' Builds diagnostic text with one "Label: value" line per field, and an absent LogDev is
    ''' printed as NULL.
    ''' </summary>
    Private Function PrintAreaLogDev(ByVal ld As JObject) As String
        Dim strToReturn As String = ""
        strToReturn = strToReturn & "AreaID: " & NullToString(ld("AreaID")) & vbCrLf
        strToReturn = strToReturn & "InOut: " & NullToString(ld("InOut")) & vbCrLf
        If ld("LogDev") IsNot Nothing Then
            strToReturn = strToReturn & PrintLogDev(ld("LogDev"))
        Else
            strToReturn = strToReturn & "LogDev: " & "NULL" & vbCrLf
        End If
        Return strToReturn
    End Function

    ''' <summary>
    ''' Absent fields are left out of the text rather than printed empty.
    ''' </summary>
    Private Function PrintLogDev(ByVal ld As JObject) As String
        Dim strToReturn As String = ""
        If ld("Description") IsNot Nothing Then strToReturn = strToReturn & "Description: " & NullToString(ld("Description")) & vbCrLf

        If ld("HWClass") IsNot Nothing Then
            If ld("HWClass")("Description") IsNot Nothing Then strToReturn = strToReturn & "HWClass.Description: " & NullToString(ld("HWClass")("Description")) & vbCrLf
            If ld("HWClass")("HWClassID") IsNot Nothing Then strToReturn = strToReturn & "HWClass.HWClassID: " & NullToString(ld("HWClass")("HWClassID")) & vbCrLf
        End If

        If ld("HWTemplate") IsNot Nothing Then
            If ld("HWTemplate")("Description") IsNot Nothing Then strToReturn = strToReturn & "HWTemplate.Description: " & NullToString(ld("HWTemplate")("Description")) & vbCrLf
            If ld("HWTemplate")("HWTemplateID") IsNot Nothing Then strToReturn = strToReturn & "HWTemplate.HWTemplateID: " & NullToString(ld("HWTemplate")("HWTemplateID")) & vbCrLf
        End If

        If ld("Location") IsNot Nothing Then strToReturn = strToReturn & "Location: " & NullToString(ld("Location")) & vbCrLf
        If ld("Site") IsNot Nothing AndAlso ld("Site")("Description") IsNot Nothing Then strToReturn = strToReturn & "Site.Description: " & NullToString(ld("Site")("Description")) & vbCrLf
        Return strToReturn
    End Function

    ''' <summary>
    ''' Keeps a faster in-memory lookup table of Users. With a larger number of users, 
    ''' this can have a noticeable improvement in memory usage.
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <param name="trans"></param>
    Private Sub FillUserLookupDictionary(conn As Common.DbConnection, trans As Common.DbTransaction)
        RaiseLoggedEvent("Filling User Lookup Table", LOG_TYPE.INFORMATION)
        Dim hsh As Hashtable = GetTableMappingsIntoHashTable("users", "external_id", False, conn, trans)
        ' The table is cleared before refilling, so a lookup made during the refill can miss keys
        ' that exist.
        m_dicUserLookup.Clear()
        For Each key As String In hsh.Keys
            'We can use hsh because we don't care about duplicates. So no need to check for key existence first.
            m_dicUserLookup(key) = hsh(key)
        Next


    End Sub

    Private Sub FillGroupLookupDictionary(conn As Common.DbConnection, trans As Common.DbTransaction)
        RaiseLoggedEvent("Filling Groups Lookup Table", LOG_TYPE.INFORMATION)
        Dim htGroups As Hashtable = GetTableMappingsIntoHashTable("groups", "external_id", False, conn, trans)
        m_dicGroupLookup.Clear()
        For Each key As String In htGroups.Keys
            'We can use hsh because we don't care about duplicates. So no need to check for key existence first.
            m_dicGroupLookup(key) = htGroups(key)
        Next
    End Sub
End Class
