' Pushes access-control activities into a BioStar database and drives table syncs from the BioStar
' web API. AddActivity resolves the door and reader from local tables through g_dbConn, and the
' user and badge when a user is known. It then opens its own MySQL connection to BioStar and
' inserts one row into the monthly log table, creating that table first if needed. The sync entry
' points log in through GetStatus, then call the Update routines in a fixed order, stopping the
' chain at the first failure. Software events arrive as JSON text, are parsed into a JObject and
' handed to ProcessEventObj, while the device type and group lookups log in first and map API rows
' to name/id items.
Imports System.Data.Common
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms.FileManagerDlg
Imports Newtonsoft.Json.Linq
Imports System.Net.Security

Imports Ralvaria.Forms


Imports DataManagerBase.modDataManagerDatasets
Imports DataManagerBase.modDataManagerEnums

Imports Ralvaria.Models.modXPEModelTypes
Imports Ralvaria.Models.modXPEModelDataTypes
Imports MySqlConnector

Partial Public Class BioStarDataManager
  Inherits DataManagerBase.cBaseDataManager

  ''' <summary>
  ''' Returns Busy when a local query yields Nothing, and InvalidData when a lookup does not give
  ''' exactly one row or the door lacks a reader. Returns DidNotConnect when BioStar can't be
  ''' reached or MySQL throws, RetryableError for log-table or other failures, and AlreadySent once
  ''' the row is inserted. conn and trans serve only the local lookups; the BioStar insert runs on a
  ''' separate connection outside that transaction.
  ''' </summary>
  Public Overrides Function AddActivity(obj As ActivityData, oSessionArgument As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT
    Dim iUserNumber As Integer = -1
    Dim iUserGroupID As Integer = -1

    Dim iReaderDeviceID As String = obj.reader_id
    Dim iExternalDoorId As Integer = -1
    Dim bEntryDoor As Boolean = False
    Dim bVerify As Boolean = False
    Dim sCardNumber As String
    Dim iFacilityCode As Integer = 0
    Dim uCardNumber As ULong = 0
    Dim uCustomerCode As ULong = 0
    Dim sActivity As String = ""
    Dim sSourceZone As String = ""
    Dim sQuery As String = ""
    Dim eRet As modXPEModelDataTypes.ACTIVITY_RESULT

    Dim conBioStar As MySqlConnection = Nothing

    Try

      ' Badge and verify activities name their door directly; muster activities carry only a
      ' reader, so the door is found by joining from readers, skipping soft-deleted rows on both
      ' sides.
      If TypeOf obj Is BadgeActivityData Or TypeOf obj Is VerifyActivityData Then
        sQuery = "SELECT * from doors where id=" & obj.door_id
        If TypeOf obj Is VerifyActivityData Then
          bVerify = True
        End If
      ElseIf TypeOf (obj) Is MusterActivityData Then
        sQuery = "SELECT d.* FROM readers " & vbCrLf &
                 "                                  LEFT JOIN doors d ON d.id = readers.door_id WHERE " & vbCrLf &
                 "                                  d.deleted_at IS NULL AND readers.deleted_at IS NULL" & vbCrLf &
                 "                                  AND readers.id = " & obj.reader_id
      End If

      RaiseLoggedEvent("DB Query: " & sQuery, LOG_TYPE.DEBUG)

      Dim dataRows = g_dbConn.GetDataRowsBySQL(sQuery, conn, trans, sErr)
      ' Nothing means the query itself did not run and is reported as Busy; zero or several
      ' matching doors are reported as bad data instead.
      If dataRows Is Nothing Then
        Return ACTIVITY_RESULT.Busy
      ElseIf (dataRows.Count <> 1) Then
        sErr = "Activity invalid doors data."
        Return ACTIVITY_RESULT.InvalidData
      End If
      ' The door's external_id passes through RemoveDMPrefix before conversion; an empty or
      ' unparsable result becomes -1, which is what gets written as DRUID.
      iExternalDoorId = NullToInteger(RemoveDMPrefix(NullToString(dataRows(0)("external_id"), "")), -1)

      If TypeOf obj Is BadgeActivityData Or TypeOf obj Is VerifyActivityData Then
        ' An activity counts as entering when it ends in the door's zone_2: zone_2_id 7 with
        ' zone_end_id 7 picks the entry reader, anything else the exit reader. A null zone_2_id
        ' reads as -1, so it picks the exit reader unless zone_end_id is also -1.
        bEntryDoor = (NullToInteger(dataRows(0)("zone_2_id"), -1) = obj.zone_end_id)
      ElseIf TypeOf (obj) Is MusterActivityData Then
        ' Muster activities always take the exit reader column.
        bEntryDoor = False
      End If

      If bEntryDoor Then
        iReaderDeviceID = NullToString(dataRows(0)("external_entry_reader_id"), "")
      Else
        iReaderDeviceID = NullToString(dataRows(0)("external_exit_reader_id"), "")
      End If

      ' A null reader column has become an empty string, so a door with no reader on the chosen
      ' side stops here.
      If iReaderDeviceID = "" Then
        sErr = "Activity invalid door missing reader."
        Return ACTIVITY_RESULT.InvalidData
      End If

      ' The local reader id taken from the door row fetches the reader whose external_id gives the
      ' BioStar device number, written as both DEVUID and PKTDEVID.
      dataRows = g_dbConn.GetDataRowsBySQL("SELECT * from readers where id=" & iReaderDeviceID, conn, trans, sErr)

      If dataRows Is Nothing Then
        Return ACTIVITY_RESULT.Busy
      ElseIf dataRows.Count <> 1 Then
        sErr = "Activity invalid readers data."
        Return ACTIVITY_RESULT.InvalidData
      End If

      Dim sReaderDisplayName As String = CStr(dataRows(0)("name"))
      ' Converted implicitly, without the -1 fallback used for the door id; an exception here is
      ' caught below as RetryableError.
      Dim iReaderDeviceNumber As Integer = RemoveDMPrefix(dataRows(0)("external_id"))

      ' Only known users (user_id above 0) are looked up; otherwise user number and group stay -1
      ' in the inserted row.
      If obj.user_id > 0 Then

        ' The badge join also matches on badge_id, so a user without that badge still yields one
        ' row, with null badge columns that NullToString turns into empty strings.
        sQuery = "SELECT u.first_name, u.last_name, u.external_id,u.external_data, c.name, b.external_id as 'external_badge_id', b.external_data, b.external_data_2, b.badge_no, b.facility_code " &
                 "FROM users u LEFT JOIN companies c ON c.id = u.company_id LEFT JOIN badges b ON b.user_id = u.id AND b.id = " & obj.badge_id _
                 & " where u.id ='" & obj.user_id & "' "

        RaiseLoggedEvent("DB Query: " & sQuery, LOG_TYPE.DEBUG)
        Dim sFirstName As String
        Dim sLastName As String
        Dim sFacilityCode As String = ""
        Dim sCustomerCode As String = ""
        Dim sExDataFromPhotos As String = ""
        Dim badgeDataTable As DataTable = g_dbConn.GetDataTableBySQL(sQuery, conn, trans, sErr)
        If badgeDataTable Is Nothing Then
          Return ACTIVITY_RESULT.Busy
        ElseIf badgeDataTable.Rows.Count <> 1 Then
          sErr = "Activity invalid users data."
          Return ACTIVITY_RESULT.InvalidData
        Else
          sFirstName = NullToString(badgeDataTable.Rows(0)("first_name"), "")
          sLastName = NullToString(badgeDataTable.Rows(0)("last_name"), "")

          sCardNumber = NullToString(badgeDataTable.Rows(0)("badge_no"), "")
          sFacilityCode = NullToString(badgeDataTable.Rows(0)("facility_code"), "")
          sCustomerCode = NullToString(badgeDataTable.Rows(0)("external_badge_id"), "")

          sExDataFromPhotos = NullToString(badgeDataTable.Rows(0)("external_data"), "")
          sSourceZone = NullToString(badgeDataTable.Rows(0)("external_data_2"), "")

          ' The BioStar user number is the user's external_id after RemoveDMPrefix, and the group
          ' comes from the external_data column; both fall back to -1.
          iUserNumber = NullToInteger(RemoveDMPrefix(NullToString(badgeDataTable.Rows(0)("external_id"), "")), -1)
          iUserGroupID = NullToInteger(badgeDataTable.Rows(0)("external_data"), -1)

          sActivity = sActivity.Replace("%FACILITY_CODE%", sFacilityCode)
          sActivity = sActivity.Replace("%EXTERNAL_ID%", sCustomerCode)
          sActivity = sActivity.Replace("%EXTERNAL_DATA_2%", sSourceZone)

          If Not Integer.TryParse(sExDataFromPhotos, iFacilityCode) Then
            iFacilityCode = 0
          End If

          ' A non-numeric badge number is only logged; uCardNumber stays 0 and the insert still
          ' goes ahead.
          If Not Long.TryParse(sCardNumber, uCardNumber) Then
            RaiseLoggedEvent("Invalid Badge Number, could not convert to integer- " & sActivity, LOG_TYPE.ERROR)
          End If

        End If

      Else
        RaiseLoggedEvent("Sending Unknown Badge: " & obj.badge_no, LOG_TYPE.WARNING)
        sCardNumber = obj.badge_no
      End If

      Dim sTxnSource As String
      If Not bVerify Then
        sTxnSource = If(obj.entry_granted, MUSTER_NAME, ENTRY_DENIED_NAME)
      Else
        sTxnSource = If(obj.entry_granted, VERIFY_NAME, DENIED_VERIFY_NAME)
      End If

      ' BioStar is written over its own MySQL connection, independent of the g_dbConn lookups
      ' above.
      conBioStar = ConnectToBioStarDB(sErr)

      If conBioStar Is Nothing Then
        Return ACTIVITY_RESULT.DidNotConnect
      End If

      Try
        conBioStar.Open()
      Catch ex As Exception
        sErr = "Failed to open connection to BioStar due to error: " & vbCrLf & GetExceptionText(ex, 25)
        Return ACTIVITY_RESULT.DidNotConnect
      End Try

      ' One log table per month, named from the local clock: March 2025 gives t_lg + 2025 + 03,
      ' that is t_lg202503.
      Dim sLogTable As String = "t_lg" & Now.Year & Now.Month.ToString().PadLeft(2, "0"c)
      Dim sQueryLogExistence As String = "SELECT EXISTS(SELECT * FROM information_schema.tables WHERE table_schema = 'biostar2_ac' AND table_name = '" & sLogTable & "');"

      ' The existence check looks only in the biostar2_ac schema, the same schema every later
      ' statement names explicitly.
      Dim bLogTableExists = NullToBoolean(New MySqlCommand(sQueryLogExistence, conBioStar).ExecuteScalar())
      Dim iIndexID As Integer = 0
      If bLogTableExists Then
        Try
          Dim sSqlLogIndex As String = "SELECT MAX(DEVLGIDX) FROM biostar2_ac." & sLogTable
          ' DEVLGIDX continues from the table's largest value; an empty table gives NULL, read as
          ' -1, which leaves the index at 0.
          Dim iMaxId = NullToInteger(New MySqlCommand(sSqlLogIndex, conBioStar).ExecuteScalar(), -1)
          If iMaxId > 0 Then
            iIndexID = iMaxId + 1
          End If
        Catch ex As Exception
          RaiseLoggedEvent("Failed to fetch id from log table in BioStar : " & sLogTable, LOG_TYPE.ERROR)
          ' Returning here skips the insert, and the Finally block still closes the connection.
          Return ACTIVITY_RESULT.RetryableError
        End Try
      Else
        Try
          RaiseLoggedEvent("Creating log table in BioStar : " & sLogTable, LOG_TYPE.DEBUG)
          ' IF NOT EXISTS tolerates the table appearing between the check and this statement. The
          ' table keeps a unique key on device id plus log index, so a second row with the same
          ' DEVLGIDX for one device is rejected.
          Dim sCreateLogTableSql As String = "CREATE TABLE IF NOT EXISTS biostar2_ac." & sLogTable & " (`EVTLGUID` int(11) NOT NULL AUTO_INCREMENT,`SRVDT` datetime DEFAULT NULL,`DEVDT` int(11) DEFAULT NULL,`DEVUID` int(11) NOT NULL,`PKTDEVID` int(11) NOT NULL,`DEVLGIDX` decimal(38,0) NOT NULL,`IMGLGUID` char(32) COLLATE utf8_unicode_ci DEFAULT NULL,`USRID` char(128) COLLATE utf8_unicode_ci DEFAULT NULL,`USRGRUID` int(11) DEFAULT NULL,`EVT` int(11) DEFAULT NULL,`CRDSL` int(11) DEFAULT NULL,`TNAKEY` int(11) DEFAULT NULL,`DRUID` int(11) DEFAULT NULL,`ZNUID` int(11) DEFAULT NULL,`ELVTUID` int(11) DEFAULT NULL,`DRUID1` int(11) DEFAULT NULL,`DRUID2` int(11) DEFAULT NULL,`DRUID3` int(11) DEFAULT NULL,`IS_DST` int(11) DEFAULT NULL,`TMZN_HALF` int(11) DEFAULT NULL,`TMZN_HOUR` int(11) DEFAULT NULL,`TMZN_NEGTV` int(11) DEFAULT NULL,`USRUDTBYDEV` char(1) COLLATE utf8_unicode_ci DEFAULT NULL,`HINT` varchar(50) COLLATE utf8_unicode_ci DEFAULT NULL,`TEMPER` int(11) DEFAULT NULL,PRIMARY KEY (`EVTLGUID`),UNIQUE KEY `UNIQUE_DEVLOG` (`PKTDEVID`,`DEVLGIDX`),KEY `IDX_USRID` (`USRID`),KEY `IDX_USRGRUID` (`USRGRUID`),KEY `IDX_EVT` (`EVT`),KEY `IDX_DEVUID` (`DEVUID`),KEY `IDX_HINT` (`HINT`),KEY `EVDT_UID_DT_T_LG202501_IX` (`DEVDT`),KEY `IX_TN_DYN_T_LG202501_LG` (`IMGLGUID`)) ENGINE=InnoDB AUTO_INCREMENT=42 DEFAULT CHARSET=utf8 COLLATE=utf8_unicode_ci;"
          Dim cmdCreateLogTable As New MySqlCommand(sCreateLogTableSql, conBioStar)
          cmdCreateLogTable.ExecuteNonQuery()

        Catch ex As Exception
          RaiseLoggedEvent("Failed to create log table in BioStar : " & sLogTable, LOG_TYPE.ERROR)
          Return ACTIVITY_RESULT.RetryableError
        End Try
      End If

      ' Both branches leave iIndexID at 0 or more, so it is always raised here: a new or empty
      ' table gives 1, and a largest existing index of 10 gives 11 and then 12.
      If iIndexID >= 0 Then
        iIndexID += 1
      End If

      Dim iEventId As Integer = 0
      ' Only entry_granted chooses the code; granted and denied map to the same two values whether
      ' or not bVerify is set and whether or not the user is known.
      If Not bVerify Then

        ' The event type id for Access  - Granted (2), Access - Denied(17), 
        ' Daily time Entry Denied = 4354, Daily Time Entry Granted = 4102, 
        ' Code for entry denied = 4362
        If obj.entry_granted Then
          iEventId = 4102
        Else
          iEventId = 4354
          If obj.user_id < 1 Then
            iEventId = 4354
          End If
        End If
      Else
        If obj.entry_granted Then
          iEventId = 4102
        Else
          iEventId = 4354
        End If
      End If


      ' DEVDT is seconds since 1970-01-01 taken from the timestamp as stored, without conversion,
      ' while SRVDT uses its local-time form; 1970-01-01 00:01:40 gives 100.
      Dim iUnixTimeStamp As Long = (obj.timestamp - New DateTime(1970, 1, 1)).TotalSeconds

      Dim timeStamp = obj.timestamp.ToLocalTime()

      Dim sCardReadType As String = ""
      Dim params As New List(Of DbParameter)
      ' Every value is bound as a parameter; only the table name, built from the date, goes into
      ' the SQL text.
      sQuery = "INSERT INTO biostar2_ac." & sLogTable & "(SRVDT, DEVDT, DEVUID, PKTDEVID, DEVLGIDX, USRID, USRGRUID, EVT, TNAKEY, IS_DST, TMZN_HALF, TMZN_HOUR, TMZN_NEGTV, USRUDTBYDEV, DRUID) VALUES (@TxnDateTime, @UnixTimestamp, @DeviceUID, @DeviceID, @logidx, @userid, @usergroupid, @evttype, @TNAKey, @isDST, @tmznHalf, @TmznHour, @TmznNegtv, @Usrudtbydev, @DoorID)"
      Dim cmdLogInsert As New MySqlCommand(sQuery, conBioStar)
      cmdLogInsert.Parameters.AddWithValue("@TxnDateTime", obj.timestamp.ToLocalTime())
      cmdLogInsert.Parameters.AddWithValue("@UnixTimestamp", iUnixTimeStamp)
      cmdLogInsert.Parameters.AddWithValue("@DeviceUID", iReaderDeviceNumber)
      cmdLogInsert.Parameters.AddWithValue("@DeviceID", iReaderDeviceNumber)
      cmdLogInsert.Parameters.AddWithValue("@logidx", iIndexID)
      cmdLogInsert.Parameters.AddWithValue("@userid", iUserNumber)
      cmdLogInsert.Parameters.AddWithValue("@usergroupid", iUserGroupID)
      cmdLogInsert.Parameters.AddWithValue("@evttype", iEventId)
      ' The time-and-attendance key and all time zone fields are written as 0, and USRUDTBYDEV as
      ' N, for every row.
      cmdLogInsert.Parameters.AddWithValue("@TNAKey", 0)
      cmdLogInsert.Parameters.AddWithValue("@isDST", 0)
      cmdLogInsert.Parameters.AddWithValue("@tmznHalf", 0)
      cmdLogInsert.Parameters.AddWithValue("@TmznHour", 0)
      cmdLogInsert.Parameters.AddWithValue("@TmznNegtv", 0)
      cmdLogInsert.Parameters.AddWithValue("@Usrudtbydev", "N")
      cmdLogInsert.Parameters.AddWithValue("@DoorID", iExternalDoorId)

      cmdLogInsert.Prepare()
      ' One or more affected rows means the activity is now in BioStar, which callers receive as
      ' AlreadySent.
      If cmdLogInsert.ExecuteNonQuery() > 0 Then
        eRet = ACTIVITY_RESULT.AlreadySent
        RaiseLoggedEvent("Activity added to Biostar db", LOG_TYPE.DEBUG)
      Else
        sErr = "Failed to insert activity: " & sErr & vbCrLf & "Card Number: " & uCardNumber & " Customer Code:" & uCustomerCode
        eRet = ACTIVITY_RESULT.InvalidData
      End If

    Catch ex As MySqlException
      ' MySQL errors, including a rejected duplicate log index, map to DidNotConnect; any other
      ' exception maps to RetryableError.
      sErr = "Failed to send badge activity: " & vbCrLf & GetExceptionText(ex, 25)
      eRet = ACTIVITY_RESULT.DidNotConnect
    Catch ex As Exception
      sErr = "Failed to send badge activity: " & vbCrLf & GetExceptionText(ex, 25)
      eRet = ACTIVITY_RESULT.RetryableError
    Finally
      ' Runs for every return inside the Try once the connection exists, so no early exit leaves
      ' it open.
      If Not conBioStar Is Nothing Then
        If conBioStar.State = ConnectionState.Open Then
          conBioStar.Close()
        End If

        conBioStar.Dispose()
        conBioStar = Nothing
      End If
    End Try
    Return eRet
  End Function

  ''' <summary>
  ''' Runs the lighter sync: log in, then groups, readers, doors, group-reader links, time zones and
  ''' holidays, each step only while every earlier one succeeded. True is returned on every path, so
  ''' a stopped chain shows only through whatever the failing step reports.
  ''' </summary>
  Public Overrides Function UpdatePartialTables(sender As Object) As Boolean
    RaiseLoggedEvent("Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
    Dim bS As Boolean = False

    Dim sErr As String = ""

    ' A failed login leaves bS False, so none of the updates below run.
    bS = GetStatus(sErr)
    Dim sGroups As New List(Of BaseData)
    Dim sUserGroups As New List(Of BaseData)
    Dim tSD As New List(Of BaseData)
    Dim sBadgeTypes As New List(Of BaseData)
    Dim sReaders As New List(Of BaseData)
    Dim sDoors As New List(Of BaseData)
    Dim sEDoors As New List(Of BaseData)


    If bS Then bS = UpdateGroups(sGroups)
    If bS Then bS = UpdateReaders(sReaders)
    If bS Then bS = UpdateDoors(sDoors)
    If bS Then bS = UpdateGroupsReaders()
    If bS Then bS = UpdateTimeZones(tSD)
    If bS Then bS = UpdateHolidays()

    RaiseLoggedEvent("Partial Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
    Return True


  End Function

  ''' <summary>
  ''' Runs the full sync: the partial sync, then users and user groups, photos and fingerprints when
  ''' either download setting is on, badge types and badges. True is returned on every path.
  ''' </summary>
  Public Overrides Function UpdateTables(sender As Object) As Boolean
    Dim sErr As String = ""

    RaiseLoggedEvent("Full Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)

    Dim sUserGroups As New List(Of BaseData)
    Dim bS As Boolean = False

    bS = GetStatus(sErr)

    ' UpdatePartialTables logs in again itself and runs even when the login above failed; its
    ' result is ignored, so the later steps depend only on this method's own login.
    UpdatePartialTables(sender)
    If bS Then bS = UpdateUsersAndUserGroups(sUserGroups)

    If bS Then
      ' Skipping the photo step when neither download setting is on leaves bS True, so badge types
      ' and badges still run.
      If m_bDownloadPictures OrElse m_bDownloadFingerprints Then
        bS = UpdatePhotosAndFingerPrints()
      End If
    End If

    If bS Then bS = UpdateBadgeTypes()
    If bS Then bS = UpdateBadges()

    RaiseLoggedEvent("Full Table Update Finish:  " & Now.ToLongTimeString, LOG_TYPE.DEBUG)
    Return True

  End Function

  ''' <summary>
  ''' Refreshes one list on demand after logging in; a failed login returns False with sErr from
  ''' GetStatus. PICTURES and FINGERPRINTS both run the combined update regardless of the download
  ''' settings UpdateTables checks. Time zone intervals are refreshed only here among these
  ''' routines.
  ''' </summary>
  Public Overrides Function UpdateSingleTable(sender As Object, listName As modDataManagerEnums.LISTS, bPartial As Boolean, ByRef sErr As String, Optional ByRef oPreviousSyncData As Object = Nothing) As Boolean
    Dim bS As Boolean = False
    Dim bProcessSuccess As Boolean = True

    Dim sGroups As New List(Of BaseData)
    Dim sUserGroups As New List(Of BaseData)
    Dim tSD As New List(Of BaseData)
    Dim sReaders As New List(Of BaseData)
    Dim sDoors As New List(Of BaseData)
    Dim sEDoors As New List(Of BaseData)

    bS = GetStatus(sErr)

    If bS Then
      bS = False
      Select Case listName
        Case LISTS.DOORS
          bS = UpdateDoors(sDoors)
        Case LISTS.GROUPS
          bS = UpdateGroups(sGroups)
        Case LISTS.READERS
          bS = UpdateReaders(sReaders)
        Case LISTS.USERS
          bS = UpdateUsersAndUserGroups(sUserGroups)
        Case LISTS.PICTURES, LISTS.FINGERPRINTS
          bS = UpdatePhotosAndFingerPrints()
        Case LISTS.BADGES
          bS = UpdateBadges()
        Case LISTS.TIMEZONES
          bS = UpdateTimeZones(tSD)
        Case LISTS.TIMEZONE_INTERVALS
          bS = UpdateTimeZonesIntervals()
        Case Else
          bS = False
          sErr = "Single Table Update not supported for " & listName.ToString
      End Select
    End If

    Return bS

  End Function

  ''' <summary>
  ''' Acts as the login step for the sync entry points and device lookups here, going through
  ''' GetBioStarAPILogin with the /login path.
  ''' </summary>
  Public Overrides Function GetStatus(ByRef sErr As String) As Boolean
    Dim bS As Boolean = False

    Try
      ' Any exception during login is reported as False, and sErr receives the exception text.
      bS = GetBioStarAPILogin("/login", True)
    Catch ex As Exception
      bS = False
      sErr = "Failed to log in to BioStar: " & vbCrLf & GetExceptionText(ex, 25)
    End Try

    Return bS

  End Function

  Public Overrides Function SerializeSoftwareEventObject(obj As Object) As String
    ' A JObject's ToString is its JSON text, which DeserializeSoftwareEventObject can parse back.
    Return obj.ToString()
  End Function

  Protected Overrides Function DeserializeSoftwareEventObject(obj As String) As Object
    Dim jObj As JObject = Nothing

    Try
      ' Text that is not a JSON object leaves jObj as Nothing rather than throwing; callers treat
      ' Nothing as a deserialization failure.
      jObj = JObject.Parse(obj)
    Catch ex As Exception

    End Try

    Return jObj
  End Function

  ''' <summary>
  ''' Parses the queued event, then lets ProcessEventObj append results to lstOut; ProcessEventObj
  ''' may clear bProcess and set sErr, and bProcess as it leaves it is the return value.
  ''' </summary>
  Public Overrides Function ProcessMessageQueueSoftwareEventList(obj As Object, ByRef lstOut As List(Of BaseData), conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
    RaiseLoggedEvent("ProcessMessageQueueSoftwareEventList", LOG_TYPE.DEBUG)
    Dim bProcess As Boolean = True

    ' obj is passed where a String is expected, so it is converted to text before parsing.
    Dim jData As JObject = DeserializeSoftwareEventObject(obj)
    If jData Is Nothing Then
      sErr = "Error in Deserialization"
      Return False
    End If
    ProcessEventObj(jData, lstOut, bProcess, sErr)

    Return bProcess

  End Function

  ''https://www.supremainc.com/en/support/manual/web-api/DeviceType.html
  Public Function GetDeviceTypes(ByRef sErr As String) As List(Of ItemWithID)
    ' Returns an empty list when login fails, with sErr from GetStatus; each row becomes an item
    ' of its name and id, defaulting to "" and -1.
    Dim lstDTypes As New List(Of ItemWithID)

    Try

      If GetStatus(sErr) Then

        Dim aUserGroups As JArray = GetBioStarAPIData("/device_types")("DeviceTypeCollection")("rows")

        If Not aUserGroups Is Nothing AndAlso aUserGroups.Count > 0 Then
          For Each gp In aUserGroups

            Dim iGroupNumber As Integer = NullToInteger(gp("id"), -1)
            Dim sGroupName As String = NullToString(gp("name"), "")

            lstDTypes.Add(New ItemWithID(sGroupName, iGroupNumber))

          Next

        End If
      End If

    Catch ex As Exception
      ' An exception during the request or the loop keeps the items added so far and replaces sErr
      ' with the exception message.
      sErr = "Cannot fetch device types : " & ex.Message
    End Try

    Return lstDTypes
  End Function

  ''https://www.supremainc.com/en/support/manual/web-api/Devicegroup.html
  Public Function GetDeviceGroups(ByRef sErr As String) As List(Of ItemWithID)
    ' Works like GetDeviceTypes, except the groups come from a POST search whose body only sets
    ' order_by to depth:false.
    Dim lstDGroups As New List(Of ItemWithID)

    Try

      If GetStatus(sErr) Then

        Dim sPostData As String
        sPostData = "{""order_by"": ""depth:false""}"
        Dim aDeviceGroups As JArray = GetBioStarAPIEvents("/v2/device_groups/search", sPostData)("DeviceGroupCollection")("rows")

        If Not aDeviceGroups Is Nothing AndAlso aDeviceGroups.Count > 0 Then
          For Each gp In aDeviceGroups

            Dim iGroupNumber As Integer = NullToInteger(gp("id"), -1)
            Dim sGroupName As String = NullToString(gp("name"), "")

            lstDGroups.Add(New ItemWithID(sGroupName, iGroupNumber))

          Next

        End If
      End If

    Catch ex As Exception
      sErr = "Cannot fetch device groups : " & ex.Message
    End Try

    Return lstDGroups
  End Function


End Class
