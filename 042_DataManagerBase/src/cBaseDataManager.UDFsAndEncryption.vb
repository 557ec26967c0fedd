Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public MustInherit Class cBaseDataManager
	Implements IDataManager

#Region "Variable Declarations"

#End Region 'Variable Declarations

  ''' <summary>
  ''' Updates UDFs based on list of fields expected are from the calling DataManager
  ''' </summary>
  ''' <param name="sErr"></param>
  ''' <param name="lDMSpecificFields"></param>
  ''' <param name="conn"></param>
  ''' <param name="trans"></param>
  ''' <returns></returns>
  Public Overridable Function UpdateUDFs(ByRef sErr As String, ByVal lDMSpecificFields As List(Of String), Optional ByVal conn As Common.DbConnection = Nothing, Optional ByVal trans As Common.DbTransaction = Nothing, Optional ByVal AdditionalUDFFunction As UpdateExtraUDFs = Nothing) As Boolean
    Dim bRet As Boolean = True

    RaiseLoggedEvent("Updating UDFs", LOG_TYPE.DEBUG)
    'Here we want to get a list of fields specific to the datamanager by talking to the datamanager as they can be different for Gallagher vs others.
    'GetDataTableBySQL says get all the UDFs that were added by the datamanager and haven't been deleted.
    Dim lUdfRecords As New List(Of BaseData)
    Dim sQuery As String = "SELECT * FROM udfs WHERE deleted_at IS NULL AND external_id IS NOT NULL"
    Dim lParams As New List(Of Common.DbParameter)
    If String.IsNullOrEmpty(m_sDMPrefix) = False Then
      ' The "\_" escape makes the underscore literal: prefix "AB" gives "AB\_%", which matches
      ' "AB_Dept" but not "ABXDept".
      sQuery &= " AND external_id LIKE @dm_prefix ESCAPE '\'"
      lParams.Add(g_dbConn.NewDbParameter("dm_prefix", DbType.String, m_sDMPrefix & "\_%"))
    End If
    Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sQuery, lParams, conn, trans, sErr)
    If dt IsNot Nothing Then
      ' A field listed twice yields two entries in lUdfRecords.
      For Each sField As String In lDMSpecificFields
        Dim udf As UDFData = Nothing
        'if it exists when this is called if exists it just gets the first row.
        For Each rw As DataRow In dt.Rows
          ' The first row with a matching external_id wins; existing rows keep their database id,
          ' new fields get a UDFData with no id.
          If sField = NullToString(rw("external_id"), "") Then
            udf = New UDFData(rw)
            Exit For
          End If
        Next
        'if it doesn't exist then create a new udf using external field id as the name for the db insert
        If udf Is Nothing Then
          udf = New UDFData
          udf.external_id = sField
          udf.name = sField
          lUdfRecords.Add(udf)
        Else
          lUdfRecords.Add(udf)
        End If
      Next
      If AdditionalUDFFunction IsNot Nothing Then
        Dim lExtraUdfs As List(Of BaseData) = AdditionalUDFFunction.Invoke(sErr)
        If lExtraUdfs IsNot Nothing Then
          For Each udf As UDFData In lExtraUdfs
            Dim udfFromDb As UDFData = Nothing
            For Each rw As DataRow In dt.Rows
              If udf.external_id = NullToString(rw("external_id"), "") Then
                udfFromDb = New UDFData(rw)
                Exit For
              End If
            Next
            If udfFromDb Is Nothing Then
              udfFromDb = udf
            End If
            lUdfRecords.Add(udfFromDb)
          Next
        Else
          ' A failed extra-UDF call ends the update with False before the removal pass, as the
          ' stored extra UDFs are not in lUdfRecords and would be reported as removed.
          RaiseLoggedEvent("Failed to get Extra UDFs: " & sErr, LOG_TYPE.CRITICAL)
          Return False
        End If
      End If
      If lUdfRecords.Count > 0 Then
        RaiseUDFsUpdated(lUdfRecords)
      End If
      ' lUdfRecords must already hold every UDF to keep, extra ones included, as it is the list
      ' handed to GetDeletedRecords.
      Dim lDeletedUdfs As List(Of BaseData) = GetDeletedRecords("udfs", lUdfRecords, True, Nothing)

      If lDeletedUdfs IsNot Nothing AndAlso lDeletedUdfs.Count > 0 Then
        RaiseUDFsRemoved(lDeletedUdfs)
      End If

      ' sQuery still holds @dm_prefix when a prefix is set, so the parameter has to be supplied
      ' again for the second read.
      Dim lUdfParams As New List(Of Common.DbParameter)
      If String.IsNullOrEmpty(m_sDMPrefix) = False Then
        lUdfParams.Add(g_dbConn.NewDbParameter("dm_prefix", DbType.String, m_sDMPrefix & "\_%"))
      End If
      ' The UDFs are read again after the update and removal events so the map is built from the
      ' table as it stands after them.
      Dim dtUDFs As DataTable = g_dbConn.GetDataTableBySQL(sQuery, lUdfParams, conn, trans, sErr)

      'Now update the dictionary with the UDF names and their Software Events UDF Ids so we can use them to find matching SE UDF IDs on creation in the Data manager classes.
      If dtUDFs IsNot Nothing Then
        ' Clearing and refilling under one lock keeps other users of Udfs from seeing a half-built
        ' map.
        SyncLock m_oUDFLock
          Udfs.Clear()
          For Each rw As DataRow In dtUDFs.Rows
            ' Maps external_id to database id, using -1 when id is NULL; a repeated external_id
            ' keeps the last row.
            Udfs(NullToString(rw("external_id"), "")) = NullToInteger(rw("id"), -1)
          Next
        End SyncLock
      Else
        bRet = False
        sErr = "Could not load UDFs: " & sErr
      End If
    Else
      bRet = False
      sErr = "UDF QUERY FAILED. UDFs cannot be saved" & sErr
    End If

    Return bRet

  End Function

  Public Overridable Sub SetUserCustomField(t As Type, ByRef u As UserData, sFieldName As String, oFieldValue As Object)
    ' Only public fields are found; an unknown name is ignored without error.
    Dim fi As FieldInfo = t.GetField(sFieldName)
    If fi IsNot Nothing Then
      Dim fieldtypeExpected = fi.FieldType
      ' Parsing uses the current culture. A nullable DateTime gets Nothing when parsing fails, a
      ' plain DateTime gets DateTime.MinValue, and Boolean or Integer fields get their default,
      ' False or 0.
      If fieldtypeExpected Is GetType(DateTime?) Then
        Dim dtOut As DateTime
        If DateTime.TryParse(NullToString(oFieldValue, ""), dtOut) Then
          fi.SetValue(u, dtOut)
        Else
          fi.SetValue(u, Nothing)
        End If
      ElseIf fieldtypeExpected Is GetType(DateTime) Then
        Dim dtOut As DateTime
        If DateTime.TryParse(NullToString(oFieldValue, ""), dtOut) Then
          fi.SetValue(u, dtOut)
        Else
          fi.SetValue(u, New DateTime())
        End If
      ElseIf fieldtypeExpected Is GetType(Boolean) Then
        Dim bOut As Boolean
        If Boolean.TryParse(NullToString(oFieldValue, ""), bOut) Then
          fi.SetValue(u, bOut)
        Else
          fi.SetValue(u, Nothing)
        End If
      ElseIf fieldtypeExpected Is GetType(Integer) Then
        Dim iOut As Integer
        If Integer.TryParse(NullToString(oFieldValue, ""), iOut) Then
          fi.SetValue(u, iOut)
        Else
          fi.SetValue(u, Nothing)
        End If
      Else
        ' Any other field type gets the value unconverted, so it must already match the field's
        ' type or SetValue throws.
        fi.SetValue(u, oFieldValue)
      End If
    End If
  End Sub


  ''' <summary>
  ''' "Shift (UDF7) x" gives "7". Text with no "(UDF", or no ")" after it, gives "". Only the first
  ''' "(UDF" is used.
  ''' </summary>
  Public Shared Function ParseUDFText(sUDFText As String) As String
    Dim sRet As String = ""
    'All UDF's from XPE to Gallagher will have "(UDF" before the uid at the end of the string phrase.
    Dim iUDFIndex As Integer = sUDFText.IndexOf("(UDF")
    If iUDFIndex > -1 Then
      'Put everything AFTER the "(UDF" text into the return string
      sRet = sUDFText.Substring(iUDFIndex + 4)
      'Now get position of the ")" mark 
      iUDFIndex = sRet.IndexOf(")")
      'IF the ")" was found THEN get everything up to that point into the return string
      If iUDFIndex > -1 Then
        sRet = sRet.Substring(0, iUDFIndex)
      Else
        'The ")" didn't exist in the string, play it safe and if this happens DONT return anything.
        sRet = ""
      End If
    End If
    Return sRet
  End Function
  Public Shared Function MapUsersLastZoneHandling(ByVal lstInput As List(Of BaseData), ByRef lstActual As List(Of BaseData), ByRef sErr As String, ByVal bMoveInsideUsersOutsideIfNotInList As Boolean, iDefaultOutsideZoneIDForOccupancy As Integer, ByVal conn As System.Data.Common.DbConnection, ByVal trans As System.Data.Common.DbTransaction) As Boolean
    ' An empty list is a success with nothing added to lstActual.
    If lstInput IsNot Nothing AndAlso lstInput.Count = 0 Then
      Return True
    End If
    Dim bRet As Boolean = True
    Try
      Dim htInput As New Hashtable
      Dim lOutsideZonesIds As New List(Of Integer)
      Dim bUseIDs As Boolean = False
      ' If any entry has an id above zero, every entry is matched by id, so entries in the same
      ' list with id 0 will not be found.
      If lstInput IsNot Nothing AndAlso lstInput.Count > 0 Then
        For Each data As BaseData In lstInput
          If data.id > 0 Then
            bUseIDs = True
            Exit For
          End If
        Next
      End If

      ' Any connection that is not a SqlConnection is treated as SQLite.
      Dim sDBConStringType As String = "System.Data.SQLite"
      If TypeOf (conn) Is SqlClient.SqlConnection Then
        sDBConStringType = "System.Data.SqlClient"
      End If
      Dim db As New cDb(conn.ConnectionString, sDBConStringType)

      Dim sQuery As String = "SELECT users.id,users.id as user_id, users.external_id, current_zone_id, current_zone_timestamp, last_seen_reader_id, last_seen_timestamp, users.updated_at " &
                                      " from users left join user_occupancy on user_occupancy.id=users.id" &
                                      " where users.deleted_at IS NULL AND user_occupancy.deleted_at IS NULL "
      Dim lParams As New List(Of Common.DbParameter)

      If bMoveInsideUsersOutsideIfNotInList = False Then
        If bUseIDs Then
          ' With fewer than 10 entries the read is narrowed to those users; with 10 or more no
          ' filter is added, so every non-deleted user is read and matching happens through
          ' htInput. Three ids give "IN(@id_0,@id_1,@id_2)".
          If lstInput.Count < 10 Then
            sQuery &= " AND users.id IN("
            For idx As Integer = 0 To lstInput.Count - 1
              sQuery &= "@id_" & idx & ","

              lParams.Add(db.NewDbParameter("id_" & idx, DbType.Int32, lstInput(idx).id))
            Next
            sQuery = sQuery.TrimEnd(","c)
            sQuery &= ")"
          Else
            'At present these type of (bulk) records will be taken care of by the message queue, later on they might need to be done like the above section to preserve transactions.
          End If
        Else
          If lstInput.Count < 10 Then
            sQuery &= " AND users.external_id IN("
            For idx As Integer = 0 To lstInput.Count - 1
              sQuery &= "@external_id_" & idx & ","

              lParams.Add(db.NewDbParameter("external_id_" & idx, DbType.String, lstInput(idx).external_id))
            Next
            sQuery = sQuery.TrimEnd(","c)
            sQuery &= ")"
          Else
            'At present these type of (bulk) records will be taken care of by the message queue, later on they might need to be done like the above section to preserve transactions.
          End If
        End If
      Else
        'We need to get all the zone IDs for zones flagged as count zone outside as these should not be over written
        Dim dtOutsideZones As DataTable = db.GetDataTableBySQL("SELECT id from zones where zone_outside <> 0 and deleted_at IS NULL", conn, trans, "")
        If dtOutsideZones IsNot Nothing Then
          For Each rw As DataRow In dtOutsideZones.Rows
            lOutsideZonesIds.Add(NullToInteger(rw("id"), -1))
          Next
        End If
      End If
      'Now get all data we care about for the users on our list    
      Dim dtLastZoneInfo As DataTable = db.GetDataTableBySQL(sQuery, lParams, conn, trans, "")

      'grab all the valid records.
      Dim rwLastZoneInfo As DataRowCollection = dtLastZoneInfo.Rows
      For idx As Integer = 0 To rwLastZoneInfo.Count - 1
        Dim rw As DataRow = rwLastZoneInfo.Item(idx)
        If bUseIDs Then
          ' Keys are strings because lookups below use id.ToString(); a later row with the same
          ' key replaces the earlier one.
          htInput(NullToString(rw("id"), "")) = rw
        Else
          htInput(NullToString(rw("external_id"), "")) = rw
        End If

      Next
      ' Every entry must be a UserLastZoneData; any other BaseData throws here and the Catch
      ' returns False.
      For Each dmLast As UserLastZoneData In lstInput
        If dmLast IsNot Nothing Then
          Dim last As DataRow = Nothing
          If bUseIDs Then
            If htInput.ContainsKey(dmLast.id.ToString()) Then
              last = htInput(dmLast.id.ToString())
            Else
              ' Input users with no row in the database are dropped, not added.
              Continue For
            End If
          Else
            If htInput.ContainsKey(dmLast.external_id) Then
              last = htInput(dmLast.external_id)
              'This will always be 1 so let's not to a full worward call to the server. Yes it's a horrible assumption this way.
              dmLast.id = last("id")
            Else
              Continue For
            End If
          End If



          ' A user with no stored zone or timestamp is added as given, with no timestamp
          ' comparison.
          If last("current_zone_id") Is DBNull.Value OrElse last("current_zone_timestamp") Is DBNull.Value Then
            'User has never been in a zone - time to add them
            lstActual.Add(dmLast)
          Else
            'ensure timestamps are recorded in DB
            Dim bSaveLocation As Boolean = False

            ' A zone sent without a timestamp is stamped with the current time and always saved.
            If dmLast.current_zone_timestamp.HasValue = False And dmLast.current_zone_id > 0 Then
              'If they have passed us no timestamp then either don't listen to the zone_id and let the date stamp dictate or set the timestamp to now.
              bSaveLocation = True
              dmLast.current_zone_timestamp = Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert()
            End If
            If dmLast.last_seen_timestamp.HasValue = False Then
              If dmLast.current_zone_timestamp.HasValue Then
                bSaveLocation = True
                dmLast.last_seen_timestamp = dmLast.current_zone_timestamp
              End If
            End If

            ' If parsing fails this stays DateTime.MinValue, so any input timestamp counts as
            ' newer.
            Dim dbLastZoneUpdate As DateTime
            Try
              dbLastZoneUpdate = DateTime.Parse(last("current_zone_timestamp"))
            Catch ex As Exception
              'UTCZone data isn't important enough to throw an error here as we're only using this to compare datetimes.
            End Try

            ' The stored zone and time replace the input ones, so the check below is never true;
            ' the entry is still added if an earlier step set bSaveLocation, carrying the stored
            ' zone.
            If dmLast.ignore_occupancy_update Then
              dmLast.current_zone_id = NullToInteger(last("current_zone_id"), -1)
              dmLast.current_zone_timestamp = dbLastZoneUpdate
            End If
            'Determine which is more recent, and save that location  
            If dmLast.current_zone_timestamp > dbLastZoneUpdate Then
              If bUseIDs Then
                ' This writes to the cached DataRow only, not to the database.
                htInput(dmLast.id.ToString()).Item("current_zone_timestamp") = dmLast.current_zone_timestamp
                htInput(dmLast.id.ToString()).Item("last_seen_timestamp") = dmLast.last_seen_timestamp
              Else
                htInput(dmLast.external_id).Item("current_zone_timestamp") = dmLast.current_zone_timestamp
                htInput(dmLast.external_id).Item("last_seen_timestamp") = dmLast.last_seen_timestamp
              End If
              bSaveLocation = True
            End If


            If bSaveLocation Then
              ' Both timestamps have their Kind cleared to Unspecified with ticks unchanged, the
              ' same form as the timestamp built for moved users below.
              dmLast.last_seen_timestamp = DateTime.SpecifyKind(dmLast.last_seen_timestamp, DateTimeKind.Unspecified)
              dmLast.current_zone_timestamp = DateTime.SpecifyKind(dmLast.current_zone_timestamp, DateTimeKind.Unspecified)

              lstActual.Add(dmLast)
            End If
          End If
        End If
      Next
      'If they're already in an inside zone and not to be found in the DataManagers input list move and update them to the desired outside zone.
      If bMoveInsideUsersOutsideIfNotInList Then

        ' In move mode the query had no user filter, so this walks every non-deleted user.
        For Each rw As DataRow In htInput.Values

          Dim iCurrentZoneID As Integer = NullToInteger(rw("current_zone_id"), -1)
          ' Users with no zone, or already in a zone flagged zone_outside, are left where they
          ' are.
          If iCurrentZoneID > 0 AndAlso lOutsideZonesIds.Contains(iCurrentZoneID) = False Then
            'Also if the current zone is NOT an outside zone at present.

            Dim bUserFound As Boolean = False
            'We need to compare each user against each current user, if they are in the input then carry on as normal and do nothing, if they are then move them.
            For Each usr As UserLastZoneData In lstInput
              ' Each entry is matched by id when it has one, else by external id, unlike the
              ' list-wide choice made by bUseIDs.
              If usr.id > 0 Then
                If usr.id = NullToInteger(rw("id"), -1) Then
                  bUserFound = True
                  Exit For
                End If
              ElseIf usr.external_id = NullToString(rw("external_id"), "") Then
                bUserFound = True
                Exit For
              End If
            Next
            If bUserFound = False Then
              Dim udLoc As New UserLastZoneData()
              udLoc.id = NullToInteger(rw("id"), -1)
              udLoc.external_id = NullToString(rw("external_id"), "")
              udLoc.last_seen_timestamp = Nothing 'We have a current location for them BUT we don't know when they last came in.
              udLoc.current_zone_timestamp = New DateTime(DateTime.UtcNow.Ticks, DateTimeKind.Unspecified)
              udLoc.current_zone_id = iDefaultOutsideZoneIDForOccupancy
              lstActual.Add(udLoc)
            End If
          End If
        Next
      End If
    Catch ex As Exception
      sErr = GetExceptionText(ex, 25)
      bRet = False
    End Try

    Return bRet
  End Function

  ''' <summary>
  ''' Although optional, t must be passed, because DoesChildDeclareFunction calls t.GetMethod
  ''' without a Nothing check. Enum values not listed in the Select are absent from the table rather
  ''' than False.
  ''' </summary>
  Public Shared Function GetDMFeatures(Optional ByVal t As Type = Nothing) As Hashtable
    Dim ht As New Hashtable

    For Each eFeature As modDataManagerEnums.DM_FEATURES In [Enum].GetValues(GetType(modDataManagerEnums.DM_FEATURES))
      Select Case eFeature
        Case modDataManagerEnums.DM_FEATURES.SEND_ACTIVITIES_TO_DM
          ht(eFeature) = DoesChildDeclareFunction("AddActivity", t) Or DoesChildDeclareFunction("SendXPressEntryActivitiesToDM", t)
        Case modDataManagerEnums.DM_FEATURES.SOFTWARE_EVENTS
          ht(eFeature) = DoesChildDeclareFunction("StartWatchingTables", t)
        Case modDataManagerEnums.DM_FEATURES.DATABASE_QUEUE
          ht(eFeature) = DoesChildDeclareFunction("ProcessSoftwareEvent", t)
        Case modDataManagerEnums.DM_FEATURES.MESSAGE_QUEUE
          ht(eFeature) = DoesChildDeclareFunction("ProcessMessageQueueSoftwareEvent", t) Or DoesChildDeclareFunction("ProcessMessageQueueSoftwareEventList", t)
        Case modDataManagerEnums.DM_FEATURES.ACTIVITY_SYNC
          ht(eFeature) = DoesChildDeclareFunction("UpdateActivities", t)
        Case modDataManagerEnums.DM_FEATURES.OCCUPANCY_SYNC
          ht(eFeature) = DoesChildDeclareFunction("UpdateOccupancy", t)
        Case modDataManagerEnums.DM_FEATURES.PARTIAL_SYNC
          ht(eFeature) = DoesChildDeclareFunction("UpdatePartialTables", t)
        Case modDataManagerEnums.DM_FEATURES.FULL_SYNC
          ht(eFeature) = DoesChildDeclareFunction("UpdateTables", t)
        Case modDataManagerEnums.DM_FEATURES.CUSTOM_SYNC
          ht(eFeature) = DoesChildDeclareFunction("UpdateSingleTable", t)
        Case modDataManagerEnums.DM_FEATURES.SEND_XPE_RECORDS
          ht(eFeature) = DoesChildDeclareFunction("ModifyExternalRecord", t)
        Case modDataManagerEnums.DM_FEATURES.SEND_LIVE_ACTIVITIES
          ht(eFeature) = DoesChildDeclareFunction("SendLiveActivity", t)
      End Select
    Next
    Return ht
  End Function

  ''' <summary>
  ''' Only public methods are seen, and GetMethod throws AmbiguousMatchException when a name is
  ''' overloaded. A method counts as declared by the child when its DeclaringType is any type other
  ''' than this base, so an override or an intermediate class's version both report the feature.
  ''' </summary>
  Private Shared Function DoesChildDeclareFunction(sFunctionName As String, t As Type) As Boolean
    Dim bRet As Boolean

    Dim mi As MethodInfo = t.GetMethod(sFunctionName)
    If mi Is Nothing OrElse mi.DeclaringType Is GetType(cBaseDataManager) Then
      bRet = False
    Else
      bRet = True
    End If

    Return bRet
  End Function

#Region "Encrypt & Decrypt functions"

  ''' <summary>
  ''' Protect and Unprotect must see the same entropy. Nothing is never assigned here, so the value
  ''' is Nothing unless a subclass overrides this, and changing it makes stored values unreadable.
  ''' </summary>
  Protected Overridable Function GetEntropyData() As Byte()
    Return s_additionalEntropy
  End Function

  ''' <summary>
  ''' With LocalMachine scope any process on this machine can unprotect the result; it cannot be
  ''' unprotected on another machine. A CryptographicException gives Nothing.
  ''' </summary>
  Public Function Protect(ByVal data As Byte()) As Byte()
    Try
      ' Encrypt the data using DataProtectionScope.LocalMachine. The result can be decrypted
      '  only by the same computer. Change DataProtectionScope.LocalMachine to DataProtectionScope.CurrentUser
      '  for encryption that can be decrypted only by the same user. 
      Return ProtectedData.Protect(data, GetEntropyData(), DataProtectionScope.LocalMachine)
    Catch e As CryptographicException
      Console.WriteLine("Data was not encrypted. An error occurred.")
      Console.WriteLine([e].ToString())
      Return Nothing
    End Try
  End Function 'Protect


  '''<summary>
  '''Decrypt the protected data using the Unprotect method.
  '''</summary>
  ''' <param name="data">A byte array containing data encrypted using the Protect method.</param>
  ''' <returns>A byte array containing the decrypted data.</returns>
  Public Function Unprotect(ByVal data As Byte()) As Byte()
    Try
      ' Decrypt the data using DataProtectionScope.LocalMachine.
      Return ProtectedData.Unprotect(data, GetEntropyData(), DataProtectionScope.LocalMachine)
    Catch e As CryptographicException
      Console.WriteLine("Data was not decrypted. An error occurred.")
      Console.WriteLine([e].ToString())
      Return Nothing
    End Try
  End Function 'Unprotect'

  ''' <summary>
  ''' Decrypts the protected data and returns the encoded string
  ''' </summary>
  ''' <param name="bEnableProtect"></param>
  ''' <param name="sPassword"></param>
  ''' <returns></returns>
  Public Shared Function LoadPasswordField(ByVal bEnableProtect As Boolean, ByVal sPassword As String, ByVal dmInstance As cBaseDataManager) As String
    Dim sRet As String = ""
    If bEnableProtect Then
      'Decryption
      Dim byteArr() As Byte = Nothing
      Try
        ' A value that is not valid Base64 is returned as stored. "secret1" is returned unchanged,
        ' but "abcd" is valid Base64, goes to Unprotect, fails and gives "".
        byteArr = Convert.FromBase64String(sPassword)
      Catch ex As Exception

      End Try
      If byteArr Is Nothing Then
        sRet = sPassword
      Else
        'even though no encryption password set into the xpe.dm.encrypt.pass everything including only encryption goes through this
        Dim ret() As Byte = dmInstance.Unprotect(byteArr)
        If ret IsNot Nothing Then
          sRet = Encoding.UTF8.GetString(ret)
        Else
          ' A failed unprotect returns "" and logs an error rather than throwing.
          dmInstance.RaiseLoggedEvent("Could not load protected password", LOG_TYPE.CRITICAL)
          sRet = ""
        End If
      End If

    Else
      sRet = sPassword
    End If
    Return sRet
  End Function

  ''' <summary>
  ''' Returns the Base64 of protected data
  ''' </summary>
  ''' <param name="bEnableProtect"></param>
  ''' <param name="sPassword"></param>
  ''' <returns></returns>
  Public Shared Function SavePasswordField(ByVal bEnableProtect As Boolean, ByVal sPassword As String, ByVal dmInstance As cBaseDataManager) As String

    Dim sRet As String = ""
    If bEnableProtect Then
      Dim sUserPassword As String = sPassword
      Dim byteArr() As Byte = dmInstance.Protect(Encoding.UTF8.GetBytes(sUserPassword))

      sRet = Convert.ToBase64String(byteArr)
    Else
      sRet = sPassword
    End If

    Return sRet
  End Function

#End Region 'Encrypt & Decrypt functions

  Protected Function getExternalMusterReaderId(act As ActivityData, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing, Optional sErr As String = "") As ReaderData
    Dim bFoundReaderId As Boolean = False
    Dim r As ReaderData = Nothing
    Dim iReaderId As Integer = -1
    Dim sExtReaderId As String = ""
    'Get readers ID, readers EXT ID, reader's door ID, reader's door's Entry Reader's ID, reader's door's Entry Reader's EXT ID, reader's door's Exit Reader's ID, reader's door's Exit Reader's EXT ID
    'Get Activity's muster ext reader ID
    Dim sSQL As String = "  SELECT r.id as reader_id, r.external_id as reader_external_id, " & vbCrLf &
                         "                            r.[external_muster_reader_id] as muster_reader_id, rMuster.external_id as muster_external_reader_id," & vbCrLf &
                         "                            d.id as door_id, " & vbCrLf &
                         vbTab & vbTab & "                        rEntry.id as reader_entry_id, rEntry.external_id as reader_entry_external_id," & vbCrLf &
                         vbTab & vbTab & "                        rExit.id as reader_exit_id, rExit.external_id as reader_exit_external_id" & vbCrLf &
                         vbTab & vbTab & "                        FROM readers r" & vbCrLf &
                         "                            LEFT JOIN readers rMuster ON r.external_muster_reader_id = rMuster.id" & vbCrLf &
                         vbTab & vbTab & vbTab & "                      LEFT JOIN doors d ON r.door_id = d.id" & vbCrLf &
                         vbTab & vbTab & vbTab & "                      LEFT JOIN readers rEntry ON d.external_entry_reader_id = rEntry.id" & vbCrLf &
                         vbTab & vbTab & vbTab & "                      LEFT JOIN readers rExit ON d.external_exit_reader_id = rExit.id " & vbCrLf &
                         "                            WHERE r.id = " & act.reader_id

    Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSQL, conn, trans, sErr)
    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

      ' Candidates are tried in order: muster reader, the reader itself, the door's exit reader,
      ' then its entry reader. Since the reader itself comes second, the door readers are only
      ' reached when the reader has no positive id or no external id.
      bFoundReaderId = setMusterReaderAndDetermineFound(dt, iReaderId, sExtReaderId, "muster_reader_id", "muster_external_reader_id")
      'Else if not determine what to use
      If bFoundReaderId = False Then
        bFoundReaderId = setMusterReaderAndDetermineFound(dt, iReaderId, sExtReaderId, "reader_id", "reader_external_id")
      End If
      If bFoundReaderId = False Then
        bFoundReaderId = setMusterReaderAndDetermineFound(dt, iReaderId, sExtReaderId, "reader_exit_id", "reader_exit_external_id")
      End If
      If bFoundReaderId = False Then
        bFoundReaderId = setMusterReaderAndDetermineFound(dt, iReaderId, sExtReaderId, "reader_entry_id", "reader_entry_external_id")
      End If
    End If
    'Now get the reader.
    If bFoundReaderId = True Then
      Dim sReaderSQL As String = "SELECT * FROM readers WHERE id =" & iReaderId
      Dim dtReader As DataTable = g_dbConn.GetDataTableBySQL(sReaderSQL, conn, trans, sErr)
      If dtReader IsNot Nothing AndAlso dtReader.Rows.Count > 0 Then
        r = New ReaderData(dtReader.Rows(0))
      End If
    End If
    Return r
  End Function

  ''' <summary>
  ''' The ByRef outputs are overwritten even on a miss, so they only hold a usable reader after a
  ''' True return. Only the first row is read.
  ''' </summary>
  Private Function setMusterReaderAndDetermineFound(dt As DataTable, ByRef iReaderId As Integer, ByRef sExtReaderId As String, sReaderIdField As String, sExtReaderIdField As String) As Boolean
    Dim bFoundReaderId As Boolean = True
    'If there is a reader set by XPE use that reader ID
    iReaderId = NullToInteger(dt.Rows(0).Item(sReaderIdField), -1)
    sExtReaderId = NullToString(dt.Rows(0).Item(sExtReaderIdField), "")
    If iReaderId < 1 Or String.IsNullOrEmpty(sExtReaderId) Then
      bFoundReaderId = False
    End If
    Return bFoundReaderId
  End Function

  ''' <summary>
  ''' Because this default is declared on the base, GetDMFeatures reports SEND_XPE_RECORDS only for
  ''' a type that overrides it.
  ''' </summary>
  Public Overridable Function ModifyExternalRecord(obj As BaseData, oSessionArgument As Object, ByRef sErr As String, Optional conn As Common.DbConnection = Nothing, Optional trans As Common.DbTransaction = Nothing) As modXPEModelDataTypes.ACTIVITY_RESULT Implements IDataManager.ModifyExternalRecord
    Return ACTIVITY_RESULT.NOT_IMPLEMENTED
  End Function
End Class
