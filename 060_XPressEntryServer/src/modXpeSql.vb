' Holds SQL text for server bootup and check-in logging on server_activities, and for user, zone
' and reader queries, either as constants or as functions that splice an integer id into the
' statement. The check-in statement updates only the row with the newest timestamp, which is
' normally the row the latest bootup insert created; if the table is empty, it changes nothing.
' The user queries end in WHERE 1=1 so that callers can append more conditions, each starting with
' AND.
Imports Ralvaria.DatabaseSync


Public Module modXpeSql
    '==========================================================================================
    '   Bootup change
    '==========================================================================================
    'Record server restart logging
    Public Const XPE_SQL_RECORD_SERVER_BOOTUP As String = "INSERT INTO server_activities (timestamp,created_at,updated_at) VALUES (NOW(),NOW(),NOW())"

    'Update server checkin
    Public Const XPE_SQL_CHECKIN_SERVER As String = "UPDATE server_activities SET checked_in_at=NOW(),updated_at=NOW() WHERE id = (SELECT id from server_activities ORDER BY timestamp DESC LIMIT 1)"
#Region "===================Users =============================================================="
    Public Const USER_SELECT_SQL As String = "SELECT   users.*, companies.name as company_name,  last_name || ', ' || first_name || ' ' || mi as display_name  FROM USERS LEFT JOIN companies on companies.id = users.company_id  WHERE 1=1 "

    ''' <summary>
    ''' DISTINCT collapses the repeated rows that the badge and last-zone joins give a user with
    ''' several badges or zones. CASE turns each NULL name part into '' so display_name is never
    ''' NULL: last name Smith with no first name or mi gives 'Smith,  '.
    ''' </summary>
    Public Const USER_SEARCH_SQL As String = "SELECT DISTINCT users.id, companies.name as company_name, CASE WHEN last_name IS NULL THEN '' ELSE last_name END || ', ' || CASE WHEN first_name IS NULL THEN '' ELSE first_name END  || ' ' || CASE WHEN mi IS NULL THEN '' ELSE mi END  as display_name FROM USERS LEFT JOIN users_last_zones on users_last_zones.user_id = users.id LEFT JOIN zones on users_last_zones.zone_id = zones.id LEFT JOIN companies on companies.id = users.company_id LEFT JOIN badges on badges.user_id = users.id WHERE 1=1 "

    Public Function SQL_GET_ZONE_NAME(ByVal id As Integer) As String
        Return "SELECT name FROM zones WHERE id=" & id & " LIMIT 1"
    End Function

    Public Function SQL_USER_NAME(ByVal id As Integer) As String
        ' IFNULL keeps a missing part from nulling the whole name, so a user with only the first
        ' name Ann yields 'Ann ' with a trailing space.
        Return "SELECT IFNULL(first_name,'') || ' ' || IFNULL(last_name,'') as text   FROM users WHERE id=" & id
    End Function

    Public Function SQL_USER_NAME_AND_BADGE(ByVal id As Integer) As String
        ' The result ends with the literal text ' (SCANNED_BADGE_NO)', because the query itself
        ' inserts no badge number.
        Return "SELECT IFNULL(first_name,'') || ' ' || IFNULL(last_name,'') || ' (SCANNED_BADGE_NO)' as text   FROM users WHERE id=" & id
    End Function

    Public Function SQL_RFID_READERS(ByVal id As Integer) As String
        ' Returns the undeleted reader with this id. Its RFID reader, zone, door, group and
        ' profile come through LEFT JOINs, so a reader lacking any of them still appears, with
        ' NULLs in those columns.
        Return "SELECT  readers.id, readers.name AS 'Reader Name', readers.rfid_entry_mode, readers.antenna_port, readers.credential, readers.guid, readers.freedom_name, rfid_readers.name AS 'RFID Reader Name', rfid_readers.ip_address, rfid_readers.port AS Port, rfid_readers.rssi_threshold, rfid_readers.update_interval, rfid_readers.update_interval, rfid_readers.active AS Active, rfid_readers.min_antenna_number, rfid_readers.max_antenna_number, rfid_readers.other_settings, zones.[name] as 'Zone Name', doors.name as 'Door Name', groups.name as 'Group Name', reader_profiles.[name] as 'Profile Name' FROM readers LEFT JOIN rfid_readers ON readers.[rfid_reader_id] = rfid_readers.[id] LEFT JOIN zones ON readers.zone_id = zones.[id] LEFT JOIN doors ON readers.door_id = doors.id LEFT JOIN reader_profiles ON readers.[profile_id] = reader_profiles.id LEFT JOIN groups ON readers.group_id = groups.id WHERE readers.deleted_at is null AND readers.id = " & id
    End Function

    Public Function SQL_RFID_READER_INSERT(ByVal sRFIDReaderName As String, ByVal sRFIDReaderType As String, ByVal sIPAddress As String, ByVal iPort As Integer, ByVal Active As Boolean, Optional ByVal RssiThreshold As Integer = 0, Optional ByVal UpdateInterval As Integer = 30, Optional ByVal UpdateTime As String = "3:00AM", Optional ByVal min_antenna_number As Integer = 1, Optional ByVal max_antenna_number As Integer = 1, Optional ByVal OtherSettings As String = "") As Object
        Dim bResult As Boolean
        Dim lColumns As New List(Of String)
        Dim lValues As New List(Of Object)
        lColumns.Add("name")
        lValues.Add(sRFIDReaderName)
        Return bResult
    End Function
#End Region
End Module
