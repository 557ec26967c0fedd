' Turns one pipe-delimited event message from the access-control SOAP service into data objects
' appended to a shared list. Readers, doors, users, badges and badge types are looked up through
' the supplied connection and transaction. A message with more than twelve parts is routed by its
' first part and event ID: configured anti-passback IDs become badge activities, 1405 carrier
' events and 1416 profile updates trigger person lookups, and 1411 issue-badge events create,
' update or delete badges and their owners. Local lookups go through g_dbConn and remote ones
' through the SOAP request builders, callSoapRequest and parsers such as ParseUserSoapResponse.
' Heartbeat, init and unrecognised messages are acknowledged without adding anything.
Imports System.Xml
Imports System.Data.Common
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.Encryption
Imports Ralvaria.Utilities.modData
Imports Ralvaria.Utilities.cDb
Imports Ralvaria.Models
Imports System.Xml.Serialization
Imports DataManagerBase

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

#Region "aeosws event parsers and trigger functions"

    ''' <summary>
    ''' Parts are addressed by zero-based index after splitting on '|': part 0 is the event kind,
    ''' part 5 the event ID, and parts 6 to 14 hold the event-specific fields read below. Every
    ''' query runs on conn inside trans, so the caller decides commit or rollback. True is returned
    ''' both for processed events and for events skipped on purpose. False marks a failed lookup, a
    ''' missing SOAP response, a caught exception or a failure reported by a helper.
    ''' </summary>
    Private Function ParseSingleEventRow(ByVal sMsgData As String, ByVal lst As List(Of BaseData), ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean

        ' Starts True so that branches which neither fail nor return early, including unmatched
        ' events, report success.
        Dim bSuccess As Boolean = True

        RaiseLoggedEvent("Started Processing Event:  " & sMsgData, LOG_TYPE.DEBUG)

        Try

            ' Blank or whitespace-only messages are treated as nothing to do and acknowledged with
            ' True.
            If String.IsNullOrWhiteSpace(sMsgData) Then
                Return True
            End If


            If String.IsNullOrEmpty(sMsgData) Then
                RaiseLoggedEvent("Unknown Single Event from Nedap:" & sMsgData, LOG_TYPE.DEBUG)
                Return True
            End If

            ' Every '|' starts a new part, so a field that itself held a pipe would shift all
            ' later indexes.
            Dim sEventParams = sMsgData.Split("|"c)

            ' Indexes up to 12 are read unguarded inside this block, which is why at least 13
            ' parts are required; index 14 is read only after a Length > 14 check. A long message
            ' that matches none of the inner branches falls through and returns True without the
            ' unknown-event log.
            If sEventParams.Length > 12 Then
                RaiseLoggedEvent("Parsing Event with " & sEventParams.Length & " Parts : " & sMsgData, LOG_TYPE.DEBUG)

                Dim sEventID = sEventParams(5)
                If sEventID Is Nothing Then
                    sEventID = ""
                End If

                ' Anti-passback event IDs come from m_lstValidAPBEvents, and a matching event
                ' becomes one BadgeActivityData entry.
                If sEventParams(0) = "Event:GE" AndAlso m_lstValidAPBEvents.Contains(sEventID) Then

                    ' Activities are built only when occupancy pulling or activity import is
                    ' enabled; otherwise the Else below logs the event and returns True.
                    If m_bPullOccupancy OrElse m_bActivitiesFromDM Then

                        Dim eventDate As DateTime
                        ' The TryParseExact result is ignored, so an unparsable date leaves
                        ' eventDate at DateTime.MinValue and processing continues with that value.
                        DateTime.TryParseExact(sEventParams(6), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, eventDate)

                        Dim eventTime As DateTime
                        ' Only the hour, minute and second of eventTime are used, and they are
                        ' added onto midnight of eventDate. Part 7 "143005" gives 14:30:05 on the
                        ' parsed day, while a failed time parse adds nothing and leaves midnight.
                        DateTime.TryParseExact(sEventParams(7), "HHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, eventTime)

                        ' Combine Date and Time 
                        Dim eventDateTime As DateTime = eventDate.AddSeconds(eventTime.Second)
                        eventDateTime = eventDateTime.AddMinutes(eventTime.Minute)
                        eventDateTime = eventDateTime.AddHours(eventTime.Hour)

                        RaiseLoggedEvent("Time Parsed As: " & eventTime.Hour & "H " & eventTime.Minute & "M " & eventTime.Second, LOG_TYPE.DEBUG)
                        Dim objData As BadgeActivityData = New BadgeActivityData()
                        ' Part 4 carries the reader name with an optional prefix: "X:Reader A"
                        ' becomes "Reader A", and a value without a colon is used whole. With more
                        ' than one colon only the second piece is kept, so "a:b:c" gives "b".
                        Dim readerFullID = sEventParams(4)
                        Dim readerNameParams = readerFullID.Split(":"c)
                        If readerNameParams.Count > 1 Then
                            readerFullID = readerNameParams(1)
                        End If

                        Dim whereClause As String = ""

                        Dim reader As ReaderData = Nothing

                        ' Only undeleted readers that have an external_id qualify, and single
                        ' quotes are doubled before the name is spliced into the SQL literal.
                        Dim sReaderRow As DataRowCollection = g_dbConn.GetDataRowsBySQL("select * from readers where name ='" & Replace(readerFullID, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, whereClause)

                        ' When several readers share the name, the first returned row is used.
                        If sReaderRow IsNot Nothing AndAlso sReaderRow.Count > 0 Then
                            reader = New ReaderData(sReaderRow(0))

                            objData.reader_id = reader.id
                            objData.reader_name = reader.name

                        Else
                            ' An unknown reader drops the event with True, so nothing is added and
                            ' no door or user lookup runs.
                            RaiseLoggedEvent("Could not find a reader for this activity: " & readerFullID, LOG_TYPE.WARNING)
                            Return True
                        End If

                        ' Need to process the event datetime based on the configured Timezone
                        Dim eventDateTimeUTC As DateTime = eventDateTime

                        ' The reader row's timezone_info must be a system time zone ID, and the
                        ' machine's local zone is used when it is empty. An unknown ID makes
                        ' FindSystemTimeZoneById throw, which ends in the Catch and returns False.
                        Dim sTimeZoneInfo As String = NullToString(sReaderRow(0)("timezone_info"), "")
                        If String.IsNullOrEmpty(sTimeZoneInfo) Then
                            sTimeZoneInfo = TimeZoneInfo.Local.Id
                        End If
                        ' Get TZ info
                        Dim aeosEventTimeZone As TimeZoneInfo =
                            TimeZoneInfo.FindSystemTimeZoneById(sTimeZoneInfo)
                        '
                        ' Get the DateTime offset pair that contains this specific point in aeos event time with respect to
                        ' the aeos event time zone
                        Dim convertedOffsetPairLocal As New DateTimeOffset(eventDateTimeUTC,
                                                                      aeosEventTimeZone.GetUtcOffset(eventDateTimeUTC))

                        ' Until this line eventDateTimeUTC holds the reader's local wall-clock
                        ' time. The offset valid at that moment in the reader's zone is attached
                        ' and then removed, so 14:30:05 in a zone at UTC+01:00 becomes 13:30:05
                        ' UTC. Daylight saving is respected because GetUtcOffset is evaluated for
                        ' that specific time.
                        eventDateTimeUTC = convertedOffsetPairLocal.UtcDateTime

                        objData.timestamp = eventDateTimeUTC

                        ' Checking if the door value is 2 for entry exit value 
                        Dim bDoor As DoorData = Nothing
                        ' Part 11 equal to "2" marks an exit passage; any other value, including
                        ' an empty one, is handled as an entry.
                        Dim sEntryExit As String = sEventParams(11)

                        Dim sDoorRow As DataRowCollection = Nothing
                        ' An exit matches doors whose external_exit_reader_id is this reader, and
                        ' an entry matches those whose external_entry_reader_id is. The reader id
                        ' is concatenated into the SQL directly.
                        If sEntryExit = "2" Then
                            sDoorRow = g_dbConn.GetDataRowsBySQL("select * from doors where external_exit_reader_id =" & objData.reader_id & " AND deleted_at IS NULL", conn, trans, whereClause)
                        Else
                            sDoorRow = g_dbConn.GetDataRowsBySQL("select * from doors where external_entry_reader_id =" & objData.reader_id & " AND deleted_at IS NULL", conn, trans, whereClause)
                        End If

                        ' The first matching undeleted door is used. Without a door the event is
                        ' dropped with True, which also guarantees bDoor is set for the zone
                        ' assignment further down.
                        If sDoorRow IsNot Nothing AndAlso sDoorRow.Count > 0 Then
                            bDoor = New DoorData(sDoorRow(0))
                            objData.door_id = bDoor.id
                            objData.door_name = bDoor.name
                        Else
                            RaiseLoggedEvent("Could not find a door mapped to reader : " & readerFullID, LOG_TYPE.WARNING)
                            Return True
                        End If

                        ' Part 12 is compared with users.external_id as it stands. A missing user
                        ' leaves user_id unset, but the activity is still recorded.
                        Dim userId As String = sEventParams(12)
                        Dim user As UserData = Nothing

                        Dim sUserRow As DataRowCollection = g_dbConn.GetDataRowsBySQL("select * from users where external_id ='" & Replace(userId, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, whereClause)

                        If sUserRow IsNot Nothing AndAlso sUserRow.Count > 0 Then
                            user = New UserData(sUserRow(0))
                            objData.user_id = user.id
                        End If

                        ' Part 8 holds the badge text, and its last space-separated token with
                        ' leading zeros removed is the badge number, so "Card 000456" becomes
                        ' "456". A token made only of zeros becomes an empty string.
                        Dim personBadgeId As String = sEventParams(8).Split(" ").Last.TrimStart("0")
                        objData.badge_no = personBadgeId

                        'get badge data of person badge
                        Dim badge As BadgeData = Nothing

                        ' A badge that is missing locally leaves badge_id unset; the activity is
                        ' still kept under its badge_no.
                        Dim sBadgeRow As DataRowCollection = g_dbConn.GetDataRowsBySQL("select * from badges where badge_no ='" & Replace(personBadgeId, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL", conn, trans, whereClause)

                        If sBadgeRow IsNot Nothing AndAlso sBadgeRow.Count > 0 Then
                            badge = New BadgeData(sBadgeRow(0))
                            objData.badge_id = badge.id
                        End If

                        ' Verify this data isn't already in the system
                        Dim iExistingID As Integer = -1
                        ' Duplicates are detected by badge number plus UTC timestamp only, so a
                        ' repeated delivery of the same event is skipped. Any id above zero counts
                        ' as an existing row.
                        Dim sSQLSelect As String = "select id from badge_activities where badge_no='" & Replace(objData.badge_no, "'", "''") & "'  AND timestamp='" & Format(objData.timestamp, "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"

                        ' Search for the object for existance
                        iExistingID = g_dbConn.ExecuteScalarQuery(sSQLSelect, "", conn, trans, "")

                        'Only add new records, if the record is already there return
                        If iExistingID > 0 Then
                            objData = Nothing
                            Return True
                        End If

                        ' entry_granted is always set True in this branch.
                        objData.entry_granted = True
                        ' Part 9 supplies the person's name as sent in the event, independent of
                        ' the user lookup above.
                        Dim personName = sEventParams(9)
                        objData.user_name = personName

                        ' An exit reverses the door direction, so the passage runs from zone_2 to
                        ' zone_1, while an entry runs from zone_1 to zone_2.
                        If sEntryExit = "2" AndAlso Not bDoor Is Nothing Then
                            'Assign the start and end according to entry exit value
                            objData.zone_end_id = bDoor.zone_1_id
                            objData.zone_start_id = bDoor.zone_2_id
                        Else
                            objData.zone_end_id = bDoor.zone_2_id
                            objData.zone_start_id = bDoor.zone_1_id
                        End If


                        lst.Add(objData)

                        bSuccess = True
                    Else
                        ' Reached when the event ID is an anti-passback event but neither
                        ' occupancy nor activity processing is enabled.
                        RaiseLoggedEvent("Event Ignored due to wrong type or activity processing not set", LOG_TYPE.WARNING)
                        Return True
                    End If

                ElseIf sEventParams(0) = "Event:GE" AndAlso sEventID = "1405" Then


                    ' Event 1405 is acted on only when part 11 is "Carrier". Part 9 gives the
                    ' operation and part 10 the name text that getUserDataFromMessage parses.
                    If sEventParams(11) = "Carrier" Then
                        Dim soapRequestContents = ""
                        If sEventParams(9) = "Create" Or sEventParams(9) = "Update" Then
                            RaiseLoggedEvent("Carrier event from Nedap: Getting user details", LOG_TYPE.DEBUG)

                            ' When CheckIfUserSearchByCarrierId accepts part 12, the person is
                            ' fetched by that carrier id, and otherwise by name. Integer.Parse
                            ' throws on a non-numeric value, and the Catch then returns False.
                            If CheckIfUserSearchByCarrierId(sEventParams(12)) Then
                                RaiseLoggedEvent("Carrier Event for ID : " & sEventParams(12) & " from Nedap", LOG_TYPE.DEBUG)

                                Dim sUserRequest As String = getSoapRequestXmlForSingleUser("", "", Integer.Parse(sEventParams(12)), -1)

                                Dim soapResponse As String = ""
                                soapResponse = callSoapRequest(sUserRequest, soapResponse)

                                ' ParseUserSoapResponse turns the returned person data into
                                ' objects in lst, and whatever bSuccess holds afterwards becomes
                                ' this method's result.
                                ParseUserSoapResponse(soapResponse, lst, conn, trans, soapRequestContents, bSuccess, False)

                            Else

                                RaiseLoggedEvent("Carrier" & sEventParams(9) & " event from Nedap: " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)


                                ' With badge-issue user processing enabled, name-based carrier
                                ' creates are skipped and left to the 1411 branch, which also
                                ' looks up pictures, templates and groups under this flag. Updates
                                ' still go through.
                                If m_bProcessUsersInBadgeIssueEvents = True AndAlso sEventParams(9) = "Create" Then
                                    RaiseLoggedEvent("Process Users in Badge Issue Events is set. Parsing carrier create event is skipped: " & sMsgData, LOG_TYPE.DEBUG)
                                    Return True
                                End If


                                ' Get the user's name from the event
                                Dim user As UserData = getUserDataFromMessage(sEventParams(10))

                                ' A name that getUserDataFromMessage cannot turn into a user is
                                ' logged as an error, yet it is acknowledged with True.
                                If user Is Nothing Then
                                    RaiseLoggedEvent("Unknown user lastname in carrier event message:" & sMsgData, LOG_TYPE.ERROR)
                                    Return True
                                End If

                                ' Executing the Search request to get user information
                                Dim sUserRequest As String = getSoapRequestXmlForSingleUser(user.last_name, user.first_name, -1, -1)

                                Dim soapResponse As String = ""
                                soapResponse = callSoapRequest(sUserRequest, soapResponse)

                                ParseUserSoapResponse(soapResponse, lst, conn, trans, soapRequestContents, bSuccess, False)

                            End If


                        ElseIf sEventParams(9) = "Delete" Then

                            RaiseLoggedEvent("Carrier delete event from AEOS: " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)

                            Dim sSQLSelect As String

                            ' Carrier-id deletes match users.external_id with part 12 directly. If
                            ' no undeleted user matches, nothing is deleted and the method returns
                            ' True through bSuccess.
                            If CheckIfUserSearchByCarrierId(sEventParams(12)) Then

                                sSQLSelect = "SELECT * FROM users WHERE external_id ='" & Replace(sEventParams(12).ToString(), "'", "''") & "' AND deleted_at IS NULL"

                                Dim sUserRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, soapRequestContents)

                                If Not sUserRows Is Nothing AndAlso sUserRows.Count > 0 Then
                                    DeleteUserAndGroups(lst, sUserRows, conn, trans, soapRequestContents)
                                    Return True
                                End If
                            Else
                                ' When badge delete events already delete users, name-based
                                ' carrier deletes are ignored and the user delete is left to the
                                ' 1411 badge delete branch.
                                If m_bDeleteUserInBadgeDeleteEvents Then
                                    RaiseLoggedEvent("User delete in issue badge delete event is set! Ignoring Carrier delete event for : " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)
                                    Return True
                                End If


                                ' Get the user's name from the event
                                Dim userData As UserData = getUserDataFromMessage(sEventParams(10))

                                If userData Is Nothing Then
                                    RaiseLoggedEvent("Carrier delete Error - Unknown user lastname in carrier event message:" & sMsgData, LOG_TYPE.ERROR)
                                    Return True
                                End If

                                ' Name matching uses exact first and last names among undeleted
                                ' users that have an external_id.
                                sSQLSelect = "SELECT * FROM users WHERE last_name ='" & Replace(userData.last_name, "'", "''") & "' AND first_name ='" & Replace(userData.first_name, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL"

                                Dim suserRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, soapRequestContents)

                                If Not suserRows Is Nothing AndAlso suserRows.Count > 0 Then
                                    ' An ambiguous name with more than one match deletes nobody;
                                    ' the event is logged and acknowledged.
                                    If suserRows.Count > 1 Then
                                        RaiseLoggedEvent("Carrier Delete Event - Fetched more than one user with same name: Igonring the user delete for : " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)
                                        Return True
                                    End If
                                    DeleteUserAndGroups(lst, suserRows, conn, trans, soapRequestContents)
                                    Return True

                                Else
                                    ' Finding no matching user is the only outcome in the carrier
                                    ' branch that returns False directly.
                                    RaiseLoggedEvent("Carrier Delete Error - Unknown Username got or not able to fetch currect user : " & sEventParams(10).ToString(), LOG_TYPE.ERROR)
                                    Return False
                                End If


                            End If


                        End If

                    End If

                ElseIf sEventParams(0) = "Event:GE" AndAlso sEventParams(5) = "1411" Then

                    ' Event 1411 is handled only when part 11 is "Issue badge". Part 12 holds the
                    ' badge text, with any badge type words before the number, and part 9 holds
                    ' the operation.
                    If sEventParams(11) = "Issue badge" Then
                        RaiseLoggedEvent("Started Parsing Issue Badge Data..." & sMsgData, LOG_TYPE.INFORMATION)

                        Dim sSQLSelect = ""
                        Dim whereClause As String = ""
                        Dim soapRequestContents As String = ""

                        'get barcode value from the message
                        Dim badges As String = sEventParams(12)

                        ' An empty part 12 is logged as an error but acknowledged with True, as
                        ' are the other malformed-badge checks below.
                        If String.IsNullOrEmpty(badges) Then
                            RaiseLoggedEvent("Error on Issuebadge Parse - badge data empty: " & sMsgData, LOG_TYPE.ERROR)
                            Return True
                        End If

                        ' The text is split on spaces and the last token is taken as the badge
                        ' number, so "Visitor Pass 12345" yields "12345". Unlike the activity
                        ' branch, leading zeros are kept. A trailing space leaves an empty last
                        ' token, which is rejected below.
                        Dim badgeNoWithPrefix = badges.Split(" ")

                        If badgeNoWithPrefix.Length < 1 Then
                            RaiseLoggedEvent("Error on Issuebadge Parse - Error on badge data fetch: " & sMsgData, LOG_TYPE.ERROR)
                            Return True
                        End If


                        Dim badgeNumber As String = badgeNoWithPrefix(badgeNoWithPrefix.Length - 1)

                        If String.IsNullOrEmpty(badgeNumber) Then
                            RaiseLoggedEvent("Error on Issuebadge Parse - No badge number fetched :" & sMsgData, LOG_TYPE.ERROR)
                            Return True
                        End If

                        ' Delete marks the local badge as deleted and may also remove its owner,
                        ' while Create and Update refresh the badge and user from the SOAP
                        ' service.
                        If sEventParams(9) = "Delete" Then

                            RaiseLoggedEvent("Badge delete event from AEOS: " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)

                            sSQLSelect = "SELECT * FROM badges WHERE badge_no ='" & Replace(badgeNumber, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL"

                            Dim sbadgeRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, whereClause)

                            If Not sbadgeRows Is Nothing AndAlso sbadgeRows.Count > 0 Then

                                Dim badge As BadgeData = New BadgeData(sbadgeRows(0))

                                ' The first matching badge is stamped with the current UTC time
                                ' from UtcNowForDBInsert and queued in lst as a deletion. If no
                                ' badge is found locally, nothing further in this branch runs.
                                badge.deleted_at = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert
                                lst.Add(badge)

                                bSuccess = True


                                ' The owner is considered for deletion only when user deletion on
                                ' badge delete is enabled and part 14 is missing or not accepted
                                ' by CheckIfUserSearchByCarrierId. Length <= 14 is tested first,
                                ' and OrElse short-circuits, so index 14 is never read out of
                                ' range.
                                If (sEventParams.Length <= 14 OrElse Not CheckIfUserSearchByCarrierId(sEventParams(14))) AndAlso m_bDeleteUserInBadgeDeleteEvents Then

                                    Dim userID As Integer = -1

                                    ' Finds the badge's owner through badges.user_id, and only the
                                    ' first row is used.
                                    sSQLSelect = "SELECT users.* FROM users LEFT JOIN badges ON users.id = badges.user_id WHERE badge_no = '" & Replace(badgeNumber, "'", "''") & "' AND users.deleted_at IS NULL AND users.external_id IS NOT NULL"

                                    Dim suserRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, whereClause)

                                    If Not suserRows Is Nothing AndAlso suserRows.Count > 0 Then
                                        Dim User As UserData = New UserData(suserRows(0))
                                        ' The owner's external_id, with its prefix removed by
                                        ' RemoveDMPrefix, becomes the carrier id sent to the
                                        ' service. When no owner is found, userID stays -1 and the
                                        ' method returns True, keeping the queued badge deletion.
                                        userID = RemoveDMPrefix(User.external_id)
                                    End If

                                    If userID = -1 Then
                                        RaiseLoggedEvent("Issuebadge Badge User Delete Error - Unknown carrier id for user is fetched: ", LOG_TYPE.ERROR)
                                        Return True
                                    End If

                                    soapRequestContents = getSoapRequestXmlForSingleUser("", "", userID, -1)

                                    Dim sUserResponse As String = callSoapRequest(soapRequestContents, "")

                                    ' Only a Nothing response counts as a failure here. LoadXml
                                    ' throws on a non-XML body, which the Catch turns into False.
                                    If sUserResponse IsNot Nothing Then

                                        Dim userDoc As XmlDocument = New XmlDocument()
                                        userDoc.LoadXml(sUserResponse)

                                        Dim namespaceManager = New XmlNamespaceManager(userDoc.NameTable)

                                        namespaceManager.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                                        namespaceManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                                        Dim userList As XmlNodeList = userDoc.SelectNodes("//aeosws:PersonList/aeosws:Person", namespaceManager)

                                        ' An empty PersonList is taken to mean the person is gone
                                        ' from the service, so the local user is deleted. A
                                        ' returned Person keeps the user.
                                        If userList.Count = 0 Then
                                            DeleteUserAndGroups(lst, suserRows, conn, trans, whereClause)
                                            bSuccess = True
                                        Else
                                            RaiseLoggedEvent("Issuebadge Badge User Delete - User is not deleted from AEOS, Ignoring User Delete: ", LOG_TYPE.DEBUG)
                                        End If

                                    Else
                                        RaiseLoggedEvent("Issuebadge User Delete Error : No user data fetched  : " & sMsgData, LOG_TYPE.ERROR)
                                        ' bSuccess False is returned at the end, but the badge
                                        ' deletion already in lst stays there.
                                        bSuccess = False
                                    End If

                                End If
                            End If

                        ElseIf sEventParams(9) = "Create" Or sEventParams(9) = "Update" Then

                            ' badgeTypeName collects every token that differs from the badge
                            ' number, each followed by a space. "Visitor Pass 12345" therefore
                            ' gives "Visitor Pass " with a trailing space, and that exact string
                            ' is compared with badge_types.name. A token equal to the number
                            ' anywhere in the text is dropped as well.
                            Dim badgeTypeName As String = ""

                            For i = 0 To badgeNoWithPrefix.Length - 1
                                If badgeNoWithPrefix(i) <> badgeNumber Then
                                    badgeTypeName = badgeTypeName & badgeNoWithPrefix(i) & " "
                                End If
                            Next

                            'get badge type of person badge
                            Dim sBadgeTypeId As Integer = -1

                            ' With no type words, the type id stays -1 and is passed unchanged to
                            ' the badge search.
                            If Not String.IsNullOrEmpty(badgeTypeName) Then


                                sSQLSelect = "SELECT * FROM badge_types WHERE name ='" & Replace(badgeTypeName, "'", "''") & "' AND deleted_at IS NULL and external_id IS NOT NULL"

                                Dim badgeTypeRows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, whereClause)


                                If Not badgeTypeRows Is Nothing AndAlso badgeTypeRows.Count > 0 Then
                                    Dim badgeTypeData As BadgeTypeData = New BadgeTypeData(badgeTypeRows(0))
                                    ' The badge type id sent to the service is the local
                                    ' external_id with its prefix removed.
                                    sBadgeTypeId = RemoveDMPrefix(badgeTypeData.external_id)
                                Else
                                    RaiseLoggedEvent("Unknown badge type got:" & sMsgData, LOG_TYPE.DEBUG)
                                End If

                            Else
                                RaiseLoggedEvent("Unknown badge type Name:" & badgeTypeName, LOG_TYPE.DEBUG)

                            End If

                            ' When part 14 exists and is accepted as a carrier id,
                            ' UpdateBadgeAndUserWithCarrierId does the whole update and its result
                            ' is returned directly.
                            If sEventParams.Length > 14 AndAlso CheckIfUserSearchByCarrierId(sEventParams(14)) Then
                                bSuccess = UpdateBadgeAndUserWithCarrierId(sEventParams, badgeTypeName, lst, conn, trans, whereClause)
                                Return bSuccess
                            End If

                            ' Executing the Search request to get badge information
                            soapRequestContents = getSoapRequestXmlForBadges(Nothing, 0, 1000, badgeNumber, sBadgeTypeId)


                            ' Searches the service for this badge number with Nothing, 0 and 1000
                            ' as the first three arguments and the resolved type id. A Nothing
                            ' response returns False.
                            Dim sBadgeResponse As String = callSoapRequest(soapRequestContents, "")


                            If sBadgeResponse Is Nothing Then
                                RaiseLoggedEvent("Badge data not found for badge number : " & badgeNumber, LOG_TYPE.DEBUG)
                                Return False
                            End If

                            ' Maps each synced badge type by its prefix-stripped external_id so
                            ' that NedapMapBadge can resolve the type of a returned identifier. A
                            ' later row with the same stripped id overwrites the earlier one.
                            Dim lstBadgeTypes As New Hashtable

                            ' Get the badge types
                            sSQLSelect = "SELECT * from badge_types where external_id IS NOT NULL and deleted_at IS NULL"

                            Dim badgeTypes As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLSelect, conn, trans, whereClause)

                            For Each badgeTypeRow As DataRow In badgeTypes
                                lstBadgeTypes(RemoveDMPrefix(NullToString(badgeTypeRow("external_id"), ""))) = New BadgeTypeData(badgeTypeRow)
                            Next

                            ' Create an XmlDocument object
                            Dim doc As New XmlDocument()
                            ' Load the XML string into the XmlDocument object
                            doc.LoadXml(sBadgeResponse)

                            ' Create an XmlNamespaceManager object to specify the namespace
                            Dim namespaceManager As New XmlNamespaceManager(doc.NameTable)
                            namespaceManager.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                            ' Select all IdentifierAndCarrierId elements using the namespace manager
                            Dim identifierAndCarrierIdNodes As XmlNodeList = doc.SelectNodes("//aeosws:IdentifierAndCarrierId", namespaceManager)

                            ' Loop through each IdentifierAndCarrierId element and get the child elements
                            For Each identifierAndCarrierIdNode As XmlNode In identifierAndCarrierIdNodes

                                ' Get the child elements of the IdentifierAndCarrierId element using the namespace manager
                                Dim carrierIdNode As XmlNode = identifierAndCarrierIdNode.SelectSingleNode("./aeosws:CarrierId", namespaceManager)
                                Dim identifierNode As XmlNode = identifierAndCarrierIdNode.SelectSingleNode("./aeosws:Identifier", namespaceManager)

                                ' A missing CarrierId node leaves -1, and the whole event then
                                ' stops with False. A non-numeric value makes Integer.Parse throw
                                ' into the Catch. In both cases, objects added for earlier
                                ' identifiers stay in lst.
                                Dim carrierId As Integer = -1

                                If Not carrierIdNode Is Nothing Then
                                    carrierId = Integer.Parse(carrierIdNode.InnerText)
                                End If

                                If carrierId < 0 Then
                                    RaiseLoggedEvent("Carrier Id not found for badge number : " & badgeNumber, LOG_TYPE.DEBUG)
                                    Return False
                                End If

                                ' Executing the Search request for badge user to get user information
                                soapRequestContents = getSoapRequestXmlForSingleUser("", "", carrierId, -1)

                                ' Each carrier id triggers its own person lookup by id, and a
                                ' Nothing response ends the event with False.
                                Dim sUserResponse As String = callSoapRequest(soapRequestContents, "")

                                If sUserResponse Is Nothing Then
                                    RaiseLoggedEvent("Badge user data not found:", LOG_TYPE.DEBUG)
                                    Return False
                                End If

                                ' Create an XmlDocument object
                                Dim userDoc As New XmlDocument()
                                ' Load the XML string into the XmlDocument object
                                userDoc.LoadXml(sUserResponse)

                                ' Create an XmlNamespaceManager object to specify the namespace
                                Dim namespaceManager1 As New XmlNamespaceManager(userDoc.NameTable)
                                namespaceManager1.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
                                namespaceManager1.AddNamespace("aeosws", "http://www.nedap.com/aeosws/schema")

                                ' Select all Person elements under PersonList using the namespace manager
                                Dim personNodes As XmlNodeList = userDoc.SelectNodes("//aeosws:PersonList/aeosws:Person", namespaceManager1)

                                ' Loop through each Person element and get the child elements
                                For Each personNode As XmlNode In personNodes

                                    ' Get the child elements of the Person element using the namespace manager
                                    Dim userData As UserData = NedapMapUser(personNode, namespaceManager)

                                    ' NedapMapUser is given the badge response's namespace
                                    ' manager, which maps the same aeosws prefix. A Nothing result
                                    ' skips both the user and its badge.
                                    If Not userData Is Nothing Then

                                        If Not userData Is Nothing Then
                                            lst.Add(userData)
                                        End If

                                        ' The badge is mapped from the identifier paired with this
                                        ' carrier, together with the user's id and the badge type
                                        ' map.
                                        Dim badgeData As BadgeData = NedapMapBadge(identifierNode, lstBadgeTypes, userData.id, namespaceManager)

                                        If Not badgeData Is Nothing Then
                                            ' Check if the list contains any elements
                                            If m_lstIdentifiesTypesSelected.Count > 0 Then

                                                ' When identifier types are configured, only badges
                                                ' whose external_data_2 is in that list are kept; an
                                                ' empty list keeps every badge.
                                                If m_lstIdentifiesTypesSelected.Contains(badgeData.external_data_2) Then

                                                    ' The dependency ties the badge's user_id to this
                                                    ' user, and the user was added to lst before the
                                                    ' badge.
                                                    userData.lstDependencies.Add(New BaseDataDependency("user_id", badgeData, ""))

                                                    lst.Add(badgeData)
                                                Else
                                                    RaiseLoggedEvent("Badge type is not selected on the identifiers type list. So ignoring the badge:", LOG_TYPE.DEBUG)
                                                End If
                                            Else

                                                userData.lstDependencies.Add(New BaseDataDependency("user_id", badgeData, ""))

                                                lst.Add(badgeData)
                                            End If

                                        Else
                                            RaiseLoggedEvent("Badge data not found:", LOG_TYPE.DEBUG)

                                        End If

                                        ' Pictures and templates are looked up per person, while
                                        ' LookUpUserGroups runs once after all identifiers have
                                        ' been processed.
                                        If m_bProcessUsersInBadgeIssueEvents Then
                                            LookUpUserPicture(lst, userData)
                                            LookUpUserTemplates(lst, userData, conn, trans, whereClause)
                                        End If
                                    Else
                                        RaiseLoggedEvent("Badge user data not found:", LOG_TYPE.DEBUG)
                                    End If
                                Next
                            Next

                            If m_bProcessUsersInBadgeIssueEvents Then
                                LookUpUserGroups(lst, conn, trans, whereClause)
                            End If

                        End If
                    End If

                ElseIf sEventParams(0) = "Event:GE" AndAlso sEventID = "1416" Then
                    ' Event 1416 is processed only for part 11 "Profile" with part 8 "system", and
                    ' only when profile update processing is switched on. Other combinations
                    ' return True silently.
                    If sEventParams(11) = "Profile" Then
                        If sEventParams(8) = "system" Then
                            If m_bProcessProfileUpdateEvents = False Then
                                RaiseLoggedEvent("Process Profile Update Events is not Enabled:", LOG_TYPE.DEBUG)
                                Return True
                            End If

                            Dim sSQLSelect = ""
                            RaiseLoggedEvent("Started Parsing Profile Update Event Data..." & sMsgData, LOG_TYPE.DEBUG)

                            ' Only Update is handled; any other operation is logged and ends with
                            ' True.
                            If sEventParams(9) = "Update" Then

                                RaiseLoggedEvent("Profile" & sEventParams(9) & " event from Nedap: " & sEventParams(10).ToString(), LOG_TYPE.DEBUG)

                                ' Get the user's name from the event
                                Dim user As UserData = getUserDataFromMessage(sEventParams(10))
                                If user Is Nothing Then
                                    RaiseLoggedEvent("Error Parsing Profile Update : Unknown user lastname: " & sMsgData, LOG_TYPE.ERROR)
                                    Return True
                                End If

                                RaiseLoggedEvent("Profile Update event from Nedap: Getting user details", LOG_TYPE.DEBUG)

                                ' Carrier-id lookups ignore the names parsed from part 10, but
                                ' those names must still parse for the method to get this far.
                                If CheckIfUserSearchByCarrierId(sEventParams(12)) Then

                                    Dim soapRequestContents = getSoapRequestXmlForSingleUser("", "", Integer.Parse(sEventParams(12)), -1)

                                    Dim soapResponse As String = ""
                                    soapResponse = callSoapRequest(soapRequestContents, soapResponse)
                                    ParseUserSoapResponse(soapResponse, lst, conn, trans, sSQLSelect, bSuccess, False)

                                Else

                                    ' The visitor path applies only when the user event filter is
                                    ' enabled, set to "Visitor" and given a positive window in
                                    ' minutes. Otherwise the person is searched by name.
                                    If m_bEnableUserEventFilter AndAlso Not String.IsNullOrEmpty(m_sUserEventFilter) AndAlso m_sUserEventFilter = "Visitor" AndAlso m_iModificatioDateFilterMins > 0 Then

                                        ' This is visitor backfill request, need to send modificationDateFrom to get the latest changes from event date
                                        Dim modificationDateFrom As String = sEventParams(6)
                                        Dim eventTime As String = sEventParams(7)
                                        ' Combine Date and Time 
                                        If Not String.IsNullOrEmpty(modificationDateFrom) AndAlso Not String.IsNullOrEmpty(eventTime) Then

                                            ' Separators are inserted so that the yyyyMMdd and
                                            ' HHmmss parts read as yyyy-MM-ddTHH:mm:ss, turning
                                            ' time "143005" into "14:30:05". ParseExact throws on
                                            ' malformed parts, ending in the Catch with False.
                                            ' Unlike the activity branch, this time is not
                                            ' converted to UTC.
                                            Dim eventDateTime = DateTime.ParseExact(modificationDateFrom.Insert(4, "-").Insert(7, "-") & "T" & eventTime.Insert(2, ":").Insert(5, ":"), "yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                                            Dim modificationDateRangeFrom As String = eventDateTime.ToString("yyyy-MM-ddTHH:mm:ss")
                                            ' With a 5-minute window, an event at 14:30:05 asks
                                            ' for changes modified from 14:30:05 to 14:35:05.
                                            Dim modificationDateRangUntil = eventDateTime.AddMinutes(m_iModificatioDateFilterMins)

                                            Dim modificationDateRangeUntilStr As String = modificationDateRangUntil.ToString("yyyy-MM-ddTHH:mm:ss")
                                            ' A name containing '?' is treated as unusable, so
                                            ' both names are cleared and the window shrinks to
                                            ' three seconds after the event, for example 14:30:05
                                            ' to 14:30:08.
                                            If user.last_name.Trim.Contains("?") OrElse user.first_name.Trim().Contains("?") Then
                                                'this is badge issue modify user event, when its having ????, last_name is empty     
                                                user.last_name = Nothing
                                                user.first_name = Nothing
                                                ' expanding the time range from 3 second after the issue badge event to get the latest data
                                                modificationDateRangeUntilStr = eventDateTime.AddSeconds(3).ToString("yyyy-MM-ddTHH:mm:ss")
                                            End If

                                            RaiseLoggedEvent("Modification Date Range From: " & modificationDateRangeFrom & " - Modification Date Range Until: " & modificationDateRangeUntilStr, LOG_TYPE.DEBUG)

                                            ' ParseUserSoapResponse is called with True here,
                                            ' unlike every other call in this method, and its
                                            ' outcome is returned immediately.
                                            Dim soapRequestContents = getSoapRequestXmlForSingleVisitor(user.last_name, user.first_name, -1, 0, modificationDateRangeFrom, modificationDateRangeUntilStr)

                                            Dim soapResponse As String = ""
                                            soapResponse = callSoapRequest(soapRequestContents, soapResponse)
                                            ParseUserSoapResponse(soapResponse, lst, conn, trans, sSQLSelect, bSuccess, True)
                                            Return bSuccess
                                        Else
                                            RaiseLoggedEvent("No date time in profile update event, Ignoring event processing", LOG_TYPE.DEBUG)
                                            Return True
                                        End If
                                    Else
                                        ' Name search for a regular user, with 0 as the fourth
                                        ' argument where the by-id lookups pass -1.
                                        Dim soapRequestContents = getSoapRequestXmlForSingleUser(user.last_name, user.first_name, -1, 0)

                                        Dim soapResponse As String = ""
                                        soapResponse = callSoapRequest(soapRequestContents, soapResponse)
                                        ParseUserSoapResponse(soapResponse, lst, conn, trans, sSQLSelect, bSuccess, False)
                                    End If
                                End If

                            Else
                                RaiseLoggedEvent("Event message Format incorrect, Exit parsing..:" & sMsgData, LOG_TYPE.DEBUG)

                            End If

                        End If
                    End If
                End If

            ElseIf sEventParams.Length = 4 AndAlso sEventParams(0) = "Event:HB" Then

                ' Heartbeat event... Always spot on in the aeosws XML transport
                Return True

            ElseIf sEventParams.Length = 7 AndAlso sEventParams(0) = "Event:INIT" Then

                'We could verify one of the inital events and generate a warning if it's non-standard... Methinks that's overkill at the moment.
                ' Not code until we notice custom settings are being used, assume this is standard for now.
                Return True

            ElseIf sEventParams.Length > 0 Then
                ' Messages with 12 or fewer parts that are neither heartbeat nor init, such as a
                ' short GE event, are logged as unknown but still acknowledged with True.
                bSuccess = True
                RaiseLoggedEvent("Unknown Single Event from Nedap:" & sMsgData, LOG_TYPE.DEBUG)
            Else
                bSuccess = True
                RaiseLoggedEvent("Unknown Single Event from Nedap:" & sMsgData, LOG_TYPE.DEBUG)
            End If

        Catch ex As Exception
            ' Any exception, including parse, time zone and XML errors, is logged with its text
            ' and returns False. Objects already added to lst are not removed.
            RaiseLoggedEvent("Error Parsing Single Event from Nedap:" & sMsgData & vbNewLine & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            Return False
        End Try

        ' Reached by branches without an early return, carrying whatever bSuccess was last set to.
        Return bSuccess

    End Function

#End Region

End Class
