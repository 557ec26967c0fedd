' Handles one activity record sent by a handheld reader as a URL query string, and writes the
' matching rows to the database inside the caller's connection and transaction. The handler first
' decodes the query and, for every request except all_lists, resolves the user, badge, company,
' guest status, UTC timestamp and travel zones. It then dispatches on the request text to the save
' routine for login, logout, message, alert, event, access, verify, muster, user, reader,
' credential, panic or location records. Results flow back through the ByRef counters and lists,
' so the caller can acknowledge the reader and broadcast new activities, users, reader locations
' and finished musters.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.ServiceModel
Imports System.Text
Imports System.Web
Imports XPressEntry
#If TargetFrameworkVersion <= 3.5 Then
Imports System.Web.HttpUtility
#End If
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.modGeneral
Imports Certes.Acme
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities.Logging

Partial Public Class cXPEServiceHost
    ''' <summary>
    ''' Returns True when the reader should be acknowledged. iValidEventsCount is incremented and
    ''' lstActivities grows only on a non-duplicate success. lstCreatedUsers, lstReaderLocations and
    ''' iFinishedMusterID are filled only by the branches that create users, report locations or
    ''' finish a muster. Every query runs on conn and trans, so the caller decides whether the work
    ''' is committed.
    ''' </summary>
    Public Function HandleHandheldActivityRecord(ByVal sline1 As String, ByRef iValidEventsCount As Integer, ByVal sClientEndpoint As String, ByRef lstActivities As List(Of ActivityData), ByRef lstServerLogs As List(Of LogEntry), ByRef lstReaderLocations As List(Of ReaderLocationData), conn As DbConnection, trans As DbTransaction, ByRef lstCreatedUsers As List(Of BaseData), ByRef iFinishedMusterID As Integer) As Boolean
        'return true to send ack, false for errors.

        Dim nvc = HttpUtility.ParseQueryString(sline1.Replace(" ", "%20").Replace("+", "%2b"))

        ' Starts as True, so a request that matches no branch (for example all_lists) is
        ' acknowledged and counted as valid without saving anything.
        Dim bRet As Boolean = True

        Dim sbText As New Text.StringBuilder
        Dim sMsg As String = "" 'holds text for logging purposes
        ' Set only when the last database error text contains "Duplicate". Such a record is
        ' acknowledged but is neither counted nor forwarded.
        Dim bDuplicate As Boolean = False
        Dim sLastErr As String = ""

        ' Filled by the save routines that produce an activity object. If it is still Nothing at
        ' the end, nothing is added to lstActivities.
        Dim activity As ActivityData = Nothing

        Dim sRequest As String = ""

        Dim sUserFirstName As String = ParseHttpObject(nvc, "first_name")
        Dim sUserLastName As String = ParseHttpObject(nvc, "last_name")
        Dim sBadgeNo As String = ParseHttpObject(nvc, "badge_no")
        Dim sUserName As String = ParseHttpObject(nvc, "user_name")

        ' Names and badge number are trimmed so that the badge lookups below compare the same text
        ' the database holds. The user name is taken as sent and is usually replaced by the
        ' database value.
        sUserFirstName = sUserFirstName.Trim
        sUserLastName = sUserLastName.Trim
        sBadgeNo = sBadgeNo.Trim

        Dim sCompanyName As String = ""

        Dim bIsExiting As Boolean = False
        ' -1 means "no badge resolved yet". Later branches test both -1 and <= 0 against it.
        Dim iBadgeID As Integer = -1
        Dim bUseBadgeNoAsUserID As Boolean = False
        Dim sUseBadgeNoAsUserID As String = ParseHttpObject(nvc, "use_badge_no_instead_of_user_id")
        Dim sAlternateBadgeNo As String = ParseHttpObject(nvc, "alternate_badge_no")
        Dim sEmployeeNo = ParseHttpObject(nvc, "employee_no")
        Dim sVisitUserFirstName As String = ParseHttpObject(nvc, "visit_first_name")
        Dim sVisitUserLastName As String = ParseHttpObject(nvc, "visit_last_name")
        Dim sVisitUserID As String = ParseHttpObject(nvc, "visit_user_id")
        ' Filled only for guest visits. A value <= 0 tells CreateOrUpdateGuestUser to create a new
        ' visitor rather than update one.
        Dim iVisitUserID As Integer = -1
        Dim bIsGuestUser As Boolean = False

        ' Left at the default Date when no timestamp is sent, and that default is what the entry
        ' and location saves receive in that case.
        Dim dtActivityTime As Date
        Dim sActivityTime = ""
        Dim sLogDescription = ""
        Dim iUserID As Integer = -1
        Dim iReaderID As Integer = -1
        Dim iDoorID As Integer = -1
        ' Text form of the activity time in UTC, as "yyyy-MM-dd HH:mm:ss". It stays empty when the
        ' request has no timestamp, and the login, message, alert, event, verify, muster and
        ' item-status code uses this string rather than the Date.
        Dim sActivityTimeUtc As String = ""

        ' Zone the holder travels from and zone they travel to. They come from the door's two
        ' zones when a door is given, or from explicit zone_start and zone_end parameters
        ' otherwise.
        Dim iDoorZoneStartID As Integer = -1
        Dim iDoorZoneEndID As Integer = -1


        ' A request without a "request" parameter whose raw line starts with "/all_lists" is
        ' treated as all_lists. Every other value is lowercased so that the branch tests below
        ' match regardless of case.
        sRequest = ParseHttpObject(nvc, "request")
        If String.IsNullOrEmpty(sRequest) And sline1.StartsWith("/all_lists") Then
            sRequest = "all_lists"
        Else
            sRequest = sRequest.ToLower
        End If
        ' Each numeric id falls back to -1 when missing or unparsable, because Integer.TryParse
        ' would otherwise leave 0. The branches below treat -1 as "not supplied".
        If Integer.TryParse(ParseHttpObject(nvc, "user_id"), iUserID) = False Then
            iUserID = -1
        End If
        If Integer.TryParse(ParseHttpObject(nvc, "door_id"), iDoorID) = False Then
            iDoorID = -1
        End If
        If Integer.TryParse(ParseHttpObject(nvc, "reader_id"), iReaderID) = False Then
            iReaderID = -1
        End If
        ' all_lists carries no activity, so user, badge, time and zone resolution is skipped
        ' entirely for it.
        If sRequest <> "all_lists" Then
            Dim lstQueryParams As New List(Of DbParameter)
            lstQueryParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID))
            lstQueryParams.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo))
            ' Confirms that the scanned badge number belongs to the claimed user, and reads the
            ' database's full name, badge id and company for that pair. A badge that is
            ' soft-deleted does not match.
            Dim dtCompanyBadge = GetDataTableBySQL("select TOP 1 companies.name as company, " & GetSQLForFullName() & " as user_name, badges.id as badge_id 
                                        from users 
                                            LEFT join companies on companies.id=users.company_id 
                                            LEFT JOIN badges on badges.user_id=users.id 
                                            where badges.badge_no=@badge_no AND users.id=@user_id AND badges.deleted_at IS NULL ", lstQueryParams, conn, trans, "")
            ' A query failure, as opposed to an empty result, aborts the record with False before
            ' any branch runs. No error text is logged in that case.
            If dtCompanyBadge Is Nothing Then
                Return False
            End If
            ' With no matching row, the name sent by the reader is kept and iBadgeID stays -1,
            ' which lets the ElseIf below try another lookup.
            If dtCompanyBadge.Rows.Count > 0 Then
                sUserName = NullToString(dtCompanyBadge.Rows(0)("user_name"), "")
                iBadgeID = NullToInteger(dtCompanyBadge.Rows(0)("badge_id"), -1)
                sCompanyName = NullToString(dtCompanyBadge.Rows(0)("company"), "")
            End If


            ' enter_exit = "1" marks an exit. This flag later chooses "checked_in" over
            ' "checked_out" for items.
            If sline1.Contains("enter_exit") Then
                If ParseHttpObject(nvc, "enter_exit").Equals("1") Then
                    bIsExiting = True
                End If
            End If
            If sUseBadgeNoAsUserID = "1" Then bUseBadgeNoAsUserID = True

            sActivityTime = ParseHttpObject(nvc, "timestamp")

            sLogDescription = ParseHttpObject(nvc, "message_content")

            ' When the reader sent no user id, or asked for the badge number to be used in place
            ' of it, the user is found from the badge. This only happens if the
            ' FillInBadBadgeScans setting is on. The first live badge of a live user wins because
            ' of the ORDER BY id ASC.
            If (iUserID = -1 Or bUseBadgeNoAsUserID = True) AndAlso Not sBadgeNo = "" AndAlso g_Settings.FillInBadBadgeScans = True Then
                Dim cmdFindNamefromBadge = NewDbCommand("SELECT b.* FROM badges b
                                                        INNER JOIN users u ON u.id = b.user_id
                                                        where b.deleted_at IS NULL and b.badge_no=@badge_no 
                                                        AND u.deleted_at IS NULL 
                                                        ORDER BY id ASC LIMIT 1", conn, trans)
                ' The parameter is added without a value and set afterwards, so the same command
                ' can be rerun with the alternate badge number below.
                cmdFindNamefromBadge.Parameters.Add(NewDbParameter("badge_no", DbType.String))
                cmdFindNamefromBadge.Parameters(0).Value = sBadgeNo
                Dim dtUserData = GetDataRowsByCommand(cmdFindNamefromBadge, "", conn, "")
                If dtUserData IsNot Nothing AndAlso dtUserData.Count > 0 Then
                    iUserID = NullToInteger(dtUserData(0)("user_id"), -1)
                    iBadgeID = NullToInteger(dtUserData(0)("id"), -1)

                End If

                ' Runs only if the primary badge number found no user. Only the parameter value is
                ' swapped before the command is executed again.
                If iUserID = -1 AndAlso Not sAlternateBadgeNo = "" Then
                    'we found no matches. Lets try the alternate badge no (in apple case the virtual ID) 
                    cmdFindNamefromBadge.Parameters(0).Value = sAlternateBadgeNo
                    dtUserData = GetDataRowsByCommand(cmdFindNamefromBadge, "", conn, "")
                    If dtUserData IsNot Nothing AndAlso dtUserData.Count > 0 Then
                        iUserID = NullToInteger(dtUserData(0)("user_id"), -1)
                        iBadgeID = NullToInteger(dtUserData(0)("id"), -1)
                    End If
                End If
            ElseIf iBadgeID <= 0 Then
                If iUserID > 0 AndAlso Not String.IsNullOrWhiteSpace(sBadgeNo) Then
                    Dim sSQL = "SELECT id FROM badges WHERE badge_no = @badge_no AND user_id=@user_id AND deleted_at IS NULL LIMIT 1"
                    Dim params = New List(Of DbParameter)
                    params.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo))
                    params.Add(NewDbParameter("user_id", DbType.Int32, iUserID))
                    Dim dt As DataTable = GetDataTableBySQL(sSQL, params, conn, trans, sLastErr)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        iBadgeID = NullToInteger(dt.Rows(0)("id"), -1)
                    Else
                        iBadgeID = -1
                    End If
                Else
                    iBadgeID = GetIDFromField(sBadgeNo, "badges", "badge_no", -1, False, conn, trans)
                End If
                'I don't know if we need to find a user here because he me not not belong to this company(in case of temporary users)
                'but we already have its id here.
            End If
            ' A visit is recognised either by a visitor first and last name pair or by a visitor
            ' user id alone. With only an id, the display name becomes ", " because both name
            ' parts are empty.
            If (Not String.IsNullOrEmpty(sVisitUserFirstName) AndAlso Not String.IsNullOrEmpty(sVisitUserLastName)) OrElse (Not String.IsNullOrEmpty(sVisitUserID)) Then
                If Integer.TryParse(sVisitUserID, iVisitUserID) = False Then
                    iVisitUserID = -1
                End If
                sUserName = sVisitUserLastName & ", " & sVisitUserFirstName
                bIsGuestUser = True
            End If
            If sActivityTime <> "" Then
                ' The timestamp is parsed using the server's culture and treated as local time
                ' before conversion. An unparsable value leaves Date.MinValue, which is then
                ' converted and formatted in the same way.
                DateTime.TryParse(sActivityTime, dtActivityTime)
                dtActivityTime = dtActivityTime.ToUniversalTime
                sActivityTimeUtc = Format(dtActivityTime, "yyyy-MM-dd HH:mm:ss")
            End If

            ' With a door, the direction decides the order of its zones. enter_exit = "0" travels
            ' from zone_2 to zone_1, while any other value, including a missing one, travels from
            ' zone_1 to zone_2. If the door row is not found, both zones stay -1.
            If iDoorID > 0 Then
                Dim sEnterExit = ParseHttpObject(nvc, "enter_exit")

                Dim slcDoorRow = GetDataRowFromTable(iDoorID, "doors", "", "", conn, trans)
                If slcDoorRow IsNot Nothing Then
                    If sEnterExit = "0" Then
                        iDoorZoneStartID = NullToInteger(slcDoorRow("zone_2_id"), -1)
                        iDoorZoneEndID = NullToInteger(slcDoorRow("zone_1_id"), -1)
                    Else
                        iDoorZoneStartID = NullToInteger(slcDoorRow("zone_1_id"), -1)
                        iDoorZoneEndID = NullToInteger(slcDoorRow("zone_2_id"), -1)
                    End If
                End If


            Else
                ' Without a door, the reader may supply the zones directly. Missing values become
                ' -1.
                If Integer.TryParse(ParseHttpObject(nvc, "zone_start"), iDoorZoneStartID) = False Then
                    iDoorZoneStartID = -1
                End If
                If Integer.TryParse(ParseHttpObject(nvc, "zone_end"), iDoorZoneEndID) = False Then
                    iDoorZoneEndID = -1
                End If
            End If

        End If
        ' Branches are chosen by substring, tested in this order, and the first match wins. A
        ' request containing both "event" and "access" is therefore handled as an event. Only
        ' muster and finish_muster need an exact match.
        If InStr(sRequest.ToLower, "login", CompareMethod.Text) > 0 Then
            sbText.Append("success : " & Now.ToLongTimeString)
            ' The login is recorded first. The optional guard entry activity below is attempted
            ' only when that save succeeded, and its result replaces bRet.
            bRet = SaveLoginActivity(iUserID, iReaderID, iDoorID, sActivityTimeUtc, conn, trans, sLastErr)
            If bRet Then
                sMsg = "LOGIN : Employee: " & sUserName & "; Door: " & iDoorID & "; Reader: " & iReaderID
                Dim bLogActivityOnGuard = False
                Dim sLogActivityOnGuard = ParseHttpObject(nvc, "activity_on_guard_log_in_out")
                If Not String.IsNullOrEmpty(sLogActivityOnGuard) Then
                    ' Boolean.Parse accepts "True" or "False" in any letter case.
                    bLogActivityOnGuard = Boolean.Parse(sLogActivityOnGuard)
                End If
                If bLogActivityOnGuard Then
                    Dim iEntryActivityID = -1
                    ' A guard logging in is recorded as an allowed entry with occupancy 1,
                    ' travelling from the start zone to the end zone resolved above.
                    bRet = SaveEntryActivity(iUserID, sUserName, iBadgeID, sBadgeNo, True, iReaderID, iDoorID, dtActivityTime, iDoorZoneStartID, iDoorZoneEndID, activity, "ALLOW", -1, 1, "", sCompanyName, conn, trans, sLastErr, sLine1, iEntryActivityID)
                    If bRet Then
                        sMsg &= "; Entry Activity Saved"
                    Else
                        sMsg &= "; Failed to Save Entry Activity"
                    End If
                End If
            Else
                sMsg = sLastErr & " Content: " & sRequest
            End If
        ElseIf InStr(sRequest.ToLower, "logout", CompareMethod.Text) > 0 Then
            ' Mirrors the login path, with the same optional guard activity flag.
            bRet = SaveLogoutActivity(iUserID, iReaderID, iDoorID, sActivityTimeUtc, conn, trans, sLastErr)
            If bRet Then
                sMsg = "LOGOUT: Employee: " & sUserName & "; Reader: " & iReaderID
                Dim bLogActivityOnGuard = False
                Dim sLogActivityOnGuard = ParseHttpObject(nvc, "activity_on_guard_log_in_out")
                If Not String.IsNullOrEmpty(sLogActivityOnGuard) Then
                    bLogActivityOnGuard = Boolean.Parse(sLogActivityOnGuard)
                End If
                If bLogActivityOnGuard Then
                    Dim iActivityID = -1
                    ' The start and end zones are passed swapped compared with login, so the
                    ' guard's exit activity runs in the opposite direction through the same door.
                    bRet = SaveEntryActivity(iUserID, sUserName, iBadgeID, sBadgeNo, True, iReaderID, iDoorID, dtActivityTime, iDoorZoneEndID, iDoorZoneStartID, activity, "ALLOW", -1, 1, "", sCompanyName, conn, trans, sLastErr, sLine1, iActivityID)
                    If bRet Then
                        sMsg &= "; Exit Activity Saved"
                    Else
                        sMsg &= "; Failed to Save Exit Activity"
                    End If
                End If
            Else
                sMsg = "Invalid Data! Logout Not Saved. Content: " & sRequest
            End If
        ElseIf InStr(sRequest.ToLower, "message", CompareMethod.Text) > 0 Then
            ' message_type defaults to 0 when missing or not numeric. The text saved is the
            ' message_content parameter.
            Dim iMessageType As Integer = 0
            If Integer.TryParse(ParseHttpObject(nvc, "message_type"), iMessageType) = False Then
                iMessageType = 0
            End If
            bRet = SaveMessageActivity(iMessageType, sLogDescription, iUserID, iReaderID, iDoorID, sActivityTimeUtc, conn, trans, sLastErr)
            If Not bRet Then
                sMsg = "Invalid Data! Message Not Saved. Content: " & sLine1
            End If
        ElseIf InStr(sRequest.ToLower, "rfid_alert", CompareMethod.Text) > 0 Then
            ' The alert text is message_content. The user is not recorded for this kind of alert.
            bRet = SaveAlertActivity(sLogDescription, iReaderID, iDoorID, sActivityTimeUtc, conn, trans, sLastErr)
            If bRet Then
                sMsg = "ALERT: " & sLogDescription
            Else
                sMsg = "Invalid Data! Alert Not Saved. Content: " & sRequest
            End If
        ElseIf InStr(sRequest.ToLower, "event", CompareMethod.Text) > 0 Then
            Dim bAccess As Boolean = True
            ' An event counts as granted for exactly "ALLOW" or for any description starting with
            ' "WARN". Everything else, including an empty description, is a denial.
            If sLogDescription = "ALLOW" Then
                bAccess = True
            ElseIf sLogDescription.StartsWith("WARN") Then
                bAccess = True
            Else
                bAccess = False
            End If
            Dim sZoneID = ParseHttpObject(nvc, "zone_id")
            Dim iZoneID As Integer = -1
            ' A missing zone_id keeps -1. A non-numeric one is reset to -1 because TryParse would
            ' leave 0.
            If Not String.IsNullOrEmpty(sZoneID) AndAlso Integer.TryParse(sZoneID, iZoneID) = False Then
                iZoneID = -1
            End If
            Dim sZoneName = ""
            If iZoneID <> -1 Then
                ' The zone name is only needed for the log message, so it is looked up only when a
                ' zone id was given.
                sZoneName = GetFieldFromID(iZoneID, "zones", "name", "", conn, trans)
            End If
            Dim iActivityID = -1
            Dim sEventID = ParseHttpObject(nvc, "event_id")
            Dim iEventID As Integer = -1

            ' Parsed with the same rules as zone_id: missing or non-numeric values give -1.
            If Not String.IsNullOrEmpty(sEventID) AndAlso Integer.TryParse(sEventID, iEventID) = False Then
                iEventID = -1
            End If
            bRet = SaveEventActivity(iEventID, iUserID, sUserName, iBadgeID, sBadgeNo, bAccess,
                                      iReaderID, iZoneID, sActivityTimeUtc, sLogDescription, conn, trans, sLastErr, sLine1, iActivityID)
            If bRet Then
                ' The reader name is fetched only for this success message.
                sMsg = "EVENT SCAN: Employee: " & sUserName & ", BadgeNo: " & sBadgeNo & "; Zone: " & sZoneName & "; Reader: " & GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
            Else
                sMsg = "EVENT Not Saved: , BadgeNo: " & sBadgeNo & sLastErr & ": Content: " & sRequest
            End If
        ElseIf InStr(sRequest.ToLower, "access", CompareMethod.Text) > 0 Then
            Dim sReaderGPS = ParseHttpObject(nvc, "reader_gps")
            Dim sReaderGPSNotes = ParseHttpObject(nvc, "reader_gps_notes")
            Dim bAccessGranted As Boolean = True
            ' An access record counts as granted for "ALLOW" or for a description starting with
            ' "WARN=". Any other description is a denial.
            If sLogDescription = "ALLOW" Then
                bAccessGranted = True
            ElseIf sLogDescription.StartsWith("WARN=") Then

                ParseURL("&" & sLogDescription, "WARN")
                bAccessGranted = True
            Else
                bAccessGranted = False
            End If
            Dim iOccupancy As Integer = 1
            Dim sDestination As String = ParseHttpObject(nvc, "destination")
            Dim sVisitCompanyName As String = ParseHttpObject(nvc, "visit_company_name")
            Dim sVisitCompanyID As String = ParseHttpObject(nvc, "visit_company_id")
            Dim sVisitIDNumber As String = ParseHttpObject(nvc, "visit_id_number")
            Dim sHostID As String = ParseHttpObject(nvc, "host_id")

            Dim sVehicleID As String = ParseHttpObject(nvc, "vehicle_id")
            Dim iVehicleID As Integer = -1
            If Integer.TryParse(sVehicleID, iVehicleID) = False Then
                iVehicleID = -1
            End If
            Dim sStartDate As String = ParseHttpObject(nvc, "start_date")
            Dim sExpiry As String = ParseHttpObject(nvc, "end_date")
            ' end_date is preferred. If it is empty, visit_id_expiry is read, and an empty result
            ' becomes Nothing so that the user save receives no expiry at all.
            If String.IsNullOrEmpty(sExpiry) Then sExpiry = ParseHttpObject(nvc, "visit_id_expiry") 'we'll support this legacy parameter too, until we deprecate it.
            If String.IsNullOrEmpty(sExpiry) Then
                sExpiry = Nothing
            End If


            Dim sNDAAccepted As String = ParseHttpObject(nvc, "nda")
            Dim sVisitBadgeNo As String = ParseHttpObject(nvc, "visit_badge_no")
            Dim sVisitGroupID As String = ParseHttpObject(nvc, "visit_group_id")
            Dim sVisitPicBase64 As String = ParseHttpObject(nvc, "sB64Pic")
            Dim sAddress1 As String = ParseHttpObject(nvc, "address1")
            Dim sAddress2 As String = ParseHttpObject(nvc, "address2")
            Dim sCity As String = ParseHttpObject(nvc, "city")
            Dim sState As String = ParseHttpObject(nvc, "state")
            Dim sZip As String = ParseHttpObject(nvc, "zip")
            Dim sItemCheckedIn As String = ParseHttpObject(nvc, "itemChecked")
            Dim bIsNDAAccepted As Boolean = False
            ' An absent or unparsable nda value leaves the agreement as not accepted.
            If Not String.IsNullOrEmpty(sNDAAccepted) Then Boolean.TryParse(sNDAAccepted, bIsNDAAccepted)

            ' Occupancy defaults to 1, and zero or negative values are raised to 1. For example,
            ' "0" becomes 1 and "3" stays 3.
            If Int32.TryParse(ParseHttpObject(nvc, "occupancy"), iOccupancy) = False Then
                iOccupancy = 1
            End If
            If iOccupancy <= 0 Then iOccupancy = 1
            ' Guest check-in. The visitor's company is found or created, the visitor user is
            ' created or updated under the reader's visitor profile, and the scanned badge and the
            ' scanned user's groups are then moved to the visitor.
            If bIsGuestUser Then
                ' Keeps the id resolved from the scan before it is replaced by the visitor's id.
                ' Its group memberships are copied below.
                Dim iVisitOriginalUserID = iUserID
                Dim iVisitCompanyID = CreateOrLookupTableRercordFromIDAndName(sVisitCompanyID, sVisitCompanyName,
                                                                              "companies", "name", False, conn, trans, sLastErr)
                Dim iVisitHostID As Integer = -1
                If Integer.TryParse(sHostID, iVisitHostID) = False Then
                    iVisitHostID = -1
                End If
                Dim iCheckInID As Integer = -1
                ' When only a company id was sent, its name is read back so that the entry
                ' activity can still carry a company name.
                If String.IsNullOrEmpty(sVisitCompanyName) AndAlso iVisitCompanyID > 0 Then
                    sVisitCompanyName = GetFieldFromID(iVisitCompanyID, "companies", "name", "", conn, trans)
                End If
                If Not String.IsNullOrEmpty(sVisitCompanyName) Then
                    sCompanyName = sVisitCompanyName 'we do this because the authentication method returns the company name for the host not the vsiotor. 
                    'However we have that company name so we can substitute the host company with the visitor company here.
                End If
                Dim iDefaultProfileID = GetReaderSetting(iReaderID, "visitor_profile_id", conn, trans)

                ' The first argument is True for a new visitor (no positive visitor id). After a
                ' successful save, iVisitUserID is taken as the visitor's user id, and iCheckInID
                ' is used as the badge id when no badge was scanned.
                bRet = CreateOrUpdateGuestUser(iVisitUserID <= 0, iVisitUserID, sVisitUserFirstName,
                                               sVisitUserLastName, "", iDefaultProfileID, sVisitGroupID, iVisitCompanyID, sVisitBadgeNo, "", sVisitIDNumber, sVisitPicBase64, "", sLastErr,
                                               "", "", "", "", sAddress1, sAddress2, sCity, sState, sZip, "", "", "", "", "", "", "", "", "", "",
                                               True, iVisitHostID, Nothing, sExpiry, bIsNDAAccepted, conn, trans, iCheckInID, iCheckInID)
                If bRet Then
                    iUserID = iVisitUserID
                    If Not iBadgeID = -1 Then
                        ' The scanned badge is reassigned to the visitor. The scanned user's group
                        ' memberships are then copied to the visitor.
                        ExecuteNonQuery("UPDATE badges set updated_at=NOW(), user_id=" & iUserID & " WHERE id =" & iBadgeID, sLastErr, conn, trans)
                        'Update the user groups as well for the previous visitor
                        Dim dtGroupID = GetDataRowsBySQL("SELECT * FROM groups_users where user_id=" & iVisitOriginalUserID & " AND deleted_at IS NULL", conn, trans, sLastErr)
                        If dtGroupID IsNot Nothing AndAlso dtGroupID.Count > 0 Then
                            Dim bError As Boolean = True
                            For Each drOldGroupUser As DataRow In dtGroupID
                                Dim igroup_id = NullToInteger(drOldGroupUser("group_id"), -1)
                                If Not igroup_id = -1 Then
                                    ' A soft-deleted membership for the visitor is revived when
                                    ' one exists. Only when no row is updated is a new membership
                                    ' inserted. bError ends False if any such insert affects no
                                    ' rows, and that triggers the log entry below.
                                    If ExecuteNonQuery("UPDATE groups_users SET deleted_at=NULL, updated_at=NOW() WHERE user_id=" & iUserID & " AND group_id=" & igroup_id, sLastErr, conn, trans) <= 0 Then
                                        If ExecuteNonQuery("INSERT INTO groups_users (created_at, updated_at, user_id, group_id) VALUES(NOW(),NOW()," & iUserID & "," & igroup_id & ")", sLastErr, conn, trans) <= 0 Then bError = False
                                    End If
                                End If
                            Next
                            If bError = False Then AddToAppSpecificDatabaseLog("Error Adding User groups for user '" & sUserName & "'. Badge no:" & sBadgeNo)
                        End If
                    End If
                    ' A visitor who arrived without a scanned badge is recorded under the visitor
                    ' badge number and the id returned as iCheckInID.
                    If sBadgeNo = "" Then
                        sBadgeNo = sVisitBadgeNo
                        iBadgeID = iCheckInID
                    End If
                    If iVisitUserID > 0 Then
                        ' The saved visitor is read back and handed to the caller through
                        ' lstCreatedUsers.
                        Dim NU As UserData = GetDataObjectInternal(ApplicationDataTypes.user, iVisitUserID, sLastErr, conn, trans)
                        If NU IsNot Nothing Then
                            lstCreatedUsers.Add(CType(NU, BaseData))
                        End If
                    End If
                End If
            End If
            Dim iFormDataResponseID As Integer = -1
            Dim sActivityFormDataFieldResponses As String = ParseHttpObject(nvc, "activity_form_data")
            ' The form answers are removed from the stored raw line by matching the parsed value
            ' text. They are saved as separate field responses below instead.
            sLine1 = sLine1.Replace("&activity_form_data=" & sActivityFormDataFieldResponses, "")
            If sActivityFormDataFieldResponses <> "" AndAlso sActivityFormDataFieldResponses <> "null" Then
                ' Booleans concatenate as "True" or "False". A granted check-in with form data
                ' therefore appends
                ' "&form_field_response_granted=True&sjpass_is_restricted=False".
                sLine1 &= "&form_field_response_granted=" & bAccessGranted
                sLine1 &= "&sjpass_is_restricted=" & (Not bAccessGranted)
                'Updated sLine with fields that the software generaates and store in DB instead for ease of reporting
                'We dont want firmware to have to.
            Else
                ' Without form data, a denial whose description mentions "campus restricted" (in
                ' any letter case) is flagged as restricted in the stored line.
                If sLogDescription.ToLower.Contains("campus restricted") Then
                    If Not bAccessGranted Then
                        sLine1 &= "&sjpass_is_restricted=true"
                    End If
                End If
            End If


            ' The raw line saved here already has the form data removed and the flags appended.
            ' iFormDataResponseID comes back from the save and links the form field responses and
            ' the attachment below to this entry.
            bRet = SaveEntryActivity(iUserID, sUserName, iBadgeID, sBadgeNo, bAccessGranted, iReaderID, iDoorID, dtActivityTime, iDoorZoneStartID, iDoorZoneEndID, activity, sLogDescription, iVehicleID, iOccupancy, sDestination, sCompanyName, conn, trans, sLastErr, sLine1, sReaderGPS, sReaderGPSNotes, iFormDataResponseID)

            If sActivityFormDataFieldResponses <> "" Then
                If bRet Then

                    ' Fields are separated by ";". In each field, the id is the text from index 3
                    ' up to the first "+", and the value is everything after "value=". For
                    ' example, "abc7+value=yes" gives id "7" and value "yes". bRet is overwritten
                    ' by each field, so the last field's result decides success.
                    Dim ArrDesc As String() = sActivityFormDataFieldResponses.Split(";")
                    For iCounter = 0 To ArrDesc.Length - 1
                        Dim sNextField As String = ArrDesc(iCounter)
                        If sNextField <> "" AndAlso sNextField <> "null" Then
                            Dim sFieldID As String = sNextField.Substring(3, sNextField.IndexOf("+") - 3)
                            Dim sValue As String = sNextField.Substring(sNextField.IndexOf("value=") + 6)
                            ' "fs" + f.id + "+value=" + f.value +

                            bRet = SaveActivityFormFieldResponse(iUserID, iReaderID, CInt(sFieldID), iFormDataResponseID,
                                                                 sValue, bAccessGranted, sActivityTimeUtc, conn,
                                                                 trans, sLastErr)

                        End If
                    Next
                End If
            End If

            ' Items are only marked when the entry was saved. Entering marks them checked_out and
            ' exiting marks them checked_in, each with the UTC activity time appended after a
            ' colon.
            If Not String.IsNullOrEmpty(sItemCheckedIn) Then
                If bRet Then
                    Dim CIOStatus = "checked_out"
                    If bIsExiting Then
                        CIOStatus = "checked_in"
                    End If
                    Dim lstItemIDs As New List(Of String)
                    ' Non-numeric ids are dropped, so "5; 7;x" gives "5,7". If nothing survives,
                    ' the list holds -1, the update matches no rows, and an error line is added to
                    ' the message.
                    For Each sItemID As String In sItemCheckedIn.Split(";"c)
                        Dim iItemID As Integer
                        If Integer.TryParse(sItemID.Trim, iItemID) Then lstItemIDs.Add(iItemID.ToString(CultureInfo.InvariantCulture))
                    Next
                    If lstItemIDs.Count = 0 Then lstItemIDs.Add("-1")
                    Dim sItemsSQL As String = "UPDATE users_udfs set updated_at=NOW(), status='" & CIOStatus & ":" & sActivityTimeUtc & "' WHERE id IN (" & String.Join(",", lstItemIDs) & ")"
                    Dim iUpdateCount = ExecuteNonQuery(sItemsSQL, sLastErr, conn, trans)
                    If iUpdateCount <= 0 Then
                        sMsg &= vbCrLf & "Error Saving Item CheckedIn/Out State: " & sLastErr
                    Else
                        sMsg &= vbCrLf & iUpdateCount & " items marked as " & CIOStatus

                    End If

                End If
            End If
            ' Only for a guest check-in that was saved.
            If bIsGuestUser And bRet Then
                If g_Settings.PrintVisitorBadgesOnCheckin = True Then
                    Dim dtTimeForOldestCheckinToPrintBadge = DateTime.Now.AddMinutes(-60)
                    ' The initial value is overwritten by the parse, so printing needs access to
                    ' be granted and sActivityTimeUtc to parse. A request without a timestamp
                    ' therefore prints nothing.
                    If bAccessGranted AndAlso DateTime.TryParse(sActivityTimeUtc, dtTimeForOldestCheckinToPrintBadge) Then
                        DispatchVisitorBadgePrinting(iBadgeID, iDoorID, conn, trans)
                    End If
                End If
                ' The first image attached to this entry's form response (activity_type 1) is
                ' stored again against the visitor's user id.
                If iFormDataResponseID <> -1 Then
                    'update the image with the user id
                    Dim iAttachmentID As Integer = -1
                    Dim dtAttachmentRows = GetDataRowsBySQL("SELECT * from activity_attachments where activity_attachments.activity_type=1 AND activity_attachments.activity_id = " & iFormDataResponseID & " ORDER BY id ASC LIMIT 1", conn, trans, "")
                    If dtAttachmentRows IsNot Nothing AndAlso dtAttachmentRows.Count > 0 Then
                        Dim imgData() As Byte = dtAttachmentRows(0)("image")
                        'Save a copy of the image with user ID 
                        StoreImageInDB(imgData, iUserID, iAttachmentID, False, sLastErr, conn, trans)
                    End If
                End If
            End If
            ' Any failure in the steps above replaces the message, including the item and form
            ' notes.
            If Not bRet Then
                sMsg = "Entry Not Saved: " & sLastErr & " - Content: " & sLine1
            End If
            ' The three keys are first checked as substrings of the raw line and then parsed. The
            ' access count is saved only if all three are numeric; otherwise an "invalid data"
            ' note is logged and bRet is left unchanged.
            If bRet AndAlso sLine1.Contains("poly_table") AndAlso sLine1.Contains("poly_id") _
                 AndAlso sLine1.Contains("count") Then
                Dim iTable As Integer = -1
                Dim iPolyID As Integer = -1
                Dim iCount As Integer = -1

                If Integer.TryParse(ParseHttpObject(nvc, "poly_table"), iTable) = False Then iTable = -1
                If Integer.TryParse(ParseHttpObject(nvc, "poly_id"), iPolyID) = False Then iPolyID = -1
                If Integer.TryParse(ParseHttpObject(nvc, "count"), iCount) = False Then iCount = -1

                If iTable <> -1 AndAlso iPolyID <> -1 AndAlso iCount <> -1 Then
                    bRet = SaveUserAccessCount(iUserID, iTable, iPolyID, iCount, conn, trans, sLastErr)
                    If bRet Then
                        WriteLog("User access count updated", LOG_TYPE.INFORMATION)
                    Else
                        sMsg = "USER ACCESS COUNT UPDATE Error: Record Not Saved. Error: " & sLastErr & " Content: " & sLine1
                    End If
                Else
                    WriteLog("USER ACCESS COUNT UPDATE: Invalid data", LOG_TYPE.INFORMATION)
                End If
            End If
        ElseIf InStr(sRequest.ToLower, "verify", CompareMethod.Text) > 0 Then
            Dim bVerificationSucceeded As Boolean = True
            ' Verification succeeds for "ALLOW" or "ACCESS GRANTED" (in any letter case), but only
            ' with a known user. A description starting with "WARN:" succeeds even without a user.
            If (sLogDescription = "ALLOW" Or sLogDescription.ToUpper = "ACCESS GRANTED") AndAlso iUserID <> -1 Then
                bVerificationSucceeded = True
            ElseIf sLogDescription.StartsWith("WARN:") Then
                bVerificationSucceeded = True
            Else
                bVerificationSucceeded = False
            End If
            Dim sZoneID = ParseHttpObject(nvc, "zone_id")
            Dim iZoneID As Integer = -1
            ' Integer.TryParse leaves 0, not -1, when zone_id is missing or not numeric, so 0 is
            ' what gets saved in that case.
            Integer.TryParse(sZoneID, iZoneID)
            bRet = SaveVerifyActivity(sBadgeNo, iUserID, bVerificationSucceeded, iReaderID, sActivityTimeUtc, iZoneID, sLogDescription, conn, trans, sLastErr, sLine1)
            If Not bRet Then
                sMsg = "Verify Not Saved: " & sLastErr & " - Content: " & sLine1
            End If
        ElseIf sRequest.ToLower = "muster" Then
            Dim iCurrentZone As Integer = -1
            Dim iNewZone As Integer = -1
            ' A missing current zone parses to 0. Any value below 1 falls back to the user's
            ' stored occupancy zone, and a resulting 0 is then normalised to -1 as "unknown".
            Integer.TryParse(ParseHttpObject(nvc, "current_zone_id"), iCurrentZone)
            If iCurrentZone < 1 Then
                iCurrentZone = CInt(Val(GetFieldFromField(iUserID, "user_occupancy", "current_zone_id", -1, conn, trans)))
            End If
            If iCurrentZone = 0 Then iCurrentZone = -1
            Dim sNewZone = ParseHttpObject(nvc, "zone_id")
            If Not sNewZone = "" Then
                ' Val reads leading digits, so "12x" gives 12 and non-numeric text gives 0.
                iNewZone = Val(sNewZone)
            End If

            Dim iMusterSiteID As Integer = -1
            Dim sMusterGroupID = ParseHttpObject(nvc, "muster_site_id")
            ' A muster site supplied by the reader wins. Otherwise the reader profile's mustering
            ' group is used.
            If Not String.IsNullOrEmpty(sMusterGroupID) Then
                Integer.TryParse(sMusterGroupID, iMusterSiteID)
            Else
                iMusterSiteID = ExecuteScalarQuery("SELECT reader_profiles.mustering_group_id as mustering_group_id from readers left join reader_profiles on readers.profile_id=reader_profiles.id where readers.id = " & iReaderID, "", conn, trans)
            End If

            ' The name recorded is "Last, First" built from the request's name fields, not the
            ' name read from the database above.
            bRet = SaveMusterActivity(iReaderID, iBadgeID, sBadgeNo, sActivityTimeUtc, iUserID, iDoorID, sUserLastName & ", " & sUserFirstName, iCurrentZone, iNewZone, iMusterSiteID, activity, sLogDescription, conn, trans, sLastErr)
            If bRet Then
                'We want to add activities for all users in the mustering zone (Usually a meeting room)
                If (IsFirstMusterActivityForSite(iMusterSiteID, conn, trans)) Then
                    If g_Settings.MusterUsersInMusterZonesOnStart Then
                        If AddMusterActivitiesForUsersInMusterZones(iMusterSiteID, conn, trans, iReaderID, lstActivities, sLogDescription, sLastErr) = False Then
                            AddToAppSpecificDatabaseLog("Failed to Add Muster Activities for current muster zone occupants: " & sLastErr)
                        End If
                    End If
                End If
            End If
            If Not bRet Then
                sMsg = "MUSTER activity Not Saved: " & sLastErr & " - Content: " & sLine1

            End If
        ElseIf sRequest.ToLower = "finish_muster" Then
            Dim sMsterZoneIDs As String = ""
            Dim iMusterGroupID As Integer = -1
            Dim sMusterGroupID = ParseHttpObject(nvc, "muster_site_id")
            Dim sReaderName As String = GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
            ' A reader id is required. Without one, nothing is finished and only the error message
            ' is logged.
            If Not iReaderID = -1 Then
                If Not String.IsNullOrEmpty(sMusterGroupID) Then
                    Integer.TryParse(sMusterGroupID, iMusterGroupID)
                Else
                    If iReaderID <> -1 Then
                        'We have no mustergroup ID but we need to look it up

                        Dim dtMusterSiteRow = GetDataTableBySQL("SELECT mg.id, msmz.zone_id from muster_sites as mg 
                          INNER JOIN reader_profiles as rp on rp.mustering_group_id=mg.id 
                          INNER JOIN readers on readers.profile_id=rp.id AND readers.id=" & iReaderID & " 
                          LEFT JOIN muster_sites_monitored_zones msmz ON msmz.muster_site_id = mg.id AND msmz.deleted_at IS NULL ", conn, trans, sLastErr)

                        If dtMusterSiteRow IsNot Nothing AndAlso dtMusterSiteRow.Rows.Count > 0 Then
                            Dim iSitesSB As New StringBuilder
                            iSitesSB.Append("(")
                            For Each drMusterSiteRow As DataRow In dtMusterSiteRow.Rows
                                ' The site id is taken from the first row. Zone ids are collected
                                ' into an SQL list such as "(3,5,".
                                If iMusterGroupID = -1 Then
                                    iMusterGroupID = NullToInteger(drMusterSiteRow("id"), -1)
                                End If
                                If Not IsDBNull(drMusterSiteRow("zone_id")) Then iSitesSB.Append(drMusterSiteRow("zone_id")).Append(",")
                            Next
                            ' Removing the last character drops the trailing comma, turning
                            ' "(3,5," into "(3,5)". With no zones it removes "(" instead, leaving
                            ' ")", whose length of 1 keeps the zone list empty.
                            iSitesSB.Remove(iSitesSB.Length - 1, 1)
                            iSitesSB.Append(")")
                            If iSitesSB.Length > 1 Then sMsterZoneIDs = iSitesSB.ToString
                        End If
                    End If
                End If
                Dim sDesc As String = "Muster Finished on Reader " & sReaderName & vbCrLf & "At Time: " & sActivityTime
                ' Counts open muster activities, meaning not deleted and not yet attached to a
                ' muster. When the site monitors zones, only activities starting or ending in
                ' those zones are counted.
                Dim sMusterReaderSelectionSQL = "select count(id) from muster_activities where deleted_at IS NULL and muster_id IS NULL "
                If Not sMsterZoneIDs = "" AndAlso Not sMsterZoneIDs = "-1" Then
                    sDesc &= vbCrLf & "for limited zones: " & sMsterZoneIDs
                    sMusterReaderSelectionSQL &= " AND ((zone_start_id IN " & sMsterZoneIDs & ") OR (zone_end_id IN " & sMsterZoneIDs & "))"
                End If

                ' The name is built from the local time to the minute.
                Dim sMUName As String = Format(Now, "yyyyMMddHHmm") & " - Evacuation Event from Reader"

                ' A muster is finished only if there is at least one open activity to attach.
                ' FinishMuster is given iFinishedMusterID for the caller.
                If ExecuteScalarQuery(sMusterReaderSelectionSQL, g_sConn, conn, trans, sLastErr) = 0 Then
                    sMsg = "MUSTER FINISH ERROR : NO ACTIVITIES; " & " Reader: " & GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
                Else
                    FinishMuster(iMusterGroupID, sMUName, sDesc, False, iFinishedMusterID, conn, trans)

                    sMsg = "MUSTER FINISH SENT: " & "Name" & sMUName & ";Description: " & sDesc & " Reader: " & GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)

                End If
            Else
                sMsg = "MUSTER FINISH SENT BUT INVALID READER " & " Reader: " & GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
            End If
            ' Every finish_muster request is logged with its outcome, whether or not it succeeded.
            AddToAppSpecificDatabaseLog(sMsg, LOG_TYPE.INFORMATION)
        Else
            ' create_user and update_user share one path. Creation is chosen when the request text
            ' contains "create_user".
            If InStr(sRequest.ToLower, "create_user", CompareMethod.Text) > 0 OrElse InStr(sRequest.ToLower, "update_user", CompareMethod.Text) > 0 Then
                Dim sSalutation As String = ParseHttpObject(nvc, "salutation")
                Dim sGender As String = ParseHttpObject(nvc, "gender")
                Dim sTitle As String = ParseHttpObject(nvc, "title")
                Dim sEmail As String = ParseHttpObject(nvc, "email")
                Dim sExpiryDate As String = ParseHttpObject(nvc, "end_date")
                If String.IsNullOrEmpty(sExpiryDate) Then sExpiryDate = Nothing
                Dim sAddress1 As String = ParseHttpObject(nvc, "address1")
                Dim sAddress2 As String = ParseHttpObject(nvc, "address2")
                Dim sCity As String = ParseHttpObject(nvc, "city")
                Dim sState As String = ParseHttpObject(nvc, "state")
                Dim sZip As String = ParseHttpObject(nvc, "zip")
                Dim sPhoneNo As String = ParseHttpObject(nvc, "telephone1")
                Dim sFaxNo As String = ParseHttpObject(nvc, "telephone2")
                Dim sCompany As String = ParseHttpObject(nvc, "company")
                Dim sRawScan As String = ParseHttpObject(nvc, "raw_scan")
                Dim sTemplateType As String = ParseHttpObject(nvc, "template_type")
                Dim sFPTemplate1 As String = ParseHttpObject(nvc, "fp1_template")
                Dim sFPTemplate2 As String = ParseHttpObject(nvc, "fp2_template")
                Dim sFPRaw1 As String = ParseHttpObject(nvc, "fp1_raw")
                Dim sFPRaw2 As String = ParseHttpObject(nvc, "fp2_raw")
                Dim sIDImage As String = ParseHttpObject(nvc, "id_image")
                Dim sRoleID As String = ParseHttpObject(nvc, "role_id")
                Dim sGroupID As String = ParseHttpObject(nvc, "group_id")
                Dim sCompanyID As String = ParseHttpObject(nvc, "company_id")
                Dim sMiddleName As String = ParseHttpObject(nvc, "middle_name")
                Dim sIsVisitor As String = ParseHttpObject(nvc, "is_visitor")
                Dim bIsVisitor As Boolean = False
                If Not String.IsNullOrEmpty(sIsVisitor) Then
                    Boolean.TryParse(sIsVisitor, bIsVisitor)
                End If
                ' A missing or non-numeric "id" raises an exception that is ignored here, so
                ' iUserID keeps the value parsed from user_id, or -1.
                Try
                    iUserID = CInt(ParseHttpObject(nvc, "id"))
                Catch ex As Exception

                End Try
                Dim bIsNew = InStr(sRequest.ToLower, "create_user", CompareMethod.Text) > 0
                bRet = CreateOrUpdateGuestUser(bIsNew, iUserID, sUserFirstName, sUserLastName, sMiddleName, sRoleID, sGroupID,
                                               sCompanyID, sBadgeNo, sAlternateBadgeNo, sEmployeeNo, sLogDescription, sIDImage, sLastErr,
                                               sSalutation, sGender, sTitle, sEmail, sAddress1, sAddress2, sCity, sState, sZip,
                                               sPhoneNo, sFaxNo, -1, sCompany, sRawScan, sTemplateType, sFPTemplate1,
                                               sFPTemplate2, sFPRaw1, sFPRaw2, bIsVisitor, -1, Nothing, sExpiryDate, False, conn, trans)
                ' The created or updated user is read back and returned through lstCreatedUsers
                ' only on success and with a known id.
                If iUserID <> -1 Then
                    sUserName = sUserLastName & ", " & sUserFirstName
                    If bRet Then
                        Dim C1 As UserData = GetDataObjectInternal(ApplicationDataTypes.user, iUserID, sLastErr, conn, trans)
                        If C1 IsNot Nothing Then
                            lstCreatedUsers.Add(CType(C1, BaseData))
                        End If
                    End If
                End If
                If Not bRet Then
                    sMsg = "Invalid Data! " & IIf(bIsNew, "Create", "Update") & " User Data Not Saved. Content: " & sLine1
                End If
            ElseIf InStr(sRequest.ToLower, "update_reader", CompareMethod.Text) > 0 Then
                Dim sZoneID = ParseHttpObject(nvc, "zone_id")
                ' The door id is written as it was parsed, so a request without door_id sets the
                ' reader's door to -1. Success requires at least one updated row.
                Dim sReaderSQL As String = "UPDATE readers set door_id=" & iDoorID
                sReaderSQL &= ", updated_at = NOW() "
                sReaderSQL &= " WHERE readers.id=" & iReaderID
                bRet = ExecuteNonQuery(sReaderSQL, sLastErr, conn, trans) > 0
                If bRet Then
                    Try
                        ' Reader listeners are notified with a fresh copy of the reader row.
                        ' Exceptions from that notification are ignored and do not fail the
                        ' record.
                        Call ReaderDoorChanged(New ReaderData(GetDataRowFromTable(iReaderID, "readers", "", "", conn, trans)))
                    Catch ex As Exception

                    End Try
                Else
                    sMsg = "READER UPDATE Error: Record Not Saved. Error: " & sLastErr & " Content: " & sLine1
                End If

            ElseIf InStr(sRequest.ToLower, "add_credentials", CompareMethod.Text) > 0 Then
                'We do not reply to this. The reader wants
                'Specifically a reply from an automated system (not the operator)
                bRet = True
                ' For an unknown badge, a placeholder user named "Unknown Unknown" is created. It
                ' gets the groups, profile and company whose names are looked up here, falling
                ' back to id 1 when a name is not found. Success is judged by the new id, not by
                ' the save's return value.
                If iUserID = -1 Then
                    'This is a new user
                    'Adding user functions for some readers as a part of init 
                    Dim iNewUserID As Integer = -1

                    Dim sGroupAllAccess As String = GetIDFromField("All Access", "groups", "name", 1, False, conn, trans)
                    Dim sSetupProfileID As String = GetIDFromField("Entrant", "user_profiles", "name", 1, False, conn, trans)
                    Dim sDefaultCompanyID As String = GetIDFromField("Default Company", "companies", "name", 1, False, conn, trans)

                    CreateOrUpdateGuestUser(True, iNewUserID, "Unknown", "Unknown", "", sSetupProfileID, sGroupAllAccess, sDefaultCompanyID, sBadgeNo, sAlternateBadgeNo,
                                            sEmployeeNo, "", "", "", "", "", "", "", "", "", "", "", "", "",
                                            "", "", "", "", "", "", "", "", "", False, -1, "", "", False, conn, trans)

                    If Not iNewUserID = -1 Then
                        iUserID = iNewUserID
                    Else
                        AddToAppSpecificDatabaseLog("Failure on create user", LOG_TYPE.ERROR)
                    End If
                End If
            ElseIf InStr(sRequest.ToLower, "panic_alert", CompareMethod.Text) > 0 Then
                Dim sReaderName As String = GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
                Dim sDoorName As String = GetFieldFromID(iDoorID, "doors", "name", "", conn, trans)
                Dim sReaderGPS = ParseHttpObject(nvc, "reader_gps")
                ' enter_exit and user_id are converted with CInt directly, so both must be present
                ' and numeric for this branch.
                Dim iEnterExit As Integer = CInt(ParseHttpObject(nvc, "enter_exit"))
                Dim iUserUsingPanicAlarm As Integer = CInt(ParseHttpObject(nvc, "user_id"))
                ' The panic is saved as an alert first. The alarm activity is created only after
                ' that succeeds.
                bRet = SavePanicAlert(sReaderName, sDoorName, sReaderGPS, sActivityTimeUtc, conn, trans, sLastErr)
                If bRet Then
                    sMsg = "PANIC ALERT: " & sLogDescription
                    Dim sDescription As String = "Panic Alert From Reader - " & sReaderName & vbCrLf & " Door - " & sDoorName & vbCrLf
                    If Not String.IsNullOrEmpty(sReaderGPS) Then
                        sDescription &= vbCrLf & " GPS - " & sReaderGPS & vbCrLf
                    End If
                    Dim iActivityID As Integer = -1
                    bRet = SaveAlarmActivity(AlarmType.TYPE_PANIC, AlarmSourceType.USER_PANEL_COMMAND, sReaderName, iReaderID, iDoorID, iUserUsingPanicAlarm, iEnterExit, sActivityTimeUtc, sDescription, sReaderGPS, sLine1, activity, conn, trans, sLastErr, iActivityID)
                    If bRet Then
                        ' The new alarm activity is passed to AlarmCreatedCallback. If the record
                        ' is not a duplicate, it is also added to lstActivities at the end.
                        AlarmCreatedCallback(CType(activity, AlarmActivityData))
                        sMsg &= "; Panic Alarm Activity Saved"
                    Else
                        sMsg &= "; Failed to Save Panic Alarm Activity"
                    End If
                Else
                    sMsg = "Invalid Data! Panic Alert Not Saved in Alerts. Content: " & sRequest
                End If
            ElseIf InStr(sRequest.ToLower, "reader_location", CompareMethod.Text) > 0 Then
                Dim locationData As ReaderLocationData = Nothing
                ' The location text comes from message_content. The location object produced by
                ' the save is returned to the caller through lstReaderLocations.
                bRet = SaveReaderGPSLocation(iReaderID, sLogDescription, dtActivityTime, conn, trans, locationData, sLastErr)
                If bRet Then
                    WriteLog("Reader GPS location updated", LOG_TYPE.INFORMATION)
                    If Not locationData Is Nothing Then
                        lstReaderLocations.Add(locationData)
                    End If
                Else
                    sMsg = "READER LOCATION UPDATE Error: Record Not Saved. Error: " & sLastErr & " Content: " & sLine1
                End If
            End If
        End If
        ' The match on "Duplicate" is case-sensitive. A duplicate is logged with the time and
        ' client endpoint, then acknowledged as success so that the reader stops resending it.
        If InStr(sLastErr, "Duplicate", CompareMethod.Binary) > 0 Then
            bDuplicate = True
            sMsg &= "; Duplicate entry"
            sMsg = Format(Now, "HH:mm:ss.ff") & " : " & sClientEndpoint & " : " & sMsg
            cHTTPServer_ServerError(sMsg)
            bRet = True
        ElseIf Not bRet Then
            ' Other failures are logged with the time to hundredths of a second and the client
            ' endpoint. bRet stays False, so no acknowledgement is sent.
            sMsg = Format(Now, "HH:mm:ss.ff") & " : " & sClientEndpoint & " : " & sMsg
            cHTTPServer_ServerError(sMsg)
        End If
        ' Only a genuinely new, successful record is counted and has its activity forwarded to the
        ' caller.
        If bDuplicate = False Then
            If bRet Then
                iValidEventsCount += 1
                If Not activity Is Nothing Then
                    lstActivities.Add(activity)
                End If
            End If
        End If

        Return bRet
    End Function

End Class
