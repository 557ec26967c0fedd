' Converts Feenics Keep Web API model objects (people, card assignments, access levels, readers,
' schedules, holidays, areas and events) into the plugin's own data records. The simple mappers
' copy Key and CommonName into external_id and name. The hashtables passed in map
' GetExternalIDPrefix() & an external key to a local id, so callers must build them with the same
' prefix. MapUserLastZone and MapActivityData also query badge_activities through g_dbConn on the
' given connection, and return Nothing when a row for the same user already lies within two
' seconds of the event, so events that are read again are not stored twice. Records with several
' parents get external ids joined with "_".
Imports DataManagerBase.cBaseDataManager
Imports Ralvaria.Models
Imports Feenics.Keep.WebApi.Model
Imports Newtonsoft.Json
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports DataManagerBase
Imports System.Net.Security
Imports Feenics.Keep.WebApi.Wrapper
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates


Partial Public Class FeenicsDataManager
    Inherits cBaseDataManager




#Region "Map Data functions"


    ''' <summary>
    ''' Builds a person's current zone and last-seen data from their card assignments. Returns
    ''' Nothing when personInfo is Nothing, or when a matching badge activity is already stored.
    ''' </summary>
    Public Function MapUserLastZone(currentAreaId As String, personInfo As PersonInfo, htReaders As Hashtable, htZone As Hashtable, htUsers As Hashtable, conn As Common.DbConnection) As UserLastZoneData
        Dim userLastZoneData As UserLastZoneData = New UserLastZoneData()
        ' Stays -1 when the person is not in htUsers, and the duplicate query then searches for
        ' user_id = -1.
        Dim user_id As Integer = -1

        If personInfo IsNot Nothing Then
            ' Unlike MapUsers, this external_id carries the prefix, which is the same form used
            ' for the htUsers key.
            Dim userExternIt As String = GetExternalIDPrefix() & personInfo.Key
            userLastZoneData.external_id = userExternIt
            If userExternIt IsNot Nothing Then
                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(userExternIt) Then
                    user_id = htUsers(userExternIt)
                End If

            End If
            If htZone IsNot Nothing AndAlso htZone.ContainsKey(GetExternalIDPrefix() & currentAreaId) Then
                userLastZoneData.current_zone_id = htZone(GetExternalIDPrefix() & currentAreaId)
            End If

            Dim cardAsignments As List(Of CardAssignmentInfo) = personInfo.CardAssignments.ToList()
            ' Each assignment with a LastUsed entry overwrites the timestamps and the reader, so
            ' the values from the last such assignment in list order are kept. A duplicate found
            ' for any one assignment makes the whole call return Nothing.
            For Each ca As CardAssignmentInfo In cardAsignments
                Dim lastUsedItem As LastUsedItem = ca.LastUsed
                If lastUsedItem IsNot Nothing Then
                    Dim fDt As DateTime = lastUsedItem.LastUsedOn.ToUniversalTime()
                    ' The UTC time is formatted and parsed back into a Date. FFFFFFF keeps
                    ' fractional seconds down to the tick and drops trailing zeros.
                    userLastZoneData.current_zone_timestamp = CDate(fDt.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
                    userLastZoneData.last_seen_timestamp = userLastZoneData.current_zone_timestamp

                    ' Builds an exclusive window of two seconds either side of the event. For
                    ' example, 10:00:05.5 gives the range 10:00:03.5 to 10:00:07.5.
                    Dim fromDt As String = Format(DateTime.Parse(userLastZoneData.current_zone_timestamp).AddSeconds(-2), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    Dim toDt As String = Format(DateTime.Parse(userLastZoneData.current_zone_timestamp).AddSeconds(2), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
                    Dim commandText As String = "SELECT id from badge_activities WHERE user_id=" & CStr(user_id) & " AND timestamp > '" & fromDt & "' AND timestamp < '" & toDt & "' "
                    ' Any positive id returned is taken to mean that the activity already exists.
                    Dim result As Integer = g_dbConn.ExecuteScalarQuery(commandText, "", conn, Nothing, "")
                    If result > 0 Then
                        RaiseLoggedEvent("Feenics Event Already Existing in badge_activities:  ", Logging.LOG_TYPE.DEBUG)
                        Return Nothing
                    End If

                    ' The reader is resolved only when its prefixed key is present. Otherwise
                    ' last_seen_reader_id keeps its previous value.
                    Dim readerExtId As String = GetExternalIDPrefix() & lastUsedItem.Reader
                    If htReaders IsNot Nothing AndAlso htReaders.ContainsKey(readerExtId) Then
                        userLastZoneData.last_seen_reader_id = htReaders(readerExtId)
                    End If

                End If
            Next
            Return userLastZoneData
        End If


        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a BadgeActivityData from a single event message and returns it as BaseData. Returns
    ''' Nothing for a Nothing event, or when the duplicate check finds an existing row.
    ''' </summary>
    Public Function MapActivityData(eventInfo As EventMessageData, htUsers As Hashtable, htBadges As Hashtable, dtReaders As DataTable, conn As Common.DbConnection) As BaseData

        Dim activityData As ActivityData = Nothing
        If eventInfo IsNot Nothing Then
            activityData = New BadgeActivityData()
            Dim eventNameId As String
            Dim messageLong As String
            Dim occureOn As DateTime
            Dim eventData As String
            Dim objectLink As ObjectLinkItem()
            eventNameId = eventInfo.EventTypeKey
            messageLong = eventInfo.MessageLong
            occureOn = eventInfo.OccurredOn
            eventData = eventInfo.EventDataBsonBase64 'mapped but when we have data to examine
            objectLink = eventInfo.ObjectLinks
            Dim persKey As String, redKey As String, personName As String, cardCode As String, badgeNo As String
            Dim evTy As String
            persKey = ""
            redKey = ""
            personName = ""
            cardCode = ""
            badgeNo = ""
            evTy = ""
            ' Collects values by Relation. PublishingEventType gives the event type name, Reader
            ' gives the reader key, and Person gives the person key and name. Controller links and
            ' any other relations are skipped, and when a relation repeats, the last link wins.
            For Each objlink As ObjectLinkItem In objectLink
                Dim relation As String = objlink.Relation
                Dim commonName As String = objlink.CommonName
                Dim objkey As String = objlink.LinkedObjectKey
                If relation = "PublishingEventType" Then
                    evTy = commonName
                ElseIf relation = "Reader" Then
                    redKey = objkey
                ElseIf relation = "Controller" Then
                ElseIf relation = "Person" Then
                    persKey = objkey
                    personName = commonName
                End If
            Next

            ' user_id and user_name are set only when the person's prefixed key is in htUsers.
            If persKey IsNot Nothing AndAlso htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & persKey) Then
                activityData.user_id = CInt(htUsers(GetExternalIDPrefix() & persKey))
                activityData.user_name = personName
            End If

            ' The UTC event time is stored, and the same two-second window as in MapUserLastZone
            ' is built around it.
            activityData.timestamp = occureOn.ToUniversalTime()
            Dim fromDt As Date = activityData.timestamp.AddSeconds(-2)
            Dim toDt As Date = activityData.timestamp.AddSeconds(2)
            Dim ts1 As String = Format(fromDt, "yyyy-MM-dd HH:mm:ss.FFFFFFF")
            Dim ts2 As String = Format(toDt, "yyyy-MM-dd HH:mm:ss.FFFFFFF")

            ' The duplicate check against badge_activities uses the mapped user_id and the window
            ' above.
            Dim commandText As String = "select id from badge_activities WHERE user_id=" & activityData.user_id & " AND timestamp > '" & ts1 & "' AND timestamp < '" & ts2 & "' "
            Dim result As Integer = g_dbConn.ExecuteScalarQuery(commandText, "", conn, Nothing, "")
            If result > 0 Then
                RaiseLoggedEvent("Feenics Event Already Existing in badge_activities:  ", Logging.LOG_TYPE.DEBUG)
                Return Nothing
            End If

            ' Each row of dtReaders describes a door with an entry reader, an exit reader and two
            ' zones. A match on exitReader means movement from zone_2 to zone_1. A match on
            ' entryReader means movement from zone_1 to zone_2. Exit is tried first, so a reader
            ' listed in both columns counts as an exit, and only the first matching row is used.
            If dtReaders IsNot Nothing Then
                ' Single quotes are doubled because DataTable.Select filter expressions use them
                ' to delimit strings.
                Dim filterExpression As String = "exitReader = '" & (GetExternalIDPrefix() & redKey).Replace("'", "''") & "'"
                Dim foundRows() As DataRow
                foundRows = dtReaders.Select(filterExpression)
                If foundRows.Length > 0 Then
                    ' Null columns fall back to -1 for ids and to an empty string for names.
                    activityData.reader_id = NullToInteger(foundRows(0)("exitReaderId"), -1)
                    activityData.reader_name = NullToString(foundRows(0)("exitReaderName"), "")
                    activityData.door_id = NullToInteger(foundRows(0)("doorId"), -1)
                    activityData.zone_start_id = NullToInteger(foundRows(0)("zone_2_id"), -1)
                    activityData.zone_end_id = NullToInteger(foundRows(0)("zone_1_id"), -1)
                    activityData.zone_start_name = NullToString(foundRows(0)("zone_2_name"), "")
                    activityData.zone_end_name = NullToString(foundRows(0)("zone_1_name"), "")
                Else
                    filterExpression = "entryReader = '" & (GetExternalIDPrefix() & redKey).Replace("'", "''") & "'"
                    foundRows = dtReaders.Select(filterExpression)
                    If foundRows.Length > 0 Then
                        activityData.reader_id = NullToInteger(foundRows(0)("entryReaderId"), -1)
                        activityData.reader_name = NullToString(foundRows(0)("entryReaderName"), "")
                        activityData.door_id = NullToInteger(foundRows(0)("doorId"), -1)
                        activityData.zone_start_id = NullToInteger(foundRows(0)("zone_1_id"), -1)
                        activityData.zone_end_id = NullToInteger(foundRows(0)("zone_2_id"), -1)
                        activityData.zone_start_name = NullToString(foundRows(0)("zone_1_name"), "")
                        activityData.zone_end_name = NullToString(foundRows(0)("zone_2_name"), "")
                    End If
                End If
            Else
                RaiseLoggedEvent("Cannot map reader!!", Logging.LOG_TYPE.DEBUG)
            End If
            If cardCode IsNot Nothing AndAlso htBadges IsNot Nothing AndAlso htBadges.ContainsKey(cardCode) Then
                'Assign Badge
                activityData.badge_no = badgeNo
                activityData.badge_id = CInt(htBadges(cardCode))
            End If
            ' The long message text is kept as notes, and the event type key as external_data.
            activityData.notes = messageLong
            activityData.external_data = eventNameId
            ' The ticks of the UTC timestamp tie this id to the exact moment of the event, and the
            ' reader key is joined after it.
            activityData.external_id = cardCode + "_" + CStr(activityData.timestamp.Ticks) + "_" + redKey
            ' entry_granted is set only for these two exact event type names. Any other type
            ' leaves it at its default.
            If evTy = "Access Granted" Then
                activityData.entry_granted = True
            ElseIf evTy = "Access Denied" Then
                activityData.entry_granted = False
            End If


            Return activityData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps an access level to a group. The key is stored without the prefix.
    ''' </summary>
    Public Function MapGroupData(info As AccessLevelInfo) As GroupData

        Dim gData As GroupData = New GroupData()
        If info IsNot Nothing Then


            gData.external_id = info.Key
            gData.name = info.CommonName
            Return gData
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Maps one access-level entry to a group/reader/schedule link. The external_id joins the three
    ''' ids, for example "G1_R7_S3". Any exception, including one from a Nothing hashtable, returns
    ''' Nothing without logging.
    ''' </summary>
    Private Function MapGroupReadersTimeZones(ByVal groupExternalId As String, ByVal entryItem As AccessLevelEntryItem, ByVal htReaders As Hashtable, ByVal htTimezones As Hashtable) As GroupReaderData

        Dim GrData As GroupReaderData = New GroupReaderData
        Try
            If entryItem IsNot Nothing Then

                GrData.external_id = groupExternalId + "_" + entryItem.ReaderId + "_" + entryItem.ScheduleId

                Dim reader_extid As String = entryItem.ReaderId
                Dim timeZone_extid As String = entryItem.ScheduleId

                ' Readers and schedules are looked up by prefixed key. When a key is missing, its
                ' id stays unset.
                If htReaders.ContainsKey(GetExternalIDPrefix() & reader_extid) Then
                    GrData.reader_id = htReaders(GetExternalIDPrefix() & reader_extid)
                End If
                If htTimezones.ContainsKey(GetExternalIDPrefix() & timeZone_extid) Then
                    GrData.timezone_id = htTimezones(GetExternalIDPrefix() & timeZone_extid)
                End If

                Return GrData
            End If

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps a badge type, copying the raw key and the common name.
    ''' </summary>
    Public Function MapBadgeTypesData(info As BadgeTypeInfo) As BadgeTypeData
        Dim bData As BadgeTypeData = New BadgeTypeData()
        If info IsNot Nothing Then


            bData.external_id = info.Key
            bData.name = info.CommonName
            Return bData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The controller's key is kept in external_data, so the reader's controller can be found
    ''' later.
    ''' </summary>
    Public Function MapReaderData(info As MercuryReaderInfo) As ReaderData

        Dim rData As ReaderData = New ReaderData()
        If info IsNot Nothing Then
            Dim controllerExternalId As String = info.ControllerKey
            rData.external_id = info.Key
            rData.name = info.CommonName
            rData.external_data = controllerExternalId
            Return rData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates one door per reader. The door shares the reader's external_id, and its name is the
    ''' reader name with "dr_" in front, so "Front" becomes "dr_Front".
    ''' </summary>
    Public Function MapDoorFromReader(info As MercuryReaderInfo) As DoorData
        Dim rData As DoorData = New DoorData
        If info IsNot Nothing Then
            Dim reader_extId As String = info.Key
            Dim reader_comName As String = info.CommonName

            rData.external_id = reader_extId
            rData.name = "dr_" + reader_comName

            Return rData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a person to a user. Names come from GivenName and Surname, and the CommonName is kept
    ''' in external_data.
    ''' </summary>
    Public Function MapUsers(info As PersonInfo) As UserData
        Dim uData As UserData = New UserData()
        If info IsNot Nothing Then


            uData.external_id = info.Key
            uData.first_name = info.GivenName
            uData.last_name = info.Surname
            uData.external_data = info.CommonName

            Dim addresses As IEnumerable(Of AddressInfo) = info.Addresses

            If addresses IsNot Nothing Then
                Dim addressList As List(Of AddressInfo) = addresses.ToList()
                If addressList IsNot Nothing AndAlso addressList.Count > 0 Then
                    For Each aInfo As AddressInfo In addressList
                        ' Addresses are matched by exact runtime type, so subclasses of these
                        ' types are not picked up. When a person has several of one kind, the last
                        ' one in the list wins.
                        If aInfo.GetType() Is GetType(EmailAddressInfo) Then
                            Dim addInfo As EmailAddressInfo
                            addInfo = aInfo
                            If addInfo IsNot Nothing Then
                                uData.email = addInfo.MailTo
                            End If
                        End If
                        If aInfo.GetType Is GetType(PhoneInfo) Then
                            Dim phInfo As PhoneInfo
                            phInfo = aInfo
                            If phInfo IsNot Nothing Then
                                uData.telephone = phInfo.Number
                            End If
                        End If
                        If aInfo.GetType Is GetType(MailingAddressInfo) Then
                            Dim maInfo As MailingAddressInfo
                            maInfo = aInfo
                            If maInfo IsNot Nothing Then
                                uData.address_line_1 = maInfo.Street
                                uData.address_city = maInfo.City
                                uData.state = maInfo.Province
                                uData.address_zip = maInfo.PostalCode
                            End If
                        End If

                    Next
                End If
            End If

            Return uData
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a card assignment to a badge. badge_no takes the encoded number, external_data the
    ''' display number, and external_data_2 the owner's external id.
    ''' </summary>
    Public Function MapBadgeData(info As CardAssignmentInfo, userExternalId As String, badgeTypeExternalId As String, Optional htBadgeTypes As Hashtable = Nothing, Optional userId As Integer = -1) As BadgeData
        Dim bData As BadgeData = New BadgeData
        If info IsNot Nothing Then
            Dim crId As String = info.Key

            bData.external_id = crId
            bData.badge_no = info.EncodedCardNumber
            bData.external_data = info.DisplayCardNumber
            bData.external_data_2 = userExternalId

            ' Both dates are round-tripped through the same format as the other mappers, keeping
            ' fractional seconds.
            bData.activation_date = CDate(info.ActiveOn.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            bData.expiration_date = CDate(info.ExpiresOn.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            ' The badge type is resolved only when its external id is given and its prefixed key
            ' is in htBadgeTypes.
            If badgeTypeExternalId IsNot Nothing AndAlso htBadgeTypes IsNot Nothing AndAlso htBadgeTypes.ContainsKey(GetExternalIDPrefix() & badgeTypeExternalId) Then
                bData.badge_type_id = htBadgeTypes(GetExternalIDPrefix() & badgeTypeExternalId)
            End If
            ' Only disabled badges get an invalid reason. A disabled badge whose expiry is before
            ' the current local time gets the expiration message instead. Enabled badges leave
            ' invalid unchanged, even when they have expired.
            If info.IsDisabled Then
                bData.invalid = "INACTIVE BADGE "
                If NullToDate(info.ExpiresOn) < DateTime.Now Then
                    bData.invalid = "EXPIRATION DATE EXCEEDED: " & NullToDate(info.ExpiresOn).ToShortDateString
                End If
            End If
            ' A non-negative userId from the caller sets user_id. The default of -1 leaves it
            ' unset.
            If userId > -1 Then
                bData.user_id = userId
            End If

            Return bData
        Else
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Maps a person's image to a picture record keyed by the user's external id, with the image
    ''' key in external_data. imageInfo must not be Nothing, because it is read straight away.
    ''' </summary>
    Public Function MapPictureData(imageInfo As ImageInfo, userExternalId As String) As PictureData
        Dim pData As New PictureData
        pData.external_id = userExternalId
        pData.external_data = imageInfo.Key
        Dim binary_data As Byte() = Nothing


        ' When there is no image, picture is set to Nothing.
        If imageInfo.Image IsNot Nothing Then
            pData.picture = imageInfo.Image
        Else
            pData.picture = binary_data
        End If

        Return pData
    End Function


    ''' <summary>
    ''' Maps a schedule to a timezone, copying the raw key and the common name.
    ''' </summary>
    Public Function MapTimezoneData(info As ScheduleInfo) As TimezoneData
        Dim tData As TimezoneData = New TimezoneData()
        If info IsNot Nothing Then

            tData.external_id = info.Key
            tData.name = info.CommonName

            Return tData
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps one duration of a schedule to an interval. Its external_id is the timezone's
    ''' external_id plus the index, so "S3" with index 0 gives "S3_0". timeZoneData must not be
    ''' Nothing.
    ''' </summary>
    Public Function MapTimeZoneIntervalData(index As Integer, timeZoneData As TimezoneData, interval As ScheduleDurationItem) As TimezoneIntervalData
        Dim tzInterval As TimezoneIntervalData = New TimezoneIntervalData()
        If interval IsNot Nothing Then
            tzInterval.external_id = timeZoneData.external_id + "_" + index.ToString()
            ' StartingAt is turned into text and parsed as a DateTimeOffset. Taking .DateTime then
            ' keeps the clock time and drops the offset.
            Dim parsedStart As DateTimeOffset = DateTimeOffset.Parse(interval.StartingAt.ToString())
            Dim startingDate As Date = parsedStart.DateTime
            ' The Duration is added to the start. For example, a start of 08:00 and 09:30 give an end of 17:30.
            Dim addTime As TimeSpan = interval.Duration
            Dim endingDate As Date = startingDate.Add(addTime)
            tzInterval.start_time = startingDate
            tzInterval.end_time = endingDate
            Dim dayMask As Integer = interval.DayMask
            ' The digit string is reversed, so that its last digit drives Sunday, the next one
            ' Monday, and so on. For example, "111110" becomes "011111": Sunday is off, Monday to
            ' Friday are on, and Saturday is never reached, so it keeps its default. Digits past
            ' the seventh are ignored.
            Dim mask As String = StrReverse(convertIntegerToBinary(dayMask))
            Dim i As Integer = 1
            For Each c As Char In mask
                ' Only a "1" sets a day to true. Any character that is not a digit makes
                ' Convert.ToInt32 throw.
                Dim v As Integer = Convert.ToInt32(c.ToString())
                Dim bVal As Boolean = False
                If v = 1 Then bVal = True
                Select Case i
                    Case 1 'Sunday
                        tzInterval.sunday = bVal
                    Case 2 'Monday
                        tzInterval.monday = bVal
                    Case 3 'Tuesday
                        tzInterval.tuesday = bVal
                    Case 4 'Wednesday
                        tzInterval.wednesday = bVal
                    Case 5 'Thursday
                        tzInterval.thursday = bVal
                    Case 6 'Friday
                        tzInterval.friday = bVal
                    Case 7 'Saturday
                        tzInterval.saturday = bVal
                End Select
                i = i + 1
            Next
            Return tzInterval
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Links a user to an access level. The external_id is the access-level key joined to the
    ''' user's external id. user_id comes from the htUsers lookup, and a non-negative userId
    ''' replaces it. Exceptions are logged as a warning and return Nothing.
    ''' </summary>
    Private Function MapGroupUsersData(ByVal accessLevelInfo As AccessLevelInfo, ByVal userExternlId As String, Optional htUsers As Hashtable = Nothing, Optional htGroups As Hashtable = Nothing, Optional userId As Integer = -1) As BaseData
        Dim GuData As GroupUserData = Nothing
        Try
            If accessLevelInfo IsNot Nothing Then
                GuData = New GroupUserData()
                Dim groupExtId = accessLevelInfo.Key

                GuData.external_id = groupExtId + "_" + userExternlId

                If htUsers IsNot Nothing AndAlso htUsers.ContainsKey(GetExternalIDPrefix() & userExternlId) Then
                    GuData.user_id = htUsers(GetExternalIDPrefix() & userExternlId)
                End If

                If htGroups IsNot Nothing AndAlso htGroups.ContainsKey(GetExternalIDPrefix() & groupExtId) Then
                    GuData.group_id = htGroups(GetExternalIDPrefix() & groupExtId)
                End If
                If userId > -1 Then
                    GuData.user_id = userId
                End If


                Return GuData
            End If

            Return Nothing
        Catch ex As Exception
            'Log exceptions
            GuData = Nothing
            Me.RaiseLoggedEvent("Error Occured in Groups Users mapping!!" & ex.Message, Logging.LOG_TYPE.WARNING)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Maps a holiday. When ForDays is 0, the end is the same moment as the start. Otherwise the
    ''' end is the start plus ForDays days, so ForDays 2 ends two days later at the same clock time.
    ''' </summary>
    Public Function MapHolidaysData(info As HolidayDayInfo) As HolidayData
        Dim hData As HolidayData = New HolidayData()
        If info IsNot Nothing Then
            hData.external_id = info.Key
            hData.name = info.CommonName
            hData.start_date = CDate(info.DayOfHoliday.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            If info.ForDays = 0 Then
                hData.end_date = CDate(info.DayOfHoliday.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF"))
            Else
                ' Parsing through DateTimeOffset and taking .DateTime keeps the holiday's clock
                ' time and drops any offset before the days are added.
                Dim parsedDt As DateTimeOffset = DateTimeOffset.Parse(info.DayOfHoliday.ToString())
                Dim startDate As DateTime = parsedDt.DateTime
                hData.end_date = startDate.AddDays(info.ForDays)
            End If

            Return hData
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a local area to a zone, copying the raw key and the common name.
    ''' </summary>
    Public Function MapZoneData(info As LocalAreaInfo) As ZoneData
        Dim zData As ZoneData = New ZoneData
        If info IsNot Nothing Then
            zData.external_id = info.Key
            zData.name = info.CommonName
            Return zData
        End If
        Return Nothing
    End Function

#End Region


End Class
