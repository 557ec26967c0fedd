' Stores badge-related records and links each granted badge activity to the same user's
' neighbouring granted activity in another zone. ProcessBadgeActivityPairing picks a direction
' from the end zone's zone_outside flag and rewrites paired_activity_id links. The Save and Insert
' routines write messages, form field responses, attachments, images and biometric templates, each
' on either the caller's connection and transaction or a connection they open and close on
' g_sConn. The remaining routines load tables into DataTables, count zone occupancy, fill a muster
' grid row and convert strings and bytes. Passing the same conn and trans through these calls lets
' several writes share one transaction.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports Ralvaria.Alerts.Voice
Imports System.Drawing.Printing
Imports System.Windows.Forms

Imports Ralvaria.Utilities
Imports System.ServiceModel.Web
Imports XPressReports
Imports Ralvaria.ScheduleTimer.Scheduler
Imports Ralvaria.DatabaseSync.modDatabase
Imports System.Text.RegularExpressions
Imports Twilio.Types
Imports XPressBadge.PrintingAndEncoding
Imports Ralvaria.Alerts
Imports XPressEntryServicesHost.clsNetworkReaderControl
Imports Ralvaria.Utilities.Logging
Imports XPressBadge.VM
Imports MailBee.TxProtocols
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.Common

Partial Public Module modXpressEntry


    ''' <summary>
    ''' Pairs the badge activity with the user's previous or next granted activity in another zone.
    ''' </summary>
    ''' <returns></returns>
    Public Function ProcessBadgeActivityPairing(iBadgeActivityID As Integer, iUserID As Integer, iZoneEndID As Integer,
                               bAccessGranted As Boolean,
                               Optional conn As DbConnection = Nothing,
                               Optional trans As DbTransaction = Nothing,
                               Optional ByRef sErr As String = "") As Boolean


        Dim sSQL As String = ""
        Dim bRetVal As Boolean = False

        ' A disabled setting returns True, so callers treat skipped pairing as success rather than
        ' failure.
        If g_Settings.ProcessBadgeActivityPairing = False Then
            'means disabled inside server settings
            Return True 'Not a failure
        End If

        ' Denied access, a user or zone of -1, or an activity ID of zero or less fails at once.
        ' sErr then lists the four inputs so the log shows which one was rejected.
        If bAccessGranted = False OrElse iUserID = -1 OrElse iZoneEndID = -1 OrElse iBadgeActivityID <= 0 Then
            sErr = "Pairing Failed Sanity Check- " + vbNewLine +
                    "Badge Activity ID- " & iBadgeActivityID & vbNewLine +
                    "User ID- " & iUserID & vbNewLine +
                    "Zone ID- " & iZoneEndID & vbNewLine +
                    "Access Granted- " & bAccessGranted.ToString()

            Return False
        End If
        Dim sBaseSQL = ""

        ' Candidate partners are this user's granted, undeleted activities in a different end
        ' zone, excluding the current row. The LEFT JOIN adds the timestamp of whatever each
        ' candidate is already paired to, exposed as paired_timestamp, or NULL when it has no
        ' partner row.
        sBaseSQL = "SELECT *, paired_act.timestamp as paired_timestamp " +
            "FROM badge_activities ba " +
            " LEFT JOIN badge_activities paired_act ON paired_act.id = ba.paired_activity_id " +
            " WHERE " +
            " ba.entry_granted <> 0 " +
            " AND " +
            " ba.deleted_at IS NULL " +
            " AND ba.user_id = " & iUserID & " AND ba.zone_end_id <> " & iZoneEndID & " AND ba.id <> " & iBadgeActivityID

        Dim sCurrentActivityTS = Format(CType(GetFieldFromDB("badge_activities", "id = " & iBadgeActivityID, g_sConn, "timestamp", "", conn, trans), Date), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        ' ORDER BY with LIMIT 1 selects the single nearest earlier candidate. The next line
        ' selects the nearest later one the same way.
        Dim sPreviousActivityWhere = " AND ba.timestamp < '" & sCurrentActivityTS & "' ORDER by ba.timestamp DESC LIMIT 1"
        Dim sNextActivityWhere = " AND ba.timestamp > '" & sCurrentActivityTS & "' ORDER by ba.timestamp ASC LIMIT 1"
        'Previous is dependent on if you came into the building or not. 
        If ExecuteScalarQuery("SELECT zone_outside from zones where id=" & iZoneEndID, "", conn, trans, sErr) Then
            '0. If you came in to the building
            '1. If the last activity had a pair, do not change pairings
            '2. If the last activity does not have a pair 
            ' a. if the last activity is before the other last activity with the same pair then do not pair
            ' b. if the last activity is after the other activity with the same pair, unpair that activity, and pair the last activity to the new activity.
            sSQL = sBaseSQL + sPreviousActivityWhere
            ' This branch runs when the end zone is flagged zone_outside. It takes the nearest
            ' earlier activity in another zone and considers pointing it at the current one.
            Dim sql_dr = GetDataRowsBySQL(sSQL, conn, trans, sErr, -1)
            ' With no earlier candidate the function returns False, even though no statement
            ' failed.
            If sql_dr Is Nothing OrElse sql_dr.Count = 0 Then
                Return False 'Failure
            End If
            Dim iPrevActivityID = -1
            ' An earlier activity that is already paired keeps its partner when that partner is
            ' missing or earlier than the current activity. It is re-pointed only when its partner
            ' is later. Example: previous P is paired to X, and X is later than current C, so C
            ' sits closer and P is re-paired to C.
            If NullToInteger(sql_dr(0)("paired_activity_id"), -1) <> -1 Then
                If IsDBNull(sql_dr(0)("paired_timestamp")) OrElse Format(CDate(sql_dr(0)("paired_timestamp")), "yyyy-MM-dd HH:mm:ss.FFFFFFF") < sCurrentActivityTS Then
                    iPrevActivityID = -1
                Else
                    iPrevActivityID = CInt((sql_dr(0)("id")))
                End If
            Else
                iPrevActivityID = CInt((sql_dr(0)("id")))
            End If
            ' bRetVal becomes True only when the update runs without a negative result. When no
            ' re-pairing is chosen, the function returns False.
            If iPrevActivityID <> -1 Then
                sSQL = "UPDATE badge_activities set updated_at=NOW(),paired_activity_id=" & iBadgeActivityID & " WHERE id = " & iPrevActivityID
                bRetVal = True
                If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                    bRetVal = False
                End If
            End If

        Else
            '0. If you went out of the building
            '1. if the last activity is paired with a previously exist activity, then unpair both. (because you went into the building second time)
            '2. if there is no activity after that with this current activity as its pair , then pair up
            '3. unpair other activities of the current user which are before the current activity and are paired with a later activity.
            sSQL = sBaseSQL + sNextActivityWhere
            ' This branch runs when the end zone is not outside. It finds the nearest later
            ' activity in another zone and links the current activity forward to it. In both
            ' branches the earlier row stores the later row's ID.
            Dim sql_dr = GetDataRowsBySQL(sSQL, conn, trans, sErr, -1)
            If sql_dr Is Nothing OrElse sql_dr.Count = 0 Then
                Return False 'Failure
            End If
            Dim iNextActivityID = -1
            ' A NULL id maps to -1, which falls through to the empty Else below and returns False.
            iNextActivityID = NullToInteger(sql_dr(0)("id"), -1)

            If iNextActivityID > 0 Then
                'There is an activity in the future

                Dim iActivityID = -1

                'find a previous activity which is equal to the newest activity but pairs earlier than the current older activity
                sSQL = "SELECT ID from badge_activities " &
                 " WHERE deleted_at IS NULL AND entry_granted <> 0 AND paired_activity_id = " &
                 iNextActivityID & " AND timestamp < '" & sCurrentActivityTS & "' LIMIT 1"
                ' This looks for an earlier activity already pointing at the same later activity.
                ' The current activity is closer, so that older link is cleared first.
                Dim iOldPairedID = ExecuteScalarQuery(sSQL, "", conn, trans, "")

                If iOldPairedID > 0 Then
                    sSQL = "UPDATE badge_activities set paired_activity_id=NULL " &
                            " WHERE id = " & iOldPairedID
                    ' The row count is stored in iActivityID but does not affect the return value.
                    iActivityID = ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
                End If

                'IF there is someone forward with the same pair, do not update
                sSQL = "SELECT ID from badge_activities " &
                    " WHERE deleted_at IS NULL AND entry_granted <> 0 " &
                    " AND paired_activity_id = " & iNextActivityID & " AND timestamp > '" & sCurrentActivityTS & "' LIMIT 1"
                Dim iExists = ExecuteScalarQuery(sSQL, "", conn, trans, "")
                If iExists > 0 Then
                    Return False
                End If

                'if all areas are cleared pair the first last activity which is pairless to the newly generated activity
                sSQL = "UPDATE badge_activities set paired_activity_id=" & iNextActivityID & " WHERE id = " & iBadgeActivityID

                ' The current activity now points forward to the next one. Only this statement
                ' decides the return value of this branch.
                iActivityID = ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
                bRetVal = True
                If iActivityID < 0 Then
                    bRetVal = False
                End If

                'search backwards and identify any other activities which matches this person's activities and match with current activity time

                sSQL = "UPDATE badge_activities set updated_at=NOW(), paired_activity_id=NULL " &
                    " WHERE timestamp <  '" & sCurrentActivityTS & "' AND badge_activities.entry_granted <> 0 " &
                    " AND " &
                    " badge_activities.deleted_at IS NULL " &
                    " AND badge_activities.user_id = " & iUserID &
                    "  AND paired_activity_id IS NOT NULL and '" & sCurrentActivityTS & "' < (select timestamp from badge_activities bap where bap.id = badge_activities.paired_activity_id) "

                ' Earlier links for this user that jump over the current timestamp are cleared,
                ' because their span now contains the current activity. Example: A before C is
                ' paired to D after C, so A is unpaired. The row count is ignored.
                iActivityID = ExecuteNonQuery(sSQL, sErr, conn, trans, 0)

            Else
                'If iNextActivityID is less than 0 then there is no activity in the future to pair with.  Do nothing
            End If
        End If

        ' False unless a pairing update actually ran without error.
        Return bRetVal
    End Function


    ''' <summary>
    ''' Saves an activity form field response.
    ''' </summary>
    ''' <param name="iUserID"></param>
    ''' <param name="iReaderID"></param>
    ''' <param name="iActivityFormFieldID"></param>
    ''' <param name="iBadgeActivityID"></param>
    ''' <param name="sValue"></param>
    ''' <param name="bAccessGranted"></param>
    ''' <param name="sUnixTimeStamp">Time in unix seconds, at the moment when the value was scanned.</param>
    ''' <param name="conn"></param>
    ''' <returns></returns>
    Public Function SaveActivityFormFieldResponse(iUserID As Integer, iReaderID As Integer, iActivityFormFieldID As Integer, iBadgeActivityID As Integer, sValue As String, bAccessGranted As Boolean, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean

        Dim sSQL As String = ""
        Dim sSQL2 As String = ""
        Dim bNewConnCreated = False
        Try
            ' One UTC time stamps both statements, so the response row's created_at and updated_at
            ' match the user's updated_at.
            Dim dtc = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
            Dim o_sql_params As List(Of DbParameter) = New List(Of DbParameter)
            o_sql_params.Add(NewDbParameter("@user_id", DbType.Int32, iUserID, -1))
            o_sql_params.Add(NewDbParameter("@reader_id", DbType.Int32, iReaderID, -1))
            o_sql_params.Add(NewDbParameter("@activity_form_field_id", DbType.Int32, iActivityFormFieldID, -1))
            o_sql_params.Add(NewDbParameter("@badge_activity_id", DbType.Int32, iBadgeActivityID, -1))
            o_sql_params.Add(NewDbParameter("@value", DbType.String, sValue, -1))
            o_sql_params.Add(NewDbParameter("@was_valid", DbType.Boolean, bAccessGranted, -1))
            o_sql_params.Add(NewDbParameter("@created_at", DbType.DateTime, dtc, -1))
            o_sql_params.Add(NewDbParameter("@updated_at", DbType.DateTime, dtc, -1))

            sSQL = "INSERT INTO form_field_responses (user_id,reader_id, activity_form_field_id, badge_activity_id, value, was_valid, created_at,updated_at) VALUES (@user_id, @reader_id, @activity_form_field_id, @badge_activity_id, @value, @was_valid, @created_at,@updated_at)"

            ' A connection is opened here only when the caller passed none. It is closed below, or
            ' in the Catch, and a caller's connection is left open.
            If conn Is Nothing Then
                bNewConnCreated = True
                conn = NewDBConnection(g_sConn)
                conn.Open()
            End If


            ' The return value is set again after the users update, so the function reports
            ' success only when both statements succeed.
            If ExecuteNonQuery(sSQL, o_sql_params, sErr, conn, trans) > 0 Then
                ' sErr is appended to with &=, so the caller's existing text is kept and the SQL
                ' trace is added after it.
                sErr &= vbNewLine & "Record Inserted : " & sSQL
                SaveActivityFormFieldResponse = True 'Success
            Else
                sErr &= vbNewLine & "SQL did not insert entry : " & sSQL
                SaveActivityFormFieldResponse = False 'Failure
            End If


            Dim o_sql_params2_param As List(Of DbParameter) = New List(Of DbParameter)
            ' The scan time is stored as the text passed in, not converted to a date.
            o_sql_params2_param.Add(NewDbParameter("@last_form_field_response", DbType.String, sUnixTimeStamp, -1))
            o_sql_params2_param.Add(NewDbParameter("@user_id", DbType.Int32, iUserID, -1))
            o_sql_params2_param.Add(NewDbParameter("@updated_at", DbType.DateTime, dtc, -1))

            sSQL2 = "UPDATE USERS set last_form_field_response = @last_form_field_response, updated_at = @updated_at where id = @user_id"

            ' The users update runs even when the insert failed, because ExecuteNonQuery is
            ' evaluated before the flag. The flag then forces the overall result to False.
            If ExecuteNonQuery(sSQL2, o_sql_params2_param, sErr, conn, trans) > 0 AndAlso SaveActivityFormFieldResponse Then
                sErr &= vbNewLine & "Record Inserted : " & sSQL
                SaveActivityFormFieldResponse = True 'Success
            Else
                sErr &= vbNewLine & "SQL did not insert entry : " & sSQL
                SaveActivityFormFieldResponse = False 'Failure
            End If

            If bNewConnCreated Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        Catch ex As Exception
            SaveActivityFormFieldResponse = False 'Failure
            sErr &= vbNewLine & "SaveActivityFormFieldResponse Activity : " & ex.Message & " : " & sSQL
            ' Only a connection opened by this function is closed on error. A caller-supplied conn
            ' stays open for the caller's transaction.
            If bNewConnCreated AndAlso conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try

    End Function

    Public Sub AddActivityAttachments(iActivityID As Integer, iActivityType As Integer, sMessage As String, conn As DbConnection, trans As DbTransaction)
        Dim iCount As Integer = 0
        Dim o_attachments As New List(Of String)
        'Grab each of the possible attachments until there is no more
        Dim sLastValue As String
        ' This reads attachment_1, attachment_2 and so on from the message until the first empty
        ' or missing value. Example: with attachment_1 and attachment_3 present, only attachment_1
        ' is collected.
        Do While True
            iCount += 1
            sLastValue = ParseURL(sMessage, "attachment_" + iCount.ToString())

            If String.IsNullOrEmpty(sLastValue) Then
                'exit when we go through all the numbers
                iCount -= 1
                Exit Do
            End If
            o_attachments.Add(sLastValue)
        Loop

        ' Each attachment is inserted on its own, so a failure is logged and the loop moves on.
        ' Text that is not valid Base64 makes Convert.FromBase64String throw, and the Catch below
        ' handles it.
        For Each sAttachmentData In o_attachments
            Try
                Dim o_cols As New List(Of String) From {
                    "image"
                }
                Dim o_vals As New List(Of Object) From {
                    Convert.FromBase64String(sAttachmentData)
                }

                o_cols.Add("activity_id")
                o_vals.Add(iActivityID)
                o_cols.Add("activity_type")
                o_vals.Add(iActivityType)
                o_cols.Add("created_at")
                ' created_at and updated_at come from separate calls, so they can differ slightly.
                o_vals.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())
                o_cols.Add("updated_at")
                o_vals.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

                Dim sError = ""
                ' The insert uses the caller's conn and trans, so attachments commit or roll back
                ' with the activity they belong to.
                If Not InsertRecord(o_cols, o_vals, "activity_attachments", g_sConn, 0, conn, trans, sError, False, -1) Then
                    AddToAppSpecificDatabaseLog("Error Inserting Attachment: " + sError, LOG_TYPE.Error, LOG_SOURCE.DESKTOP)
                Else
                    AddToAppSpecificDatabaseLog("Attachment added to activity of type: " & iActivityType & " with id:" & iActivityID, LOG_TYPE.Information, LOG_SOURCE.DESKTOP)
                End If
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Inserting Attachment: " + GetExceptionText(ex, 25), LOG_TYPE.Error, LOG_SOURCE.DESKTOP)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The first five elements of oFields are copied into the first five cells. The grid needs at
    ''' least five columns and the array at least five items, otherwise the Catch shows a message
    ''' box and the function returns False.
    ''' </summary>
    Public Function AddSingleRecordToMusterGrid(ByRef dgv As DataGridView, oFields() As Object, Optional bInsertAtIndex0 As Boolean = False) As Boolean
        Try
            Dim Row As New DataGridViewRow()
            Row.CreateCells(dgv)
            Row.Cells(0).Value = oFields(0)
            Row.Cells(1).Value = oFields(1)
            Row.Cells(2).Value = oFields(2)
            Row.Cells(3).Value = oFields(3)
            Row.Cells(4).Value = oFields(4)
            If bInsertAtIndex0 Then
                ' Inserting at index 0 places the newest record at the top of the grid.
                dgv.Rows.Insert(0, Row)
            Else
                dgv.Rows.Add(Row)
            End If
            Row = Nothing
            AddSingleRecordToMusterGrid = True
        Catch ex As Exception
            MsgBox("Failed to retrieve activity history from database: " & ex.Message)
            AddSingleRecordToMusterGrid = False
        End Try


    End Function


    ''' <summary>
    ''' ASCII encoding turns each character outside the ASCII range into '?'.
    ''' </summary>
    Public Sub StringToByteArray(ByVal StringIn As String, ByRef ByteArray() As Byte, Optional ByVal lBytes As Integer = -1)

        Dim asciiEncoding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
        If lBytes = -1 Then
            lBytes = Len(StringIn)
        End If
        If lBytes >= 1 Then
            ' GetBytes replaces the array sized by ReDim, so its length always follows the
            ' string's length. Example: "AB" with lBytes 5 gives two bytes, 65 and 66. When lBytes
            ' is 0, or an empty string is passed with the default, ByteArray is left unchanged.
            ReDim ByteArray(0 To lBytes - 1)
            ByteArray = asciiEncoding.GetBytes(StringIn)
        End If

    End Sub


    ''' <summary>
    ''' Convert Bytes to Hex String
    ''' </summary>
    ''' <param name="arr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BytesToHex(arr() As Byte, Optional bUpperCase As Boolean = False) As String
        Dim sb As New System.Text.StringBuilder
        For Each b As Byte In arr
            ' The X2 format gives two hex digits per byte. Example: bytes 10 and 255 become
            ' "0aff", or "0AFF" when bUpperCase is True.
            sb.AppendFormat("{0:X2}", b)
        Next
        If bUpperCase Then
            BytesToHex = sb.ToString.ToUpper
        Else
            BytesToHex = sb.ToString.ToLower
        End If

    End Function

    ''' <summary>
    ''' Sending handheld control messages is not implemented.
    ''' </summary>
    Public Function SendHandheldControlMessages(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean
        Throw New NotImplementedException("Not Implemented")
    End Function


    Public Function SaveMessage(iMessageType As modXPEControlMessages.XPE_CONTROL_MESSAGES, sMessage As String,
                                iUserID As Integer, iReaderID As Integer, iDoorID As Integer,
                                sUnixTimeStamp As String, iServerGenerated As Integer,
                                Optional ByRef sErr As String = "",
                                Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
        Dim sSQL As String = ""
        Try
            Dim o_sql_params As List(Of DbParameter) = New List(Of DbParameter)
            o_sql_params.Add(NewDbParameter("message_type", DbType.Int32, iMessageType, -1))
            o_sql_params.Add(NewDbParameter("content", DbType.String, sMessage, -1))
            o_sql_params.Add(NewDbParameter("user_id", DbType.Int32, iUserID, -1))
            o_sql_params.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            o_sql_params.Add(NewDbParameter("door_id", DbType.Int32, iDoorID, -1))
            o_sql_params.Add(NewDbParameter("acknowledged", DbType.Boolean, False, -1))
            ' Any positive iServerGenerated counts as server generated. Zero or a negative value
            ' stores False.
            o_sql_params.Add(NewDbParameter("server_generated", DbType.Boolean, (iServerGenerated > 0), -1))
            ' timestamp is the application's UTC time, while created_at and updated_at take the
            ' database server's NOW().
            o_sql_params.Add(NewDbParameter("timestamp", DbType.DateTime, Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert(), -1))

            sSQL = "INSERT INTO messages (message_type,  content, user_id, reader_id, door_id, acknowledged, server_generated, timestamp,created_at,updated_at) VALUES (@message_type, @content,@user_id,@reader_id,@door_id,@acknowledged,@server_generated,@timestamp,NOW(),NOW());"

            ' sErr is overwritten here, unlike the appending done in
            ' SaveActivityFormFieldResponse.
            If ExecuteNonQuery(sSQL, o_sql_params, sErr, conn, trans) > 0 Then
                sErr = "Message Saved : " & sSQL
                SaveMessage = True 'Success
            Else
                sErr = "SQL did not save message : " & sSQL
                SaveMessage = False 'Failure
            End If
        Catch ex As Exception
            SaveMessage = False
            sErr = "Save Message : " & ex.Message & " : " & sSQL
        End Try

    End Function

    Public Function DBTableToDataTable(sTable As String, ByRef dt As DataTable, Optional sWhere As String = "") As Boolean

        Dim cn As DbConnection = Nothing
        Dim dr As DbDataReader = Nothing
        Dim cm As DbCommand = Nothing
        Dim sSQL As String = ""
        DBTableToDataTable = False

        Dim iPos As Integer

        ' Any table passed in is disposed and replaced, so callers must not keep using the old
        ' reference.
        If Not dt Is Nothing Then
            dt.Dispose()
        End If
        dt = New DataTable

        Try



            ' No query is built for "users", so sSQL stays empty. messages and reader_profiles
            ' always add WHERE, so those two need a non-empty sWhere. All other tables are ordered
            ' by name and so must have a name column.
            If Not sTable.Equals("users") Then
                If sTable.Equals("groups_zones") OrElse sTable.Equals("users_zones") Then
                    sSQL = "SELECT * FROM " & sTable
                ElseIf sTable.Equals("messages") Then
                    sSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY updated_at DESC"
                ElseIf sTable.Equals("reader_profiles") Then
                    sSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY name"
                Else
                    If sWhere <> "" Then
                        sSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY name"
                    Else
                        sSQL = "SELECT * FROM " & sTable & " ORDER BY name"
                    End If
                End If
            End If

            ' The read-only suffix is appended to the shared connection string for this load.
            cn = NewDBConnection(g_sConn & ReadOnlyString())
            cn.Open()

            cm = NewDbCommand(sSQL, cn)
            dr = cm.ExecuteReader

            dt.Load(dr)

            ' Every loaded column is made writable, so callers can edit any column of the returned
            ' table.
            For iPos = 0 To dt.Columns.Count - 1
                dt.Columns(iPos).ReadOnly = False
            Next
            dr.Close()

            ' Exceptions are swallowed, so a False result leaves dt as a new empty table with no
            ' error text.
            DBTableToDataTable = True
        Catch ex As Exception

        Finally
            ' The Finally releases the command and connection on both paths. The reader is closed
            ' explicitly only on success.
            CloseCmdAndConn(cm, cn)
        End Try
    End Function

    Public Sub FillZoneOccupancyFromUsersDT()
        Try
            Dim oDR As DataRow
            Dim iCurrentOccupancy As Integer
            Dim dtLast_Access As Date
            ' Zones flagged zone_outside = 1 are skipped. A zone whose zone_type is "Outside" is
            ' still visited but gets an occupancy of 0.
            Dim sSQL = "SELECT * FROM ZONES where zone_outside <> 1"
            Dim sUserSQL As String
            Dim sErr = ""

            For Each oDR In GetDataRowsBySQL(sSQL, Nothing, Nothing, sErr, -1)
                iCurrentOccupancy = 0
                If Not oDR.Item("zone_type").ToString.Equals("Outside") Then
                    ' Users are matched by zone name, not ID, and apostrophes are doubled so the
                    ' name fits in the SQL literal.
                    sUserSQL = "SELECT * FROM users where current_zone='" & oDR.Item("name").ToString.Replace("'", "''") & "'"
                    sErr = ""
                    For Each ouser_dr As DataRow In GetDataRowsBySQL(sUserSQL, Nothing, Nothing, sErr, -1)
                        iCurrentOccupancy += 1
                    Next
                End If
                ' Occupancy and updated_at are written only into the returned DataRows. No update
                ' statement is run here.
                oDR.Item("zone_occupancy") = iCurrentOccupancy
                ' Nothing sets the Date to its minimum value, so a NULL last_access never raises
                ' updated_at.
                dtLast_Access = Nothing
                If Not oDR.Item("last_access") Is DBNull.Value Then dtLast_Access = CType(oDR.Item("last_access"), Date)
                ' updated_at is moved up to last_access when last_access is later.
                If oDR.Item("updated_at") < dtLast_Access Then
                    oDR.Item("updated_at") = dtLast_Access
                End If
            Next


        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error computing zone occupancy: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub

    Public Sub SetUserImageField(bImageData() As Byte, iEmpID As Integer, sFieldName As String, Optional bIgnoreSize As Boolean = False,
                                 Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)

        Dim bConnPassed = conn IsNot Nothing
        Dim cm As DbCommand = Nothing

        Try

            If Not bConnPassed Then
                conn = NewDBConnection(g_sConn)
                conn.Open()
            End If

            ' sFieldName becomes both the column and the parameter name, so it must match a column
            ' of the users table.
            cm = NewDbCommand("UPDATE users SET " & sFieldName & "= @" & sFieldName & " where id = @lookup_id", conn)
            If trans IsNot Nothing Then
                cm.Transaction = trans
            End If
            ' The parameters are created empty and then given values, so the byte array is sent as
            ' binary.
            cm.Parameters.Add(NewDbParameter("@" & sFieldName, DbType.Binary, Nothing, -1))
            cm.Parameters.Add(NewDbParameter("@lookup_id", DbType.Int32, Nothing, -1))
            cm.Parameters("@" & sFieldName).Value = bImageData
            cm.Parameters("@lookup_id").Value = iEmpID
            cm.ExecuteNonQuery()

            ' updated_at is set by a second statement on the same connection and transaction,
            ' using the database's NOW().
            Dim sSQL = "update users set updated_at = NOW() WHERE id=" & iEmpID
            Dim sErr = ""
            ExecuteNonQuery(sSQL, sErr, conn, trans, 0)

        Catch ex As Exception
            ' Errors appear only in a message box. The Sub returns nothing, so callers cannot
            ' detect a failed save.
            MsgBox("Error saving " & sFieldName & "  to database: " & ex.Message)
        Finally
            ' A caller-supplied connection is left open for further work in the caller's
            ' transaction.
            If Not bConnPassed Then
                CloseCmdAndConn(cm, conn)
            End If
        End Try

    End Sub

    Public Function InsertBiometricRecord(baRawData() As Byte, baTemplate() As Byte, iUserID As Integer, iBioEngineID As Integer, sTemplateType As String) As Boolean
        Dim cn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing
        Dim bgood As Boolean = False

        Try
            ' This always uses its own connection with no transaction, so the insert commits on
            ' its own.
            cn = NewDBConnection(g_sConn)
            cn.Open()
            cmd = NewDbCommand("INSERT INTO fingerprints (" & "user_id, template, raw_data, template_type) VALUES(@user_id, @template, @raw_data, @template_type)", cn)
            cmd.Parameters.Add(NewDbParameter("@user_id", DbType.Int32, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("@template", DbType.Binary, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("@raw_data", DbType.Binary, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("@template_type", DbType.String, Nothing, -1))
            cmd.Parameters("@user_id").Value = iUserID
            cmd.Parameters("@template").Value = baTemplate
            cmd.Parameters("@raw_data").Value = baRawData
            cmd.Parameters("@template_type").Value = sTemplateType
            cmd.ExecuteNonQuery()
            ' bgood is set only after the insert completes, so any exception leaves the result
            ' False after the message box.
            bgood = True

        Catch ex As Exception
            MsgBox("Error saving biometric to database: " & ex.Message)
        Finally
            CloseCmdAndConn(cmd, cn)
        End Try

        InsertBiometricRecord = bgood

    End Function


End Module
