' Installs and removes two database triggers that keep each user's current zone and each zone's
' occupancy count in step with badge activity. It uses SQL Server syntax, or SQLite syntax for any
' other connection type. OccupancyTriggersDrop removes both triggers if present.
' OccupancyTriggersCreate issues plain CREATE TRIGGER statements, which fail when a trigger of
' that name already exists, so dropping first is what allows recreation. Both run on the caller's
' connection and transaction, so they commit or roll back with the caller's work.
Imports System.Data.Common
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync

Public Module modXPEOccupancyTriggers

    Public Sub OccupancyTriggersDrop(ByVal db As cDb, conn As DbConnection, trans As DbTransaction, ByRef sErr As String)
        Dim sQuery As String

        ' Run the trigger create scripts now instead of leaving to SyncWorker, so it happens sychronously with 'file open' and doesn't have to pass back the SQL scripts through
        If cDb.GetDbConnTypeFromName(db.ConnectionType) = DB_TYPES.SQLSERVER Then
            ' IF EXISTS makes each drop a no-op when the trigger is absent. The ExecuteNonQuery
            ' results are not inspected here.
            sQuery = "IF EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[update_users_on_badge_activities]'))" +
                    "DROP TRIGGER [dbo].[update_users_on_badge_activities]"
            db.ExecuteNonQuery(sQuery, sErr, conn, trans)

            sQuery = "IF EXISTS (SELECT * FROM sys.triggers WHERE object_id = OBJECT_ID(N'[dbo].[update_zone_occupancy_on_user_zone_change]'))" +
                "DROP TRIGGER [dbo].[update_zone_occupancy_on_user_zone_change]"
            db.ExecuteNonQuery(sQuery, sErr, conn, trans)

        Else   ' Assume SQLLite
            ' SQLite's DROP TRIGGER IF EXISTS gives the same no-op behaviour when a trigger is
            ' missing.
            db.ExecuteNonQuery("DROP TRIGGER IF EXISTS update_users_on_badge_activities", sErr, conn, trans)
            db.ExecuteNonQuery("DROP TRIGGER IF EXISTS update_zone_occupancy_on_user_zone_change", sErr, conn, trans)

        End If

    End Sub


    ''' <summary>
    ''' A negative ExecuteNonQuery result counts as failure and is logged through wld with the text
    ''' left in sErr.
    ''' </summary>
    Public Sub OccupancyTriggersCreate(ByVal db As cDb, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, ByVal wld As WriteLogDelegate)

        Dim sQuery As String = ""

        ' Run the trigger create scripts now instead of leaving to SyncWorker, so it happens sychronously with 'file open' and doesn't have to pass back the SQL scripts through
        If cDb.GetDbConnTypeFromName(db.ConnectionType) = DB_TYPES.SQLSERVER Then
            ' SQL Server triggers fire once per statement, so inserted can hold many rows. The
            ' first UPDATE moves each user to the zone_end_id of their newest granted, non-ignored
            ' activity in the batch; NOT EXISTS drops that user's older rows. It applies only when
            ' that activity is newer than current_zone_timestamp or that timestamp is NULL. The
            ' second UPDATE refreshes only last-seen fields for granted activities flagged
            ' ignore_occupancy_update. The third recounts non-deleted users in both the start and
            ' end zone of each counted activity.
            sQuery = "CREATE TRIGGER [dbo].[update_users_on_badge_activities]
  ON [dbo].[badge_activities] 
  AFTER INSERT
 AS
 BEGIN
  UPDATE users 
    SET current_zone_id = i.zone_end_id, 
    zone_updated_at=i.created_at, 
    current_zone_timestamp=i.timestamp,
    last_seen_reader_id=i.reader_id,
    last_seen_timestamp=i.timestamp
  FROM inserted i
  INNER JOIN users ON i.user_id = users.id
  WHERE (i.timestamp > users.current_zone_timestamp OR users.current_zone_timestamp IS NULL)
    AND 
    i.entry_granted <> 0 AND i.ignore_occupancy_update = 0
    AND NOT EXISTS (SELECT 1 FROM inserted i2 WHERE i2.user_id = i.user_id
      AND i2.entry_granted <> 0 AND i2.ignore_occupancy_update = 0 AND i2.timestamp > i.timestamp);  
  UPDATE users 
    SET 
    zone_updated_at=i.created_at, 
    last_seen_reader_id=i.reader_id,
    last_seen_timestamp=i.timestamp
  FROM inserted i
  INNER JOIN users ON i.user_id = users.id
  WHERE (i.timestamp > users.last_seen_timestamp OR users.last_seen_timestamp IS NULL)
    AND 
    i.entry_granted <> 0 AND i.ignore_occupancy_update <> 0;  
  UPDATE zones 
  SET updated_at=i.created_at, 
  zone_occupancy = 
  (SELECT COUNT(id) from users where users.deleted_at IS NULL AND users.current_zone_id = zones.id)  
  FROM inserted as i 
  inner join zones on (i.zone_start_id =zones.id OR i.zone_end_id= zones.id)
  WHERE  i.entry_granted <> 0 AND i.ignore_occupancy_update = 0 AND zones.id in (i.zone_start_id, i.zone_end_id);  
END   "

            If db.ExecuteNonQuery(sQuery, sErr, conn, trans) < 0 Then
                wld(sErr, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
            End If

            ' UPDATE(col) is also true on INSERT, so both branches can run for inserted users. A
            ' zone is recounted only when a user's zone really changed, comparing inserted to
            ' deleted by id; on insert, d is NULL. updated_at takes zone_updated_at from an
            ' arbitrary inserted row. The deleted_at branch recounts when deletion state toggles
            ' between NULL and a value.
            sQuery = "CREATE TRIGGER [dbo].[update_zone_occupancy_on_user_zone_change]  " +
  " ON [dbo].[users]   " +
  " AFTER UPDATE,INSERT " +
  "AS " +
  "BEGIN " +
  "	SET NOCOUNT ON;   " +
  "  IF UPDATE (current_zone_id)  " +
  "	BEGIN " +
  "		UPDATE zones  " +
  "		SET  " +
  "		updated_at=(SELECT top 1 zone_updated_at FROM inserted), " +
  "		zone_occupancy = (SELECT COUNT(id) from users u2 where u2.current_zone_id = zones.id AND u2.deleted_at IS NULL) " +
  "		FROM zones " +
  "		CROSS JOIN inserted i " +
  "		LEFT JOIN deleted d on d.id = i.id " +
  "		WHERE zones.id IN (i.current_zone_id,d.current_zone_id) AND  " +
  "					((i.current_zone_id IS NULL AND d.current_zone_id IS NOT NULL) " +
  "                       OR (i.current_zone_id IS NOT NULL AND d.current_zone_id IS NULL)  " +
  "                       OR (d.current_zone_id <> i.current_zone_id)) " +
  "	END " +
  "	IF UPDATE(deleted_at) " +
  "	BEGIN " +
  "		UPDATE zones  " +
  "		SET  " +
  "		updated_at=i.zone_updated_at,  " +
  "		zone_occupancy = (SELECT COUNT(id) from users u2 where u2.current_zone_id = zones.id AND u2.deleted_at IS NULL) " +
  "		FROM inserted i  " +
  "		LEFT JOIN zones on i.current_zone_id = zones.id " +
  "		LEFT JOIN deleted d on d.current_zone_id = zones.id " +
  "		WHERE ((i.deleted_at IS NULL AND d.deleted_at IS NOT NULL) OR (i.deleted_at IS NOT NULL AND d.deleted_at IS NULL)) " +
  "		     AND zones.id IN (i.current_zone_id,d.current_zone_id) " +
  "	END " +
  "	SET NOCOUNT OFF; " +
  "END "

            If db.ExecuteNonQuery(sQuery, sErr, conn, trans) < 0 Then
                wld(sErr, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                Exit Sub
            End If


        Else   ' Assume SQLLite
            ' SQLite triggers run once per row, with NEW as the inserted activity. IFNULL(...,0)
            ' lets any positive timestamp replace a missing current_zone_timestamp. The user moves
            ' only when the activity is granted, not ignored, and has a positive start or end
            ' zone. Both updated timestamps use the database's current time rather than
            ' created_at.
            sQuery = "CREATE TRIGGER update_users_on_badge_activities AFTER INSERT ON badge_activities " +
                " BEGIN " +
                " UPDATE users SET current_zone_id = NEW.zone_end_id, zone_updated_at=datetime('now'), current_zone_timestamp=NEW.timestamp, " +
                "                                  last_seen_reader_id=NEW.reader_id, last_seen_timestamp=NEW.timestamp" +
                "                WHERE NEW.timestamp > IFNULL(users.current_zone_timestamp,0) " +
                "                     AND users.id = NEW.user_id AND (NEW.entry_granted <> 0) AND (NEW.ignore_occupancy_update = 0) " +
                "                     AND ((NEW.zone_end_id IS NOT NULL AND NEW.zone_end_id > 0) OR (NEW.zone_start_id IS NOT NULL AND NEW.zone_start_id > 0)); " +
                " UPDATE zones SET updated_at=datetime('now'), " +
                "zone_occupancy = (SELECT COUNT(id) from users where users.deleted_at IS NULL AND users.current_zone_id = zones.id) " +
                " WHERE  (NEW.entry_granted <> 0) AND (NEW.ignore_occupancy_update = 0) " +
                "AND zones.id in (NEW.zone_start_id, NEW.zone_end_id); " +
                " END;"

            If db.ExecuteNonQuery(sQuery, sErr, conn, trans) < 0 Then
                wld(sErr, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
            End If

            ' Unlike the SQL Server version, this fires only on UPDATE of current_zone_id or
            ' deleted_at, not on INSERT. The old and new zones are recounted when the zone changes
            ' between NULL and a value or between two values, or when deleted_at toggles. With the
            ' zone unchanged, IN matches that single zone once.
            sQuery = "CREATE TRIGGER [update_zone_occupancy_on_user_zone_change] AFTER UPDATE OF [current_zone_id],[deleted_at] ON users " +
                    "BEGIN " +
                    "     UPDATE zones SET updated_at = datetime('now'), " +
                    " zone_occupancy = (SELECT COUNT(id) from users u2 where u2.current_zone_id = zones.id AND u2.deleted_at IS NULL) " +
                    " WHERE zones.id in (NEW.current_zone_id, OLD.current_zone_id) AND ( " +
                    "(NEW.current_zone_id IS NULL AND OLD.current_zone_id IS NOT NULL)  " +
                    "OR (NEW.current_zone_id IS NOT NULL AND OLD.current_zone_id IS NULL)  " +
                    "OR (OLD.current_zone_id <> NEW.current_zone_id)  " +
                    "OR (OLD.deleted_at IS NULL AND NEW.deleted_at IS NOT NULL)" +
                    " OR (OLD.deleted_at IS NOT NULL AND NEW.deleted_at IS NULL)); " +
                    "END"

            If db.ExecuteNonQuery(sQuery, sErr, conn, trans) < 0 Then
                wld(sErr, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
            End If

        End If

    End Sub

End Module
