' Seeds a fresh database with default rows, installs triggers, and works out schema migrations.
' CreateXPEDefaultData runs a series of count-guarded inserts on the caller's connection and
' transaction. Rows that later inserts look up by subquery are inserted first: profiles before the
' admin user, that user before its login, zones before the door and group link. The external_users
' triggers (SQLite only) copy each external row into pictures, companies, users and badges, and
' the pictures triggers reset thumbnail state and bump users.updated_at. MigrateDatabaseIfNeeded,
' CheckDBVersion and GetMaxDBVersion share g_Settings.DBVersion, bJustChecking and
' g_bMigrationCancelled.
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Partial Module modDatabaseXPE

    ''' <summary>
    ''' create default data so app works fine on empty db
    ''' </summary>
    ''' <param name="conn"></param>
    ''' <param name="trans"></param>
    Public Sub CreateXPEDefaultData(conn As Common.DbConnection, trans As Common.DbTransaction)
        Dim sSQL As String = ""
        Dim sBackEndSQL As String = ""
        ' Each seed block counts first and inserts only when the count is zero, so running this
        ' again on a populated database adds no second copy of any row its guard matches. Any role
        ' with a nonzero is_admin, whatever its name, counts as the admin role.
        Dim iAdminRoleCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from roles where is_admin <> 0 ", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        If iAdminRoleCount = 0 Then
            sBackEndSQL = "INSERT INTO roles (name, is_admin, can_edit_records,can_view_records ,can_enter_exit_users, can_set_badge_status,can_print_badges, created_at, updated_at) VALUES ('Admin',1,1,1,1,1,1, NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If
        ' Any non-admin role with can_edit_records = 1 satisfies this check, whatever its name.
        Dim iAdminEditorCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from roles where is_admin = 0 and can_edit_records = 1", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        If iAdminEditorCount = 0 Then
            sSQL = "INSERT INTO roles (name, is_admin, can_edit_records,can_view_records ,can_enter_exit_users, can_set_badge_status,can_print_badges, created_at, updated_at) VALUES ('Editor',0,1,1,1,1,1, NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
        End If
        ' A role counts as a viewer only when it is non-admin, cannot edit and can view.
        Dim iAdminViewerCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from roles where is_admin = 0 and can_edit_records = 0 and can_view_records = 1", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        If iAdminViewerCount = 0 Then
            sBackEndSQL = "INSERT INTO roles (name, is_admin, can_edit_records,can_view_records ,can_enter_exit_users, can_set_badge_status,can_print_badges, created_at, updated_at) VALUES ('Viewer',0,0,1,1,1,1, NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If
        ' Any profile with a nonzero can_login_handheld satisfies this check. The 'Admin' profile
        ' inserted here is the one the admin user insert below looks up by name.
        Dim iAdminProfileCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from user_profiles where can_login_handheld <> 0 ", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        If iAdminProfileCount = 0 Then
            sSQL = "INSERT INTO user_profiles (name, can_login_handheld,is_handheld_admin, is_default, created_at, updated_at) VALUES ('Admin',1,1,0, NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
        End If
        ' The 'Entrant' profile is inserted with is_default = 1, so profiles that cannot use the
        ' handheld get a default.
        Dim iEntrantProfileCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from user_profiles where can_login_handheld = 0 ", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        If iEntrantProfileCount = 0 Then
            sBackEndSQL = "INSERT INTO user_profiles (name, can_login_handheld,is_handheld_admin, is_default, created_at, updated_at) VALUES ('Entrant',0,0,1, NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If
        ' This query serves twice: as the existence check just below and as the user_id subquery
        ' of the login insert. It matches only a non-external, non-deleted 'Company
        ' Administrator', taking the lowest id.
        Dim sAdminUserSQL As String = "SELECT top 1 users.id from users WHERE last_name = 'Administrator' AND first_name = 'Company' and (external_id is null or external_id = '') and (deleted_at is null or deleted_at = '') order by id"
        ' Counted before the admin user is inserted. role_id 1 is the same literal the login
        ' insert below writes.
        Dim iBadgeAdmin As Integer = ExecuteScalarQuery("SELECT COUNT(*) from logins where role_id = 1 ", Ralvaria.DatabaseSync.modDatabase.g_sConn, conn, trans)
        ' A result of 0 is taken to mean no matching administrator user exists yet.
        Dim iAdmin As Integer = ExecuteScalarQuery(sAdminUserSQL, "", conn, trans)
        If iAdmin = 0 Then
            ' user_profile_id is found by the profile name 'Admin', so this must run after the
            ' profile block above.
            sSQL = "INSERT INTO users (first_name, last_name, user_profile_id, created_at, updated_at) VALUES ('Company', 'Administrator', (SELECT id from user_profiles WHERE name = 'Admin'), NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
        End If
        If iBadgeAdmin = 0 Then
            'Same logic as inside View Login
            Dim salt As String = CreateSalt(eXPEEncryptionMethod.bcrypt, "admin")

            Dim newPassword As String = GetCryptedPassword(salt, "<DEFAULT_ADMIN_PASSWORD>", eXPEEncryptionMethod.bcrypt)
            Dim loginParams As New List(Of Common.DbParameter)
            loginParams.Add(NewDbParameter("password", DbType.String, newPassword))
            loginParams.Add(NewDbParameter("salt", DbType.String, salt))
            ' user_id is filled by embedding sAdminUserSQL as a subquery, which needs the user
            ' insert above to have run first. encryption_method is the literal 1 here, while the
            ' salt and hash were made with eXPEEncryptionMethod.bcrypt.
            sBackEndSQL = "INSERT INTO logins (username,password,salt,encryption_method,role_id,approved_by,user_added,user_id,added_from,is_revoked,is_denied,pw_creation_date,created_at,updated_at)VALUES ('admin', @password, @salt, 1, 1, -1, 1, (" & sAdminUserSQL & "), 'Central User', 0,0, NOW(), NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, loginParams, sSQL, conn, trans)
        End If

        ' Both groups are inserted only when the table is empty. A database with any group gets
        ' neither.
        Dim iGroupCount As Integer = ExecuteScalarQuery("Select COUNT(*) from groups", "", conn, trans)
        If iGroupCount = 0 Then
            sSQL = "INSERT INTO groups (name, created_at, updated_at) VALUES ('All Access', NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
            sBackEndSQL = "INSERT INTO groups (name, created_at, updated_at) VALUES ('No Access', NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If

        ' Two zones are seeded: 'Building' with zone_outside = 0 and 'Outside' with zone_outside =
        ' 1. The door and group-zone inserts below find them by that flag.
        Dim iZoneCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from zones", "", conn, trans)
        If iZoneCount = 0 Then
            sSQL = "INSERT INTO zones (name,zone_outside,description, created_at, updated_at) VALUES ('Building',0, '', NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
            sBackEndSQL = "INSERT INTO zones (name,zone_outside,description, created_at, updated_at) VALUES ('Outside',1, '', NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If
        Dim iDoorCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from doors", "", conn, trans)
        If iDoorCount = 0 Then
            ' zone_1 is the outside zone and zone_2 the inside one, each chosen by the
            ' zone_outside flag. Each subquery must return a single row, which holds right after
            ' the two zones above are seeded.
            sSQL = "INSERT INTO doors (name,access_direction,zone_1_id,zone_2_id,created_at, updated_at) VALUES ('Test Door', 1, (SELECT zones.id from zones WHERE zone_outside <> 0), (SELECT zones.id from zones WHERE zone_outside=0),NOW(),NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, sBackEndSQL, conn, trans)
        End If

        Dim iGroupZoneCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from groups_zones", "", conn, trans)
        If iGroupZoneCount = 0 Then
            ' Links 'All Access' to the inside zone. If groups or zones already held rows before
            ' this run, these subqueries depend on whatever rows exist.
            sBackEndSQL = "INSERT INTO groups_zones (group_id,zone_id, created_at, updated_at) VALUES ((SELECT groups.id from groups WHERE name='All Access'), (SELECT zones.id from zones WHERE zones.zone_outside=0),NOW(),NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If

        Dim iReaderProfileCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) from reader_profiles where name='Default'", "", conn, trans)
        If iReaderProfileCount = 0 Then
            Dim js As String = ""
            ' The JSON stored is whatever a freshly constructed ReaderProfileData serializes to.
            ' It is passed as a parameter.
            Dim p As New ReaderProfileData()
            js = p.SerializedJsonSettings()
            Dim params As New List(Of Common.DbParameter)
            params.Add(NewDbParameter("json_settings", DbType.String, js))
            sSQL = "INSERT INTO reader_profiles (name,json_settings, created_at, updated_at) VALUES ('Default',@json_settings, NOW(), NOW())"
            sBackEndSQL = ""
            ExecuteNonQuery(sSQL, params, sBackEndSQL, conn, trans)
        End If
        ' Only a badge type named exactly 'Generic' satisfies this check.
        Dim iWalkOnCount As Integer = ExecuteScalarQuery("SELECT COUNT(*) FROM badge_types WHERE name='Generic'", "", conn, trans)
        If iWalkOnCount = 0 Then
            sBackEndSQL = "INSERT INTO badge_types (name, description,temporary,visitor,guest,badges_contain_battery,auto_exit_on_interval, is_uhf, created_at, updated_at) VALUES ('Generic', '', 0,0,0,0,0,0, NOW(), NOW())"
            sSQL = ""
            ExecuteNonQuery(sBackEndSQL, sSQL, conn, trans)
        End If

    End Sub

    Public Sub ExternalUsersTriggersCreate(conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String)
        Dim sBackEndSQL As String
        Dim res As Integer
        ' The external_users triggers are created only on SQLite. On other database types this
        ' does nothing.
        If g_iConnType = DB_TYPES.SQLITE Then
            sBackEndSQL = ""
            ' CREATE TRIGGER IF NOT EXISTS leaves an existing trigger's body unchanged, so a
            ' changed trigger text takes effect only after ExternalUsersTriggersDrop. The
            ' statements run in dependency order: picture and company rows are made first so the
            ' user insert/update can look up their ids, and the user row exists before the badge
            ' statements look up user_id. Badges are keyed by external_id = raw_card_scan, and a
            ' nonzero watch_list writes 'on Watch List' into invalid.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_create AFTER INSERT ON external_users " &
                          " BEGIN " &
                          " INSERT INTO pictures (external_id, picture, thumbnails_created, updated_at, created_at) SELECT NEW.id, NEW.picture, 0, NOW(),NOW() WHERE NEW.picture IS NOT NULL AND NOT EXISTS(SELECT id from pictures where pictures.external_id=NEW.id); " &
                          " UPDATE pictures SET external_id=NEW.id, picture=NEW.picture, thumbnails_created=0, updated_at=NOW(), created_at=NOW() WHERE NEW.picture IS NOT NULL AND pictures.external_id=NEW.id; " &
                          " INSERT INTO companies (name, updated_at, created_at) SELECT NEW.company_name, NOW(), NOW() WHERE NEW.company_name IS NOT NULL AND NEW.company_name <> '' " &
                          " AND NOT EXISTS (select id from companies where name=NEW.company_name and deleted_at IS NULL); " &
                          " UPDATE companies SET name = NEW.company_name, deleted_at=NULL,updated_at=NOW(), created_at=NOW() WHERE NEW.company_name IS NOT NULL AND NEW.company_name <> '' " &
                          " AND name=NEW.company_name and deleted_at IS NOT NULL; " &
                          " INSERT INTO users (external_id, first_name, last_name, mi, user_profile_id, company_id, picture_id, updated_at, created_at) SELECT NEW.id, NEW.first_name, NEW.last_name, '',(select id from user_profiles where user_profiles.name=NEW.user_type LIMIT 1),(select id from companies where companies.name=NEW.company_name LIMIT 1), (select id from pictures where pictures.external_id=NEW.id LIMIT 1), NOW(),NOW() WHERE NOT EXISTS (select external_id from users where users.external_id=NEW.id); " &
                          " UPDATE users SET first_name=NEW.first_name, last_name=NEW.last_name, mi='',user_profile_id = (select id from user_profiles where user_profiles.name=NEW.user_type LIMIT 1),company_id=(select id from companies where companies.name=NEW.company_name LIMIT 1), picture_id=(select id from pictures where pictures.external_id=NEW.id LIMIT 1), updated_at=NOW(),created_at=NOW(),deleted_at=NULL WHERE external_id=NEW.id; " &
                          " UPDATE BADGES SET badge_no=NEW.raw_card_scan,raw_badge_data=NEW.raw_card_scan, " &
                          "            invalid=(CASE WHEN NEW.watch_list <> 0 THEN 'on Watch List' ELSE '' END), " &
                          "           user_id=(select id from users where users.external_id=NEW.id LIMIT 1),  " &
                          "           updated_at=NOW(), deleted_at=NULL,expiration_date=NEW.expiration_date       WHERE badges.external_id=NEW.raw_card_scan; " &
                          " INSERT INTO BADGES (external_id, badge_no,raw_badge_data, " &
                          "            invalid, " &
                          "            user_id,  " &
                          "           updated_at, deleted_at,expiration_date) " &
                          "     SELECT  " &
                          "           NEW.raw_card_scan,NEW.raw_card_scan,NEW.raw_card_scan,  " &
                          "            (CASE WHEN NEW.watch_list <> 0 THEN 'on Watch List' ELSE '' END), " &
                          "            (select id from users where users.external_id=NEW.id LIMIT 1),   " &
                          "    NOW(),NULL,NEW.expiration_date       WHERE NEW.raw_card_scan IS NOT NULL AND NOT EXISTS (select id from badges where badges.external_id=NEW.raw_card_scan); " &
                          " END;"
            ' sErr is ByRef and overwritten by each statement, so only a failing statement's
            ' message is logged, right after it. Later triggers are still attempted.
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If
            ' Example: OLD.picture NULL and NEW.picture set. The first UPDATE matches nothing,
            ' because comparing with NULL is not true. The INSERT adds the picture row, and the
            ' final UPDATE points the user's picture_id at it.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_update_picture AFTER UPDATE of picture ON external_users " &
                          " BEGIN " &
                          " UPDATE pictures set picture=NEW.picture,thumbnails_created=0,thumbnail=NULL, tiny=NULL, picture_size=0 WHERE NEW.picture <> OLD.picture and NEW.id = pictures.external_id; " &
                          " INSERT INTO pictures (external_id, picture, thumbnails_created, updated_at, created_at)          SELECT NEW.id, NEW.picture, 0, NOW(),NOW()   WHERE NEW.picture IS NOT NULL AND OLD.picture IS NULL; " &
                          " UPDATE users set updated_at=NOW(),picture_id=(select id from pictures where pictures.external_id=NEW.id) where users.external_id=NEW.id; " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If

            ' A company row is added only when the name actually changed and no live company has
            ' it. The user's company_id is then re-resolved by name, which gives NULL for an empty
            ' or unknown name.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_update_company AFTER UPDATE of company_name ON external_users " &
                          " BEGIN " &
                          " INSERT INTO companies (name, updated_at, created_at) SELECT NEW.company_name, NOW(), NOW() WHERE NEW.company_name IS NOT NULL AND NEW.company_name <> '' AND NEW.company_name <> OLD.company_name AND NOT EXISTS (select id from companies where name=NEW.company_name and deleted_at IS NULL); " &
                          " UPDATE users set updated_at=NOW(),company_id=(select id from companies where companies.name=NEW.company_name LIMIT 1) where users.external_id=NEW.id; " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If
            ' If no profile is named NEW.user_type, the subquery gives NULL and the user's profile
            ' is cleared.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_update_role AFTER UPDATE of user_type ON external_users " &
                          " BEGIN " &
                          " UPDATE users set updated_at=NOW(),user_profile_id=(select id from user_profiles where user_profiles.name=NEW.user_type LIMIT 1) where users.external_id=NEW.id AND NEW.user_type <> OLD.user_type; " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If
            ' Changing either name also clears deleted_at, so a soft-deleted mirrored user becomes
            ' live again.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_update_user_names AFTER UPDATE of first_name,last_name ON external_users " &
                          " BEGIN " &
                          " UPDATE users set updated_at=NOW(),deleted_at=NULL,first_name=NEW.first_name,last_name=NEW.last_name where users.external_id=NEW.id AND (NEW.first_name <> OLD.first_name OR NEW.last_name <> OLD.last_name ); " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If

            ' Example: card A changed to B. Badge A is soft-deleted, and badge B is revived and
            ' re-linked if it exists, or inserted if not. If only watch_list changes, just the
            ' invalid text and user link of the current badge are rewritten, and the INSERT is
            ' skipped because the card is unchanged and OLD is not NULL.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_update_badge AFTER UPDATE of raw_card_scan,watch_list ON external_users " &
                          " BEGIN " &
                          " UPDATE badges set updated_at=NOW(),deleted_at=NOW() where badges.external_id=OLD.raw_card_scan AND NEW.raw_card_scan <> OLD.raw_card_scan; " &
                          " UPDATE badges set user_id=(select id from users where users.external_id=NEW.id LIMIT 1),updated_at=NOW(), deleted_at=NULL,invalid=(CASE WHEN NEW.watch_list <> 0 THEN 'on Watch List' ELSE '' END) WHERE badges.external_id=NEW.raw_card_scan AND ((NEW.raw_card_scan <> OLD.raw_card_scan) OR (NEW.watch_list <> OLD.watch_list));  " &
                          " INSERT INTO BADGES (external_id, badge_no, user_id,invalid, updated_at, deleted_at,raw_badge_data,expiration_date)  " &
                          "    SELECT   " &
                          "      NEW.raw_card_scan,NEW.raw_card_scan,(select id from users where users.external_id=NEW.id LIMIT 1),CASE WHEN NEW.watch_list <> 0 THEN 'on Watch List' ELSE '' END,NOW(),NULL, NEW.raw_card_scan, NEW.expiration_date  " &
                          "    WHERE NOT EXISTS (select id from badges where badges.external_id=NEW.raw_card_scan) AND (NEW.raw_card_scan <> OLD.raw_card_scan OR OLD.raw_card_scan IS NULL); " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If

            ' Runs BEFORE DELETE so OLD.raw_card_scan and OLD.id are still usable. Pictures are
            ' removed outright, while the badge and user are only soft-deleted through deleted_at.
            sBackEndSQL = "CREATE TRIGGER IF NOT EXISTS external_users_delete BEFORE DELETE ON external_users " &
                          " BEGIN " &
                          " DELETE FROM pictures WHERE external_id=OLD.id; " &
                          " UPDATE BADGES SET updated_at=NOW(), deleted_at=NOW() WHERE badges.external_id=OLD.raw_card_scan; " &
                          " UPDATE users SET updated_at=NOW(), deleted_at=NOW() WHERE users.external_id=OLD.id ; " &
                          " END;"
            res = Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If
        End If
    End Sub
    Public Sub ExternalUsersTriggersDrop(conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String)
        Dim sBackEndSQL As String
        ' This tests the connection object's type, while the create method tests g_iConnType.
        ' Errors from these drops are not passed back through sErr.
        If TypeOf conn Is Data.SQLite.SQLiteConnection Then
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_update_picture"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_update_company"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_update_role"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_update_user_names"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_update_badge"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_delete"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
            sBackEndSQL = "DROP TRIGGER IF EXISTS external_users_create"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)

        End If

    End Sub

    Public Sub CheckExternalUsersForThumbnailsAndBadgeNumberParsing()

    End Sub

    Public Sub PicturesTriggersDrop(conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String)
        Dim sBackEndSQL As String

        ' SQL Server has no DROP TRIGGER IF EXISTS in this form, so OBJECT_ID with type 'TR'
        ' guards the drop instead.
        If g_iConnType = DB_TYPES.SqlServer Then
            sBackEndSQL = "IF OBJECT_ID ('dbo.update_users_on_pictures_update', 'TR') IS NOT NULL " &
               " DROP TRIGGER dbo.update_users_on_pictures_update;"
            ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)

        Else
            ' Only in this branch is an empty string passed in place of sErr.
            sBackEndSQL = "DROP TRIGGER IF EXISTS update_users_on_pictures_update"
            ExecuteNonQuery(sBackEndSQL, "", conn, trans)
        End If


    End Sub
    Public Sub PicturesTriggersCreate(conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String)
        Dim sBackEndSQL As String = ""
        Dim res As Integer

        If g_iConnType = DB_TYPES.SqlServer Then
            ' Neither branch uses IF NOT EXISTS, so creating the trigger when it already exists
            ' fails and is logged. PicturesTriggersDrop removes it first. In SQL Server,
            ' UPDATE(picture) is also true for inserts, so new pictures get thumbnails_created = 0
            ' too. NEW is an alias for the inserted pseudo-table, so the users comparison uses the
            ' updated_at value the pictures row had before this trigger's own update.
            sBackEndSQL = "CREATE TRIGGER [dbo].[update_users_on_pictures_update]" & vbCrLf &
               "  ON [dbo].[pictures] " & vbCrLf &
               "  AFTER INSERT,UPDATE " & vbCrLf &
               "AS" & vbCrLf &
               "BEGIN" & vbCrLf &
               "  IF NOT UPDATE(picture) RETURN;" & vbCrLf &
               "  UPDATE pictures SET updated_at=GETUTCDATE(), thumbnails_created=0 " &
               "     FROM pictures INNER JOIN inserted NEW on pictures.id=NEW.id " &
               "    WHERE pictures.picture IS NOT NULL;" &
               "  UPDATE users SET updated_at=GETUTCDATE() FROM users INNER JOIN inserted NEW on users.picture_id=NEW.id WHERE NEW.updated_at > users.updated_at;" &
               "END   "
            res = ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If
        Else
            ' The trigger fires only on updates of the picture column. Its own UPDATE of pictures
            ' sets only updated_at and thumbnails_created, so it does not fire this trigger again.
            ' Inserts are not covered in this branch.
            sBackEndSQL = "CREATE TRIGGER update_users_on_pictures_update AFTER UPDATE OF picture ON pictures " &
                " BEGIN " &
                " UPDATE pictures SET updated_at=NOW(), thumbnails_created=0 " &
                " WHERE picture IS NOT NULL AND id=NEW.id; " &
                " UPDATE users SET updated_at=NOW() " &
                " WHERE users.picture_id=NEW.id AND NEW.updated_at > users.updated_at; " &
                " END;"
            res = ExecuteNonQuery(sBackEndSQL, sErr, conn, trans)
            If res < 0 Then
                AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns False in every case.
    ''' </summary>
    Private Function OldMigrateDatabaseIfNeeded(conn As Common.DbConnection, trans As Common.DbTransaction, ByRef sErr As String) As Boolean
        Dim bMigDone As Boolean
        bMigDone = False

        Dim iSettingsVersion As Integer = g_Settings.DBVersion
        Return bMigDone
    End Function
    ''' <summary>
    ''' Walks versions 0 to CURRENTMAXDBVERSION and runs RunMigration for each one CheckDBVersion
    ''' accepts. On cancel or failure, iDBVersion is set back to the last version reached and False
    ''' is returned. Example: stored DBVersion 5 and maximum 7. Versions 0–5 are skipped and 6 and 7
    ''' run; if 7 fails, iDBVersion comes back as 6.
    ''' </summary>
    Private Function MigrateDatabaseIfNeeded(ByRef iDBVersion As Integer, ByRef iMaxDataMigrationVersion As Integer, ByRef sErr As String) As Boolean
        Dim bReturn As Boolean
        Dim bRun As Boolean = False
        Dim bMigDone As Boolean = False

        ' Cleared before the loop, so only a cancel requested during this run stops it.
        g_bMigrationCancelled = False

        bMigDone = False
        iDBVersion = 0
        While iDBVersion <= CURRENTMAXDBVERSION
            bRun = CheckDBVersion(iDBVersion)
            If bRun Then
                ' The cancel flag is checked only before a version that would run, not while that
                ' version's migration is running.
                If g_bMigrationCancelled Then
                    iDBVersion = iDBVersion - 1
                    Return False

                End If
                bMigDone = RunMigration(iDBVersion, iMaxDataMigrationVersion, sErr)
                If bMigDone = False Then
                    iDBVersion = iDBVersion - 1
                    Return False
                End If
                ' bReturn keeps the first migration result. Since a False result returns early, it
                ' ends True once any migration has run.
                If Not bReturn Then
                    bReturn = bMigDone
                End If
            End If

            ' Leaving the loop here, before the increment, keeps iDBVersion equal to
            ' CURRENTMAXDBVERSION on success instead of one past it.
            If iDBVersion = CURRENTMAXDBVERSION Then
                Exit While
            End If
            iDBVersion += 1
        End While
        If bJustChecking = False Then

            ' A new database (DBVersion 0 or less) runs no migrations. It is stamped straight to
            ' the highest version, and the method reports True.
            If g_Settings.DBVersion <= 0 Then 'so that new databases are set to CURRENTMAXDBVERSION
                g_Settings.DBVersion = iDBVersion
                bReturn = True
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Decides whether version iVer still needs to be applied. The answer is always False while
    ''' bJustChecking is set, so GetMaxDBVersion can loop without migrating anything.
    ''' </summary>
    Private Function CheckDBVersion(ByVal iVer As Integer) As Boolean
        If bJustChecking = True Then
            Return False
        End If
        If g_Settings.DBVersion <= 0 Then 'so that new databases are set to CURRENTMAXDBVERSION
            Return False
        End If

        ' Example: stored version 5. iVer 6 gives True, while iVer 5 or lower gives False because
        ' those versions were already applied.
        If g_Settings.DBVersion < iVer Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function GetMaxDBVersion() As Integer
        Dim j As Integer = g_Settings.DBVersion
        Dim sErr As String = ""
        ' With bJustChecking set, no migration runs and g_Settings is not written. The loop just
        ' counts up, and i comes back as CURRENTMAXDBVERSION. The flag is reset afterwards so
        ' later real runs behave normally.
        bJustChecking = True
        Dim i As Integer = 0
        Dim k As Integer = 0
        MigrateDatabaseIfNeeded(i, k, sErr)
        bJustChecking = False
        Return i

    End Function
    Public Function CheckDBNameContainsXPressEntry() As Boolean
        Dim s As Object = ""
        ParseSQLServerConnectionString(g_sConn, "", "", "", s, False, "", "")
        ' The fifth output of parsing g_sConn is lower-cased through late binding on Object, so
        ' the match ignores case. For example, "MyXPressEntryDB" gives True.
        Return s.ToLower.Contains("xpressentry")
    End Function

End Module
