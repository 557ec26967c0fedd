' Records and links badge activity in the database and loads or shows related data. Pairing joins
' a granted badge activity to the nearest granted activity of the same user in a different zone.
' Whether that partner is earlier or later depends on whether the activity's end zone is flagged
' outside. The other routines store form field responses, messages, Base64 attachments, user image
' columns and fingerprint templates, and fill grids, tables and zone occupancy counts. Most
' writers take an optional connection and transaction so callers can group several writes. When no
' connection is given, they open and close their own.
Option Explicit On
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Data.SQLite
Imports Microsoft.VisualBasic.DateAndTime
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modSecurity
Imports Ralvaria.Utilities.modGlobals
Imports System.Security.Cryptography
Imports System.Text
Imports Ralvaria.Certificates.modSigning
Imports System.Runtime.Serialization.Formatters.Binary
Imports Ralvaria.Utilities.Logging
Imports XPressReports

Partial Public Module modXpressEntry


    ''' <summary>
    ''' Pairs by writing paired_activity_id. When the end zone is outside, the nearest earlier
    ''' candidate is pointed at this activity. Otherwise this activity is pointed at the nearest
    ''' later candidate, and stale pointers around that candidate are cleared. Returns True when the
    ''' final pairing update does not report a negative count. Returns False when no candidate
    ''' qualifies or the candidate is already closed.
    ''' </summary>
    Public Function ProcessBadgeActivityPairing(iBadgeActivityID As Integer, iUserID As Integer, iZoneEndID As Integer, bAccessGranted As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean
        'first we have to update the current activity with iPairedActivityID
        Dim strSQL As String = ""
        Dim bRetVal As Boolean = False
        ' With pairing switched off in settings, the caller gets success and nothing is written.
        If g_Settings.ProcessBadgeActivityPairing = False Then Return True
        ' -1 is the "unknown" value for user and zone. Denied activities are never paired.
        If bAccessGranted = False OrElse iUserID = -1 OrElse iZoneEndID = -1 OrElse iBadgeActivityID <= 0 Then
            sErr = "Pairing Failed Sanity Check- " & vbCrLf &
                "Badge Activity ID- " & iBadgeActivityID & vbCrLf &
                "User ID- " & iUserID & vbCrLf &
                "Zone ID- " & iZoneEndID & vbCrLf &
                "Access Granted- " & bAccessGranted.ToString
            Return False
        End If
        'unpair all other badge activities for this user that happened BEFORE this one
        'and unpair all other badge activities for this user that happened AFTER this one if this ones zone matches that ones zone
        'and pair this one with the first bad actvity that came before it
        Dim strBaseSQL As String = ""
        ' Candidates are this user's other granted, non-deleted activities that ended in a zone
        ' other than this one. The self-join adds paired_timestamp, the time of whatever each
        ' candidate already points to, which is NULL when it points nowhere. strBefore or strAfter
        ' is appended to this text.
        strBaseSQL = "SELECT *, paired_act.timestamp as paired_timestamp " &
        "FROM badge_activities ba " &
        " LEFT JOIN badge_activities paired_act ON paired_act.id = ba.paired_activity_id " &
        " WHERE " &
        " ba.entry_granted <> 0 " &
        " AND  ba.deleted_at IS NULL " &
        " AND ba.user_id = " & iUserID &
        " AND ba.zone_end_id <> " & iZoneEndID &
        " AND ba.id <> " & iBadgeActivityID

        ' The timestamp is formatted with an optional seven-digit fraction that drops trailing
        ' zeros. The fixed-order leading part makes plain string order follow time order, which
        ' both the SQL literals and the comparison in the outside branch rely on.
        Dim sTimeStamp As String = Format(CDate(GetFieldFromDB("badge_activities", "id = " & iBadgeActivityID, modDatabase.g_sConn, "timestamp", "", conn, trans)), "yyyy-MM-dd HH:mm:ss.FFFFFFF")
        ' Descending order with LIMIT 1 yields the single nearest earlier candidate. strAfter uses
        ' ascending order to yield the nearest later one.
        Dim strBefore As String = " AND ba.timestamp < '" & sTimeStamp & "' ORDER by ba.timestamp DESC LIMIT 1"
        Dim strAfter As String = " AND ba.timestamp > '" & sTimeStamp & "' ORDER by ba.timestamp ASC LIMIT 1"
        Dim TargetActivityID As Integer = -1
        Dim bZoneIsOutside As Boolean = ExecuteScalarQuery("SELECT zone_outside from zones where id=" & iZoneEndID, "", conn, trans, sErr)
        ' Leaving to an outside zone closes an earlier entry, so the earlier activity is the one
        ' updated.
        If bZoneIsOutside Then
            'pair the given iBadgeActivityID to the first activity that came before it
            strSQL = strBaseSQL & strBefore
            Dim dr As DataRowCollection = GetDataRowsBySQL(strSQL, conn, trans, sErr, -1)
            ' No earlier candidate means nothing to close, and no row is changed.
            If dr Is Nothing OrElse dr.Count = 0 Then
                Return False
            End If
            TargetActivityID = -1
            Dim iPairedActivityID As Integer = NullToInteger(dr(0)("paired_activity_id"), -1)
            ' A candidate that already has a partner is re-pointed only when that partner is later
            ' than this activity. Example: candidate at 10:00 paired to 10:30, this activity at
            ' 10:15, so the candidate moves to 10:15. A partner at 10:05, or one with no
            ' timestamp, leaves the candidate alone and returns False.
            If iPairedActivityID <> -1 Then
                'check for bug where already paired activity(usually dependent timed out door open which was opened by different user) were being re-paired
                If IsDBNull(dr(0)("paired_timestamp")) OrElse Format(CDate(dr(0)("paired_timestamp")), "yyyy-MM-dd HH:mm:ss.FFFFFFF") < sTimeStamp Then
                    TargetActivityID = -1
                Else
                    TargetActivityID = dr(0)("id")
                End If
            Else
                TargetActivityID = dr(0)("id")
            End If
            If TargetActivityID = -1 Then Return bRetVal
            ' The write goes on the earlier activity, not on iBadgeActivityID.
            strSQL = "UPDATE badge_activities " &
                        "set updated_at=NOW()" &
                        ",paired_activity_id=" & iBadgeActivityID & " WHERE id = " & TargetActivityID
            Dim iRet As Integer = ExecuteNonQuery(strSQL, sErr, conn, trans, 0)
            bRetVal = True
            ' Only a negative count counts as failure. Zero rows updated still returns True.
            If iRet < 0 Then
                bRetVal = False 'some serious error occurred saving the paired badge activity!!!
            End If
        Else
            'pair the given iBadgeActivityID to the first activity that came AFTER it
            strSQL = strBaseSQL & strAfter
            Dim dr As DataRowCollection = GetDataRowsBySQL(strSQL, conn, trans, sErr, -1)
            If dr Is Nothing OrElse dr.Count = 0 Then Return False
            Dim iPairedActivityID As Integer = -1
            iPairedActivityID = NullToInteger(dr(0)("id"), -1)
            If iPairedActivityID <= 0 Then Return bRetVal
            'check if targetPaired activity was already paired, if it is we have to unpair it first, otherwise our update will fail
            'potentially there could be multiple paired activities which point to the same targetpaired activity because of concurrency issues overwriting what otherwise would be pairing with the already paired activity
            'get a list of all badge activities which point to TargetPaired activity in paired activity id and clear paired activity id
            Dim iRet As Integer = -1
            Dim intFirstBeforeID As Integer = -1
            ' Looks for an earlier activity of any user that already points at the target. LIMIT 1
            ' has no ORDER BY, so only one such row is cleared per call.
            strSQL = "SELECT ID from badge_activities " &
            " WHERE deleted_at IS NULL" &
            " AND entry_granted <> 0" &
            " AND paired_activity_id = " & iPairedActivityID &
            " AND timestamp < '" & sTimeStamp & "' LIMIT 1" 'find the first nearest activity which came before the target
            intFirstBeforeID = ExecuteScalarQuery(strSQL, "", conn, trans, "")
            ' The cleared pointer stays cleared even if a later step returns False, unless the
            ' caller's transaction is rolled back.
            If intFirstBeforeID > 0 Then
                strSQL = "UPDATE badge_activities " &
            "set paired_activity_id=NULL " &
            " WHERE id = " & intFirstBeforeID
                iRet = ExecuteNonQuery(strSQL, sErr, conn, trans, 0)
                'well here you could argue we should exit and not set our badge activity's paired activity ID to the target since paired_activity_id had
                ' a bogus(earlier timestamp) associated with it
            End If


            Dim intClosestAfterID As Integer = -1
            ' An activity later than this one already pointing at the target means the target is
            ' taken.
            strSQL = "SELECT ID from badge_activities " &
            " WHERE deleted_at IS NULL" &
            " AND entry_granted <> 0 " &
            " AND paired_activity_id = " & iPairedActivityID &
            " AND timestamp > '" & sTimeStamp & "' LIMIT 1" 'find the first nearest activity which came after the target
            intClosestAfterID = ExecuteScalarQuery(strSQL, "", conn, trans, "")
            If intClosestAfterID > 0 Then
                Return False 'target paired already closed by a subsequent badge activity
                'BUT THEN HOW DO WE CLEAR THIS FROM OUR GRID IF WE ARE NOT EVEN PAIRED?
            End If
            'if you get to this point even if TargetActivityID was already paried by another activity we still proceed to try to pair it
            strSQL = "UPDATE badge_activities " &
            "set paired_activity_id=" & iPairedActivityID &
            " WHERE id = " & iBadgeActivityID
            iRet = ExecuteNonQuery(strSQL, sErr, conn, trans, 0)
            bRetVal = True
            If iRet < 0 Then
                bRetVal = False 'some serious error occurred saving the paired badge activity!!!
            End If
            'now unpair from our given badge activity id the target paired activity to any activities which came before our iBadgeActivityID
            strSQL = "UPDATE badge_activities " &
            "set updated_at=NOW()" &
            ", paired_activity_id=NULL " &
            " WHERE timestamp <  '" & sTimeStamp & "'" &
            " AND badge_activities.entry_granted <> 0 " &
            " AND  badge_activities.deleted_at IS NULL " &
            " AND badge_activities.user_id = " & iUserID &
            "  AND paired_activity_id IS NOT NULL and '" & sTimeStamp & "' < (select timestamp from badge_activities bap where bap.id = badge_activities.paired_activity_id) "
            iRet = ExecuteNonQuery(strSQL, sErr, conn, trans, 0)
            ' The count from this cleanup does not affect the returned value.
            If iRet <= 0 Then
                'no pre-existing attempts driving pair to other destinations needed unpairing!
            End If
        End If
        Return bRetVal
    End Function
    ''' <summary>
    ''' Inserts one form_field_responses row, then stamps the user's last_form_field_response with
    ''' the caller's Unix timestamp string, both on the same connection and transaction. sErr is
    ''' appended to rather than replaced, so it collects the history of both statements.
    ''' </summary>
    Public Function SaveActivityFormFieldResponse(iUserID As Integer, iReaderID As Integer,
                                                 iActivityFormFieldID As Integer, iBadgeActivityID As Integer, sValue As String,
                                                 bAccessGranted As Boolean,
                                                 sUnixTimeStamp As String,
                                                 conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        Dim strSQL As String = ""
        Dim strSQL2 As String = ""
        Dim closeconn As Boolean = False
        Try
            ' A single UTC value feeds created_at, updated_at and the user's updated_at, so the
            ' rows carry identical times.
            Dim dtNow As DateTime = UtcNowForDBInsert()
            Dim listParams As New List(Of DbParameter)
            listParams.Add(NewDbParameter("@user_id", DbType.Int32, iUserID, -1))
            listParams.Add(NewDbParameter("@reader_id", DbType.Int32, iReaderID, -1))
            listParams.Add(NewDbParameter("@activity_form_field_id", DbType.Int32, iActivityFormFieldID, -1))
            listParams.Add(NewDbParameter("@badge_activity_id", DbType.Int32, iBadgeActivityID, -1))
            listParams.Add(NewDbParameter("@value", DbType.String, sValue, -1))
            listParams.Add(NewDbParameter("@was_valid", DbType.Boolean, bAccessGranted, -1))
            listParams.Add(NewDbParameter("@created_at", DbType.DateTime, dtNow, -1))
            listParams.Add(NewDbParameter("@updated_at", DbType.DateTime, dtNow, -1))

            strSQL = "INSERT INTO form_field_responses " &
                                        "(user_id,reader_id, activity_form_field_id, badge_activity_id, value, was_valid, created_at,updated_at) VALUES " &
                                        "(@user_id, @reader_id, @activity_form_field_id, @badge_activity_id, @value, @was_valid, @created_at,@updated_at)"

            closeconn = False
            ' Without a caller connection, one is opened here and closed at the end. Any trans
            ' passed with it still goes to ExecuteNonQuery.
            If conn Is Nothing Then
                closeconn = True
                conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                conn.Open()
            End If
            If ExecuteNonQuery(strSQL, listParams, sErr, conn, trans) > 0 Then
                sErr &= vbCrLf & "Record Inserted : " & strSQL
                SaveActivityFormFieldResponse = True
            Else
                sErr &= vbCrLf & "SQL did not insert entry : " & strSQL
                SaveActivityFormFieldResponse = False
            End If
            Dim listParams2 As New List(Of DbParameter)
            listParams2.Add(NewDbParameter("@last_form_field_response", DbType.String, sUnixTimeStamp, -1))
            listParams2.Add(NewDbParameter("@user_id", DbType.Int32, iUserID, -1))
            listParams2.Add(NewDbParameter("@updated_at", DbType.DateTime, dtNow, -1))

            ' The user update runs even when the insert failed.
            strSQL2 = "UPDATE USERS set last_form_field_response = @last_form_field_response, updated_at = @updated_at where id = @user_id"
            ' The result is True only when both the insert and this user update succeed.
            If ExecuteNonQuery(strSQL2, listParams2, sErr, conn, trans) > 0 AndAlso SaveActivityFormFieldResponse Then
                sErr &= vbCrLf & "Record Inserted : " & strSQL
                SaveActivityFormFieldResponse = True
            Else
                sErr &= vbCrLf & "SQL did not insert entry : " & strSQL
                SaveActivityFormFieldResponse = False
            End If
            If closeconn Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        Catch ex As Exception
            SaveActivityFormFieldResponse = False
            sErr &= vbCrLf & "SaveActivityFormFieldResponse Activity : " & ex.Message & " : " & strSQL
            ' closeconn guards the cleanup so a connection owned by the caller is never closed
            ' here.
            If closeconn AndAlso conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Collects attachment_1, attachment_2 and so on from sMessage until the first missing or empty
    ''' key. Each value is Base64-decoded and inserted into activity_attachments, tagged with the
    ''' activity id and type. A gap stops collection: with attachment_1 and attachment_3 present,
    ''' only attachment_1 is stored.
    ''' </summary>
    Public Sub AddActivityAttachments(iActivityID As Integer, iActivityType As Integer, sMessage As String, conn As DbConnection, trans As DbTransaction)
        Dim iCounter As Integer = 0
        Dim lstStrings As New List(Of String)
        Dim sString As String
        Do
            iCounter += 1
            sString = ParseURL(sMessage, "attachment_" & iCounter)
            If String.IsNullOrEmpty(sString) Then
                iCounter -= 1
                Exit Do
            End If
            lstStrings.Add(sString)
        Loop
        For Each s As String In lstStrings
            ' Each attachment has its own Try, so a bad Base64 string or failed insert is logged
            ' and the remaining ones are still attempted.
            Try
                Dim lstFields As New List(Of String)
                Dim lstValues As New List(Of Object)
                lstFields.Add("image")
                lstValues.Add(Convert.FromBase64String(s))
                lstFields.Add("activity_id")
                lstValues.Add(iActivityID)
                lstFields.Add("activity_type")
                lstValues.Add(iActivityType)
                lstFields.Add("created_at")
                lstValues.Add(UtcNowForDBInsert)
                lstFields.Add("updated_at")
                lstValues.Add(UtcNowForDBInsert)
                Dim sErr As String = ""
                ' All inserts share the caller's connection and transaction. Failures are logged
                ' only, and nothing is returned to the caller.
                If Not InsertRecord(lstFields, lstValues, "activity_attachments", g_sConn, 0, conn, trans, sErr, False, -1) Then
                    AddToAppSpecificDatabaseLog("Error Inserting Attachment: " & sErr, LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
                Else
                    AddToAppSpecificDatabaseLog("Attachment added to activity of type: " & iActivityType & " with id:" & iActivityID, LOG_TYPE.DEBUG, LOG_SOURCE.DATA_MANAGER)
                End If
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Inserting Attachment: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.DATA_MANAGER)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Builds a row from dgv's column templates and fills the first five cells from oFields. The
    ''' grid needs at least five columns and oFields at least five elements. Otherwise the exception
    ''' is shown in a message box and False is returned.
    ''' </summary>
    Public Function AddSingleRecordToMusterGrid(ByRef dgv As DataGridView, oFields() As Object, Optional bInsertAtIndex0 As Boolean = False) As Boolean
        Try
            Dim musterRow As New DataGridViewRow
            musterRow.CreateCells(dgv)
            musterRow.Cells(0).Value = oFields(0)
            musterRow.Cells(1).Value = oFields(1)
            musterRow.Cells(2).Value = oFields(2)
            musterRow.Cells(3).Value = oFields(3)
            musterRow.Cells(4).Value = oFields(4)
            ' Inserting at index 0 keeps the newest record at the top of the grid.
            If bInsertAtIndex0 Then
                dgv.Rows.Insert(0, musterRow)
            Else
                dgv.Rows.Add(musterRow)
            End If
            musterRow = Nothing
            Return True
        Catch ex As Exception
            MsgBox("Failed to retrieve activity history from database: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Encodes StringIn as ASCII, where characters outside ASCII become '?'. lBytes only decides
    ''' whether encoding happens. When it is at least 1, ByteArray is replaced by the full encoded
    ''' string, whose length equals the string's. An empty string with the default lBytes leaves
    ''' ByteArray unchanged.
    ''' </summary>
    Public Sub StringToByteArray(ByVal StringIn As String, ByRef ByteArray() As Byte, Optional ByVal lBytes As Integer = -1)

        ' Converts a String to ByteArr

        Dim ascendingEncoding As System.Text.Encoding = New System.Text.ASCIIEncoding
        If lBytes = -1 Then
            lBytes = Len(StringIn)
        End If
        If lBytes >= 1 Then
            ReDim ByteArray(lBytes - 1)
            ByteArray = ascendingEncoding.GetBytes(StringIn)
        End If

    End Sub
    ''' <summary>
    ''' Emits two hex digits per byte. {&amp;H0A, &amp;HFF} gives "0aff", or "0AFF" with bUpperCase.
    ''' </summary>
    Function BytesToHex(arr() As Byte, Optional bUpperCase As Boolean = False) As String
        Dim stringBuilder As New Text.StringBuilder()
        For Each b As Byte In arr
            stringBuilder.AppendFormat("{0:X2}", b)
        Next
        If bUpperCase Then Return stringBuilder.ToString.ToUpper
        Return stringBuilder.ToString.ToLower
    End Function
    ''' <summary>
    ''' Inserts an unacknowledged row into messages. timestamp is set from UTC here, while
    ''' created_at and updated_at come from the database's NOW(). iServerGenerated is stored as a
    ''' Boolean, true for any value above zero. sErr is overwritten with the outcome.
    ''' </summary>
    Public Function SaveMessage(iMessageType As XPE_CONTROL_MESSAGES, sMessage As String, iUserID As Integer, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, iServerGenerated As Integer, Optional ByRef sErr As String = "", Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing) As Boolean
        Dim strSQL As String = ""
        Try
            Dim listParams As New List(Of DbParameter)
            listParams.Add(NewDbParameter("message_type", DbType.Int32, iMessageType, -1))
            listParams.Add(NewDbParameter("content", DbType.String, sMessage, -1))
            listParams.Add(NewDbParameter("user_id", DbType.Int32, iUserID, -1))
            listParams.Add(NewDbParameter("reader_id", DbType.Int32, iReaderID, -1))
            listParams.Add(NewDbParameter("door_id", DbType.Int32, iDoorID, -1))
            listParams.Add(NewDbParameter("acknowledged", DbType.Boolean, False, -1))
            listParams.Add(NewDbParameter("server_generated", DbType.Boolean, iServerGenerated > 0, -1))
            listParams.Add(NewDbParameter("timestamp", DbType.DateTime, UtcNowForDBInsert, -1))

            strSQL = "INSERT INTO messages (message_type, " &
                                        " content, user_id, reader_id, door_id, acknowledged, server_generated, timestamp,created_at,updated_at) VALUES " &
                                        "(@message_type, @content,@user_id,@reader_id,@door_id,@acknowledged,@server_generated,@timestamp,NOW(),NOW());"

            If ExecuteNonQuery(strSQL, listParams, sErr, conn, trans) > 0 Then
                sErr = "Message Saved : " & strSQL
                SaveMessage = True
            Else
                sErr = "SQL did not save message : " & strSQL
                SaveMessage = False
            End If
            Exit Function
        Catch ex As Exception
            SaveMessage = False
            sErr = "Save Message : " & ex.Message & " : " & strSQL
        End Try
    End Function
    ''' <summary>
    ''' Replaces dt with a new table loaded over a connection string extended by ReadOnlyString().
    ''' Any exception is swallowed, leaving dt empty and the result False.
    ''' </summary>
    Public Function DBTableToDataTable(sTable As String, ByRef dt As DataTable, Optional sWhere As String = "") As Boolean
        Dim conn As DbConnection = Nothing
        Dim r As DbDataReader = Nothing, cmd As DbCommand = Nothing
        Dim strSQL As String = ""
        Dim bResult As Boolean = False
        If dt IsNot Nothing Then dt.Dispose()
        dt = New DataTable
        Try
            ' No query text is built for "users".
            If Not sTable.Equals("users") Then
                If sTable.Equals("groups_zones") OrElse sTable.Equals("users_zones") Then
                    strSQL = "SELECT * FROM " & sTable
                ElseIf sTable.Equals("messages") Then
                    strSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY updated_at DESC"
                ElseIf sTable.Equals("reader_profiles") Then
                    strSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY name"
                Else
                    If sWhere <> "" Then
                        strSQL = "SELECT * FROM " & sTable & " WHERE " & sWhere & " ORDER BY name"
                    Else
                        strSQL = "SELECT * FROM " & sTable & " ORDER BY name"
                    End If
                End If
            End If
            conn = NewDBConnection(g_sConn & ReadOnlyString(), DB_TYPES.UNSPECIFIED)
            conn.Open()
            cmd = NewDbCommand(strSQL, conn)
            r = cmd.ExecuteReader
            dt.Load(r)
            ' Load can copy read-only flags from the reader's schema. Clearing them lets callers
            ' edit every loaded column.
            For i As Integer = 0 To dt.Columns.Count - 1
                dt.Columns(i).ReadOnly = False
            Next
            r.Close()
            bResult = True
        Catch ex As Exception

        Finally
            modDatabase.CloseCmdAndConn(cmd, conn)
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' For each zone not flagged outside, counts users whose current_zone equals the zone's name
    ''' and stores the count in the row's zone_occupancy column. It also raises updated_at to
    ''' last_access when last_access is later. The rows come from a fresh query, and nothing in this
    ''' method writes them back.
    ''' </summary>
    Public Sub FillZoneOccupancyFromUsersDT()
        'get all of the datarows from zones table
        'then add a field to our datatable for zone occupancy
        'then for each user row add a field to our grid for zone occupancy incremented for EACH user row which has a current zone matching the zone name of the given zones row
        Try
            Dim iZoneOccupancy As Integer
            Dim strSQL As String = "SELECT * FROM ZONES where zone_outside <> 1"
            For Each drZone As DataRow In GetDataRowsBySQL(strSQL, Nothing, Nothing, "", -1)
                iZoneOccupancy = 0
                ' A zone whose type is "Outside" gets an occupancy of zero.
                If drZone("zone_type").ToString.Equals("Outside") Then
                Else
                    'retrieve all users currently in this zone
                    For Each drUser As DataRow In GetDataRowsBySQL("SELECT * FROM users where current_zone='" & drZone("name").ToString.Replace("'", "''") & "'", Nothing, Nothing, "", -1)
                        iZoneOccupancy += 1
                    Next
                End If
                drZone("zone_occupancy") = iZoneOccupancy
                ' Nothing for a DateTime is DateTime.MinValue, so a NULL last_access never raises
                ' updated_at.
                Dim dLastAccessTime As DateTime = Nothing
                If drZone("last_access") IsNot DBNull.Value Then
                    dLastAccessTime = CDate(drZone("last_access"))
                End If
                If drZone("updated_at") < dLastAccessTime Then
                    drZone("updated_at") = dLastAccessTime
                End If
            Next
        Catch ex As Exception
            ' Zones processed before an error keep their computed values. The rest are left as
            ' loaded.
            AddToAppSpecificDatabaseLog("Error computing zone occupancy: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
        End Try
    End Sub
    ''' <summary>
    ''' Writes bImageData into the users column named by sFieldName, which is used both in the SQL
    ''' text and as the parameter name, and then refreshes updated_at. bOwnConn is True when the
    ''' caller passed a connection. Only when it is False does this method open and close its own.
    ''' Errors appear in a message box and are not returned.
    ''' </summary>
    Public Sub SetUserImageField(bImageData() As Byte, iEmpID As Integer, sFieldName As String, Optional bIgnoreSize As Boolean = False, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing)
        Dim cmd As DbCommand = Nothing
        Dim bOwnConn As Boolean = conn IsNot Nothing
        Dim sErr As String = ""
        Try
            If Not bOwnConn Then
                conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                conn.Open()
            End If
            cmd = NewDbCommand("UPDATE users SET " & sFieldName & "= @" & sFieldName & " where id = @lookup_id", conn)
            ' The caller's transaction is attached only when given, so both statements take part
            ' in it.
            If trans IsNot Nothing Then cmd.Transaction = trans
            cmd.Parameters.Add(NewDbParameter("@" & sFieldName, DbType.Binary, Nothing, -1))
            cmd.Parameters.Add(NewDbParameter("@lookup_id", DbType.Int32, Nothing, -1))
            cmd.Parameters("@" & sFieldName).Value = bImageData
            cmd.Parameters("@lookup_id").Value = iEmpID
            cmd.ExecuteNonQuery()
            ExecuteNonQuery("update users set updated_at = NOW() WHERE id=" & iEmpID, sErr, conn, trans, 0)
        Catch ex As Exception
            MsgBox("Error saving " & sFieldName & "  to database: " & ex.Message)
        Finally
            If Not bOwnConn Then
                CloseCmdAndConn(cmd, conn)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one fingerprints row on its own connection, outside any transaction. True means
    ''' ExecuteNonQuery finished without an exception, and errors are shown in a message box.
    ''' </summary>
    Public Function InsertBiometricRecord(baRawData() As Byte, baTemplate() As Byte, iUserID As Integer, iBioEngineID As Integer, sTemplateType As String) As Boolean
        Dim conn As DbConnection = Nothing
        Dim cmd As DbCommand = Nothing
        Dim bResult As Boolean = False
        Try
            conn = modDatabase.NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
            conn.Open()
            cmd = modDatabase.NewDbCommand("INSERT INTO fingerprints (user_id, template, " &
                                           "raw_data, template_type) VALUES(@user_id, @template, @raw_data, @template_type)", conn)
            cmd.Parameters.Add(modDatabase.NewDbParameter("@user_id", DbType.Int32, Nothing, -1))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@template", DbType.Binary, Nothing, -1))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@raw_data", DbType.Binary, Nothing, -1))
            cmd.Parameters.Add(modDatabase.NewDbParameter("@template_type", DbType.String, Nothing, -1))

            cmd.Parameters("@user_id").Value = iUserID
            cmd.Parameters("@template").Value = baTemplate
            cmd.Parameters("@raw_data").Value = baRawData
            cmd.Parameters("@template_type").Value = sTemplateType

            cmd.ExecuteNonQuery()
            bResult = True
        Catch ex As Exception
            MsgBox("Error saving biometric to database: " & ex.Message)
        Finally
            modDatabase.CloseCmdAndConn(cmd, conn)
        End Try
        Return bResult
    End Function
End Module
