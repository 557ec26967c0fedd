' Runs numbered database migration steps and records the highest step that has succeeded.
' RunMigration maps a number to one RunMigrationNN function and, only if that step is known and
' returns True, writes the number back through iDataMigration. Each step logs a splash status,
' checks for or creates the tables it needs, runs SQL through ExecuteNonQuery, and reports
' failures either by displaying sErr or by returning False. The dispatcher passes a connection and
' transaction that are both Nothing, so steps 05 and 11 open their own connection from g_sConn and
' close it in Finally. The other steps use whatever they receive.
Imports System.Data.Common
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities.modGeneral

Partial Module modDatabaseXPE

    ''' <summary>
    ''' Runs one migration step and returns its success flag. For example, RunMigration(4, n, e)
    ''' stores 4 in n only if RunMigration04 returns True; if it fails, n is unchanged and False is
    ''' returned. An unlisted number such as 7 stores nothing and returns True.
    ''' </summary>
    Private Function RunMigration(iMigrationNumber As Integer, ByRef iDataMigration As Integer,
                                  ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim bMigrationKnown As Boolean = True
        ' These are never assigned before the Select, so every step receives Nothing for both the
        ' connection and the transaction.
        Dim myConn As DbConnection = Nothing
        Dim myTrans As DbTransaction = Nothing

        Select Case iMigrationNumber
            Case 1
                bSuccess = RunMigration01()

            Case 2
                bSuccess = RunMigration02(myConn, myTrans, sErr)

            Case 3
                bSuccess = RunMigration03(myConn, myTrans, sErr)

            Case 4
                bSuccess = RunMigration04(myConn, myTrans, sErr)

            Case 5
                bSuccess = RunMigration05(myConn, myTrans, sErr)

            Case 6
                bSuccess = RunMigration06(myConn, myTrans, sErr)

            Case 10
                bSuccess = RunMigration10(myConn, myTrans, sErr)

            Case 11
                bSuccess = RunMigration11(myConn, myTrans, sErr)

            Case 12
                bSuccess = RunMigration12(myConn, myTrans, sErr)

            Case 13
                bSuccess = RunMigration13(myConn, myTrans, sErr)

            Case 16
                bSuccess = RunMigration16(myConn, myTrans, sErr)

            Case 17
                bSuccess = RunMigration17(myConn, myTrans, sErr)

            Case 18
                bSuccess = RunMigration18(myConn, myTrans, sErr)

            Case 20
                bSuccess = RunMigration20(myConn, myTrans, sErr)

            Case 23
                bSuccess = RunMigration23(myConn, myTrans, sErr)

            Case 27
                bSuccess = RunMigration27(myConn, myTrans, sErr)

            Case 28
                bSuccess = RunMigration28(myConn, myTrans, sErr)

            Case 32
                bSuccess = RunMigration32(myConn, myTrans, sErr)

            Case 35
                bSuccess = RunMigration35(myConn, myTrans, sErr)

            Case 36
                bSuccess = RunMigration36(myConn, myTrans, sErr)

            Case 38
                bSuccess = RunMigration38(myConn, myTrans, sErr)

            Case 40
                bSuccess = RunMigration40(myConn, myTrans, sErr)

            Case 41
                bSuccess = RunMigration41(myConn, myTrans, sErr)

            Case 43
                bSuccess = RunMigration43(myConn, myTrans, sErr)

            Case 44
                bSuccess = RunMigration44(myConn, myTrans, sErr)

            Case 50
                bSuccess = RunMigration50(myConn, myTrans, sErr)

            Case 54
                bSuccess = RunMigration54(myConn, myTrans, sErr)

            Case 56
                bSuccess = RunMigration56(myConn, myTrans, sErr)

            Case 58
                bSuccess = RunMigration58(myConn, myTrans, sErr)

            Case 59
                bSuccess = RunMigration59(myConn, myTrans, sErr)

            Case 66
                bSuccess = RunMigration66(myConn, myTrans, sErr)

            Case 68
                bSuccess = RunMigration68(myConn, myTrans, sErr)

            Case 78
                bSuccess = RunMigration78(myConn, myTrans, sErr)

            Case 83
                bSuccess = RunMigration83(myConn, myTrans, sErr)

            Case 86
                bSuccess = RunMigration86(myConn, myTrans, sErr)

            Case 87
                bSuccess = RunMigration87(myConn, myTrans, sErr)

            Case 98
                bSuccess = RunMigration98(myConn, myTrans, sErr)

            Case 103
                bSuccess = RunMigration103(myConn, myTrans, sErr)

            Case 108
                bSuccess = RunMigration108(myConn, myTrans, sErr)

            Case 109
                bSuccess = RunMigration109(myConn, myTrans, sErr)

            Case 115
                bSuccess = RunMigration115(myConn, myTrans, sErr)

            Case 117
                bSuccess = RunMigration117(myConn, myTrans, sErr)

            Case 121
                bSuccess = RunMigration121(myConn, myTrans, sErr)

            Case 132
                bSuccess = RunMigration132(myConn, myTrans, sErr)

            Case 135
                bSuccess = RunMigration135(myConn, myTrans, sErr)

            Case 136
                bSuccess = RunMigration136(myConn, myTrans, sErr)

            Case 152
                bSuccess = RunMigration152(myConn, myTrans, sErr)

            Case 161
                bSuccess = RunMigration161(myConn, myTrans, sErr)

            Case 164
                bSuccess = RunMigration164(myConn, myTrans, sErr)

            Case 165
                bSuccess = RunMigration165(myConn, myTrans, sErr)

            Case 169
                bSuccess = RunMigration169(myConn, myTrans, sErr)

            Case 172
                bSuccess = RunMigration172(myConn, myTrans, sErr)

            Case 175
                bSuccess = RunMigration175(myConn, myTrans, sErr)

            Case 178
                bSuccess = RunMigration178(myConn, myTrans, sErr)

            Case 188
                bSuccess = RunMigration188(myConn, myTrans, sErr)

            Case 193
                bSuccess = RunMigration193(myConn, myTrans, sErr)

            Case 195
                bSuccess = RunMigration195(myConn, myTrans, sErr)

            Case 198
                bSuccess = RunMigration198(myConn, myTrans, sErr)

            Case 205
                bSuccess = RunMigration205(myConn, myTrans, sErr)

            Case 206
                bSuccess = RunMigration206(myConn, myTrans, sErr)

            Case 207
                bSuccess = RunMigration207(myConn, myTrans, sErr)

            Case 209
                bSuccess = RunMigration209(myConn, myTrans, sErr)

            Case 210
                bSuccess = RunMigration210(myConn, myTrans, sErr)

            Case 214
                bSuccess = RunMigration214(myConn, myTrans, sErr)

            Case 220
                bSuccess = RunMigration220(myConn, myTrans, sErr)

            Case 227
                bSuccess = RunMigration227(myConn, myTrans, sErr)

            Case 230
                bSuccess = RunMigration230(myConn, myTrans, sErr)

            Case 243
                bSuccess = RunMigration243(myConn, myTrans, sErr)

            Case 260
                bSuccess = RunMigration260(myConn, myTrans, sErr)

            Case 270
                bSuccess = RunMigration270(myConn, myTrans, sErr)

            Case 278
                bSuccess = RunMigration278(myConn, myTrans, sErr)

            Case 280
                bSuccess = RunMigration280(myConn, myTrans, sErr)

            Case 282
                bSuccess = RunMigration282(myConn, myTrans, sErr)

            Case 283
                bSuccess = RunMigration283(myConn, myTrans, sErr)

            Case 285
                bSuccess = RunMigration285(myConn, myTrans, sErr)

            Case 287
                bSuccess = RunMigration287(myConn, myTrans, sErr)

            Case 289
                bSuccess = RunMigration289(myConn, myTrans, sErr)

            Case 291
                bSuccess = RunMigration291(myConn, myTrans, sErr)

            Case 301
                bSuccess = RunMigration301(myConn, myTrans, sErr)

            Case 303
                bSuccess = RunMigration303(myConn, myTrans, sErr)

            Case 305
                bSuccess = RunMigration305(myConn, myTrans, sErr)

            Case 307
                bSuccess = RunMigration307(myConn, myTrans, sErr)

            Case 313
                bSuccess = RunMigration313(myConn, myTrans, sErr)

            Case 319
                bSuccess = RunMigration319(myConn, myTrans, sErr)

            Case 323
                bSuccess = RunMigration323(myConn, myTrans, sErr)

            Case 328
                bSuccess = RunMigration328(myConn, myTrans, sErr)

            Case 330
                bSuccess = RunMigration330(myConn, myTrans, sErr)

            Case 332
                bSuccess = RunMigration332(myConn, myTrans, sErr)

            Case 334
                bSuccess = RunMigration334(myConn, myTrans, sErr)

            Case 335
                bSuccess = RunMigration335(myConn, myTrans, sErr)

            Case 337
                bSuccess = RunMigration337(myConn, myTrans, sErr)

            Case 343
                bSuccess = RunMigration343(myConn, myTrans, sErr)

            Case 345
                bSuccess = RunMigration345(myConn, myTrans, sErr)

            Case 348
                bSuccess = RunMigration348(myConn, myTrans, sErr)

            ' Numbers with no step, such as 7–9 or 14, count as success so the caller is not
            ' stopped. They are kept out of iDataMigration so a gap is never recorded as done.
            Case Else
                bMigrationKnown = False
                bSuccess = True
        End Select
        ' The number is written back only when the step is both known and successful. A failed or
        ' unknown step leaves the caller's value as it was.
        If bMigrationKnown Then
            If bSuccess Then
                iDataMigration = iMigrationNumber
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Migration 1 has no work to do. It returns True so the dispatcher records 1 as applied.
    ''' </summary>
    Private Function RunMigration01() As Boolean
        Return True
    End Function


    ' Update all the created date in the pictures table for the thumbnails to make sure they are
    ' not skipped. 
    Private Function RunMigration02(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 2", True)
        Dim bSuccess = True
        Try
            ' make sure that the tables exists
            CreateTableIfNecessary("pictures", sErr, conn, trans, Nothing, Nothing)
            CreateTableIfNecessary("catalog_item_pictures", sErr, conn, trans, Nothing, Nothing)

            Dim sSQL As String
            Dim sTriggerSQL As String
            ' Dropping the trigger before creating it lets this step run again without failing on
            ' an existing trigger of the same name.
            sSQL = "DROP TRIGGER IF EXISTS update_pictures_thumbnails_created"
            ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
            ' The trigger's UPDATE does not refer to the changed row. Each change to tiny
            ' therefore sets thumbnails_created on every row where thumbnail or tiny is set. For
            ' example, thumbnail NULL with tiny present gives NOT(TRUE AND FALSE), which is TRUE,
            ' so the row is flagged; with both NULL the row is not flagged.
            sTriggerSQL = "CREATE TRIGGER [update_pictures_thumbnails_created] AFTER UPDATE OF [tiny] ON pictures BEGIN" &
                "     UPDATE pictures SET thumbnails_created = 1 WHERE  NOT((thumbnail IS NULL) AND (tiny IS NULL))  ; " &
                "END"

            ' In this step a failed statement only displays sErr; bSuccess stays True. Only an
            ' exception makes migration 2 return False.
            If ExecuteNonQuery(sTriggerSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "DROP TRIGGER IF EXISTS update_catalog_item_pictures_thumbnails_created"
            ExecuteNonQuery(sSQL, , conn, trans, 0)
            sTriggerSQL = "CREATE TRIGGER [update_catalog_item_pictures_thumbnails_created] AFTER UPDATE OF [tiny] ON catalog_item_pictures BEGIN" &
            "     UPDATE catalog_item_pictures SET thumbnails_created = 1 WHERE NOT((thumbnail IS NULL) AND (tiny IS NULL)) ; " &
            "END"

            If ExecuteNonQuery(sTriggerSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            ' This is a one-time backfill for rows that existed before the trigger. It uses the
            ' same "either image present" test, and the thumbnails_created = 0 filter leaves rows
            ' that are already flagged untouched.
            sSQL = "UPDATE pictures SET thumbnails_created = 1 WHERE (thumbnails_created = 0) AND  " &
                   "NOT((thumbnail IS NULL) AND (tiny IS NULL))"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If
            CreateTableIfNecessary("catalog_item_pictures", sErr, conn, trans, Nothing,
                                   Nothing)

            sSQL = "UPDATE catalog_item_pictures SET thumbnails_created = 1 WHERE (thumbnails_created = 0) AND " &
                   "NOT((thumbnail IS NULL) AND (tiny IS NULL));"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try
        Return bSuccess
    End Function

    ' Copy the user badges to the badges table
    Private Function RunMigration03(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 3", True)
        Dim bSuccess As Boolean = True
        Dim sSQL As String

        Try
            ' If there is no users table, this step succeeds with nothing to copy. Steps 05, 06
            ' and 10 instead return False when a table they check is missing.
            Dim tableSchemaUsers = GetTableSchema("users", conn)
            If tableSchemaUsers = "" Then
                Return True ' no users table 
            End If

            CreateTableIfNecessary("badges", sErr, conn, trans, Nothing,
                                   Nothing)

            ' Copies each user's primary badge number into badges with both timestamps set to the
            ' current time. Both NULL and empty-string badge numbers are skipped. If this insert
            ' fails, the step returns False at once.
            sSQL = "INSERT INTO BADGES (badge_no, user_id, created_at, updated_at) SELECT badge_no, id, NOW(), " &
                   "NOW() from USERS where users.badge_no IS NOT NULL and users.badge_no <> ''"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                Return False
            End If

            ' A user with both a primary and an alternate number gets two badge rows pointing at
            ' the same user id. A failure here only displays sErr, and the step still returns
            ' True.
            sSQL = "INSERT INTO BADGES (badge_no, user_id, created_at, updated_at) SELECT alternate_badge_no, id, " &
                   "NOW(), NOW() from USERS where users.alternate_badge_no IS NOT NULL and " &
                   "users.alternate_badge_no <> ''"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

        Catch ex As Exception
            ' sErr is set from the exception here, so the caller sees False with its text.
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bSuccess
    End Function

    ' add some indexes 
    Private Function RunMigration04(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 4", True)
        Dim sSQL As String
        Dim bSuccess As Boolean = True
        Try
            CreateTableIfNecessary("badges", sErr, conn, trans, Nothing,
                                   Nothing)

            CreateTableIfNecessary("badge_activities", sErr, conn, trans, Nothing,
                                   Nothing)

            ' IF NOT EXISTS makes each index creation harmless on a rerun. Index failures are only
            ' displayed and do not fail the step.
            sSQL = "CREATE INDEX IF NOT EXISTS badge_activities_user_id ON badge_activities(user_id)"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "CREATE INDEX IF NOT EXISTS badges_deleted_at ON badges(deleted_at)"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "CREATE INDEX IF NOT EXISTS badges_user_id ON badges(user_id)"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "CREATE INDEX IF NOT EXISTS badges_deleted_at_user_id ON badges(deleted_at,user_id)"
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            ' Links every activity to its user's current badge: a badges row with the same user_id
            ' and no deleted_at. If the user has no such badge, the subquery yields NULL and
            ' badge_id becomes NULL. Every row's updated_at is reset.
            sSQL =
                "UPDATE badge_activities SET badge_id=(select id from badges where badge_activities.user_id = badges.user_id AND badges.deleted_at IS NULL), updated_at=NOW()"
            ' Only this backfill can fail the step besides an exception; the index statements
            ' above cannot.
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bSuccess
    End Function

    '   Copy the user group ids to the link table 
    Private Function RunMigration05(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 5", True)
        Dim sSQL As String
        Try

            ' This replaces the conn argument with a new connection built from g_sConn. The
            ' transaction argument is still the one passed in, so the insert runs with that
            ' transaction as given.
            conn = NewDBConnection(g_sConn, -1)
            conn.Open()
            Dim tableSchemaUsers = GetTableSchema("users", conn)
            ' Returning from inside Try still runs the Finally block below, so the connection
            ' opened above is closed even when a table is missing.
            If tableSchemaUsers = "" Then
                Return False ' no users table 
            End If
            Dim tableSchemaGroups = GetTableSchema("groups", conn)
            If tableSchemaGroups = "" Then
                Return False ' no groups table
            End If

            CreateTableIfNecessary("groups_users", sErr, conn, trans, Nothing,
                                   Nothing)

            ' Copies each user's single group_id into the groups_users link table with current
            ' timestamps. Users whose group_id is NULL get no link row.
            sSQL = "INSERT INTO groups_users (group_id, user_id, created_at, updated_at) SELECT group_id, id, " &
                   "NOW(), NOW() from USERS where users.group_id IS NOT NULL"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If
        Catch ex As Exception
            ' The rollback only runs when a transaction was passed in; the exception is shown and
            ' the step returns False.
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            End If
            MsgBox(ex.Message)
            sErr = GetExceptionText(ex, 25)
            Return False
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If
        End Try

        ' Insert errors do not fail this step; only an exception or a missing users or groups
        ' table returns False.
        Return True
    End Function

    '   Set the entry_granted based on if they had a badge
    Private Function RunMigration06(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 6", True)
        Dim sSQL As String = ""

        Dim bSuccess As Boolean = True
        Try
            Dim tableSchemaReaders = GetTableSchema("readers", conn)
            If tableSchemaReaders = "" Then
                Return False ' no readers table
            End If
            Dim tableSchemaBadgeActivities = GetTableSchema("badge_activities", conn)
            If tableSchemaBadgeActivities = "" Then
                Return False ' no badge_activities table
            End If

            ' The reader id comes from FindOrCreateServerReader and is used for every activity
            ' updated below.
            Dim iServerReaderId As Integer = FindOrCreateServerReader(conn, trans, "")

            ' If the server reader id is 5, the statement becomes "update badge_activities set
            ' entry_granted=1,reader_id = 5 WHERE entry_granted IS NULL". Only rows with no
            ' entry_granted value are changed, so rows already set keep their reader.
            sSQL =
                "update badge_activities set entry_granted=1,reader_id = " & iServerReaderId &
                " WHERE entry_granted IS NULL"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bSuccess
    End Function

    '   migration to have badge_activities.badge_no store the badge no for all activities
    Private Function RunMigration10(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 10", True)
        Dim sSQL As String

        Dim bSuccess As Boolean = True
        Try
            ' All three tables must exist, or the step returns False before running any SQL.
            Dim tableSchemaUsers = GetTableSchema("users", conn)
            If tableSchemaUsers = "" Then
                Return False ' no users table
            End If
            Dim tableSchemaBadgeActivities = GetTableSchema("badge_activities", conn)
            If tableSchemaBadgeActivities = "" Then
                Return False ' no badge_activities table
            End If

            Dim tableSchemaBadges = GetTableSchema("badges", conn)
            If tableSchemaBadges = "" Then
                Return False ' no badges table
            End If

            CreateTableIfNecessary("badge_activities", sErr, conn, trans, Nothing,
                                   Nothing)

            ' Copies the badge number from the badge each activity points to. Rows whose badge_id
            ' is NULL or -1 are left alone. A badge_id with no matching badges row sets badge_no
            ' to NULL.
            sSQL =
                "UPDATE badge_activities SET badge_no = (select badge_no from badges where badges.id = " &
                "badge_activities.badge_id) WHERE (badge_id IS NOT NULL) AND (badge_id <> -1)"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                bSuccess = False
            End If
        Catch ex As Exception
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bSuccess
    End Function

    ' Set all readers to Wiegand 26 where no format has been selected 
    Private Function RunMigration11(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
        SplashAndLogStatus(GetLocalizedResource("modDatabaseXPE_2150_Running_Migration") & " 11", True)
        Dim sSQL As String
        Dim bSuccess As Boolean = True
        Try

            ' Like step 05, this opens its own connection from g_sConn in place of the conn
            ' argument and closes it in Finally.
            conn = NewDBConnection(g_sConn, -1)
            conn.Open()
            Dim tableSchemaReaderProfiles = GetTableSchema("reader_profiles", conn)
            If tableSchemaReaderProfiles = "" Then
                Return False ' no reader profiles
            End If

            ' The test = '' matches only empty strings. A NULL default_wiegand_format or
            ' default_facility_code is not changed by either update.
            sSQL = "UPDATE reader_profiles SET default_wiegand_format = 'Wiegand26' WHERE default_wiegand_format=''"

            ' Failures of these two updates are only displayed; bSuccess stays True. The step
            ' returns False only when reader_profiles is missing or an exception is thrown.
            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

            sSQL = "UPDATE reader_profiles SET default_facility_code = '1' WHERE default_facility_code=''"

            If ExecuteNonQuery(sSQL, sErr, conn, trans, 0) < 0 Then
                MsgBox(sErr)
            End If

        Catch ex As Exception
            ' On an exception, sErr is set before the message box. The rollback runs only when a
            ' transaction was passed in and the connection is still open.
            bSuccess = False
            sErr = GetExceptionText(ex, 25)
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open AndAlso trans IsNot Nothing Then trans.Rollback()
            End If
            MsgBox(ex.Message)
        Finally
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End If
        End Try

        Return bSuccess
    End Function


End Module
