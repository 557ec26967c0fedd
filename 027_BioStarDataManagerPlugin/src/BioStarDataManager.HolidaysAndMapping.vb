' Turns JSON objects from the BioStar REST API into the plugin's data models: holidays, access
' groups, doors, readers, users, group memberships, photos, fingerprints, badges, timezones and
' their intervals. UpdateHolidays is the only routine here that fetches data itself. It reads the
' holiday groups, expands each one through MapHolidays, asks GetDeletedRecords which stored
' holidays are gone, and raises the removed and updated events in that order. The other mappers
' are called from elsewhere and return models. Many build composite external ids by joining source
' ids with underscores, and they link to existing records through hashtables keyed by
' GetExternalIDPrefix plus an external id.
Imports Ralvaria
Imports Ralvaria.Models
Imports System.Collections.Generic
Imports DataManagerBase
Imports Ralvaria.Utilities
Imports System.Windows.Forms
Imports XPressEntry
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports Ralvaria.Utilities.Logging
Imports System.Data.Common
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models.GLOBALS
Imports System.Drawing
Imports MySqlConnector
Imports System.Security.Cryptography
Imports System.Reflection
Imports WebSocket4Net
Imports Ralvaria.Forms
Imports SuperSocket.ClientEngine

Partial Public Class BioStarDataManager
    Inherits cBaseDataManager
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?

#Region "Data Updation Loop"

    'This Cannot be Enabled or Disabled
    Private Function UpdateHolidays() As Boolean

        ' Starts as True and is cleared only when the API returns no object, so a reply with an
        ' empty rows array still counts as a success.
        Dim bSuccess As Boolean = True
        Dim lstHolidayData As New List(Of BaseData)
        ' A Nothing result sends control to the Else branch, where the method returns False and
        ' raises neither removal nor update events.
        Dim jo As Newtonsoft.Json.Linq.JObject = GetBioStarAPIData("/holiday_groups?limit=0&offset=0")

        If jo IsNot Nothing Then

            bSuccess = True

            ' The properties of the HolidayGroupCollection object are walked by name, and only the
            ' "rows" property contributes holidays.
            Dim jTokens = CType(jo("HolidayGroupCollection"), Newtonsoft.Json.Linq.JObject).Children.ToList()

            For Each jProp As Newtonsoft.Json.Linq.JProperty In jTokens
                Dim jr = jProp.CreateReader()

                Select Case jProp.Name
                    Case "total"
                        jProp.Value.ToString()

                    Case "rows"

                        If jProp.Value.ToArray.Length > 0 Then

                            ' Each row is one holiday group, and MapHolidays expands it into one
                            ' HolidayData per holiday it contains.
                            For Each jt As Newtonsoft.Json.Linq.JObject In jProp.Values

                                If jt IsNot Nothing Then

                                    Dim lstHolidays = MapHolidays(jt)
                                    If lstHolidays IsNot Nothing AndAlso lstHolidays.Count() > 0 Then

                                        lstHolidayData.AddRange(lstHolidays)

                                    End If


                                End If


                            Next

                        End If

                End Select

            Next

            ' The full list gathered from every row is handed to GetDeletedRecords under the
            ' "holidays" key, and any records it returns are raised as removed before the updates
            ' are raised.
            If bSuccess Then

                Dim deleteList As List(Of BaseData) = GetDeletedRecords("holidays", lstHolidayData, True, Nothing)

                If deleteList.Count > 0 Then

                    RaiseHolidaysRemoved(deleteList)

                End If

            End If

            ' Updates are raised only when at least one holiday was mapped, and the list is
            ' emptied once the event has been raised.
            If lstHolidayData.Count > 0 Then

                RaiseHolidaysUpdated(lstHolidayData)

                lstHolidayData.Clear()

            End If

        Else
            bSuccess = False
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds a GroupData from an access-group object, using its id and name. The ids of its access
    ''' levels are joined into external_data, each one preceded by ";", so levels 3 and 7 give
    ''' ";3;7". A Nothing input returns Nothing.
    ''' </summary>
    Private Function MapGroups(ByVal groupJsonObject As Newtonsoft.Json.Linq.JObject) As BaseData

        If groupJsonObject IsNot Nothing Then

            Dim gd As New GroupData()

            gd.name = groupJsonObject("name")
            gd.external_id = groupJsonObject("id")

            Dim jToken As Newtonsoft.Json.Linq.JArray = groupJsonObject("access_levels")

            Dim door As String = ""

            ' When the group has no access levels, external_data is never assigned.
            If jToken IsNot Nothing AndAlso jToken.Count > 0 Then

                For Each jt In jToken

                    door &= ";" & jt("id").ToString()

                Next

                door.TrimStart(";")
                door.TrimEnd(";")

                gd.external_data = door

            End If

            Return gd


        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a DoorData and links it to readers through htreaders, which maps a prefixed device id
    ''' to a reader id. external_data records the entry and exit device ids as "entry;exit". For
    ''' example, entry device 10 with no exit device gives "10;".
    ''' </summary>
    Private Function MapDoors(ByVal doorJsonObject As Newtonsoft.Json.Linq.JObject, htreaders As Hashtable) As BaseData
        Dim dd As New DoorData
        Dim exitDeviceId As String = ""
        Dim entryDeviceId As String = ""

        ' An id is read only when the key holds an object; otherwise the device id stays empty and
        ' the prefixed lookup below finds nothing for it.
        If doorJsonObject.ContainsKey("entry_device_id") AndAlso CType(doorJsonObject("entry_device_id"), Newtonsoft.Json.Linq.JObject) IsNot Nothing Then
            entryDeviceId = doorJsonObject("entry_device_id")("id")
        End If

        If doorJsonObject.ContainsKey("exit_device_id") AndAlso CType(doorJsonObject("exit_device_id"), Newtonsoft.Json.Linq.JObject) IsNot Nothing Then
            exitDeviceId = doorJsonObject("exit_device_id")("id")
        End If

        If doorJsonObject IsNot Nothing Then

            dd.name = doorJsonObject("name")
            dd.external_id = doorJsonObject("id")
            dd.external_data = entryDeviceId & ";" & exitDeviceId

            ' A door whose device is not in htreaders keeps the default value for that reader id,
            ' which MapGroupsReaders then treats as having no reader on that side.
            If htreaders.ContainsKey(GetExternalIDPrefix() & entryDeviceId) Then
                dd.external_entry_reader_id = htreaders.Item(GetExternalIDPrefix() & entryDeviceId)
            End If
            If htreaders.ContainsKey(GetExternalIDPrefix() & exitDeviceId) Then
                dd.external_exit_reader_id = htreaders.Item(GetExternalIDPrefix() & exitDeviceId)
            End If

            Return dd

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Copies only the name and id. A Nothing input yields Nothing.
    ''' </summary>
    Private Function MapReaders(ByVal readerJsonObject As Newtonsoft.Json.Linq.JObject) As BaseData

        Dim rd As New ReaderData

        If readerJsonObject IsNot Nothing Then

            rd.name = readerJsonObject("name")
            rd.external_id = readerJsonObject("id")

            Return rd

        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Yields zero, one or two GroupReaderData, one for each side of the door that has a reader id
    ''' above zero. Each external_id is reader_door_group, so entry reader 12, door id 4 and group
    ''' "9" give "12_4_9". A Nothing door or a door without readers returns an empty list, not
    ''' Nothing.
    ''' </summary>
    Private Function MapGroupsReaders(ByVal door As DoorData, ByVal groupId As String, ByVal tz As String) As List(Of GroupReaderData)

        Dim lstGroupReader As New List(Of GroupReaderData)
        Dim grdEntry As New GroupReaderData
        Dim grdExit As New GroupReaderData

        If door IsNot Nothing Then

            If door.external_entry_reader_id > 0 Then

                grdEntry.external_id = door.external_entry_reader_id & "_" & door.id & "_" & groupId

                grdEntry.reader_id = door.external_entry_reader_id
                grdEntry.group_id = groupId
                grdEntry.timezone_id = tz

                lstGroupReader.Add(grdEntry)

            End If

            If door.external_exit_reader_id > 0 Then

                grdExit.external_id = door.external_exit_reader_id & "_" & door.id & "_" & groupId

                grdExit.reader_id = door.external_exit_reader_id
                grdExit.group_id = groupId
                grdExit.timezone_id = tz

                lstGroupReader.Add(grdExit)

            End If

        End If

        Return lstGroupReader

    End Function

    ''' <summary>
    ''' Splits the display name on single spaces. The first word becomes first_name and the last
    ''' word becomes last_name, and any middle words are dropped. "Ana Maria Lopez" gives Ana and
    ''' Lopez. A single word, or an empty name, sets only last_name.
    ''' </summary>
    Private Function MapUser(ByVal userJsonObject As Newtonsoft.Json.Linq.JObject) As BaseData

        If userJsonObject IsNot Nothing Then
            Dim ud As New UserData
            Dim username As String() = NullToString(userJsonObject("name"), "").Split(" ")

            ' Split always returns at least one element, so this test holds even for an empty
            ' name.
            If username.Count > 0 Then

                If username.Count > 1 Then
                    ud.first_name = username(0)
                    ud.last_name = username(username.Length - 1)
                Else
                    ud.last_name = username(0)
                End If

            End If

            ud.email = NullToString(userJsonObject("email"), "")
            ud.external_id = NullToString(userJsonObject("user_id"), "")

            ud.telephone = NullToString(userJsonObject("phone_number"), "")

            ud.start_date = NullToDate(userJsonObject("start_datetime"))
            ud.end_date = NullToDate(userJsonObject("expiry_datetime"))

            ' active is assigned only when "disabled" is present, and it takes the inverted value;
            ' otherwise the model's default stays.
            If userJsonObject.ContainsKey("disabled") Then ud.active = Not NullToBoolean(userJsonObject("disabled"))

            If userJsonObject.ContainsKey("user_group_id") Then
                Dim jt As Newtonsoft.Json.Linq.JObject = userJsonObject("user_group_id")
                ' The user group id is stored in external_data.
                If jt IsNot Nothing Then ud.external_data = jt("id")
            End If

            ' external_data_2 collects "key=value;" pairs. A photo plus two templates gives
            ' "photo_exists=1;fingerprint_exists=1;". When photo_exists is absent, the fingerprint
            ' pair is appended to whatever the field already holds.
            If userJsonObject.ContainsKey("photo_exists") AndAlso userJsonObject("photo_exists") IsNot Nothing Then
                If CBool(userJsonObject("photo_exists")) Then
                    ud.external_data_2 = "photo_exists=1;"
                Else
                    ud.external_data_2 = "photo_exists=0;"
                End If
            End If

            If userJsonObject("fingerprint_template_count") IsNot Nothing Then
                Dim count As Integer
                count = userJsonObject("fingerprint_template_count")

                ud.external_data_2 &= "fingerprint_exists=" & If(count > 0, 1, 0).ToString() & ";"
            End If
            Return ud


        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Creates one GroupUserData for every access group listed directly on the user and for every
    ''' group inherited through the user group. Each external_id is user_group, so user 15 and group
    ''' 3 give "15_3". A group listed in both arrays produces two entries with the same external_id.
    ''' Returns an empty list when neither key exists and Nothing for a Nothing input.
    ''' </summary>
    Private Function MapUserGroup(ByVal usergroupJsonObject As Newtonsoft.Json.Linq.JObject, htGroups As Hashtable, user_ext_id As Integer) As List(Of BaseData)

        Dim bdList As New List(Of Ralvaria.Models.BaseData)

        If usergroupJsonObject IsNot Nothing Then

            If usergroupJsonObject.ContainsKey("access_groups") Then
                Dim jProp = usergroupJsonObject("access_groups").Children.ToList()
                For Each jt In jProp
                    Dim gud As New GroupUserData

                    If jt IsNot Nothing Then

                        gud.external_id = user_ext_id & "_" & NullToString(jt("id"), "")
                        gud.external_data = NullToString(jt("id"), "")
                        ' The group link is resolved through htGroups with the prefixed group id.
                        ' If the id is not found, group_id keeps its default.
                        If htGroups IsNot Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & gud.external_data) Then gud.group_id = htGroups(GetExternalIDPrefix() & gud.external_data)
                        bdList.Add(gud)

                    End If

                Next
            End If

            If usergroupJsonObject.ContainsKey("access_groups_in_user_group") Then
                Dim jProp = usergroupJsonObject("access_groups_in_user_group").Children.ToList()
                For Each jt In jProp
                    Dim gud As New GroupUserData

                    If jt IsNot Nothing Then

                        gud.external_id = user_ext_id & "_" & NullToString(jt("id"), "")
                        gud.external_data = NullToString(jt("id"), "")
                        If htGroups IsNot Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & gud.external_data) Then gud.group_id = htGroups(GetExternalIDPrefix() & gud.external_data)
                        bdList.Add(gud)

                    End If

                Next
            End If

            Return bdList

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns a PictureData holding the decoded photo bytes, or Nothing when the photo is missing,
    ''' empty or not valid base64. userJson must not be Nothing, because it is indexed before any
    ''' check.
    ''' </summary>
    Function MapPictureData(ByVal userJson As Newtonsoft.Json.Linq.JObject, ByVal ud As Models.UserData, Optional htUsers As Hashtable = Nothing) As Models.PictureData


        If userJson("photo") Is Nothing OrElse String.IsNullOrEmpty(userJson("photo")) = True Then
            Return Nothing
        Else
            Dim data As String = userJson("photo").ToString()

            Dim pd As New Models.PictureData
            pd.external_id = ud.external_id
            pd.employee_no = ud.employee_no
            ' Unlike the other lookups here, htUsers is keyed by the raw external id without the
            ' prefix. When it has no entry, the user's own id is used, unless that id is -1.
            If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(ud.external_id) Then
                pd.user_id = htUsers.Item(ud.external_id)
            Else
                If ud.id <> -1 Then
                    pd.user_id = ud.id
                End If
            End If

            Dim imageBytes As Byte()

            ' Invalid base64 is caught here and makes the whole picture Nothing, so callers never
            ' receive a picture without bytes.
            Try
                imageBytes = Convert.FromBase64String(data)
            Catch ex As Exception
                imageBytes = Nothing
            End Try

            If imageBytes IsNot Nothing Then
                pd.picture = imageBytes
            Else
                pd = Nothing
            End If

            Return pd

        End If

    End Function

    ''' <summary>
    ''' Each entry in fingerprint_templates can carry template0 and template1, and each becomes its
    ''' own FingerprintData. The external_id is user_finger_slot, with the finger index shifted up
    ''' by one. User "15", finger_index 0 and template1 give "15_1_2".
    ''' </summary>
    Function MapFingerPrintData(ByVal userJson As Newtonsoft.Json.Linq.JObject, ByVal ud As Models.UserData, ByRef sErr As String) As List(Of Models.FingerprintData)

        Dim result As New List(Of Models.FingerprintData)

        If userJson IsNot Nothing AndAlso userJson("fingerprint_templates") IsNot Nothing Then
            Try
                For Each content As Newtonsoft.Json.Linq.JObject In userJson("fingerprint_templates")

                    Dim fd_t0 As New Models.FingerprintData
                    Dim fd_t1 As New Models.FingerprintData
                    Dim fgIndex As Integer = content("finger_index")
                    fgIndex += 1
                    If content("template0") IsNot Nothing Then
                        fd_t0.user_id = ud.id
                        fd_t0.external_id = ud.external_id & "_" & fgIndex & "_" & 1
                        fd_t0.template_type = m_iTemplateType.ToString()
                        Dim imageBytes As Byte()

                        ' A template that is not valid base64 is skipped by itself, and the other
                        ' template and the remaining fingers are still mapped.
                        Try
                            imageBytes = Convert.FromBase64String(content("template0"))
                        Catch ex As Exception
                            imageBytes = Nothing
                        End Try

                        If imageBytes IsNot Nothing AndAlso fd_t0 IsNot Nothing Then
                            fd_t0.template = imageBytes
                            result.Add(fd_t0)
                        End If
                    End If

                    If content("template1") IsNot Nothing Then
                        fd_t1.user_id = ud.id
                        fd_t1.external_id = ud.external_id & "_" & fgIndex & "_" & 2
                        fd_t1.template_type = m_iTemplateType.ToString()
                        Dim imageBytes As Byte()

                        Try
                            imageBytes = Convert.FromBase64String(content("template1"))
                        Catch ex As Exception
                            imageBytes = Nothing
                        End Try

                        If imageBytes IsNot Nothing AndAlso fd_t1 IsNot Nothing Then
                            fd_t1.template = imageBytes
                            result.Add(fd_t1)
                        End If
                    End If


                Next

            Catch ex As Exception
                ' Any other exception ends the loop early. sErr describes the failure, and the
                ' templates mapped before it are still returned.
                sErr = "Exception in MapFingerPrintData: " & GetExceptionText(ex, 25)
            End Try

            Return result
        Else
            Return result
        End If

    End Function

    ''' <summary>
    ''' Maps the numeric card type ids 0 to 3 to fixed names. Any other id produces a BadgeTypeData
    ''' that carries the external_id but no name.
    ''' </summary>
    Function MapBadgeTypes(typeId As Integer) As BadgeTypeData

        Dim bdt As New BadgeTypeData()
        bdt.external_id = typeId
        If typeId = 0 Then
            bdt.name = "CSN"
        ElseIf typeId = 1 Then
            bdt.name = "CSN_WIEGAND"
        ElseIf typeId = 2 Then
            bdt.name = "SC"
        ElseIf typeId = 3 Then
            bdt.name = "AOC"
        End If

        Return bdt

    End Function

    ''' <summary>
    ''' Builds a BadgeData from a card object, or returns Nothing when the card is filtered out, the
    ''' input is Nothing, or mapping throws. Any exception is logged through RaiseLoggedEvent before
    ''' Nothing is returned.
    ''' </summary>
    Public Function MapBadges(ByVal jsonObject As Newtonsoft.Json.Linq.JObject, htUsers As Hashtable, Optional ByVal htBadgeTypes As Hashtable = Nothing) As Models.BadgeData

        Dim bd As New Models.BadgeData
        Try


            If jsonObject IsNot Nothing Then
                ''need to discrimanate if thats a Wiegand Type Card or the ones to ignore 
                If jsonObject.ContainsKey("card_type") AndAlso jsonObject("card_type") IsNot Nothing Then
                    Dim jt1 As Newtonsoft.Json.Linq.JObject = jsonObject("card_type")
                    If jt1.ContainsKey("name") AndAlso jt1("name") IsNot Nothing Then
                        Dim sName As String = jt1("name")
                        ' The case-insensitive test keeps cards whose type name contains "csn" or
                        ' "wiegand". Cards with no card_type object or no name are kept as well.
                        If Not (sName.ToLower().Contains("csn") OrElse sName.ToLower().Contains("wiegand")) Then
                            Return Nothing
                        End If
                    End If
                End If


                bd.external_id = NullToString(jsonObject("id"), "")
                bd.external_data = NullToString(jsonObject("card_id"), "")
                Dim displayData As String = NullToString(jsonObject("display_card_id"), "")
                ' "12-3456" gives facility 12 and badge 3456. "3456" gives badge 3456 with no
                ' facility. "1-2-3" gives facility 1 and badge 2, so anything after the second
                ' dash is lost.
                Dim arr As String() = displayData.Split("-")
                If arr.Count > 1 Then
                    bd.facility_code = arr(0)
                    bd.badge_no = arr(1)
                Else
                    bd.badge_no = displayData
                End If

                Dim badge_type As String = NullToString(If(TypeOf jsonObject("card_type") Is Newtonsoft.Json.Linq.JObject, jsonObject("card_type")("name"), Nothing), "")
                bd.external_data_2 = badge_type
                If NullToBoolean(jsonObject("is_assigned")) = True AndAlso jsonObject.ContainsKey("user_id") AndAlso htUsers IsNot Nothing Then
                    Dim sUserExtId As String = NullToString(jsonObject("user_id")("user_id"), "")
                    ' If the prefixed user id is missing from htUsers, ud is Nothing and reading
                    ' ud.id throws, so the catch turns the whole badge into Nothing.
                    Dim ud As UserData = htUsers.Item(GetExternalIDPrefix() & sUserExtId)
                    bd.user_id = ud.id
                    If ud.active = True Then
                        bd.invalid = ""
                    Else
                        bd.invalid = DISABLED_USER
                    End If
                Else
                    ' An unassigned card, or a call without htUsers, gets -1 as its user_id.
                    bd.user_id = -1
                End If

                ' htBadgeTypes is keyed by the card type name, the same text that is stored in
                ' external_data_2.
                If htBadgeTypes IsNot Nothing AndAlso htBadgeTypes.ContainsKey(badge_type) Then

                    bd.badge_type_id = htBadgeTypes(badge_type)

                End If

                ' A blocked card overrides the disabled-user marker set above.
                If NullToBoolean(jsonObject("is_blocked")) = True Then
                    bd.invalid = "BLOCKED BADGE "

                End If

            Else
                Return Nothing
            End If
        Catch ex As Exception
            bd = Nothing
            RaiseLoggedEvent("Error Occured in User Badge mapping!!" & ex.Message, LOG_TYPE.ERROR)
        End Try

        Return bd

    End Function

    ''' <summary>
    ''' Copies only the id and name. Intervals come separately from MapTimezoneIntervalData.
    ''' </summary>
    Public Function MapTimezoneData(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As Models.TimezoneData

        If jsonObject IsNot Nothing Then

            Dim tzd As New Models.TimezoneData

            tzd.external_id = NullToString(jsonObject("id"), "")
            tzd.name = NullToString(jsonObject("name"), "")

            Return tzd

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Turns the time segments of each daily schedule into TimezoneIntervalData, with times given
    ''' as minutes after midnight on 1970-01-01. start_time 480 and end_time 1020 give 08:00 to
    ''' 17:00. Each new interval is added to tzData as a "timezone_id" dependency. Returns Nothing
    ''' for a Nothing input or on any exception. With no daily_schedules key, the function reaches
    ''' its end without a Return and also yields Nothing.
    ''' </summary>
    Private Function MapTimezoneIntervalData(ByVal jsonObject As Newtonsoft.Json.Linq.JObject, ByRef tzData As TimezoneData)

        Dim result As New List(Of BaseData)

        Dim tziData As TimezoneIntervalData

        Dim tzExtId As String
        Dim tzId As Integer = -1

        Try

            If jsonObject IsNot Nothing Then

                tzExtId = NullToString(jsonObject("id"), "")

                If jsonObject.ContainsKey("daily_schedules") Then
                    Dim jToken = jsonObject("daily_schedules")

                    If jToken IsNot Nothing Then

                        For Each jt As Newtonsoft.Json.Linq.JObject In jToken
                            ' The schedule's id goes into the interval id, and its day_index below
                            ' decides which weekday flag is set.
                            Dim dayOfWeekIndex As Integer = NullToString(jt("id"), "")
                            Dim jToken2 = jt("time_segments")
                            If jToken2 IsNot Nothing Then
                                Dim index2 As Integer = 0
                                For Each jt2 As Newtonsoft.Json.Linq.JObject In jToken2
                                    tziData = New TimezoneIntervalData
                                    index2 += 1
                                    ' The external id joins the timezone id, the schedule id and a
                                    ' running segment counter.
                                    tziData.external_id = tzExtId & "_" & dayOfWeekIndex & "_" & index2
                                    tziData.timezone_id = tzId
                                    Dim startTime As New TimeSpan(0, jt2("start_time"), 0)
                                    Dim endTime As New TimeSpan(0, jt2("end_time"), 0)
                                    tziData.start_time = New Date(1970, 1, 1) + startTime
                                    tziData.end_time = New Date(1970, 1, 1) + endTime

                                    ' When an interval with the same external id is already in the
                                    ' list, only its weekday flag is added, so it is not
                                    ' duplicated.
                                    Dim existing As TimezoneIntervalData = result.Find(Function(x) CType(x, TimezoneIntervalData).external_id = tziData.external_id)

                                    If existing Is Nothing Then
                                        existing = tziData
                                        tzData.lstDependencies.Add(New BaseDataDependency("timezone_id", tziData, ""))
                                        result.Add(existing)
                                        index2 += 1
                                    End If

                                    ' Index 0 is Sunday, and 1 to 6 are Monday to Saturday. Any
                                    ' other value sets no day.
                                    Select Case CInt(jt("day_index"))
                                        Case 1
                                            existing.monday = True
                                        Case 2
                                            existing.tuesday = True
                                        Case 3
                                            existing.wednesday = True
                                        Case 4
                                            existing.thursday = True
                                        Case 5
                                            existing.friday = True
                                        Case 6
                                            existing.saturday = True
                                        Case 0
                                            existing.sunday = True
                                    End Select


                                Next

                            End If

                        Next


                    End If

                    Return result

                End If

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''/holiday_groups then i can use the fields to build the actual holidays 
    Function MapHolidays(ByVal jsonObject As Newtonsoft.Json.Linq.JObject) As List(Of Ralvaria.Models.BaseData)

        ' Expands one holiday group into one HolidayData per entry in its holidays array. A group
        ' without that key reaches the end without a Return and yields Nothing, as does a Nothing
        ' input.
        Dim holidayList As New List(Of BaseData)

        If jsonObject IsNot Nothing Then
            Dim tp As String = NullToString(jsonObject("name"), "")
            If jsonObject.ContainsKey("holidays") Then
                Dim jToken As Newtonsoft.Json.Linq.JArray = CType(jsonObject("holidays"), Newtonsoft.Json.Linq.JArray)
                For k = 0 To jToken.Count - 1
                    Dim currentholiday = New HolidayData()
                    Dim jt = CType(jToken(k), Newtonsoft.Json.Linq.JObject)
                    currentholiday.start_date = NullToDate(jt("start_date"))
                    ' A missing end date falls back to the start date, so the holiday spans a
                    ' single day.
                    currentholiday.end_date = NullToDate(jt("end_date"), currentholiday.start_date)
                    If NullToBoolean(jt("repeat_interval")) Then
                        currentholiday.repeat_yearly = True
                    Else
                        currentholiday.repeat_yearly = False
                    End If
                    ' Names get a "_k" suffix only when the group has more than one holiday. Group
                    ' "Bank" with three holidays gives Bank_0, Bank_1 and Bank_2.
                    If jToken.Count > 1 Then
                        currentholiday.name = tp & "_" & k
                    Else
                        currentholiday.name = tp
                    End If

                    currentholiday.description = NullToString(jsonObject("description"), "")
                    ' The external id is groupid_holidayid. Every holiday also inherits the
                    ' group's description.
                    currentholiday.external_id = NullToString(jsonObject("id"), "") & "_" & NullToString(jt("id"), "")
                    holidayList.Add(currentholiday)

                Next
                Return holidayList
            End If

        Else
            Return Nothing
        End If

    End Function


#End Region


End Class

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42106 ' Function doesn't return a value on all code paths. Are you missing a 'Return' statement?
