' Fills a user picker, expands REPLACE_ tokens into configured display names, maps the running OS
' to OS_VERSION, and records reader alerts, messages, logins, logouts, failed logins and item
' movements. The login, logout, message and item Save routines share one shape. They reject -1 IDs
' or a timestamp shorter than the 19-character 'yyyy-MM-dd HH:mm:ss' pattern, and most check the
' reader and door through ValidateData. They then look for an identical earlier row and report
' success without writing if one exists. Otherwise they insert or update and describe the outcome
' in the ByRef sErr. All the Save routines pass the caller's conn and trans to every database
' call, so their writes join the caller's transaction.
Imports System.Data.Common
Imports System.Windows.Forms
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Alerts
Imports Ralvaria.Email
Imports Ralvaria.Forms
Imports System.Messaging

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Refills lst from users left-joined to companies, sorted by last name and then first name,
    ''' adding one ItemWithID per row that pairs the display name with the user id. lst is
    ''' late-bound, so it must expose BeginUpdate, EndUpdate and Items. An empty sFilter lists every
    ''' user, hides lbl and clears txtbox, so txtbox must not be Nothing in that case.
    ''' </summary>
    Public Sub FilterUserListBox(ByRef lst As Object, ByRef lbl As Label, ByRef txtbox As TextBox, Optional sFilter As String = "")
        ' BeginUpdate is paired with EndUpdate in the Finally block, so the control repaints once
        ' even when the query throws.
        lst.BeginUpdate()
        lst.Items.Clear()
        If lbl IsNot Nothing Then lbl.Visible = (sFilter <> "")

        'If we are clearing the filter, then blank out the filter box
        If sFilter = "" Then txtbox.Text = ""


        Try
            Dim sSQL As String = ""
            If (sFilter <> "") Then
                ' The filter is spliced into a SQL literal, so quotes are doubled. For example,
                ' O'Brien becomes O''Brien, which matches the stored O'Brien.
                sFilter = sFilter.Replace("'", "''")
                ' SQLite joins strings with || and SQL Server with +. The SQLite branch also
                ' matches 'Last,First' with no space after the comma.
                If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                    ' A filter of 'smi' matches a user shown as 'Smith, John' or 'John Smith', or
                    ' any user whose company name contains 'smi'.
                    sSQL = "(last_name || ', ' || first_name) LIKE '%" & sFilter &
                           "%' OR (last_name || ',' || first_name) LIKE '%" & sFilter &
                           "%' OR (first_name || ' ' || last_name) LIKE '%" & sFilter &
                           "%' OR last_name Like '%" & sFilter &
                           "%' OR first_name Like '%" & sFilter &
                           "%' OR companies.name Like '%" & sFilter & "%'"
                ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                    sSQL = "(last_name + ', ' + first_name) LIKE '%" & sFilter &
                           "%' OR (first_name + ' ' + last_name) LIKE '%" & sFilter &
                           "%' OR last_name Like '%" & sFilter &
                           "%' OR first_name Like '%" & sFilter &
                           "%' OR companies.name Like '%" & sFilter & "%'"
                ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                    sSQL = "(last_name + ', ' + first_name) LIKE '%" & sFilter &
                           "%' OR (first_name + ' ' + last_name) LIKE '%" & sFilter &
                           "%' OR last_name Like '%" & sFilter &
                           "%' OR first_name Like '%" & sFilter &
                           "%' OR companies.name Like '%" & sFilter & "%'"
                End If
            End If

            ' WHERE is added only when a filter produced a condition, so an empty filter selects
            ' every user.
            If sSQL <> "" Then sSQL = " WHERE " & sSQL
            Dim rows As DataRowCollection = Nothing
            ' For a connection type other than these two, no query runs, rows stays Nothing and
            ' the list is left empty.
            If g_iConnType = modDatabase.DB_TYPES.SQLITE Then
                ' The name column is 'Last, First', plus ' MI' only when mi is non-empty.
                ' Smith/John/Q gives 'Smith, John Q', and a NULL or empty mi gives 'Smith, John'.
                ' The LEFT JOIN keeps users who have no company.
                sSQL = "SELECT users.*, last_name  || ', ' || first_name || CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' || mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " & sSQL & " ORDER BY last_name ASC, first_name ASC"
                rows = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing)
            ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                sSQL = "SELECT users.*, last_name  + ', ' + first_name + CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' + mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " & sSQL & " ORDER BY last_name ASC, first_name ASC"
                rows = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing)
            ElseIf g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
                sSQL = "SELECT users.*, last_name  + ', ' + first_name + CASE WHEN (mi='' or mi IS NULL) THEN '' WHEN mi != '' THEN ' ' + mi END as name FROM users LEFT JOIN companies on companies.id = users.company_id " & sSQL & " ORDER BY last_name ASC, first_name ASC"
                rows = modDatabase.GetDataRowsBySQL(sSQL, Nothing, Nothing)
            End If

            If rows IsNot Nothing AndAlso rows.Count > 0 Then
                For i = 0 To rows.Count - 1
                    ' The display text is trimmed, and the id is stored on the item as a string.
                    lst.Items.Add(New ItemWithID(rows(i)("name").ToString().Trim(), rows(i)("id").ToString()))
                Next
            End If
        Catch ex As Exception
            ' The error is shown, not rethrown, and any items added before the failure stay in the
            ' list.
            MsgBox("There was an error while loading records: " & ex.Message)
        Finally
            lst.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces REPLACE_ tokens with configured or fixed nouns, then title-cases each
    ''' space-separated word. Plural tokens are replaced before their singular prefixes. If
    ''' REPLACE_USER ran first, 'REPLACE_USERS' would become the singular noun followed by a stray
    ''' 'S'. For example, with NCPluralUser set to 'WORKERS', 'ADD REPLACE_USERS' becomes 'ADD
    ''' WORKERS' and then 'Add Workers'.
    ''' </summary>
    Public Function CreateName(sName As String) As String
        ' An empty name is returned as is; a Nothing name throws here.
        If sName.Length = 0 Then
            Return sName
        End If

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

        Dim sNewName As String = ""
        ' RemoveEmptyEntries drops the gaps between repeated spaces, so each part has at least one
        ' character and Substring(0, 1) stays in range. Runs of spaces become single spaces, and
        ' the rest of each word is lowercased, so 'RFID reader' becomes 'Rfid Reader'.
        For Each sPart As String In sName.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            sNewName &= sPart.Substring(0, 1).ToUpper & sPart.Substring(1, sPart.Length - 1).ToLower & " "
        Next

        ' Trim removes the space appended after the last word. An all-space input returns an empty
        ' string.
        Return sNewName.Trim()
    End Function

    ''' <summary>
    ''' Maps Environment.OSVersion's platform and version numbers to OS_VERSION. Any combination not
    ''' listed returns UNKNOWN.
    ''' </summary>
    Public Function GetOSVersion() As OS_VERSION
        Dim osvReturn As OS_VERSION = OS_VERSION.UNKNOWN

        Select Case Environment.OSVersion.Platform

            Case PlatformID.Win32S
                osvReturn = OS_VERSION.WINDOWS_3_1

            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor

                    Case 0
                        osvReturn = OS_VERSION.WINDOWS_95
                    Case 10
                        Select Case Environment.OSVersion.Version.Revision.ToString()
                            Case "2222A"
                                osvReturn = OS_VERSION.WINDOWS_98_SECOND
                            Case Else
                                osvReturn = OS_VERSION.WINDOWS_98
                        End Select
                    Case 90
                        osvReturn = OS_VERSION.WINDOWS_ME

                End Select
            ' NT versions are chosen by major number and then minor number. For example, 5.1 gives
            ' WINDOWS_XP and 6.1 gives WINDOWS_7. Minor 2 under major 6 also gives WINDOWS_7, and
            ' any major above 6 stays UNKNOWN.
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major

                    Case 3
                        osvReturn = OS_VERSION.WINDOWS_NT_3_51

                    Case 4
                        osvReturn = OS_VERSION.WINDOWS_NT_4

                    Case 5
                        Select Case Environment.OSVersion.Version.Minor

                            Case 0
                                osvReturn = OS_VERSION.WINDOWS_2000
                            Case 1
                                osvReturn = OS_VERSION.WINDOWS_XP
                            Case 2
                                osvReturn = OS_VERSION.WINDOWS_2003
                        End Select

                    Case 6
                        Select Case Environment.OSVersion.Version.Minor

                            Case 0
                                osvReturn = OS_VERSION.WINDOWS_VISTA
                            Case 1
                                osvReturn = OS_VERSION.WINDOWS_7
                            Case 2
                                osvReturn = OS_VERSION.WINDOWS_7
                        End Select
                End Select
            Case PlatformID.WinCE
                osvReturn = OS_VERSION.WINDOWS_CE
            Case PlatformID.Unix
                osvReturn = OS_VERSION.UNIX
        End Select
        Return osvReturn
    End Function

    ''' <summary>
    ''' Looks up the reader and door names by ID and prefixes them to sMessage. It then stores the
    ''' text as an RFID_ERROR alert titled 'RFID Alert', with the reader name as the source.
    ''' sMessage is ByRef, so the caller gets back the prefixed text. For example, reader R1, door
    ''' Main and message Tamper become three lines: 'Alert From Reader- R1', 'Door- Main', 'Tamper'.
    ''' </summary>
    Public Function SaveAlertActivity(ByRef sMessage As String, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim sReader As String = GetFieldFromID(iReaderID, "readers", "name", "", conn, trans)
        Dim sDoor As String = GetFieldFromID(iDoorID, "doors", "name", "", conn, trans)
        sMessage = "Alert From Reader- " & sReader & vbCrLf & "Door- " & sDoor & vbCrLf & sMessage

        Return AddNewAlert("RFID Alert", sMessage, sReader, ALERT_SOURCE_TYPES.RFID_ERROR, conn:=conn, trans:=trans)
    End Function

    ''' <summary>
    ''' Shows a tray balloon and stores a PANIC_ALERT alert. Reader and door arrive as names rather
    ''' than IDs. The GPS text goes only into the balloon, never into the stored alert body.
    ''' </summary>
    Public Function SavePanicAlert(sReader As String, sDoor As String, ByVal readerGPS As String, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim alertBody As String = "Panic Alert From Reader- " & sReader & vbCrLf & "Door- " & sDoor & vbCrLf
        Dim balloonText As String = "A panic alert is received from " & sReader
        If Not String.IsNullOrEmpty(readerGPS) Then
            balloonText &= vbCrLf & " - GPS Location: " & readerGPS
        End If

        ' The icon must be visible for its balloon to appear. Both handlers dispose it when the
        ' balloon closes or is clicked, so the tray icon does not linger.
        Dim balloon As New NotifyIcon()
        balloon.Icon = SystemIcons.Information
        balloon.Visible = True
        AddHandler balloon.BalloonTipClosed, Sub(s, e) balloon.Dispose()
        AddHandler balloon.BalloonTipClicked, Sub(s, e) balloon.Dispose()
        balloon.ShowBalloonTip(5000, "Panic Alert", balloonText, ToolTipIcon.Info)

        ' The title carries the reader name, but the source is the fixed text 'Panic Alert'.
        ' SaveAlertActivity uses the reader name as its source instead.
        Return AddNewAlert("Panic Alert from reader " & sReader, alertBody, "Panic Alert", ALERT_SOURCE_TYPES.PANIC_ALERT, conn:=conn, trans:=trans)
    End Function

    ''' <summary>
    ''' Inserts one messages row unless a row with the same type, content, timestamp and user
    ''' already exists. It returns False without touching the database when iReaderID is -1 or the
    ''' timestamp is too short. The door is checked only through ValidateData.
    ''' </summary>
    Public Function SaveMessageActivity(iMessageType As Integer, sMessage As String, iBadgeID As Integer, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean
        Dim bSave As Boolean
        Dim sSQL As String = ""

        ' Or evaluates both sides and sits outside the Try, so a Nothing timestamp throws to the
        ' caller. A date-only value such as a 10-character 'yyyy-MM-dd' string is rejected.
        If (iReaderID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length) Then
            bReturn = False
        Else
            Try
                ' iBadgeID is the message's user (stored as user_id below): only the reader and door are validated.
                bSave = ValidateData(-1, iReaderID, iDoorID, -1, -1, conn, trans, sErr)

                If bSave Then
                    'Check if duplicate record
                    Dim m_pParams As New List(Of DbParameter)
                    ' Only the content is sent as a parameter, so message text needs no escaping.
                    ' The timestamp is spliced in with its quotes doubled, and the integers are
                    ' spliced in as they are.
                    m_pParams.Add(NewDbParameter("content", DbType.String, sMessage))

                    Dim sScript As String = "SELECT id FROM messages WHERE (message_type = " & iMessageType & ") AND (content = @content) AND (timestamp = '" & sUnixTimeStamp.Replace("'", "''") & "') AND (user_id=" & iBadgeID & ") LIMIT 1"

                    ' A matching row counts as already saved. Exit Try skips the insert, bSave
                    ' keeps the True from ValidateData, and the function returns True with the
                    ' duplicate note in sErr.
                    If modDatabase.DoRecordsExist(sScript, m_pParams, conn, trans) Then
                        sErr = "Duplicate entry....drop it, but return success"
                        Exit Try
                    End If

                    'End check
                    Dim sDBNow As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
                    Dim m_pParams2 As New List(Of DbParameter)
                    m_pParams2.Add(NewDbParameter("content", DbType.String, sMessage))
                    ' server_generated is written as 0. created_at and updated_at both get the
                    ' current UTC time in 'yyyy-MM-dd HH:mm:ss', while timestamp keeps the
                    ' caller's value.
                    sSQL = "INSERT INTO messages (message_type, content,user_id,reader_id,door_id,server_generated,timestamp,created_at,updated_at) VALUES (" & iMessageType & ",@content," & iBadgeID & "," & iReaderID & "," & iDoorID & ",0,'" & sUnixTimeStamp.Replace("'", "''") & "'," & sDBNow & "," & sDBNow & ");"

                    ' iResult is the affected-row count. On success sErr is overwritten with the
                    ' executed SQL, so sErr carries log text even when the save works.
                    Dim iResult As Integer = ExecuteNonQuery(sSQL, m_pParams2, sErr, conn, trans)
                    If iResult > 0 Then
                        sErr = "Message Saved : " & sSQL
                        bSave = True
                    Else
                        sErr = "SQL did not save message : " & sSQL
                        bSave = False
                    End If
                End If
            Catch ex As Exception
                bSave = False
                ' sSQL is still empty if the failure came before the insert was built.
                sErr = "Save Message : " & ex.Message & " : " & sSQL
            End Try
            bReturn = bSave
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Stamps logged_out_at on every reader_activities row for this user and reader that has no
    ''' logout yet. The door must not be -1 and is passed to ValidateData, but the update is not
    ''' filtered by door. It returns False when no open row exists.
    ''' </summary>
    Public Function SaveLogoutActivity(iUserID As Integer, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean
        Dim bSave As Boolean = False
        Dim sSQL As String = ""

        If (iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length) Then
            bReturn = False
        Else
            Try
                bSave = ValidateData(-1, iReaderID, iDoorID, -1, -1, conn, trans, sErr)

                If bSave Then
                    'Check if duplicate record
                    Dim sScript As String = "SELECT id FROM reader_activities WHERE (logged_out_at = '" & sUnixTimeStamp.Replace("'", "''") & "') AND (user_id=" & iUserID & ") LIMIT 1"

                    ' A row already logged out at exactly this time for this user means the logout
                    ' was handled before, so the function returns True without updating.
                    If modDatabase.DoRecordsExist(sScript, Nothing, conn, trans) Then
                        sErr = "Duplicate entry....drop it, but return success"
                        Exit Try
                    End If

                    'End check
                    Dim sDBNow As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
                    ' Every matching open row is closed, so several open sessions would all get
                    ' the same logout time.
                    sSQL = "UPDATE reader_activities SET logged_out_at='" & sUnixTimeStamp.Replace("'", "''") & "',updated_at=" & sDBNow & "WHERE (user_id=" & iUserID & ") AND (reader_id=" & iReaderID & ") And (logged_out_at IS NULL)"

                    ' A count of 0 means no open session was found, and the function returns
                    ' False.
                    Dim iResult As Integer = ExecuteNonQuery(sSQL, , conn, trans)
                    If iResult > 0 Then
                        sErr = "Record Updated : " & sSQL
                        bSave = True
                    Else
                        sErr = "SQL did not update entry : " & sSQL
                        bSave = False
                    End If
                End If
            Catch ex As Exception
                bSave = False
                sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
            End Try
            bReturn = bSave
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Records one item movement. It does not call ValidateData, so bSave starts True, and zone,
    ''' quantity, type and notes are taken as given. Only the item, user and operator IDs must not
    ''' be -1.
    ''' </summary>
    Public Function SaveItemActivity(iItemID As Integer, iZoneID As Integer, iUserID As Integer, sUnixTimeStamp As String, iQuantity As Integer, dblWeight As Double, sNotes As String, iOperatorID As Integer, iItemActivityTypeID As Integer, bLongTerm As Boolean, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean
        Dim bSave As Boolean = True
        Dim sSQL As String = ""

        If (iItemID = -1 Or iUserID = -1 Or iOperatorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length) Then
            bReturn = False
        Else
            Try
                If bSave Then
                    'Check if duplicate record
                    Dim sScript As String = "SELECT id FROM item_activities WHERE (timestamp = '" & sUnixTimeStamp.Replace("'", "''") & "') AND (item_id=" & iItemID & ") LIMIT 1"

                    If modDatabase.DoRecordsExist(sScript, Nothing, conn, trans) Then
                        sErr = "Duplicate entry....drop it, but return success"
                        Exit Try
                    End If

                    'End check
                    Dim sDBNow As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
                    ' Weight is formatted with the invariant culture, so the decimal separator is
                    ' always a dot: 2.5 is written as '2.5' even on a machine that would show
                    ' '2,5'. Quotes in the notes are doubled.
                    sSQL = "INSERT INTO item_activities (item_id,zone_id,user_id,timestamp,quantity,weight,notes,operator_id,item_activity_type_id,created_at,updated_at) VALUES (" & iItemID & "," & iZoneID & "," & iUserID & ",'" & sUnixTimeStamp.Replace("'", "''") & "'," & iQuantity & "," & dblWeight.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & Replace(sNotes, "'", "''") & "'," & iOperatorID & "," & iItemActivityTypeID & "," & sDBNow & "," & sDBNow & ");"

                    ' This call is passed sErr, and that text is kept in the failure message
                    ' below.
                    Dim iResult As Integer = ExecuteNonQuery(sSQL, sErr, conn, trans)
                    If iResult > 0 Then
                        bSave = True
                        sErr = "Record Inserted : " & sSQL
                    Else
                        sErr = "SQL did not insert entry : " & sErr & vbNewLine & sSQL
                        bSave = False
                    End If
                End If
            Catch ex As Exception
                bSave = False
                sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
            End Try
            bReturn = bSave
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Records a login. After ValidateData there are three outcomes. A row with the same user and
    ''' logged_in_at is dropped and counted as success. An open session for the same user, reader
    ''' and door is kept, with only its updated_at refreshed. Otherwise every open session on the
    ''' reader is closed and a new row is inserted.
    ''' </summary>
    Public Function SaveLoginActivity(iUserID As Integer, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean
        Dim bSave As Boolean
        Dim sSQL As String = ""

        If (iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length) Then
            bReturn = False
        Else
            Try
                bSave = ValidateData(-1, iReaderID, iDoorID, -1, -1, conn, trans, sErr)

                If bSave Then
                    'Check if duplicate record
                    Dim sScript As String = "SELECT id FROM reader_activities WHERE (logged_in_at = '" & sUnixTimeStamp.Replace("'", "''") & "') AND (user_id=" & iUserID & ") LIMIT 1"

                    If modDatabase.DoRecordsExist(sScript, Nothing, conn, trans) Then
                        sErr = "Duplicate entry....drop it, but return success"
                        Exit Try
                    End If

                    ' An open session here is a row for this user, reader and door whose
                    ' logged_out_at is NULL.
                    Dim sScript2 As String = "SELECT id FROM reader_activities WHERE (reader_id = " & iReaderID & ") AND (user_id=" & iUserID & ") AND (door_id=" & iDoorID & ") AND logged_out_at IS NULL LIMIT 1"
                    If modDatabase.DoRecordsExist(sScript2, Nothing, conn, trans) Then
                        sScript2 = "UPDATE reader_activities SET updated_at = NOW() WHERE (reader_id = " & iReaderID & ") AND (user_id=" & iUserID & ") AND (door_id=" & iDoorID & ") AND logged_out_at IS NULL"
                        ' The refresh's row count is not checked, and bSave keeps the True from
                        ' ValidateData, so this path returns True. sSQL is still empty, so the
                        ' message carries no SQL text.
                        modDatabase.ExecuteNonQuery(sScript2, , conn, trans)

                        sErr = "Reader Check In Successful : " & sSQL
                    Else
                        'Check that this Reader_id isn't passed out.
                        Try
                            ' Closes every open session on this reader, whichever user owns it,
                            ' and resets login_processed and logout_processed to 0. Its own Try
                            ' means a failure here does not stop the insert.
                            sScript2 = "UPDATE reader_activities SET logged_out_at = NOW(), login_processed=0, logout_processed=0 WHERE logged_out_at IS NULL AND reader_id = " & iReaderID
                            modDatabase.ExecuteNonQuery(sScript2, , conn, trans)
                        Catch ex As Exception
                            'Do nothing, this is totally optional
                        End Try

                        Dim sDBNow As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
                        ' logged_in_at takes the caller's timestamp. This insert does not write
                        ' success, unlike the failed-login insert, which writes 0.
                        sSQL = "INSERT INTO reader_activities (user_id,reader_id,door_id,logged_in_at,created_at,updated_at) VALUES (" & iUserID & "," & iReaderID & "," & iDoorID & ",'" & sUnixTimeStamp.Replace("'", "''") & "'," & sDBNow & "," & sDBNow & ");"

                        Dim iResult As Integer = modDatabase.ExecuteNonQuery(sSQL, , conn, trans)
                        If iResult > 0 Then
                            bSave = True
                            sErr = "Record Inserted : " & sSQL
                        Else
                            sErr = "SQL did not insert entry : " & sSQL
                            bSave = False
                        End If

                    End If
                End If
            Catch ex As Exception
                bSave = False
                sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
            End Try
            bReturn = bSave
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Records a failed login as a reader_activities row with success=0 and the raw badge number.
    ''' Here ValidateData also receives iUserID, where the other routines pass -1 in that position.
    ''' </summary>
    Public Function SaveInvalidLoginActivity(sBadgeNo As String, iUserID As Integer, iReaderID As Integer, iDoorID As Integer, sUnixTimeStamp As String, conn As DbConnection, trans As DbTransaction, Optional ByRef sErr As String = "") As Boolean
        Dim bReturn As Boolean
        Dim bSave As Boolean
        Dim sSQL As String = ""

        If (iUserID = -1 Or iReaderID = -1 Or iDoorID = -1 Or sUnixTimeStamp.Length < "yyyy-MM-dd HH:mm:ss".Length) Then
            bReturn = False
        Else
            Try
                bSave = ValidateData(iUserID, iReaderID, iDoorID, -1, -1, conn, trans, sErr)

                If bSave Then
                    'Check if duplicate record
                    Dim sScript As String = "SELECT id FROM reader_activities WHERE (logged_in_at = '" & sUnixTimeStamp.Replace("'", "''") & "') AND (user_id=" & iUserID & ") AND (success=0) LIMIT 1"

                    If modDatabase.DoRecordsExist(sScript, Nothing, conn, trans) Then
                        sErr = "Duplicate entry....drop it, but return success"
                        Exit Try
                    End If

                    'End check
                    Dim sDBNow As String = "'" & Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss") & "'"
                    'SOF-2121 , need to send badge_no as test
                    sSQL = "INSERT INTO reader_activities (user_id,badge_no,reader_id,door_id,success,logged_in_at,created_at,updated_at) VALUES (" & iUserID & ",'" & Replace(sBadgeNo, "'", "''") & "'," & iReaderID & "," & iDoorID & ",0,'" & sUnixTimeStamp.Replace("'", "''") & "'," & sDBNow & "," & sDBNow & ");"

                    Dim iResult As Integer = ExecuteNonQuery(sSQL, , conn, trans)
                    If iResult > 0 Then
                        bSave = True
                        sErr = "Record Inserted : " & sSQL
                    Else
                        sErr = "SQL did not insert entry : " & sSQL
                        bSave = False
                    End If
                End If
            Catch ex As Exception
                bSave = False
                sErr = "Save Entry Activity : " & ex.Message & " : " & sSQL
            End Try
            bReturn = bSave
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns True unless some key outside the bookkeeping set carries a value. Pieces that do not
    ''' split into exactly two parts on '=', such as a bare key or 'a=b=c', are skipped. An empty
    ''' string returns True, and key names are compared case-sensitively.
    ''' </summary>
    Public Function IsDBRequestEmpty(sURLFile As String) As Boolean
        Dim sSplit As String() = sURLFile.Split("&"c)

        For Each sSmall As String In sSplit
            Dim sSplit2 As String() = sSmall.Split("="c)
            If sSplit2.Length = 2 Then
                ' Bookkeeping keys are ignored. Any other key with a non-empty value (a list, users_offset
                ' too) makes the request non-empty. For example, "reader_id=5&credential=k" returns True, and
                ' "reader_id=5&doors=1" returns False.
                If sSplit2(0) <> "reader_id" AndAlso sSplit2(0) <> "r" AndAlso sSplit2(0) <> "credential" AndAlso sSplit2(0) <> "reader_guid" AndAlso sSplit2(0) <> "version" Then
                    If Not String.IsNullOrEmpty(sSplit2(1)) Then
                        Return False
                    End If
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Builds one select-list item holding the newest value of sColumn in sTable, ending in a comma
    ''' so several items can be joined. The alias defaults to the table name and the sort column
    ''' defaults to sColumn. For example, 'doors' gives '(SELECT TOP 1 updated_at FROM doors ORDER
    ''' BY updated_at DESC) as doors,'.
    ''' </summary>
    Private Function GetLastUpdatedCondensedSQL(sTable As String, Optional sColumn As String = "updated_at", Optional sAlias As String = "", Optional sOrderByColumn As String = "") As String

        If String.IsNullOrEmpty(sOrderByColumn) Then
            sOrderByColumn = sColumn
        End If

        If String.IsNullOrEmpty(sAlias) Then
            sAlias = sTable
        End If

        Return "(SELECT TOP 1 " & sColumn & " FROM " & sTable & " ORDER BY " _
            & sOrderByColumn & " DESC) as " & sAlias & ","

    End Function


End Module
