Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Text
Imports XPressEntry
Imports XPressReports
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Models.modXPEModelDataTypes

<DesignerCategory("code")>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class cXPEServiceHost
    Implements IXPressEntryAPI, IXPressEntryAPICallbacks, IXPressEntryCommonAPI

    Public Function HandleHandheldActivityRecord(sline As String, ByRef iValidEventsCount As Integer, sClientEndpoint As String, ByRef lstActivities As List(Of ActivityData), ByRef lstServerLogs As List(Of LogEntry), conn As DbConnection, trans As DbTransaction, ByRef bUserCreated As Boolean, ByRef iFinishedMusterID As Integer) As Boolean
        Dim bSuccess As Boolean = True
        Dim sMsg As New StringBuilder
        Dim sMessage As String = ""
        Dim sProgress As String = ""
        Dim bDuplicateEntry As Boolean = False
        Dim sCreateUserError As String = ""
        Dim dTheDate As DateTime
        Dim oActivity As ActivityData = Nothing
        Dim sActionContent As String = ""
        Dim sTimestamp As String = ""
        Dim sTimestampSQL As String = ""
        Dim iHandheldUserID = -1
        Dim iDoorID = -1
        Dim iHandheldReaderID = -1
        Dim iZoneStart = -1
        Dim iZoneEnd = -1
        Dim sRequestContent As String = ""
        ' This is where we set the values from the URL, as intermediate, before creating/updating handheld user record
        Dim sHandheldFirstName As String = ParseURL(sline, "first_name").Trim()
        Dim sHandheldLastName = ParseURL(sline, "last_name").Trim()
        Dim sBadgeNo As String = ParseURL(sline, "badge_no").Trim()
        Dim sHandheldUserName As String = ParseURL(sline, "user_name")
        Dim sCompanyName As String = ""
        Dim bIsGateway As Boolean = False
        Dim iBadgeID = -1
        Dim bGatewayEnter As Boolean = False
        Dim sUseBadgeInsteadOfUserID = ParseURL(sline, "use_badge_no_instead_of_user_id")
        Dim sAlternateBadgeNo = ParseURL(sline, "alternate_badge_no")
        Dim sEmployeeNo = ParseURL(sline, "employee_no")
        Dim sVisitFirstName = ParseURL(sline, "visit_first_name")
        Dim sVisitLastName = ParseURL(sline, "visit_last_name")
        Dim sVisitUserID = ParseURL(sline, "visit_user_id")
        Dim iVisitUserId As Integer = -1
        Dim bVisitCreatedOrUpdated As Boolean = False

        sRequestContent = ParseURL(sline, "request")
        If String.IsNullOrEmpty(sRequestContent) And sline.StartsWith("/all_lists") Then
            sRequestContent = "all_lists"
        End If

        If Integer.TryParse(ParseURL(sline, "user_id"), iHandheldUserID) = False Then
            iHandheldUserID = -1
        End If
        If Integer.TryParse(ParseURL(sline, "door_id"), iDoorID) = False Then
            iDoorID = -1
        End If
        If Integer.TryParse(ParseURL(sline, "reader_id"), iHandheldReaderID) = False Then
            iHandheldReaderID = -1
        End If

        If sRequestContent <> "all_lists" Then
            Dim params = New List(Of DbParameter)()
            params.Add(NewDbParameter("user_id", DbType.Int32, iHandheldUserID))
            params.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo))

            Dim dtUser = GetDataTableBySQL("select TOP 1 companies.name as company, " & GetSQLForFullName() & " as user_name, badges.id as badge_id 
                                        from users 
                                            LEFT join companies on companies.id=users.company_id 
                                            LEFT JOIN badges on badges.user_id=users.id 
                                            where badges.badge_no=@badge_no AND users.id=@user_id AND badges.deleted_at IS NULL ", params, conn, trans)
            If dtUser Is Nothing Then Return False
            If dtUser.Rows.Count > 0 Then
                sHandheldUserName = NullToString(dtUser.Rows(0)("user_name"), "")
                iBadgeID = NullToInteger(dtUser.Rows(0)("badge_id"), -1)
                sCompanyName = NullToString(dtUser.Rows(0)("company"), "")
            End If

            If sline.Contains("enter_exit") AndAlso ParseURL(sline, "enter_exit").Equals("1") Then bGatewayEnter = True
            If sUseBadgeInsteadOfUserID = "1" Then bIsGateway = True

            sTimestamp = ParseURL(sline, "timestamp")
            sActionContent = ParseURL(sline, "message_content")
            If (iHandheldUserID = -1 Or bIsGateway) AndAlso sBadgeNo <> "" AndAlso XPressEntryServicesHost.modXpressEntry.g_Settings.FillInBadBadgeScans Then
                'This is handled by the server in the Gateway case
                Dim cmd = NewDbCommand("SELECT b.* FROM badges b
                                                        INNER JOIN users u ON u.id = b.user_id
                                                        where b.deleted_at IS NULL and b.badge_no=@badge_no 
                                                        AND u.deleted_at IS NULL 
                                                        ORDER BY id ASC LIMIT 1", conn, trans)
                cmd.Parameters.Add(NewDbParameter("badge_no", DbType.String))
                cmd.Parameters(0).Value = sBadgeNo
                Dim dr = GetDataRowsByCommand(cmd, "", conn)
                If dr IsNot Nothing AndAlso dr.Count > 0 Then
                    iHandheldUserID = NullToInteger(dr(0)("user_id"), -1)
                    iBadgeID = NullToInteger(dr(0)("id"), -1)
                End If
                'If no badge was found try to find one with the alternate badge no if specified
                If iHandheldUserID = -1 AndAlso sAlternateBadgeNo <> "" Then
                    cmd.Parameters(0).Value = sAlternateBadgeNo
                    dr = GetDataRowsByCommand(cmd, "", conn)
                    If dr IsNot Nothing AndAlso dr.Count > 0 Then
                        iHandheldUserID = NullToInteger(dr(0)("user_id"), -1)
                        iBadgeID = NullToInteger(dr(0)("id"), -1)
                    End If
                End If
            ElseIf iBadgeID <= 0 Then
                'We want to prefer a badge from the user if this one 
                If iHandheldUserID > 0 AndAlso Not String.IsNullOrWhiteSpace(sBadgeNo) Then
                    Dim sSQL = "SELECT id FROM badges WHERE badge_no = @badge_no AND user_id=@user_id AND deleted_at IS NULL LIMIT 1"
                    Dim params_badge = New List(Of DbParameter)
                    params_badge.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo))
                    params_badge.Add(NewDbParameter("user_id", DbType.Int32, iHandheldUserID))
                    Dim dt = GetDataTableBySQL(sSQL, params_badge, conn, trans, sCreateUserError)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        iBadgeID = NullToInteger(dt.Rows(0)("id"), -1)
                    Else
                        iBadgeID = -1
                    End If
                Else
                    iBadgeID = GetIDFromField(sBadgeNo, "badges", "badge_no", -1, False, conn, trans)
                End If
            End If

            If Not String.IsNullOrEmpty(sVisitFirstName) AndAlso Not String.IsNullOrEmpty(sVisitLastName) OrElse Not String.IsNullOrEmpty(sVisitUserID) Then
                If Not Integer.TryParse(sVisitUserID, iVisitUserId) Then iVisitUserId = -1
                sHandheldUserName = sVisitLastName & ", " & sVisitFirstName
                bVisitCreatedOrUpdated = True
            End If
            If sTimestamp <> "" Then
                Date.TryParse(sTimestamp, dTheDate)
                dTheDate = dTheDate.ToUniversalTime()
                sTimestampSQL = Format(dTheDate, "yyyy-MM-dd HH:mm:ss")
            End If

            'Get the door zones
            If iDoorID > 0 Then
                Dim sEnterExit = ParseURL(sline, "enter_exit")
                Dim drDoor = GetDataRowFromTable(iDoorID, "doors", , , conn, trans)
                If (drDoor IsNot Nothing) Then
                    If sEnterExit = "0" Then 'Exit
                        iZoneStart = NullToInteger(drDoor("zone_2_id"), -1)
                        iZoneEnd = NullToInteger(drDoor("zone_1_id"), -1)
                    Else
                        iZoneStart = NullToInteger(drDoor("zone_1_id"), -1)
                        iZoneEnd = NullToInteger(drDoor("zone_2_id"), -1)
                    End If
                End If
            Else
                If Integer.TryParse(ParseURL(sline, "zone_start"), iZoneStart) = False Then
                    iZoneStart = -1
                End If
                If Integer.TryParse(ParseURL(sline, "zone_end"), iZoneEnd) = False Then
                    iZoneEnd = -1
                End If
            End If
        End If
        If (sRequestContent.ToLower = "all_lists") Then
            'INPUT EXAMPLE: 2023-09-16 19:57:04,76020fbf-fa5d-4331-aed3-fac9f1de136d,600005,00001,0,20230915174745.000000+000,20230915175102.764897+000
            'OUTPUT EXAMPLE: 78220923 - XPressEntry All Lists -20230915133528.224-20230915133552.942
            'check for guid
            Dim sReaderGuid = ParseURL(sline, "reader_guid")
            If sReaderGuid.Length > 0 And iHandheldReaderID = -1 Then
                iHandheldReaderID = GetIDFromField(sReaderGuid, "readers", "guid", , False, conn, trans)
            End If

            If iHandheldReaderID > 0 Then
                Dim params = New List(Of DbParameter)
                params.Add(NewDbParameter("last_sync_version", DbType.String, sline))
                params.Add(NewDbParameter("last_synced_at", DbType.DateTime, Ralvaria.Utilities.cDb.UtcNowForDBInsert))
                params.Add(NewDbParameter("last_ip_address", DbType.String, sClientEndpoint))
                params.Add(NewDbParameter("reader_id", DbType.Int32, iHandheldReaderID))
                sProgress = "UPDATE READERS set last_ip_address=@last_ip_address,last_sync_version=@last_sync_version,last_synced_at=@last_synced_at WHERE id=@reader_id"
                bSuccess = ExecuteNonQuery(sProgress, params, sCreateUserError, conn, trans) >= 0
                If bSuccess = True Then
                    sMessage = "Reader Lists Version Updated: " & iHandheldReaderID & vbCrLf & sline
                    If (iHandheldReaderID > 0) Then
                        Dim drReader = GetDataRowFromTable(iHandheldReaderID, "readers", "", sCreateUserError, conn, trans)
                        If drReader IsNot Nothing Then
                            Dim oReaderData = New ReaderData(drReader)
                            If oReaderData IsNot Nothing Then ReaderChanged(oReaderData)
                        End If
                    End If
                Else
                    sMessage = sCreateUserError & " Content: " & sRequestContent
                End If
            Else
                sMessage = " Reader Not Specified Content: " & sRequestContent
            End If


        Else
            If InStr(sRequestContent.ToLower, "login", CompareMethod.Text) > 0 Then
                sMsg.Append("success : " & Now.ToLongTimeString)
                bSuccess = SaveLoginActivity(iHandheldUserID, iHandheldReaderID, iDoorID, sTimestampSQL, conn, trans, sCreateUserError)

                If bSuccess = True Then
                    sMessage = "LOGIN : Employee: " & sHandheldUserName & "; Door: " & iDoorID & "; Reader: " & iHandheldReaderID
                    Dim bLogInOutActivity As Boolean = False
                    Dim inputBool As String = ParseURL(sline, "activity_on_guard_log_in_out")
                    If Not String.IsNullOrEmpty(inputBool) Then
                        bLogInOutActivity = Boolean.Parse(inputBool)
                    End If
                    If bLogInOutActivity Then
                        Dim idRecord As Integer = -1
                        bSuccess = SaveEntryActivity(iHandheldUserID, sHandheldUserName, iBadgeID, sBadgeNo, True, iHandheldReaderID, iDoorID, dTheDate, iZoneStart, iZoneEnd, oActivity, "ALLOW", 1, "", sCompanyName, conn, trans, sCreateUserError, sline, idRecord)
                        If bSuccess Then
                            sMessage &= "; Entry Activity Saved"
                        Else
                            sMessage &= "; Failed to Save Entry Activity"
                        End If
                    End If
                Else
                    sMessage = sCreateUserError & " Content: " & sRequestContent
                End If
            ElseIf InStr(sRequestContent.ToLower, "logout", CompareMethod.Text) > 0 Then
                bSuccess = SaveLogoutActivity(iHandheldUserID, iHandheldReaderID, iDoorID, sTimestampSQL, conn, trans, sCreateUserError)
                If bSuccess = True Then
                    sMessage = "LOGOUT: " & "Employee: " & sHandheldUserName & "; Reader: " & iHandheldReaderID
                    Dim bLogInOutActivity As Boolean = False
                    Dim inputBool As String = ParseURL(sline, "activity_on_guard_log_in_out")
                    If Not String.IsNullOrEmpty(inputBool) Then
                        bLogInOutActivity = Boolean.Parse(inputBool)
                    End If
                    If bLogInOutActivity Then
                        Dim idRecord As Integer = -1
                        bSuccess = SaveEntryActivity(iHandheldUserID, sHandheldUserName, iBadgeID, sBadgeNo, True, iHandheldReaderID, iDoorID, dTheDate, iZoneEnd, iZoneStart, oActivity, "ALLOW", 1, "", sCompanyName, conn, trans, sCreateUserError, sline, idRecord)
                        If bSuccess Then
                            sMessage &= "; Exit Activity Saved"
                        Else
                            sMessage &= "; Failed to Save Exit Activity"
                        End If
                    End If
                Else
                    sMessage = "Invalid Data! Logout Not Saved. Content: " & sRequestContent
                End If
            ElseIf InStr(sRequestContent.ToLower, "message", CompareMethod.Text) > 0 Then
                Dim iMessageType As Integer = 0
                If Integer.TryParse(ParseURL(sline, "message_type"), iMessageType) = False Then iMessageType = 0
                bSuccess = SaveMessageActivity(iMessageType, sActionContent, iHandheldUserID, iHandheldReaderID, iDoorID, sTimestampSQL, conn, trans, sCreateUserError)
                If bSuccess = False Then
                    sMessage = "Invalid Data! Message Not Saved. Content: " & sline
                End If
            ElseIf InStr(sRequestContent.ToLower, "rfid_alert", CompareMethod.Text) > 0 Then
                bSuccess = SaveAlertActivity(sActionContent, iHandheldReaderID, iDoorID, sTimestampSQL, conn, trans, sCreateUserError)
                If bSuccess = True Then
                    sMessage = "ALERT: " & sActionContent
                Else
                    sMessage = "Invalid Data! Alert Not Saved. Content: " & sRequestContent
                End If
            ElseIf InStr(sRequestContent.ToLower, "event", CompareMethod.Text) > 0 Then
                Dim bGranted = True
                If sActionContent = "ALLOW" Then
                    bGranted = True
                ElseIf sActionContent.StartsWith("WARN") Then
                    bGranted = True
                Else
                    bGranted = False
                End If
                Dim sZoneID As String = ParseURL(sline, "zone_id")
                Dim iZoneID As Integer = -1
                If Not String.IsNullOrEmpty(sZoneID) AndAlso Integer.TryParse(sZoneID, iZoneID) = False Then iZoneID = -1
                Dim sZoneName As String = ""
                If iZoneID <> -1 Then
                    sZoneName = GetFieldFromID(iZoneID, "zones", , , conn, trans)
                End If
                Dim iActivityId As Integer = -1
                Dim sEventID As String = ParseURL(sline, "event_id")
                Dim iEventID As Integer = -1
                If Not String.IsNullOrEmpty(sEventID) AndAlso Integer.TryParse(sEventID, iEventID) = False Then iEventID = -1
                bSuccess = SaveEventActivity(iEventID, iHandheldUserID, sHandheldUserName, iBadgeID, sBadgeNo, bGranted, iHandheldReaderID, iZoneID, sTimestampSQL, sActionContent, conn, trans, sCreateUserError, sline, iActivityId)
                If bSuccess = True Then
                    sMessage = "EVENT SCAN: Employee: " & sHandheldUserName & ", BadgeNo: " & sBadgeNo & "; Zone: " & sZoneName & "; Reader: " & GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                Else
                    sMessage = "EVENT Not Saved: , BadgeNo: " & sBadgeNo & sCreateUserError & ": Content: " & sRequestContent
                End If
            ElseIf InStr(sRequestContent.ToLower, "access", CompareMethod.Text) > 0 Then
                Dim sGPS As String = ParseURL(sline, "reader_gps")
                Dim sGPSNotes = ParseURL(sline, "reader_gps_notes")
                Dim bGranted = True
                If sActionContent = "ALLOW" Then
                    bGranted = True
                ElseIf sActionContent.StartsWith("WARN=") Then
                    Dim sZone = ParseURL("&" & sActionContent, "WARN")
                    bGranted = True
                Else
                    bGranted = False
                End If

                Dim iOccupancy = 1
                Dim sDestination As String = ParseURL(sline, "destination")
                Dim sVisitCompanyName = ParseURL(sline, "visit_company_name")
                Dim sVisitCompanyID = ParseURL(sline, "visit_company_id")
                Dim sVisitIDNumber = ParseURL(sline, "visit_id_number")
                Dim sVisitHostID = ParseURL(sline, "host_id")
                Dim sVisitStartDate = ParseURL(sline, "start_date")
                Dim sVisitEndDate = ParseURL(sline, "end_date")
                Dim sVisitNDA = ParseURL(sline, "nda")
                Dim sVisitIDExpiry = ParseURL(sline, "visit_id_expiry")
                Dim sVisitBadgeNo = ParseURL(sline, "visit_badge_no")
                Dim sVisitGroupID = ParseURL(sline, "visit_group_id")
                Dim sVisitBase64Pic = ParseURL(sline, "sB64Pic")
                Dim sVisitAddress1 = ParseURL(sline, "address1")
                Dim sVisitAddress2 = ParseURL(sline, "address2")
                Dim sVisitCity = ParseURL(sline, "city")
                Dim sVisitState = ParseURL(sline, "state")
                Dim sVisitZip = ParseURL(sline, "zip")
                Dim sItemCheckedInOrOutSemicolonDelimited = ParseURL(sline, "itemChecked")

                Dim bVisitNDASigned As Boolean = False
                If Not String.IsNullOrEmpty(sVisitNDA) Then
                    Boolean.TryParse(sVisitNDA, bVisitNDASigned)
                End If

                If Not Integer.TryParse(ParseURL(sline, "occupancy"), iOccupancy) Then iOccupancy = 1
                If iOccupancy <= 0 Then iOccupancy = 1

                If bVisitCreatedOrUpdated Then 'We've encountered a visit that need to be entered
                    Dim iOldVisitorID As Integer = iHandheldUserID
                    Dim iVisitCompanyId = CreateOrLookupTableRercordFromIDAndName(sVisitCompanyID, sVisitCompanyName, "companies", , , conn, trans, sCreateUserError)
                    Dim iHostId = -1
                    If Not Integer.TryParse(sVisitHostID, iHostId) Then iHostId = -1
                    Dim iVisitBadgeId As Integer = -1
                    If String.IsNullOrEmpty(sVisitCompanyName) Then
                        If (iVisitCompanyId > 0) Then
                            sVisitCompanyName = GetFieldFromID(iVisitCompanyId, "companies", , , conn, trans)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(sVisitCompanyName) Then
                        sCompanyName = sVisitCompanyName
                    End If
                    Dim sVisitorRoleID As String = GetReaderSetting(iHandheldReaderID, "visitor_role_id", conn, trans)
                    bSuccess = CreateOrUpdateGuestUser(iVisitUserId <= 0, iVisitUserId, sVisitFirstName, sVisitLastName, "", sVisitorRoleID, sVisitGroupID, iVisitCompanyId, sVisitBadgeNo, "", sVisitIDNumber, sVisitBase64Pic, "", sCreateUserError, , , , , sVisitAddress1, sVisitAddress2, sVisitCity, sVisitState, sVisitZip, , , , , , , , , , , True, iHostId, sVisitStartDate, sVisitEndDate, bVisitNDASigned, conn, trans, iVisitBadgeId, iVisitBadgeId)
                    If bSuccess Then
                        iHandheldUserID = iVisitUserId
                        If iBadgeID <> -1 Then
                            sProgress = "UPDATE badges set updated_at=NOW(), user_id=" & iHandheldUserID & " WHERE id =" & iBadgeID
                            ExecuteNonQuery(sProgress, sCreateUserError, conn, trans)

                            'Now ensure that the new user is part of all the user groups, this may need to change
                            Dim drs = GetDataRowsBySQL("SELECT * FROM groups_users where user_id=" & iOldVisitorID & " AND deleted_at IS NULL", conn, trans, sCreateUserError)
                            If drs IsNot Nothing AndAlso drs.Count > 0 Then
                                Dim bRet = True
                                For Each dr As DataRow In drs
                                    Dim iGroupId As Integer = NullToInteger(dr("group_id"), -1)
                                    If iGroupId <> -1 Then
                                        sProgress = "UPDATE groups_users SET deleted_at=NULL, updated_at=NOW() WHERE user_id=" & iHandheldUserID & " AND group_id=" & iGroupId

                                        Dim iret = ExecuteNonQuery(sProgress, sCreateUserError, conn, trans)
                                        If iret <= 0 Then
                                            'add record
                                            sProgress = "INSERT INTO groups_users (created_at, updated_at, user_id, group_id) VALUES(NOW(),NOW()," & iHandheldUserID & "," & iGroupId & ")"
                                            iret = ExecuteNonQuery(sProgress, sCreateUserError, conn, trans)
                                            If iret <= 0 Then bRet = False
                                        End If
                                    End If
                                Next
                                If bRet = False Then
                                    AddToAppSpecificDatabaseLog("Error Adding User groups for user '" & sHandheldUserName & "'. Badge no:" & sBadgeNo, LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                                End If
                            End If
                        End If
                        If sBadgeNo = "" Then
                            sBadgeNo = sVisitBadgeNo
                            iBadgeID = iVisitBadgeId
                        End If
                    End If
                End If
                'Now check to see if this contains form fields and extract them
                Dim iActivityId As Integer = -1
                Dim sFormFieldsSemicolon As String = ParseURL(sline, "activity_form_data")
                sline = sline.Replace("&activity_form_data=" & sFormFieldsSemicolon, "")
                If sFormFieldsSemicolon <> "" AndAlso sFormFieldsSemicolon <> "null" Then
                    sline &= "&form_field_response_granted=" & bGranted
                    sline &= "&sjpass_is_restricted=" & (Not bGranted)
                Else
                    If sActionContent.ToLower.Contains("campus restricted") Then
                        If Not bGranted Then
                            sline &= "&sjpass_is_restricted=true"
                        End If
                    End If
                End If
                bSuccess = SaveEntryActivity(iHandheldUserID, sHandheldUserName, iBadgeID, sBadgeNo, bGranted, iHandheldReaderID, iDoorID, dTheDate, iZoneStart, iZoneEnd, oActivity, sActionContent, iOccupancy, sDestination, sCompanyName, conn, trans, sCreateUserError, sline, sGPS, sGPSNotes, iActivityId)
                If sFormFieldsSemicolon <> "" Then
                    If bSuccess Then
                        Dim atts = sFormFieldsSemicolon.Split(";")
                        For Each sFormField As String In atts
                            If sFormField <> "" AndAlso sFormField <> "null" Then
                                Dim sFieldID = sFormField.Substring(3, sFormField.IndexOf("+") - 3)
                                Dim sFieldValue = sFormField.Substring(sFormField.IndexOf("value=") + 6)
                                bSuccess = SaveActivityFormFieldResponse(iHandheldUserID, iHandheldReaderID, sFieldID, iActivityId, sFieldValue, bGranted, sTimestampSQL, conn, trans, sCreateUserError)
                            End If
                        Next
                    End If
                End If

                If Not String.IsNullOrEmpty(sItemCheckedInOrOutSemicolonDelimited) Then
                    If bSuccess Then
                        Dim checkedInOrOutAction = "checked_out"
                        If bGatewayEnter = True Then checkedInOrOutAction = "checked_in"
                        Dim lstItemIDs As New List(Of String)
                        For Each sItemID As String In sItemCheckedInOrOutSemicolonDelimited.Split(";"c, ","c)
                            Dim iItemID As Integer
                            If Integer.TryParse(sItemID.Trim(), iItemID) Then lstItemIDs.Add(iItemID.ToString())
                        Next
                        If lstItemIDs.Count = 0 Then lstItemIDs.Add("-1")
                        Dim sSql = "UPDATE users_udfs set updated_at=NOW(), status='" & checkedInOrOutAction & ":" & sTimestampSQL & "' WHERE id IN (" & String.Join(",", lstItemIDs) & ")"
                        Dim iret = ExecuteNonQuery(sSql, sCreateUserError, conn, trans)
                        If iret <= 0 Then
                            sMessage &= vbCrLf & "Error Saving Item CheckedIn/Out State: " & sCreateUserError
                        Else
                            sMessage &= vbCrLf & iret & " items marked as " & checkedInOrOutAction
                        End If
                    End If
                End If

                If bVisitCreatedOrUpdated And bSuccess Then
                    If g_Settings.PrintVisitorBadgesOnCheckin Then
                        If bGranted AndAlso Date.TryParse(sTimestampSQL, Now.AddMinutes(-60)) Then
                            DispatchVisitorBadgePrinting(iBadgeID, iDoorID, conn, trans)
                        End If
                    End If
                    If iActivityId <> -1 Then
                        'Find the activities image if it exists
                        Dim iImageID = -1
                        Dim drs = GetDataRowsBySQL("SELECT * from activity_attachments where activity_attachments.activity_type=1 AND activity_attachments.activity_id = " & iActivityId & " ORDER BY id ASC LIMIT 1", conn, trans)
                        If drs IsNot Nothing AndAlso drs.Count > 0 Then
                            StoreImageInDB(drs(0)("image"), iHandheldUserID, iImageID, False, sCreateUserError, conn, trans)
                        End If
                    End If
                End If

                If Not bSuccess Then sMessage = "Entry Not Saved: " & sCreateUserError & " - Content: " & sline
                If bSuccess Then
                    'For analytics feature, check and save user count data if available
                    If sline.Contains("poly_table") AndAlso sline.Contains("poly_id") AndAlso sline.Contains("count") Then
                        Dim polyTable = -1
                        Dim polyId = -1
                        Dim polyCount = -1
                        If Not Integer.TryParse(ParseURL(sline, "poly_table"), polyTable) Then
                            polyTable = -1
                        End If
                        If Not Integer.TryParse(ParseURL(sline, "poly_id"), polyId) Then
                            polyId = -1
                        End If
                        If Not Integer.TryParse(ParseURL(sline, "count"), polyCount) Then
                            polyCount = -1
                        End If
                        If polyTable <> -1 AndAlso polyId <> -1 AndAlso polyCount <> -1 Then
                            bSuccess = SaveUserAccessCount(iHandheldUserID, polyTable, polyId, polyCount, conn, trans, sCreateUserError)
                            If bSuccess Then
                                WriteLog("User access count updated", LOG_TYPE.DEBUG, LOG_SOURCE.SYSTEM)
                            Else
                                sMessage = "USER ACCESS COUNT UPDATE Error: Record Not Saved. Error: " & sCreateUserError & " Content: " & sline
                            End If
                        Else
                            WriteLog("USER ACCESS COUNT UPDATE: Invalid data", LOG_TYPE.DEBUG, LOG_SOURCE.SYSTEM)
                        End If
                    End If
                End If

            ElseIf InStr(sRequestContent.ToLower, "verify", CompareMethod.Text) > 0 Then
                Dim bGranted = True
                If (sActionContent = "ALLOW" Or sActionContent.ToUpper = "ACCESS GRANTED") AndAlso iHandheldUserID <> -1 Then
                    bGranted = True
                ElseIf sActionContent.StartsWith("WARN:") Then
                    bGranted = True
                Else
                    bGranted = False
                End If
                Dim sZoneToVerify = ParseURL(sline, "zone_id")
                Dim iZoneToVerify = -1
                Integer.TryParse(sZoneToVerify, iZoneToVerify)
                bSuccess = SaveVerifyActivity(sBadgeNo, iHandheldUserID, bGranted, iHandheldReaderID, sTimestampSQL, iZoneToVerify, sActionContent, conn, trans, sCreateUserError, sline)
                If bSuccess = False Then
                    sMessage = "Verify Not Saved: " & sCreateUserError & " - Content: " & sline
                End If

            ElseIf sRequestContent.ToLower() = "muster" Then
                Dim iCurrentZone = -1
                Dim iReportedZone = -1
                Integer.TryParse(ParseURL(sline, "current_zone_id"), iCurrentZone)
                If iCurrentZone < 1 Then
                    iCurrentZone = Val(GetFieldFromField(iHandheldUserID, "user_occupancy", "current_zone_id", -1, conn, trans, "id", ""))
                End If
                If iCurrentZone = 0 Then
                    iCurrentZone = -1
                End If
                Dim sZoneID = ParseURL(sline, "zone_id")
                If sZoneID <> "" Then
                    iReportedZone = Val(sZoneID)
                End If
                Dim iMusterSiteID = -1
                Dim sMusterSiteID = ParseURL(sline, "muster_site_id")
                If Not String.IsNullOrEmpty(sMusterSiteID) Then
                    Integer.TryParse(sMusterSiteID, iMusterSiteID)
                Else
                    iMusterSiteID = ExecuteScalarQuery("SELECT reader_profiles.mustering_group_id as mustering_group_id from readers left join reader_profiles on readers.profile_id=reader_profiles.id where readers.id = " & iHandheldReaderID, "", conn, trans)
                End If
                bSuccess = SaveMusterActivity(iHandheldReaderID, iBadgeID, sBadgeNo, sTimestampSQL, iHandheldUserID, iDoorID, sHandheldLastName & ", " & sHandheldFirstName, iCurrentZone, iReportedZone, iMusterSiteID, oActivity, sActionContent, conn, trans, sCreateUserError)
                If bSuccess Then
                    'Check if this is a first muster for this group
                    If XPressEntryServicesHost.modXpressEntry.IsFirstMusterActivityForSite(iMusterSiteID, conn, trans) Then
                        If XPressEntryServicesHost.modXpressEntry.g_Settings.MusterUsersInMusterZonesOnStart Then
                            If AddMusterActivitiesForUsersInMusterZones(iMusterSiteID, conn, trans, iHandheldReaderID, lstActivities, sActionContent, sCreateUserError) = False Then
                                XPressEntryServicesHost.modXpressEntry.AddToAppSpecificDatabaseLog($"Failed to Add Muster Activities for current muster zone occupants: {sCreateUserError}", LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                            End If
                        End If
                    End If
                End If

                If Not bSuccess Then sMessage = "Entry Not Saved: " & sCreateUserError & " - Content: " & sline
                If bSuccess = False Then
                    sMessage = "MUSTER activity Not Saved: " & sCreateUserError & " - Content: " & sline
                End If

            ElseIf sRequestContent.ToLower() = "finish_muster" Then
                Dim sFilteredZones As String = ""
                Dim iMusterGroupID_Finish = -1
                Dim sMusterSiteID_Finish = ParseURL(sline, "muster_site_id")
                Dim strReaderName = GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                If iHandheldReaderID <> -1 Then
                    If Not String.IsNullOrEmpty(sMusterSiteID_Finish) Then
                        Integer.TryParse(sMusterSiteID_Finish, iMusterGroupID_Finish)
                    Else
                        'SQL to get muster_group_id via reader_id
                        If iHandheldReaderID <> -1 Then
                            Dim dt = GetDataTableBySQL("SELECT mg.id, msmz.zone_id from muster_sites as mg 
                          INNER JOIN reader_profiles as rp on rp.mustering_group_id=mg.id 
                          INNER JOIN readers on readers.profile_id=rp.id AND readers.id=" & iHandheldReaderID & " 
                          LEFT JOIN muster_sites_monitored_zones msmz ON msmz.muster_site_id = mg.id AND msmz.deleted_at IS NULL ", conn, trans, sCreateUserError)
                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                Dim sBuilder As New StringBuilder
                                sBuilder.Append("(")
                                For Each dr As DataRow In dt.Rows
                                    If iMusterGroupID_Finish = -1 Then iMusterGroupID_Finish = NullToInteger(dr("id"), -1)
                                    If Not IsDBNull(dr("zone_id")) Then sBuilder.Append(dr("zone_id")).Append(",")
                                Next
                                If sBuilder.Length > 1 Then
                                    sBuilder.Remove(sBuilder.Length - 1, 1)
                                    sBuilder.Append(")")
                                    sFilteredZones = sBuilder.ToString
                                End If
                            End If
                        End If
                    End If
                    Dim strTitle = "Muster Finished on Reader " & strReaderName & vbCrLf & "At Time: " & sTimestamp
                    Dim sSQLMusterCheck = "select count(id) from muster_activities where deleted_at IS NULL and muster_id IS NULL "
                    If sFilteredZones <> "" AndAlso sFilteredZones <> "-1" Then
                        strTitle &= vbCrLf & "for limited zones: " & sFilteredZones
                        sSQLMusterCheck &= " AND ((zone_start_id IN " & sFilteredZones & ") OR (zone_end_id IN " & sFilteredZones & "))"
                    End If
                    Dim strMusterTitle = Format(Now, "yyyyMMddHHmm") & " - Evacuation Event from Reader"
                    Dim iActivitiesCount = ExecuteScalarQuery(sSQLMusterCheck, g_sConn, conn, trans, sCreateUserError)
                    If iActivitiesCount = 0 Then
                        sMessage = "MUSTER FINISH ERROR : NO ACTIVITIES; " & " Reader: " & GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                    Else
                        FinishMuster(iMusterGroupID_Finish, strMusterTitle, strTitle, False, iFinishedMusterID, conn, trans)
                        sMessage = "MUSTER FINISH SENT: Name" & strMusterTitle & ";Description: " & strTitle & " Reader: " & GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                    End If
                Else
                    sMessage = "MUSTER FINISH SENT BUT INVALID READER " & " Reader: " & GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                End If
                AddToAppSpecificDatabaseLog(sMessage, LOG_TYPE.DEBUG, LOG_SOURCE.SYSTEM)
            Else
                If InStr(sRequestContent.ToLower, "create_user", CompareMethod.Text) > 0 OrElse InStr(sRequestContent.ToLower, "update_user", CompareMethod.Text) Then
                    Dim sGuestSalutation = ParseURL(sline, "salutation")
                    Dim sGuestGender = ParseURL(sline, "gender")
                    Dim sGuestTitle = ParseURL(sline, "title")
                    Dim sGuestEmail = ParseURL(sline, "email")
                    Dim sVisitLeaveDate = ParseURL(sline, "end_date")
                    Dim sGuestAddress1 = ParseURL(sline, "address1")
                    Dim sGuestAddress2 = ParseURL(sline, "address2")
                    Dim sGuestCity = ParseURL(sline, "city")
                    Dim sGuestState = ParseURL(sline, "state")
                    Dim sGuestZip = ParseURL(sline, "zip")
                    Dim sGuestTelephone1 = ParseURL(sline, "telephone1")
                    Dim sGuestTelephone2 = ParseURL(sline, "telephone2")
                    Dim sGuestCompany = ParseURL(sline, "company")
                    Dim sGuestRawScan = ParseURL(sline, "raw_scan")
                    Dim sGuestTemplateType = ParseURL(sline, "template_type")
                    Dim sGuestFingerprint1Template = ParseURL(sline, "fp1_template")
                    Dim sGuestFingerprint2Template = ParseURL(sline, "fp2_template")
                    Dim sGuestFingerprint1Raw = ParseURL(sline, "fp1_raw")
                    Dim sGuestFingerprint2Raw = ParseURL(sline, "fp2_raw")
                    Dim sGuestIDImage = ParseURL(sline, "id_image")
                    Dim sGuestRoleID = ParseURL(sline, "role_id")
                    Dim sGuestGroupIDList = ParseURL(sline, "group_id")
                    Dim sGuestCompanyID = ParseURL(sline, "company_id")
                    Dim sGuestMiddleName = ParseURL(sline, "middle_name")
                    Dim sGuestIsVisitor = ParseURL(sline, "is_visitor")
                    Dim bGuestIsVisitor As Boolean = False
                    If Not String.IsNullOrEmpty(sGuestIsVisitor) Then
                        Boolean.TryParse(sGuestIsVisitor, bGuestIsVisitor)
                    End If

                    iHandheldUserID = CInt(ParseURL(sline, "id"))
                    Dim bIsCreate = InStr(sRequestContent.ToLower, "create_user", CompareMethod.Text) > 0
                    bSuccess = CreateOrUpdateGuestUser(bIsCreate, iHandheldUserID, sHandheldFirstName, sHandheldLastName, sGuestMiddleName, sGuestRoleID, sGuestGroupIDList, sGuestCompanyID, sBadgeNo, sAlternateBadgeNo, sEmployeeNo, sActionContent, sGuestIDImage, sCreateUserError, sGuestSalutation, sGuestGender, sGuestTitle, sGuestEmail, sGuestAddress1, sGuestAddress2, sGuestCity, sGuestState, sGuestZip, sGuestTelephone1, sGuestTelephone2, -1, sGuestCompany, sGuestRawScan, sGuestTemplateType, sGuestFingerprint1Template, sGuestFingerprint2Template, sGuestFingerprint1Raw, sGuestFingerprint2Raw, bGuestIsVisitor, , , sVisitLeaveDate, , conn, trans)
                    If iHandheldUserID <> -1 Then
                        sHandheldUserName = sHandheldLastName & ", " & sHandheldFirstName
                    End If
                    bUserCreated = bSuccess
                    If bSuccess = False Then
                        sMessage = "Invalid Data! " & IIf(bIsCreate, "Create", "Update") & " User Not Saved. Content: " & sline
                    End If
                ElseIf InStr(sRequestContent.ToLower, "update_reader", CompareMethod.Text) > 0 Then
                    Dim sZoneID As String = ParseURL(sline, "zone_id")
                    Dim sqlUpdate = "UPDATE readers set door_id=" & iDoorID
                    sqlUpdate &= ", updated_at = NOW() "
                    sqlUpdate &= " WHERE readers.id=" & iHandheldReaderID
                    bSuccess = ExecuteNonQuery(sqlUpdate, sCreateUserError, conn, trans) > 0
                    If bSuccess = True Then
                        Try
                            ReaderDoorChanged(New ReaderData(GetDataRowFromTable(iHandheldReaderID, "readers", , , conn, trans)))
                        Catch ex As Exception

                        End Try
                    Else
                        sMessage = "READER UPDATE Error: Record Not Saved. Error: " & sCreateUserError & " Content: " & sline
                    End If
                ElseIf InStr(sRequestContent.ToLower, "add_credentials", CompareMethod.Text) > 0 Then
                    bSuccess = True
                    If iHandheldUserID = -1 Then
                        'We have to create a new unknown user to add these credentials 
                        Dim iID = -1
                        Dim sGroupID As String = GetIDFromField("All Access", "groups", , , False, conn, trans)
                        Dim sRoleID As String = GetIDFromField("Entrant", "roles", , , False, conn, trans)
                        Dim sCompanyID As String = GetIDFromField("Default Company", "companies", , , False, conn, trans)
                        bUserCreated = CreateOrUpdateGuestUser(True, iID, "Unknown", "Unknown", "", sRoleID, sGroupID, sCompanyID, sBadgeNo, sAlternateBadgeNo, sEmployeeNo, , "", , , , , , , , , , , , , , , , , , , , , , , , , , conn, trans)
                        If iID <> -1 Then
                            iHandheldUserID = iID
                        Else
                            AddToAppSpecificDatabaseLog("Failure on create user", LOG_TYPE.ERROR, LOG_SOURCE.SYSTEM)
                        End If
                    End If
                ElseIf InStr(sRequestContent.ToLower, "panic_alert", CompareMethod.Text) > 0 Then
                    Dim sReader = GetFieldFromID(iHandheldReaderID, "readers", , , conn, trans)
                    Dim sDoor = GetFieldFromID(iDoorID, "doors", , , conn, trans)
                    Dim sGPS As String = ParseURL(sline, "reader_gps")
                    Dim iEnterExitValue As Integer = CInt(ParseURL(sline, "enter_exit"))
                    Dim iUserId As Integer = CInt(ParseURL(sline, "user_id"))

                    bSuccess = SavePanicAlert(sReader, sDoor, sGPS, sTimestampSQL, conn, trans, sCreateUserError)
                    If bSuccess = True Then
                        sMessage = "PANIC ALERT: " & sActionContent
                        Dim TSQL = "Panic Alert From Reader - " & sReader & vbCrLf & " Door - " & sDoor & vbCrLf
                        If Not String.IsNullOrEmpty(sGPS) Then
                            TSQL &= vbCrLf & " GPS - " & sGPS & vbCrLf
                        End If
                        Dim iID As Integer = -1
                        bSuccess = SaveAlarmActivity(AlarmType.alarm_type_alert, AlarmSourceType.alarm_source_external, sReader, iHandheldReaderID, iDoorID, iUserId, iEnterExitValue, sTimestampSQL, TSQL, sGPS, sline, oActivity, conn, trans, sCreateUserError, iID)
                        If bSuccess Then
                            AlarmCreatedCallback(oActivity)
                            sMessage &= "; Panic Alarm Activity Saved"
                        Else
                            sMessage &= "; Failed to Save Panic Alarm Activity"
                        End If
                    Else
                        sMessage = "Invalid Data! Panic Alert Not Saved in Alerts. Content: " & sRequestContent
                    End If
                ElseIf InStr(sRequestContent.ToLower, "reader_location", CompareMethod.Text) > 0 Then
                    ' New Reader Location structure 
                    bSuccess = SaveReaderGPSLocation(iHandheldReaderID, sActionContent, conn, trans, sCreateUserError)
                    If bSuccess Then
                        WriteLog("Reader GPS location updated", LOG_TYPE.DEBUG, LOG_SOURCE.SYSTEM)
                        Dim sLocationSQL As String = "SELECT * FROM reader_locations WHERE reader_id=" & iHandheldReaderID
                        ReaderLocationUpdatedCallback(New ReaderLocationData(GetDataRowFromTable(-1, "reader_locations", sLocationSQL, sCreateUserError, conn, trans)))
                    Else
                        sMessage = "READER LOCATION UPDATE Error: Record Not Saved. Error: " & sCreateUserError & " Content: " & sline
                    End If

                End If
            End If


        End If
        If InStr(sCreateUserError, "Duplicate", CompareMethod.Binary) > 0 Then
            bDuplicateEntry = True
            sMessage &= "; Duplicate entry"
            ' Custom formatted log with IP address to display in Analytics
            sMessage = Format(Now, "HH:mm:ss.ff") & " : " & sClientEndpoint & " : " & sMessage

            Me.cHTTPServer_ServerError(sMessage)
            ' Duplicate entries should still be forwarded 
            bSuccess = True
        Else
            If bSuccess = False Then
                ' Custom formatted log with IP address to display in Analytics
                sMessage = Format(Now, "HH:mm:ss.ff") & " : " & sClientEndpoint & " : " & sMessage
                Me.cHTTPServer_ServerError(sMessage)
            End If
        End If

        If Not bDuplicateEntry Then
            If bSuccess Then
                iValidEventsCount += 1
                If oActivity IsNot Nothing Then
                    lstActivities.Add(oActivity)
                End If
            End If
        End If

        Return bSuccess
    End Function


End Class
