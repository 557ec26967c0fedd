' Forwards access activity records to a Genetec system and runs the periodic table and activity
' synchronisation for this data manager. AddActivity builds a readable summary of the activity
' from the database. When RIO is enabled, it also resolves the door and direction, turns the badge
' data into a bit length plus hex string, and posts it through the door's RIODevice, reusing and
' refreshing that device's session cookie. When custom events are enabled, it then builds area,
' cardholder and credential events inside one SDK event transaction and commits them, and that
' outcome can overwrite the RIO result. Each Update method checks GetStatus before running its
' async sync routine synchronously, and a full update also purges old processed rows from
' software_event_queue.
Option Explicit On

Imports System.Data.Common
Imports System.Net
Imports System.Text.RegularExpressions
Imports DataManagerBase
Imports Genetec.Sdk
Imports Genetec.Sdk.Entities.CustomEvents
Imports Genetec.Sdk.Events
Imports Genetec.Sdk.Workflows
Imports RestSharp
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntry

Partial Public Class GenetecDataManager
    Inherits cBaseDataManager

#Region "Parameters"
    'RIO params
    Private m_bRIOEnabled As Boolean
#End Region

#Region "Events"
    ''' <summary>
    ''' Custom event ID raised on the cardholder when entry is granted. A value of -1 disables it,
    ''' and the same convention holds for the other event IDs below.
    ''' </summary>
    Private m_iCardholderEventID As Integer
    ''' <summary>
    ''' Custom event ID raised on the credential when entry is granted, or -1 to skip it.
    ''' </summary>
    Private m_iCredentialEventID As Integer
    ''' <summary>
    ''' Custom event ID used instead of the granted one when entry was denied.
    ''' </summary>
    Private m_iCardholderEventDeniedID As Integer
    Private m_iCredentialEventDeniedID As Integer
    ''' <summary>
    ''' Custom event ID raised on the area looked up from the activity's zone_end_id, or -1 to skip
    ''' it.
    ''' </summary>
    Private m_iAreaEventID As Integer
    ''' <summary>
    ''' These flags are only read here to decide whether UpdateTables purges old processed rows from
    ''' software_event_queue.
    ''' </summary>
    Private m_bCardholderEvents, m_bCredentialEvents, m_bAccessRuleEvents As Boolean
    Private m_bUpdateCardholderOccupancy As Boolean     'Option to update Cardholder occupancy with Activities from XPE
    ''' <summary>
    ''' When True, AddActivity skips the 0x length-prefix path and takes the badge's stored raw
    ''' data, padded to an even number of hex characters.
    ''' </summary>
    Private m_bUseRawData As Boolean         'Option to check the RIO settings
    ''' <summary>
    ''' Gates the whole Genetec custom event transaction in AddActivity, independently of the RIO
    ''' post.
    ''' </summary>
    Private m_SendCustomEvent As Boolean
#End Region

    ''' <summary>
    ''' Reports one activity to Genetec in up to two independent stages, a RIO post and an SDK
    ''' custom event transaction, and returns the result of the last stage that set one. sErr
    ''' carries the reason for any non-success result back to the caller.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
        ' Starts as ERR_BAD_DATA, which is what is returned if neither the RIO post nor the event
        ' commit assigns a result.
        Dim RetVal As modXPEModelDataTypes.ACTIVITY_RESULT = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
        Dim cardholder As Guid = New Guid
        Dim badge As Guid = New Guid
        Dim bEventSent As Boolean = False
        Dim bIsMuster As Boolean = False
        ' Set from the "searched" value in full_text. A True value routes badge activities to the
        ' stored raw badge data path.
        Dim bHasSearchedByHand As Boolean = False

        ' Event Params
        Dim isCommitSuccessful As Boolean
        Dim eventTransaction As EventTransaction
        Dim trans_id As Guid

        Dim rioDevice As RIODevice = Nothing

        'First thing, find the RIO device
        If m_bRIOEnabled = True Then
            ' Every RIO post goes through the device tied to the activity's door, so a missing
            ' mapping rejects the activity before any database lookups.
            rioDevice = GetDeviceFromDoorID(obj.door_id)
            If rioDevice Is Nothing Then
                sErr = "RIO Device not found for Door ID: " & obj.door_id
                Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
            End If
        End If

        ' An empty cookie means no session yet, so authentication happens up front. A failure
        ' returns ERR_RETRY so the activity can be tried again later rather than being dropped.
        If rioDevice IsNot Nothing AndAlso rioDevice.GetCookie = "" Then
            If Not rioDevice.RIOGetAuth(sErr, True) Then
                sErr = "Could Not Authenticate To RIO Server to Send Activity" & sErr
                Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
            End If
        End If



        Dim cardholderName As String = ""

        ' The name given on the activity wins. Otherwise the name is read from the users table,
        ' and the label falls back to Unknown when user_id is -1.
        If Not String.IsNullOrEmpty(obj.user_name) Then
            cardholderName = "Cardholder: " & obj.user_name
        ElseIf obj.user_id <> -1 Then
            cardholderName = "Cardholder: " & g_dbConn.GetFieldFromID(obj.user_id, "users", "first_name", , conn, trans, , , True) & " " & g_dbConn.GetFieldFromID(obj.user_id, "users", "last_name", , conn, trans, , , True)
        Else
            cardholderName = "Cardholder: Unknown"
        End If

        Dim badgeName As String = ""
        If Not String.IsNullOrEmpty(obj.badge_no) Then
            badgeName = "Badge: " & obj.badge_no
        End If

        Dim readerName As String = ""
        If obj.reader_id <> -1 Then
            readerName = "Reader: " & g_dbConn.GetFieldFromID(obj.reader_id, "readers", "name", , conn, trans, , , True)
        End If

        Dim doorLabel As String = ""
        Dim doorName As String = ""
        ' The reader's external_muster_reader_id holds the numeric ID of the physical reader that
        ' a muster handheld is linked to. door_id_field stays -1 when the value is empty or not
        ' numeric.
        Dim door_id_string As String = g_dbConn.GetFieldFromID(obj.reader_id, "readers", "external_muster_reader_id", , conn, trans, , , True)
        Dim door_id_field As Integer = -1
        Dim doorModelName As String = "" 'The reader model name in the access system (XPE Special)

        If door_id_string <> Nothing Then
            Integer.TryParse(door_id_string, door_id_field)
        End If

        ' For a muster activity with a linked reader, the door comes from that reader's name
        ' through getDoorNameFromReader rather than from door_id.
        If TypeOf obj Is MusterActivityData AndAlso door_id_field > 0 Then
            'This is XPE Special. Find the door Model from Reader. This is used for naming conventions like 3EX1
            'There is an external_muster_reader_id field used to identify muster handheld readers. The muster reader has the same 
            'external_id as the physical door reader. Example the 3EX1Muster reader id is 395063401E8362 and 3EX1
            'reader has the same id 395063401E8362
            doorModelName = g_dbConn.GetFieldFromID(door_id_field, "readers", "name", , conn, trans, , , True)
            ' A missing name sets INVALID_ACTIVITY but does not return, so the RIO or event stages
            ' below can still overwrite RetVal.
            If String.IsNullOrEmpty(doorModelName) Then
                sErr = "Door name not found"
                RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
            Else
                'Find the Door from the reader name
                doorName = getDoorNameFromReader(doorModelName)
                doorLabel = "Door: " & doorName
            End If
        ElseIf obj.door_id > 0 Then
            doorName = g_dbConn.GetFieldFromID(obj.door_id, "doors", "name", , conn, trans, , , True)
            If String.IsNullOrEmpty(doorName) Then
                sErr = "Door name not found"
                RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
            Else
                doorLabel = "Door: " & doorName
            End If
        End If

        ' This timestamp string is only used for the RIO post. The SDK events take obj.timestamp
        ' directly.
        Dim sTimestamp As String = obj.timestamp.ToString("yyyy-MM-dd HH:mm:ss.ffff")

        Dim sCustomString As String = ""
        If cardholderName <> "" Then sCustomString = cardholderName
        ' The labels are joined with single spaces and empty parts are skipped, e.g. "Cardholder:
        ' Unknown Badge: 123 Door: Lobby" when there is no reader label.
        If badgeName <> "" Then sCustomString &= IIf(sCustomString = "", "", " ") & badgeName
        If readerName <> "" Then sCustomString &= IIf(sCustomString = "", "", " ") & readerName
        If doorLabel <> "" Then sCustomString &= IIf(sCustomString = "", "", " ") & doorLabel

        Dim entry_exit As String = ""

        ' The direction is read from full_text: "1" maps to R1 (enter), "0" to R2 (exit), and
        ' anything else leaves it empty. An empty direction skips the RIO post unless the muster
        ' lookup below fills it in.
        Dim enter_exit_str As String = ParseURL(obj.full_text, "enter_exit")

        If enter_exit_str = "1" Then
            entry_exit = "R1" 'Genetec Door Enter Event
        ElseIf enter_exit_str = "0" Then
            entry_exit = "R2" 'Genetec Door Exit Event
        End If

        Dim raw_badge_data As String = ""

        If m_bRIOEnabled = True Then

            ' Only badge and muster activities yield raw badge data. Any other activity type
            ' leaves raw_badge_data empty, which also skips the RIO post.
            If TypeOf obj Is BadgeActivityData Then
                'Normal search leads achieved from scanning a credential
                raw_badge_data = ParseURL(obj.full_text, "raw_badge_data")
                Boolean.TryParse(ParseURL(obj.full_text, "searched"), bHasSearchedByHand)
            ElseIf TypeOf obj Is MusterActivityData Then
                'Muster activities in XPE Special are stored in badge_no
                raw_badge_data = NullToString(obj.badge_no, "")
                ' A muster activity has a reader but no door. Here the door and direction come
                ' from whichever door lists the reader as its entry or exit reader.
                If obj.reader_id > 0 AndAlso obj.door_id = 0 Then
                    bIsMuster = True
                    'For Muster we always use reader_id but if the reader_id is actually an XPE Reader Model name like 2EX1, it won't work
                    'so we get the reader_id from the Reader Model Name
                    Dim search_reader_id As Integer
                    If door_id_field > 0 Then
                        'door_id_field is external_muster_reader_id (string) converted to number.
                        'The muster reader is linked to the physical reader, which is linked to the door as entry or exit reader.
                        search_reader_id = door_id_field
                    Else
                        search_reader_id = obj.reader_id
                    End If
                    ' Each returned door carries two 0/1 flags saying whether the reader is its
                    ' entry or its exit reader. Only doors that have an external_id and are not
                    ' deleted are matched.
                    Dim readQuery As String = "SELECT name, case WHEN external_entry_reader_id = " & search_reader_id & " THEN 1 ELSE 0 END As external_entry_reader, case WHEN external_exit_reader_id =" & search_reader_id & " THEN 1 ELSE 0 END As external_exit_reader " & vbCrLf & "            FROM doors where (external_entry_reader_id = " & search_reader_id & " OR external_exit_reader_id = " & search_reader_id & ") AND external_id IS NOT NULL AND deleted_at IS NULL"
                    Dim readerdt As DataTable
                    readerdt = g_dbConn.GetDataTableBySQL(readQuery, conn, trans, sErr)
                    ' A Nothing table means the query itself failed. This is treated as fatal,
                    ' with sErr left as GetDataTableBySQL set it.
                    If readerdt Is Nothing Then
                        Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_FATAL
                    Else
                        If readerdt.Rows.Count > 0 Then
                            ' When several doors match, the last row wins for both doorName and
                            ' entry_exit. For example, a reader that is only the entry reader of
                            ' door A yields A and R1.
                            For Each readerrow As DataRow In readerdt.Rows
                                doorName = NullToString(readerrow("name"), "")
                                'If the reader is the door's entry reader we send an enter event
                                'else if the reader is the door's exit reader we send an exit event
                                If NullToInteger(readerrow("external_entry_reader"), -1) = 1 Then
                                    entry_exit = "R1" 'Genetec Door Enter Event
                                ElseIf NullToInteger(readerrow("external_exit_reader"), -1) = 1 Then
                                    entry_exit = "R2" 'Genetec Door Exit Event
                                Else
                                    sErr &= "Door is missing. Check External Door for Handheld id:" & obj.reader_id
                                End If
                            Next
                        Else
                            ' An unmapped muster reader can never be posted, so it is rejected as
                            ' invalid rather than retried.
                            sErr &= "Muster Reader is not mapped to a Genetec Reader. Check External Muster Reader for Handheld id:" & obj.reader_id
                            Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
                        End If
                    End If
                End If
            End If

            Try
                ' Both badge data and a direction are required. Without either, the RIO stage is
                ' skipped silently and RetVal keeps its earlier value.
                If Not raw_badge_data = "" AndAlso entry_exit <> "" Then
                    Dim carr_len As Long
                    Dim carr_len_dec As Long
                    Dim carrier_len As Object
                    Dim carrier_len_hex As String
                    ' With the 0x prefix, the two hex characters after it give the bit length. The
                    ' hex part is padded or trimmed to the number of characters that length needs,
                    ' rounded up to an even count.
                    If Not m_bUseRawData AndAlso raw_badge_data.ToLower.StartsWith("0x") AndAlso raw_badge_data.Length >= 4 Then
                        'The first byte after 0x holds the length in bits, the rest is the badge data
                        carrier_len = b2d(HexStringToBinStr(raw_badge_data.Substring(2, 2)))
                        carrier_len_hex = raw_badge_data.Substring(4)
                        ' Worked case: if the length byte gives 26 bits, 26 \ 4 = 6 with remainder
                        ' 2, so 7 characters, then 8 to make it even. The data is then left-padded
                        ' with zeros or trimmed from the left to exactly 8 characters.
                        carr_len = carrier_len \ 4
                        If carrier_len Mod 4 > 0 Then
                            carr_len += 1
                        End If
                        If carr_len Mod 2 = 1 Then
                            carr_len += 1
                        End If
                        ' Padding and trimming both work on the leftmost characters, so the
                        ' low-order hex digits on the right are always kept.
                        While carrier_len_hex.Length < carr_len
                            carrier_len_hex = "0" & carrier_len_hex
                        End While
                        While carrier_len_hex.Length > carr_len
                            carrier_len_hex = carrier_len_hex.Substring(1)
                        End While
                    ElseIf m_bUseRawData OrElse bHasSearchedByHand OrElse bIsMuster Then
                        'Use Raw Data is either configured, OR
                        'This is a Muster,OR
                        'The activity is from a searched by hand badge.
                        'This should always be a hex char string.
                        If TypeOf obj Is MusterActivityData Then
                            'Look up the raw badge data of the badge number in the badges table
                            raw_badge_data = g_dbConn.GetFieldFromField(obj.badge_no, "badges", "raw_badge_data", , conn, trans, "badge_no")
                        Else
                            'Look up the raw badge data by the badge ID and use it if it is found
                            Dim sCredFromID As String = g_dbConn.GetFieldFromID(obj.badge_id, "badges", "raw_badge_data", , conn, trans, , , True)
                            If sCredFromID <> "" Then
                                raw_badge_data = sCredFromID
                            End If
                        End If
                        'With a 0x prefix the first byte holds the length in bits and the rest is the badge data.
                        'Otherwise every hex char counts for 4 bits.
                        If raw_badge_data.ToLower.StartsWith("0x") Then
                            carrier_len = b2d(HexStringToBinStr(raw_badge_data.Substring(2, 2)))
                            carrier_len_hex = raw_badge_data.Substring(4)
                        Else
                            Dim carrier_len_hex_record_count As Integer = 0
                            For Each c In raw_badge_data
                                carrier_len_hex_record_count += 4
                            Next
                            carrier_len = carrier_len_hex_record_count
                            carrier_len_hex = raw_badge_data
                        End If

                        'Number of hex chars needed for the bit length

                        carr_len_dec = Math.Ceiling(carrier_len / 4)
                        If carr_len_dec Mod 2 > 0 Then
                            carr_len_dec += 1 ' make the length even
                        End If
                        ' If the computed length is zero, the string is trimmed to empty, and the
                        ' hex check below then rejects it.
                        While carrier_len_hex.Length < carr_len_dec
                            carrier_len_hex = "0" & carrier_len_hex
                        End While
                        While carrier_len_hex.Length > carr_len_dec
                            carrier_len_hex = carrier_len_hex.Substring(1)
                        End While
                    Else
                        ' Scanned data without the 0x prefix and without raw-data handling is sent
                        ' as is, at four bits per character, with no padding.
                        Dim carrier_len_hex_record_count As Integer = 0
                        For Each c In raw_badge_data
                            carrier_len_hex_record_count += 4
                        Next
                        carrier_len = carrier_len_hex_record_count
                        carrier_len_hex = raw_badge_data
                    End If

                    Try
                        'Ensure that raw_badge_data Is only HEX
                        Dim hexPattern As Regex = New Regex("^([0-9a-fA-F]+)$")
                        If Not hexPattern.Match(carrier_len_hex).Success Then
                            sErr = "Badge data is not in Hex format. Cannot post to RIO. Badge Data:" & carrier_len_hex
                            Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
                        End If


                        Dim response As IRestResponse

                        ' sErr is passed by reference here too, so the call can add its own
                        ' message before the response checks below replace it.
                        response = rioDevice.PostRIOActivity(doorName, entry_exit, sTimestamp, carrier_len, carrier_len_hex, obj.entry_granted, sErr)

                        ' Completed only means a response came back. The HTTP status and the body
                        ' then decide the result, and success requires status 200 with a body of
                        ' exactly "OK".
                        If response.ResponseStatus = ResponseStatus.Completed Then
                            If response.StatusCode = HttpStatusCode.OK Then
                                ' Each successful response carries the session cookie, which is
                                ' stored on the device so the next post can skip authentication.
                                Dim cookieval As String = response.Cookies(0).Value
                                rioDevice.SetCookie(cookieval)
                                If response.Content <> "OK" Then
                                    If Not String.IsNullOrEmpty(response.Content) Then
                                        sErr = response.Content
                                    Else
                                        sErr = "RIO Empty Response"
                                    End If
                                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                                Else
                                    RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ADDED_ACTIVITY
                                End If
                            ElseIf response.StatusCode = HttpStatusCode.Found Then
                                'Retry Authentication
                                If rioDevice Is Nothing Then
                                    'Do Nothing
                                ElseIf Not rioDevice.RIOGetAuth(sErr, True) Then
                                    sErr = "Could Not Authenticate To RIO Server to Send Activity"
                                    Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                                End If

                                response = rioDevice.PostRIOActivity(doorName, entry_exit, sTimestamp, carrier_len, carrier_len_hex, obj.entry_granted, sErr)
                                If response.ResponseStatus = ResponseStatus.Completed Then
                                    If response.StatusCode = HttpStatusCode.OK Then
                                        Dim cookieval As String = response.Cookies(0).Value
                                        rioDevice.SetCookie(cookieval)
                                        If response.Content <> "OK" Then
                                            If Not String.IsNullOrEmpty(response.Content) Then
                                                sErr = response.Content
                                            Else
                                                sErr = "RIO Empty Response"
                                            End If
                                            Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                                        Else
                                            RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ADDED_ACTIVITY
                                        End If
                                    Else
                                        ' After re-authentication, any status other than 200 is
                                        ' reported as a server error with ERR_BAD_DATA rather than
                                        ' a retry.
                                        Dim errorStr = "RIO Server Error: " & response.Content
                                        sErr = errorStr
                                        RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                                    End If
                                Else
                                    Dim errorStr = "Couldn't Connect to RIO Server: " & response.ErrorMessage.ToString
                                    sErr = errorStr
                                    RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                                End If
                            ElseIf response.StatusCode = HttpStatusCode.ServiceUnavailable Then ' Service unavailable
                                sErr = "RIO service unavailable."
                                RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                            ElseIf response.Content = "OK" Then
                                sErr = "Badge Does Not exist in Genetec System"
                                Return modXPEModelDataTypes.ACTIVITY_RESULT.INVALID_ACTIVITY
                            Else
                                If Not String.IsNullOrEmpty(response.Content) Then
                                    sErr = response.Content
                                Else
                                    sErr = "RIO Empty Response"
                                End If
                                Return modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                            End If
                        Else
                            ' Connection-level failures such as no response are retried rather
                            ' than rejected.
                            Dim errorStr = "Couldn't Connect to RIO Server: " & response.ErrorMessage.ToString
                            sErr = errorStr
                            RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                        End If
                    Catch ex As TimeoutException
                        RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                        sErr = GetExceptionText(ex, 25)
                    Catch ex As Exception
                        RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                        sErr = GetExceptionText(ex, 25)
                    End Try
                End If
            Catch ex As Exception
                RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                sErr = GetExceptionText(ex, 25)
            End Try
        End If

        ' This stage runs after the RIO stage and does not depend on it. Its commit result
        ' replaces any RetVal the RIO stage set.
        If m_SendCustomEvent Then
            Try
                'get transaction object from SDK
                eventTransaction = _sdk.TransactionManager.CreateEventTransaction()

                ' this GUID can be used to group related events and commit them all together later
                trans_id = Guid.NewGuid()

                ' The area comes from the external_id of the activity's end zone. If that is
                ' empty, no area event is added.
                If m_iAreaEventID <> -1 Then
                    Dim sAreaGUID As String = RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.zone_end_id, "zones", "external_id",,,,, , True))
                    Dim area As Guid = New Guid
                    If Not String.IsNullOrEmpty(sAreaGUID) Then
                        ' A malformed GUID string makes New Guid throw, which the outer Catch
                        ' turns into ERR_BAD_DATA.
                        area = New Guid(sAreaGUID)
                        Dim areaEventInstance As CustomEventInstance = _sdk.ActionManager.BuildEvent(EventType.CustomEvent, area)
                        areaEventInstance.Id = New CustomEventId(m_iAreaEventID)
                        areaEventInstance.Message = sCustomString
                        areaEventInstance.Timestamp = obj.timestamp
                        _sdk.TransactionManager.AddEventToTransaction(eventTransaction, areaEventInstance)
                        bEventSent = True
                    End If
                End If

                ' The granted or denied event ID is picked by obj.entry_granted, and a -1 for the
                ' matching case skips the cardholder event entirely.
                If (obj.entry_granted AndAlso m_iCardholderEventID <> -1) OrElse (Not obj.entry_granted AndAlso m_iCardholderEventDeniedID <> -1) Then
                    Dim sCardholderGUID As String = RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id",,,,, , True))
                    If Not String.IsNullOrEmpty(sCardholderGUID) Then
                        cardholder = New Guid(sCardholderGUID)
                        _sdk.ActionManager.BuildEvent(EventType.CardholderStatusCleared, cardholder)
                        Dim cardholderEventInstance As CustomEventInstance = _sdk.ActionManager.BuildEvent(EventType.CustomEvent, cardholder)
                        If obj.entry_granted AndAlso m_iCardholderEventID <> -1 Then
                            cardholderEventInstance.Id = New CustomEventId(m_iCardholderEventID)
                        ElseIf Not obj.entry_granted AndAlso m_iCardholderEventDeniedID <> -1 Then
                            cardholderEventInstance.Id = New CustomEventId(m_iCardholderEventDeniedID)
                        End If
                        cardholderEventInstance.SourceEntity = cardholder

                        ' set grouping ID and allow overriding of event message
                        cardholderEventInstance.GroupId = trans_id
                        cardholderEventInstance.Message = sCustomString
                        cardholderEventInstance.Timestamp = obj.timestamp

                        ' add event to transaction
                        _sdk.TransactionManager.AddEventToTransaction(eventTransaction, cardholderEventInstance)
                        bEventSent = True
                    End If
                End If


                ' The same granted/denied selection as for the cardholder applies here, keyed on
                ' badge_id's external_id in the badges table.
                If (obj.entry_granted AndAlso m_iCredentialEventID <> -1) OrElse (Not obj.entry_granted AndAlso m_iCredentialEventDeniedID <> -1) Then
                    Dim sCredentialGUID As String = RemoveDMPrefix(g_dbConn.GetFieldFromID(obj.badge_id, "badges", "external_id",,,,, , True))
                    If Not String.IsNullOrEmpty(sCredentialGUID) Then
                        badge = New Guid(sCredentialGUID)
                        Dim credentialEventInstance As CustomEventInstance = _sdk.ActionManager.BuildEvent(EventType.CustomEvent, badge)
                        If obj.entry_granted AndAlso m_iCredentialEventID <> -1 Then
                            credentialEventInstance.Id = New CustomEventId(m_iCredentialEventID)
                        ElseIf Not obj.entry_granted AndAlso m_iCredentialEventDeniedID <> -1 Then
                            credentialEventInstance.Id = New CustomEventId(m_iCredentialEventDeniedID)
                        End If
                        Dim EventSources = credentialEventInstance.SourceEntityTypes
                        credentialEventInstance.SourceEntity = badge

                        ' set grouping ID and allow overriding of event message
                        credentialEventInstance.GroupId = trans_id
                        credentialEventInstance.Message = sCustomString
                        credentialEventInstance.Timestamp = obj.timestamp
                        credentialEventInstance.OfflinePeriod = OfflinePeriodType.Never

                        ' add event to transaction
                        _sdk.TransactionManager.AddEventToTransaction(eventTransaction, credentialEventInstance)
                        bEventSent = True
                    End If
                End If


                ' The commit only happens when at least one event was added. Otherwise sErr is set
                ' but RetVal keeps whatever the earlier stages produced.
                If bEventSent Then
                    Try
                        'commit transaction
                        isCommitSuccessful = _sdk.TransactionManager.CommitEventTransaction(eventTransaction)

                        If isCommitSuccessful Then
                            RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ADDED_ACTIVITY
                        Else
                            sErr = "Event transaction commit failed"
                            RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                        End If
                    Catch ex As SdkException
                        RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_RETRY
                        sErr = GetExceptionText(ex, 25)
                    End Try
                Else
                    sErr = "Event details not set so unable to commit transaction"
                End If

            Catch ex As Exception
                RetVal = modXPEModelDataTypes.ACTIVITY_RESULT.ERR_BAD_DATA
                sErr = GetExceptionText(ex, 25)
            End Try
        End If


        Return RetVal
    End Function
#Region "Update Methods"
    ''' <summary>
    ''' Refreshes occupancy from the access system only when activities come from the data manager
    ''' or cardholder occupancy updates are enabled. Otherwise it reports success without doing
    ''' anything.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean
        Dim bRet As Boolean
        Dim sErr As String = ""

        RaiseLoggedEvent("Activity Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        ' Each update entry point checks the connection first and returns False without touching
        ' any data if GetStatus fails.
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Error connecting in UpdateActivities: " & sErr, Logging.LOG_TYPE.ERROR)
            Return False
        End If

        bRet = True
        If m_bActivitiesFromDM Or m_bUpdateCardholderOccupancy Then
            bRet = UpdateOccupancy(sender)
        End If

        If bRet Then
            RaiseLoggedEvent("Activity Update Finish Success:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("Activity Update Finish Failure:  " & Now.ToLongTimeString & ":" & sErr, Logging.LOG_TYPE.INFORMATION)
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Runs the partial table sync to completion on the calling thread. It returns its Boolean
    ''' result and logs success or failure around it.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
        Dim bReturn As Boolean
        Dim sErr As String = ""
        RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)

        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Error connecting in UpdatePartialTables: " & sErr, Logging.LOG_TYPE.ERROR)
            Return False
        End If

        ' GetAwaiter().GetResult() blocks until the async update finishes and rethrows its
        ' exception directly rather than wrapped in an AggregateException.
        bReturn = RunPartialUpdateAsync(False).GetAwaiter().GetResult()

        If bReturn Then
            RaiseLoggedEvent("Partial Table Update Finish Success: " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("Partial Table Update Finish Failure: " & Now.ToLongTimeString & vbCrLf & sErr, Logging.LOG_TYPE.INFORMATION)
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the full table sync on the calling thread, then purges old processed software events
    ''' when any feature that queues them is enabled.
    ''' </summary>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        Dim bReturn As Boolean
        Dim sErr As String = ""
        RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        If Not GetStatus(sErr) Then
            RaiseLoggedEvent("Error connecting in UpdateTables: " & sErr, Logging.LOG_TYPE.ERROR)
            Return False
        End If

        bReturn = UpdateTablesAsync().GetAwaiter().GetResult()

        'Purge old processed software events
        If m_bCardholderEvents OrElse m_bCredentialEvents OrElse m_bAccessRuleEvents OrElse m_bUpdateCardholderOccupancy OrElse m_bActivitiesFromDM Then
            Dim iOldRecords As Integer
            Dim sSQL As String

            ' The cutoff is now minus m_iDaysBetweenSoftwareEventCleanup days, e.g. 30 days back
            ' when that setting is 30. The count filters on created_at while the delete filters on
            ' updated_at, so the logged count and the number removed can differ.
            iOldRecords = g_dbConn.ExecuteScalarQuery("SELECT COUNT(id) FROM software_event_queue WHERE processed <> 0 AND created_at < '" & Format(DateTime.Now.AddDays(-m_iDaysBetweenSoftwareEventCleanup), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'")
            If iOldRecords > 0 Then
                sSQL = "DELETE FROM software_event_queue WHERE processed <> 0 AND updated_at < '" & Format(DateTime.Now.AddDays(-m_iDaysBetweenSoftwareEventCleanup), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "'"
                Dim iRet = g_dbConn.ExecuteNonQuery(sSQL, sErr)
                ' ExecuteNonQuery reports the number of deleted rows, and a negative value is
                ' logged as a failed purge along with the earlier count.
                If iRet > -1 Then
                    RaiseLoggedEvent("Removed " & iRet & " old software Events", Logging.LOG_TYPE.DEBUG)
                Else
                    RaiseLoggedEvent("Failed to remove old software events. There are " & iOldRecords & " events that are passed the due date to remove.  Error: " & sErr, Logging.LOG_TYPE.ERROR)
                End If
            End If
        End If

        If bReturn Then
            RaiseLoggedEvent("Full Table Update Finish Success:  " & Now.ToLongTimeString, Logging.LOG_TYPE.INFORMATION)
        Else
            RaiseLoggedEvent("Full Table Update Finish Failure: " & Now.ToLongTimeString & vbCrLf & sErr, Logging.LOG_TYPE.INFORMATION)
        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Delegates to UpdateSingleTableAsync and blocks until it finishes. The sErr and
    ''' oPreviousSyncData arguments are not read or set here.
    ''' </summary>
    Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
        Return UpdateSingleTableAsync(listName, bPartial).GetAwaiter().GetResult()
    End Function
#End Region
End Class
