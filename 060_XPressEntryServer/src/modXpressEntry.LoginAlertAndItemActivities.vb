' Shared helpers for the server: filtering a user list box, building display names from
' placeholder text, detecting the operating system, and recording alerts, messages, reader logins
' and logouts, failed logins and item movements sent by devices. Most Save functions follow the
' same path: they reject -1 ids and too-short timestamps, double single quotes in the timestamp,
' and often call ValidateData first. They then look for a duplicate row and finally insert or
' update within the caller's connection and transaction. A duplicate ends the function without
' writing, and for every Save function except SaveLogoutActivity it still returns True, so a
' record a device sends again is dropped quietly. Outcome detail goes back through the ByRef sErr
' text, and the two alert functions hand off to modAlerts.AddNewAlert instead of writing SQL here.
Imports System.CodeDom
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Ralvaria.Alerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Email
Imports Ralvaria.Forms
Imports Ralvaria.RFID
Imports Ralvaria.Utilities
Imports WeifenLuo.WinFormsUI.Docking
Imports XPressReports
Imports System.Management
Imports Ralvaria.Certificates
Imports Ralvaria.Controls
Imports Ralvaria.Encryption
Imports XPressEntryDatabaseTool
Imports System.Reflection
Imports Ralvaria.Models

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Fills lst with one ItemWithID per user, showing "Last, First M" with the user id as its
    ''' value, sorted by last name then first name. lst is late-bound, so any control exposing
    ''' BeginUpdate, Items and EndUpdate works. An empty filter lists every user, hides lbl and
    ''' clears txtbox.
    ''' </summary>
    Public Sub FilterUserListBox(ByRef lst As Object, ByRef lbl As Label, ByRef txtbox As TextBox, Optional ByVal sFilter As String = "")
        lst.BeginUpdate()
        lst.Items.Clear()
        If lbl IsNot Nothing Then lbl.Visible = (sFilter <> "")
        If sFilter = "" Then txtbox.Text = ""

        Try
            Dim sFilterQuery As String = ""
            If sFilter <> "" Then
                ' Doubling quotes keeps the typed text inside the string literals below; for
                ' example O'Br becomes O''Br and matches names starting O'Br.
                sFilter = sFilter.Replace("'", "''")
                ' The string concatenation operator differs by backend: SQLite uses || and SQL
                ' Server and OLEDB use +. Only the SQLite branch also matches "Last,First" written
                ' without a space.
                If g_iConnType = DB_TYPES.SQLITE Then
                    sFilterQuery = "(last_name || ', ' || first_name) LIKE '%" & sFilter & "%' OR " &
                                  "(last_name || ',' || first_name) LIKE '%" & sFilter & "%' OR " &
                                  "(first_name || ' ' || last_name) LIKE '%" & sFilter & "%' OR " &
                                  "last_name Like '%" & sFilter & "%' OR " &
                                  "first_name Like '%" & sFilter & "%' OR " &
                                  "companies.name Like '%" & sFilter & "%'"
                ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
                    sFilterQuery = "(last_name + ', ' + first_name) LIKE '%" & sFilter & "%' OR " &
                                  "(first_name + ' ' + last_name) LIKE '%" & sFilter & "%' OR " &
                                  "last_name Like '%" & sFilter & "%' OR " &
                                  "first_name Like '%" & sFilter & "%' OR companies.name Like '%" & sFilter & "%'"
                ElseIf g_iConnType = DB_TYPES.OLEDB Then
                    sFilterQuery = "(last_name + ', ' + first_name) LIKE '%" & sFilter & "%' OR " &
                                   "(first_name + ' ' + last_name) LIKE '%" & sFilter & "%' OR " &
                                   "last_name Like '%" & sFilter & "%' OR " &
                                   "first_name Like '%" & sFilter & "%' OR companies.name Like '%" & sFilter & "%'"
                End If
            End If

            ' With no filter no WHERE is added, so the query returns all users; a user with no
            ' company still appears because of the LEFT JOIN.
            If sFilterQuery <> "" Then sFilterQuery = " WHERE " & sFilterQuery
            Dim rows As DataRowCollection = Nothing
            If g_iConnType = DB_TYPES.SQLITE Then
                ' The name column appends the middle initial only when mi is neither empty nor
                ' NULL, so Smith, John with no mi stays "Smith, John" instead of gaining a
                ' trailing space or turning NULL.
                Dim sql As String = "SELECT users.*, last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " &
                        sFilterQuery & " ORDER BY last_name ASC, first_name ASC"
                Dim s As String = ""
                rows = GetDataRowsBySQL(sql, Nothing, Nothing, s, -1)
            ElseIf g_iConnType = DB_TYPES.SQLSERVER Then
                Dim sql As String = "SELECT users.*, last_name  + ', ' + first_name + CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' + mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " &
                       sFilterQuery & " ORDER BY last_name ASC, first_name ASC"
                Dim s As String = ""
                rows = GetDataRowsBySQL(sql, Nothing, Nothing, s, -1)
            ElseIf g_iConnType = DB_TYPES.OLEDB Then

                Dim sql As String = "SELECT users.*, last_name  + ', ' + first_name + CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' + mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " &
               sFilterQuery & " ORDER BY last_name ASC, first_name ASC"
                Dim s As String = ""
                rows = GetDataRowsBySQL(sql, Nothing, Nothing, s, -1)
            End If
            ' If g_iConnType matches none of the three types, rows stays Nothing and the list is
            ' left empty without an error.
            If rows IsNot Nothing AndAlso rows.Count > 0 Then
                For i As Integer = 0 To rows.Count - 1
                    lst.Items.Add(New ItemWithID(rows(i).Item("name").ToString.Trim, rows(i).Item("id").ToString))
                Next
            End If
        Catch ex As Exception
            ' Load failures are shown to the user rather than thrown, so callers never see an
            ' exception from here.
            MsgBox("There was an error while loading records: " & ex.Message)
        Finally
            ' EndUpdate runs on both success and failure, so the list always resumes drawing after
            ' BeginUpdate.
            lst.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Swaps REPLACE_ placeholders for the configured nouns, then capitalizes the first letter of
    ''' each word and lowercases the rest. An empty string comes back unchanged.
    ''' </summary>
    Public Function CreateName(ByVal sName As String) As String
        If sName.Length = 0 Then Return sName

        ' Plural placeholders must be replaced before singular ones, because REPLACE_USER is a
        ' prefix of REPLACE_USERS. In the opposite order REPLACE_USERS would become the singular
        ' noun followed by a stray S.
        sName = sName.Replace("REPLACE_USERS", g_Settings.NCPluralUser)
        sName = sName.Replace("REPLACE_DOORS", g_Settings.NCPluralDoor)
        sName = sName.Replace("REPLACE_ZONES", g_Settings.NCPluralZone)
        sName = sName.Replace("REPLACE_MUSTERS", "Musters")
        sName = sName.Replace("REPLACE_MUSTER", "Muster")
        sName = sName.Replace("REPLACE_COMPANIES", "Companies")
        sName = sName.Replace("REPLACE_COMPANY", "Company")
        sName = sName.Replace("REPLACE_USER", g_Settings.NCUser)
        sName = sName.Replace("REPLACE_DOOR", g_Settings.NCDoor)
        sName = sName.Replace("REPLACE_ZONE", g_Settings.NCZone)

        Dim sTemp As String = ""

        ' Splitting on spaces with RemoveEmptyEntries collapses repeated spaces. For example,
        ' "list of  REPLACE_USERS" with a plural user noun of Employees becomes "List Of
        ' Employees".
        For Each sWord As String In sName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            sTemp &= sWord.Substring(0, 1).ToUpper & sWord.Substring(1, sWord.Length - 1).ToLower & " "
        Next

        Return sTemp.Trim
    End Function

    ''' <summary>
    ''' Maps Environment.OSVersion's platform and version numbers to an OS_VERSION value. Any
    ''' combination without a case stays UNKNOWN; for example Win32NT with major version 10 falls
    ''' through every case.
    ''' </summary>
    Public Function GetOSVersion() As OS_VERSION
        Dim OSVer As OS_VERSION = OS_VERSION.UNKNOWN

        With Environment.OSVersion
            Select Case .Platform
                Case PlatformID.Win32S
                    OSVer = OS_VERSION.WINDOWS_3_1
                Case PlatformID.Win32Windows
                    Select Case .Version.Minor
                        Case 0
                            OSVer = OS_VERSION.WINDOWS_95
                        Case 10
                            Select Case .Version.Revision.ToString
                                Case "2222A"
                                    OSVer = OS_VERSION.WINDOWS_98_SECOND
                                Case Else
                                    OSVer = OS_VERSION.WINDOWS_98
                            End Select
                        Case 90
                            OSVer = OS_VERSION.WINDOWS_ME
                    End Select
                ' Under Win32NT the major version picks the family and the minor version picks the
                ' release; for example 5.1 gives WINDOWS_XP and 6.1 gives WINDOWS_7.
                Case PlatformID.Win32NT
                    Select Case .Version.Major
                        Case 3
                            OSVer = OS_VERSION.WINDOWS_NT_3_51
                        Case 4
                            OSVer = OS_VERSION.WINDOWS_NT_4
                        Case 5
                            Select Case .Version.Minor
                                Case 0
                                    OSVer = OS_VERSION.WINDOWS_2000
                                Case 1
                                    OSVer = OS_VERSION.WINDOWS_XP
                                Case 2
                                    OSVer = OS_VERSION.WINDOWS_2003
                            End Select
                        Case 6
                            Select Case .Version.Minor
                                Case 0
                                    OSVer = OS_VERSION.WINDOWS_VISTA
                                Case 1
                                    OSVer = OS_VERSION.WINDOWS_7
                                Case 2
                                    OSVer = OS_VERSION.WINDOWS_7
                            End Select
                    End Select
                Case PlatformID.WinCE
                    OSVer = OS_VERSION.WINDOWS_CE
                Case PlatformID.Unix
                    OSVer = OS_VERSION.UNIX
            End Select

        End With

        Return OSVer

    End Function

    ''' <summary>
    ''' Prefixes the caller's message with the reader and door names looked up by id, then records
    ''' it as an RFID_ERROR alert named after the reader. sMessage is ByRef, so the caller also sees
    ''' the prefixed text.
    ''' </summary>
    Public Function SaveAlertActivity(ByRef sMessage As String, ByVal iReaderID As Integer,
                                  ByVal iDoorID As Integer, ByVal sUnixTimeStamp As String,
                                  ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim ReaderName As String = modDatabase.GetFieldFromID(iReaderID, "readers", "name", "", conn, trans, "id", "", True)
        Dim DoorName As String = modDatabase.GetFieldFromID(iDoorID, "doors", "name", "", conn, trans, "id", "", True)
        sMessage = "Alert From Reader- " & ReaderName & vbCrLf &
            "Door- " & DoorName & vbCrLf & sMessage
        Return modAlerts.AddNewAlert("RFID Alert", sMessage, ReaderName, ALERT_SOURCE_TYPES.RFID_ERROR, False, -1)
    End Function

    ''' <summary>
    ''' Shows a tray balloon for the panic alert, then stores the alert through
    ''' modAlerts.AddNewAlert and returns that result. The GPS location appears only in the balloon
    ''' text, not in the stored alert message.
    ''' </summary>
    Public Function SavePanicAlert(ByVal sReader As String, ByVal sDoor As String,
                                  ByVal readerGPS As String, ByVal sUnixTimeStamp As String,
                                  ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean

        Dim sMessage As Object = "Panic Alert From Reader- " & sReader & vbCrLf &
            "Door- " & sDoor & vbCrLf

        Dim sAlertMsg As String = "A panic alert is received from " & sReader
        If Not String.IsNullOrEmpty(readerGPS) Then
            sAlertMsg &= vbNewLine & " - GPS Location: " & readerGPS
        End If

        ' The NotifyIcon must be visible for its balloon to appear; it is created per alert and
        ' not kept anywhere else.
        Dim balloon = New NotifyIcon() With {
            .Icon = System.Drawing.SystemIcons.Information,
            .Visible = True
        }

        ' Disposing on close or click removes the temporary tray icon once the balloon is finished
        ' with, so repeated panic alerts do not leave icons behind.
        AddHandler balloon.BalloonTipClosed, Sub(s, e) balloon.Dispose()
        AddHandler balloon.BalloonTipClicked, Sub(s, e) balloon.Dispose()
        balloon.ShowBalloonTip(5000, "Panic Alert", sAlertMsg, ToolTipIcon.Info)
        Return modAlerts.AddNewAlert("Panic Alert from reader " & sReader, CStr(sMessage), "Panic Alert", ALERT_SOURCE_TYPES.PANIC_ALERT, False, -1)
    End Function

    ''' <summary>
    ''' Stores one device message in the messages table. The device's timestamp is kept as given,
    ''' while created_at and updated_at get the server's UTC time.
    ''' </summary>
    Public Function SaveMessageActivity(ByVal iMessageType As Integer, ByVal sMessage As String,
                                     ByVal iBadgeID As Integer, ByVal iReaderID As Integer,
                                     ByVal iDoorID As Integer, ByVal sUnixTimeStamp As String,
                                     ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean

        Dim bCheck As Boolean = False
        Dim sSQL As String = ""

        ' The timestamp must be at least 19 characters, the length of the yyyy-MM-dd HH:mm:ss
        ' pattern; anything shorter is refused before any database work.
        If iReaderID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then Return False
        sUnixTimeStamp = Replace(sUnixTimeStamp, "'", "''")

        Try
            ' The badge id is passed as the user id and checked together with the reader and door;
            ' nothing is written unless ValidateData returns True.
            bCheck = ValidateData(iBadgeID, iReaderID, iDoorID, -1, -1, conn, trans, sErr)
            If bCheck Then
                Dim ps As New List(Of DbParameter)
                ps.Add(NewDbParameter("content", DbType.String, sMessage, -1))
                ' A message counts as a duplicate when type, content, timestamp and user all
                ' match. bCheck is still True from ValidateData when Exit Try leaves, so the
                ' duplicate is reported as success.
                If DoRecordsExist("SELECT id FROM messages WHERE (message_type = " & iMessageType &
                             ") AND (content = @content) AND " &
                             "(timestamp = '" & sUnixTimeStamp & "') AND " &
                             "(user_id=" & iBadgeID & ") LIMIT 1", ps, conn, trans) Then
                    sErr = "Duplicate entry....drop it, but return success"
                    Exit Try
                End If

                Dim sTime As String = ("'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")) & "'"
                Dim ps2 As New List(Of DbParameter)
                ' Each command gets its own parameter list, so content is bound again for the
                ' insert rather than reusing ps.
                ps2.Add(NewDbParameter("content", DbType.String, sMessage, -1))
                sSQL = "INSERT INTO messages (message_type, content," &
                             "user_id,reader_id,door_id,server_generated," &
                             "timestamp,created_at,updated_at) VALUES (" & iMessageType & ",@content," &
                             iBadgeID & "," &
                             iReaderID & "," & iDoorID & ",0,'" & sUnixTimeStamp & "'," & sTime & "," & sTime & ");"


                ' Success requires at least one affected row; on either outcome sErr carries the
                ' SQL text for logging.
                If ExecuteNonQuery(sSQL, ps2, sErr, conn, trans) > 0 Then
                    sErr = "Message Saved : " & sSQL
                    bCheck = True
                Else
                    sErr = "SQL did not save message : " & sSQL
                    bCheck = False
                End If

            End If


        Catch ex As Exception
            bCheck = False
            sErr = "Save Message : " & ex.Message & " : " & sSQL
        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Closes a user's open session on a reader by setting logged_out_at to the device's timestamp.
    ''' Only the reader and door are validated; the user id is only checked against -1.
    ''' </summary>
    Public Function SaveLogoutActivity(ByVal iUserID As Integer, ByVal iReaderID As Integer,
                                     ByVal iDoorID As Integer, ByVal sUnixTimeStamp As String,
                                     ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bCheck As Boolean = False
        Dim sSQL As String = ""

        If iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then Return False
        sUnixTimeStamp = Replace(sUnixTimeStamp, "'", "''")

        Try
            bCheck = ValidateData(-1, iReaderID, iDoorID, -1, -1, conn, trans, sErr)
            If bCheck Then


                ' A logout already recorded with the same timestamp for this user is treated as a
                ' duplicate and returns True without updating.
                If DoRecordsExist("SELECT id FROM reader_activities WHERE (logged_out_at = '" & sUnixTimeStamp &
                              "') AND (user_id=" & iUserID & ") LIMIT 1", Nothing, conn, trans) Then
                    sErr = "Duplicate entry....drop it, but return success"
                    Exit Try
                End If

                Dim sTime As String = ("'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")) & "'"
                ' Every open row for this user at this reader is closed, whatever door it was
                ' opened on. If no open row exists, no row is affected and the function returns
                ' False.
                sSQL = "UPDATE reader_activities SET logged_out_at='" & sUnixTimeStamp & "',updated_at=" & sTime &
                            "WHERE (user_id=" & iUserID & ") AND (reader_id=" & iReaderID & ") And (logged_out_at IS NULL)"

                If ExecuteNonQuery(sSQL, , conn, trans, 0) > 0 Then
                    sErr = "Record Updated : " & sSQL
                    bCheck = True
                Else
                    sErr = "SQL did not update entry : " & sSQL
                    bCheck = False
                End If

            End If


        Catch ex As Exception
            bCheck = False
            sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Inserts one item movement row. Unlike the other Save functions it calls no ValidateData, so
    ''' bCheck starts True and only the -1 checks and the duplicate lookup guard the insert.
    ''' </summary>
    Public Function SaveItemActivity(ByVal iItemID As Integer, ByVal iZoneID As Integer, ByVal iUserID As Integer,
                                     ByVal sUnixTimeStamp As String, ByVal iQuantity As Integer, ByVal dblWeight As Double,
                                     ByVal sNotes As String, ByVal iOperatorID As Integer, ByVal iItemActivityTypeID As Integer,
                                     ByVal bLongTerm As Boolean,
                                     ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bCheck As Boolean = True
        Dim sSQL As String = ""

        ' Only item, user and operator ids are checked against -1; a zone id of -1 is written as
        ' given.
        If iItemID = -1 Or iUserID = -1 Or iOperatorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then Return False
        sUnixTimeStamp = Replace(sUnixTimeStamp, "'", "''")

        Try
            If bCheck Then

                ' Duplicates are matched on timestamp and item alone, so two different users
                ' moving the same item at the same recorded time keep only the first row.
                If DoRecordsExist("SELECT id FROM item_activities WHERE " &
                           "(timestamp = '" & sUnixTimeStamp & "') AND " &
                           "(item_id=" & iItemID & ") LIMIT 1", Nothing, conn, trans) Then
                    sErr = "Duplicate entry....drop it, but return success"

                    Exit Try
                End If

                Dim sTime As String = ("'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")) & "'"
                ' Weight is written with the invariant culture so the decimal separator is always
                ' a point. On a comma locale 2.5 would otherwise print as 2,5 and add an extra
                ' value to the list. Notes have their quotes doubled to stay inside the literal.
                sSQL = "INSERT INTO item_activities (item_id,zone_id,user_id,timestamp," &
                             "quantity,weight,notes,operator_id,item_activity_type_id,created_at,updated_at) VALUES (" &
                             iItemID & "," & iZoneID & "," & iUserID & ",'" & sUnixTimeStamp & "'," &
                             iQuantity & "," & dblWeight.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & Replace(sNotes, "'", "''") & "'," & iOperatorID & "," & iItemActivityTypeID & "," & sTime & "," & sTime & ");"

                If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) > 0 Then
                    bCheck = True
                    sErr = "Record Inserted : " & sSQL
                Else
                    ' On failure the error text already placed in sErr by ExecuteNonQuery is kept
                    ' in front of the SQL.
                    sErr = "SQL did not insert entry : " & sErr & vbNewLine & sSQL
                    bCheck = False
                End If

            End If


        Catch ex As Exception
            bCheck = False
            sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Records a user logging in at a reader and door. A repeated login at the same reader and door
    ''' only refreshes the open session, while a new login replaces whatever session the reader had
    ''' open.
    ''' </summary>
    Public Function SaveLoginActivity(ByVal iUserID As Integer, ByVal iReaderID As Integer,
                                     ByVal iDoorID As Integer, ByVal sUnixTimeStamp As String,
                                     ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bCheck As Boolean = False
        Dim sSQL As String = ""

        If iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then Return False
        sUnixTimeStamp = Replace(sUnixTimeStamp, "'", "''")

        Try
            bCheck = ValidateData(-1, iReaderID, iDoorID, -1, -1, conn, trans, sErr)
            If bCheck Then


                ' The same user and login timestamp already present means the device resent this
                ' login; it returns True untouched.
                If DoRecordsExist("SELECT id FROM reader_activities WHERE (logged_in_at = '" & sUnixTimeStamp &
                               "') AND (user_id=" & iUserID & ") LIMIT 1", Nothing, conn, trans) Then
                    sErr = "Duplicate entry....drop it, but return success"
                    Exit Try
                End If

                ' An open session for this same user, reader and door is kept and only its
                ' updated_at is refreshed. No row is inserted, and bCheck stays True from
                ' ValidateData.
                If DoRecordsExist("SELECT id FROM reader_activities WHERE " &
                              "(reader_id = " & iReaderID & ") AND (user_id=" & iUserID & ") AND (door_id=" & iDoorID & ") AND logged_out_at IS NULL LIMIT 1", Nothing, conn, trans) Then
                    ExecuteNonQuery("UPDATE reader_activities SET updated_at = NOW() WHERE " &
                              "(reader_id = " & iReaderID & ") AND (user_id=" & iUserID & ") AND (door_id=" & iDoorID & ") AND logged_out_at IS NULL", , conn, trans, 0)
                    sErr = "Reader Check In Successful : " & sSQL
                Else
                    ' Before inserting, every open session on this reader is closed for any user,
                    ' with its processed flags reset to 0. An exception here is swallowed, so the
                    ' insert below is still attempted.
                    Try
                        Dim qry As String = "UPDATE reader_activities SET logged_out_at = NOW(), login_processed=0, logout_processed=0 WHERE logged_out_at IS NULL AND reader_id = " & iReaderID
                        ExecuteNonQuery(qry, , conn, trans, 0)
                    Catch ex As Exception

                    End Try

                    Dim sTime As String = ("'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")) & "'"
                    sSQL = "INSERT INTO reader_activities (user_id,reader_id,door_id,logged_in_at,created_at,updated_at) VALUES (" &
                                     iUserID & "," & iReaderID & "," & iDoorID & ",'" & sUnixTimeStamp & "'," & sTime & "," & sTime & ");"

                    ' The new row leaves logged_out_at empty, which is what the open-session
                    ' checks here and in SaveLogoutActivity look for.
                    If ExecuteNonQuery(sSQL, , conn, trans, 0) > 0 Then
                        bCheck = True
                        sErr = "Record Inserted : " & sSQL
                    Else
                        sErr = "SQL did not insert entry : " & sSQL
                        bCheck = False
                    End If
                End If
            End If


        Catch ex As Exception
            bCheck = False
            sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Records a failed badge read as a reader_activities row with success=0, keeping the raw badge
    ''' number next to the user id.
    ''' </summary>
    Public Function SaveInvalidLoginActivity(ByVal sBadgeNo As String, ByVal iUserID As Integer, ByVal iReaderID As Integer,
                                     ByVal iDoorID As Integer, ByVal sUnixTimeStamp As String,
                                     ByVal conn As DbConnection, ByVal trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bCheck As Boolean = False
        Dim sSQL As String = ""

        If iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length Then Return False
        sUnixTimeStamp = Replace(sUnixTimeStamp, "'", "''")

        Try
            ' Unlike login and logout, the user id is validated here too, so an unknown user
            ' blocks the record.
            bCheck = ValidateData(iUserID, iReaderID, iDoorID, -1, -1, conn, trans, sErr)
            If bCheck Then


                ' Duplicates are matched on logged_in_at and user among failed logins. The insert below writes success=0
                ' to flag the row as a failed login.
                If DoRecordsExist("SELECT id FROM reader_activities WHERE (logged_in_at = '" & sUnixTimeStamp &
                              "') AND (user_id=" & iUserID & ") AND (success=0) LIMIT 1", Nothing, conn, trans) Then
                    sErr = "Duplicate entry....drop it, but return success"
                    Exit Try
                End If

                Dim sTime As String = ("'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")) & "'"
                Dim ps As New List(Of DbParameter)
                ' The badge number is bound as a parameter, while the ids and timestamp are built
                ' into the SQL text.
                ps.Add(NewDbParameter("badge_no", DbType.String, sBadgeNo, -1))
                sSQL = "INSERT INTO reader_activities (user_id,badge_no,reader_id,door_id,success,logged_in_at,created_at,updated_at) VALUES (" &
                            iUserID & ",@badge_no," & iReaderID & "," & iDoorID & ",0,'" & sUnixTimeStamp & "'," & sTime & "," & sTime & ");"

                ' Database error text goes into sExecErr and is not copied to sErr, which reports
                ' only the SQL.
                Dim sExecErr As String = ""
                If ExecuteNonQuery(sSQL, ps, sExecErr, conn, trans) > 0 Then
                    bCheck = True
                    sErr = "Record Inserted : " & sSQL
                Else
                    sErr = "SQL did not insert entry : " & sSQL
                    bCheck = False
                End If

            End If


        Catch ex As Exception
            bCheck = False
            sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
        End Try

        Return bCheck
    End Function

    ''' <summary>
    ''' Tells whether a device request string asks for any data. It splits on &amp; and then on =,
    ''' ignores the identifying keys listed below, and returns False as soon as any other key has a
    ''' value. For example "reader_id=5&amp;users=1" gives False, while
    ''' "reader_id=5&amp;version=3&amp;users=" gives True.
    ''' </summary>
    Public Function IsDBRequestEmpty(ByVal sURLFile As String) As Boolean
        Dim sURLList() As String = sURLFile.Split("&"c)
        For Each s As String In sURLList
            Dim st() As String = s.Split("="c)
            ' Pieces without exactly one = sign, such as a bare key or a=b=c, are skipped and
            ' never make the request non-empty.
            If st.Length = 2 Then
                If st(0) <> "reader_id" AndAlso st(0) <> "r" AndAlso
                    st(0) <> "users_offset" AndAlso st(0) <> "credential" AndAlso st(0) <> "reader_guid" _
                    AndAlso st(0) <> "version" Then
                    If Not String.IsNullOrEmpty(st(1)) Then
                        Return False
                    End If

                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds a select-list fragment returning a table's latest value of a column.
    ''' GetLastUpdatedCondensedSQL("doors") gives "(SELECT TOP 1 updated_at FROM doors ORDER BY
    ''' updated_at DESC) as doors,". The alias defaults to the table name, and the order column
    ''' defaults to the selected column.
    ''' </summary>
    Private Function GetLastUpdatedCondensedSQL(ByVal sTable As String, Optional ByVal sColumn As String = "updated_at", Optional ByVal sAlias As String = "", Optional ByVal sOrderByColumn As String = "") As String
        If String.IsNullOrEmpty(sOrderByColumn) Then
            sOrderByColumn = sColumn
        End If
        If String.IsNullOrEmpty(sAlias) Then
            sAlias = sTable
        End If
        ' The fragment ends with a comma, so fragments can be joined one after another; the caller
        ' must handle the comma after the last one.
        Return "(SELECT TOP 1 " & sColumn & " FROM " & sTable & " ORDER BY " & sOrderByColumn & " DESC) as " & sAlias & ","
    End Function

End Module
