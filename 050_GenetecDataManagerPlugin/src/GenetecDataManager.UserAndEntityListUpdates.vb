' Loads Genetec cardholders and other entity types through the SDK, maps each to local records,
' and hands them to the update and removal events in batches. UpdateGenericGenetecTable runs an
' entity configuration query to get every Guid of one type. It passes them, with a shared
' connection and transaction, to UpdateGenericGenetecTableFromListOfEntityGuids, which picks one
' mapping delegate per entity and batches the results. GenetecUpdateUsersFromList handles
' cardholders separately, also collecting pictures, badges and group memberships looked up in the
' groups_users table. On a full update, both list methods collect the external ids of every mapped
' record and pass them to GetDeletedRecords to report removals.
Option Strict Off
Option Explicit On

Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports DataManagerBase.cBaseDataManager
Imports System.Xml.Serialization
Imports RestSharp
Imports Ralvaria.Forms
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Genetec.Sdk
Imports XPressEntry
Imports System.Data.OleDb

Partial Public Class GenetecDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Maps each cardholder Guid to a user and fills the ByRef lists with its picture, badges and
    ''' group memberships. Software events keep everything in the caller's lists and add group-user
    ''' records as dependencies of the user. Other calls raise users and pictures in batches of
    ''' about 1000 and raise group-user changes at the end. Returns False if any cardholder's group
    ''' lookup or access-rule step failed, or if an exception reaches the outer catch. Entities the
    ''' SDK refuses are skipped and do not count as failures.
    ''' </summary>
    Private Function GenetecUpdateUsersFromList(lstGuids As List(Of Guid), cfs2 As Genetec.Sdk.Entities.CustomFields.ICustomFieldService, bIsFullUpdate As Boolean, Optional ByRef lstAllUsers As List(Of BaseData) = Nothing, Optional ByRef lstPictures As List(Of BaseData) = Nothing, Optional ByRef lstUsersLastZone As List(Of BaseData) = Nothing, Optional ByRef lstBadges As List(Of BaseData) = Nothing, Optional ByRef lstGroupsUsers As List(Of BaseData) = Nothing, Optional bIsSoftwareEvent As Boolean = False, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Boolean
        Dim bResult As Boolean = True
        Dim bCreatedLocalTransaction As Boolean = False
        Dim sResult As String = ""
        RaiseLoggedEvent("Start Update Users:  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)
        Try
            Dim lstUsers As New List(Of BaseData)
            Dim lstPics As New List(Of BaseData)
            Dim lstGUsers As New List(Of BaseData)
            Dim lstRGUsers As New List(Of BaseData)
            Dim lstUserExts As New List(Of String)
            ' lstAllUsers and lstPictures are always created here. lstBadges and lstGroupsUsers
            ' are created only for software events, because only that path writes to them.
            If lstAllUsers Is Nothing Then lstAllUsers = New List(Of BaseData)
            If bIsSoftwareEvent AndAlso lstBadges Is Nothing Then lstBadges = New List(Of BaseData)
            If bIsSoftwareEvent AndAlso lstGroupsUsers Is Nothing Then lstGroupsUsers = New List(Of BaseData)
            If lstPictures Is Nothing Then lstPictures = New List(Of BaseData)
            Dim iCount As Integer = 0
            For Each entGuid As Guid In lstGuids
                Dim ch As Genetec.Sdk.Entities.Cardholder = Nothing
                Dim u As UserData
                Try
                    ch = _sdk.GetEntity(entGuid)
                Catch ex As Exception
                    ' An exception with an empty message is treated as a cardholder this SDK user
                    ' cannot see, and that cardholder is skipped. Any other exception ends the
                    ' whole loop through the outer catch.
                    If ex.Message = "" Then
                        RaiseLoggedEvent("Found cardholder that Genetec User does not have access to. Skipping Guid- " & entGuid.ToString, Logging.LOG_TYPE.Debug)
                        Continue For
                    Else
                        Throw ex
                    End If
                End Try
                ' Skipped Guids also skip the iCount increment at the end of the loop, so the
                ' progress log can end below lstGuids.Count.
                If ch Is Nothing Then Continue For
                u = GenetecMapUser(ch, cfs2)
                If u IsNot Nothing Then
                    ' On a full update, lstAllUsers only needs ids for the deletion check at the
                    ' end, so a stub holding just external_id is stored. Otherwise the full mapped
                    ' user goes back to the caller.
                    If bIsFullUpdate = True Then
                        Dim ud As New BaseData
                        ud.external_id = u.external_id
                        lstAllUsers.Add(ud)
                    Else
                        lstAllUsers.Add(u)
                    End If
                    lstUsers.Add(u)
                End If
                'Badges
                If bIsSoftwareEvent AndAlso ch.Credentials IsNot Nothing AndAlso ch.Credentials.Count > 0 Then
                    For Each cGuid As Guid In ch.Credentials
                        Try
                            Dim cred As Genetec.Sdk.Entities.Credential = _sdk.GetEntity(cGuid)
                            Dim b As BadgeData = GenetecMapBadge(cred, cfs2, conn, trans, Nothing)
                            If b IsNot Nothing Then
                                lstBadges.Add(b)
                            End If
                        Catch ex As Exception
                            If ex.Message.Contains("sufficient privileges") Then
                                RaiseLoggedEvent("Found credential that Genetec User does not have access to. Skipping Guid- " & cGuid.ToString, Logging.LOG_TYPE.Debug)
                                Continue For
                            Else
                                Throw ex
                            End If
                        End Try
                    Next
                End If
                ' The picture is handled even when GenetecMapUser returned Nothing, because this
                ' step comes before the unmapped-user skip.
                If ch.Picture IsNot Nothing Then
                    Try
                        Dim p As New PictureData
                        p.external_id = GetExternalIDPrefix() + ch.Guid.ToString

                        ' The picture is re-encoded as JPEG. MemoryStream.ToArray still returns
                        ' the bytes after the stream is closed.
                        Using ms = New IO.MemoryStream
                            ch.Picture.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                            ms.Close()
                            p.picture = ms.ToArray
                        End Using

                        lstPictures.Add(p)
                        ' lstPics gets an id-only record for each cardholder with a picture, for
                        ' the picture deletion check at the end.
                        Dim pGUser As New BaseData
                        pGUser.external_id = p.external_id
                        lstPics.Add(pGUser)
                    Catch ex As Exception
                        RaiseLoggedEvent("Error reading picture for cardholder " & ch.Guid.ToString & ": " & GetExceptionText(ex, 25), Logging.LOG_TYPE.Error)
                        ' On a failed read the id is still recorded in lstPics, so the stored
                        ' picture is kept rather than reported as removed by the full-update
                        ' check. Nothing goes into lstPictures.
                        Dim pKeep As New BaseData
                        pKeep.external_id = GetExternalIDPrefix() + ch.Guid.ToString
                        lstPics.Add(pKeep)
                    End Try
                End If

                ' Group memberships need a mapped user, so unmapped cardholders stop here.
                If u Is Nothing Then Continue For
                Dim currentZone As String = ""
                ' These offsets mark where this cardholder's entries begin in the shared lstGUsers
                ' and lstRGUsers lists, so only the records added for this cardholder are read
                ' back below.
                Dim iGUStart As Integer = lstGUsers.Count
                Dim iRGStart As Integer = lstRGUsers.Count
                Dim bUserResult As Boolean = True
                Dim bLocalTrans As Boolean = False
                Try
                    ' Outside software events, each cardholder's lookup and access-rule step runs
                    ' in its own transaction when the caller passed none. That transaction is
                    ' committed, or rolled back on error, then disposed and set to Nothing, so the
                    ' next cardholder starts a fresh one.
                    If bIsSoftwareEvent = False AndAlso trans Is Nothing Then trans = conn.BeginTransaction() : bLocalTrans = True

                    Dim sExternalID As String = GetExternalIDPrefix() + u.external_id.ToString
                    ' Single quotes in the id are doubled before it is placed in the SQL text.
                    Dim sSQLLookup As String = "SELECT external_id FROM groups_users WHERE external_data = '" & sExternalID.Replace("'", "''") & "' AND deleted_at IS NULL"
                    Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSQLLookup, conn, trans, sResult)
                    ' Nothing from GetDataRowsBySQL means the query failed, which is handled
                    ' differently from an empty result.
                    If rows Is Nothing Then
                        bUserResult = False
                        RaiseLoggedEvent("DB Lookup Failed for existing groups_users for user with external_id " & sExternalID, Logging.LOG_TYPE.Error)
                    ElseIf rows.Count = 0 Then
                        RaiseLoggedEvent("No existing groups_users found for user with external_id " & sExternalID, Logging.LOG_TYPE.Debug)
                    Else
                        For Each row As DataRow In rows
                            ' Each stored external_id loses its data-manager prefix and is cut at
                            ' the first underscore; for example, 12_345 gives 12. An id with no
                            ' underscore makes Substring throw, which lands in the catch and marks
                            ' this cardholder as failed.
                            currentZone = RemoveDMPrefix(NullToString(row("external_id"), ""))
                            currentZone = currentZone.Substring(0, currentZone.IndexOf("_"))
                            lstUserExts.Add(currentZone)
                        Next
                    End If

                    ' A failed lookup skips the access-rule step for this cardholder only, and the
                    ' method returns False.
                    If bUserResult = True Then bUserResult = GetCardholdersAccessRules(lstGUsers, lstRGUsers, ch, lstUserExts, sResult, conn, trans)
                    ' One cardholder's failure makes the whole method return False, but the loop
                    ' carries on with the next cardholder.
                    If bUserResult = False Then bResult = False

                    If bIsSoftwareEvent = True Then
                        If bUserResult = True Then
                            If lstGUsers IsNot Nothing AndAlso lstGUsers.Count > iGUStart Then
                                ' The new group-user records become dependencies of the user under
                                ' user_id and are also returned to the caller through
                                ' lstGroupsUsers.
                                For Each gu As GroupUserData In lstGUsers.GetRange(iGUStart, lstGUsers.Count - iGUStart)
                                    u.lstDependencies.Add(New BaseDataDependency("user_id", gu, ""))
                                Next
                                lstGroupsUsers.AddRange(lstGUsers.GetRange(iGUStart, lstGUsers.Count - iGUStart))
                            End If
                            If lstRGUsers IsNot Nothing AndAlso lstRGUsers.Count > iRGStart Then
                                ' Records that GetCardholdersAccessRules put in lstRGUsers are
                                ' stamped as deleted at the current UTC time. They are returned in
                                ' the same lstGroupsUsers list as the additions.
                                For Each rgu As GroupUserData In lstRGUsers.GetRange(iRGStart, lstRGUsers.Count - iRGStart)
                                    rgu.deleted_at = DateTime.UtcNow
                                Next
                                lstGroupsUsers.AddRange(lstRGUsers.GetRange(iRGStart, lstRGUsers.Count - iRGStart))
                            End If
                        End If
                    End If
                    If bLocalTrans Then trans.Commit()
                Catch ex As Exception
                    bResult = False
                    RaiseLoggedEvent("Error reading groups_users for cardholder " & ch.Guid.ToString & ": " & GetExceptionText(ex, 25), Logging.LOG_TYPE.Error)
                    ' Only a transaction opened for this cardholder is rolled back; a caller's
                    ' transaction is left to the caller.
                    If bLocalTrans AndAlso trans IsNot Nothing Then trans.Rollback()
                Finally
                    If bLocalTrans AndAlso trans IsNot Nothing Then trans.Dispose() : trans = Nothing
                End Try

                ' Outside software events, dependencies are attached after the transaction block,
                ' so any entries added for this cardholder are attached even when the step above
                ' failed.
                If bIsSoftwareEvent = False AndAlso lstGUsers.Count > iGUStart Then
                    For Each gu As GroupUserData In lstGUsers.GetRange(iGUStart, lstGUsers.Count - iGUStart)
                        u.lstDependencies.Add(New BaseDataDependency("user_id", gu, ""))
                    Next
                End If
                ' lstUserExts is shared across cardholders, so it is emptied here to keep one
                ' cardholder's zones out of the next access-rule call.
                lstUserExts.Clear()

                If iCount Mod 100 = 0 Then RaiseLoggedEvent("Retrieving Genetec Cardholder " & iCount & "/" & lstGuids.Count, Logging.LOG_TYPE.Debug)
                ' Every 1000 counted cardholders, non-software runs raise the users and pictures
                ' gathered so far and clear both lists to bound memory. iCount 0 is excluded so
                ' the first user is not sent alone. The caller's lstPictures is cleared too, so
                ' afterwards it holds only the last batch.
                If bIsSoftwareEvent = False AndAlso iCount Mod 1000 = 0 And iCount <> 0 Then
                    If lstUsers.Count > 0 Then RaiseUsersUpdated(lstUsers, Nothing) : lstUsers.Clear()
                    If lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures) : lstPictures.Clear()
                    If bIsSoftwareEvent AndAlso lstGUsers.Count > 0 Then RaiseGroupsUsersUpdated(lstGUsers) : lstGUsers.Clear()
                    If bIsSoftwareEvent AndAlso lstRGUsers.Count > 0 Then RaiseGroupsUsersRemoved(lstRGUsers) : lstRGUsers.Clear()
                End If

                iCount += 1
            Next

            RaiseLoggedEvent("Retrieving Genetec Cardholder " & iCount & "/" & lstGuids.Count, Logging.LOG_TYPE.Debug)
            ' The rest of each batch is raised here. Group-user additions and removals are raised
            ' only here, in one call each.
            If bIsSoftwareEvent = False AndAlso lstUsers.Count > 0 Then RaiseUsersUpdated(lstUsers, Nothing)
            If bIsSoftwareEvent = False AndAlso lstPictures.Count > 0 Then RaisePicturesUpdated(lstPictures)
            If bIsSoftwareEvent = False AndAlso lstGUsers.Count > 0 Then RaiseGroupsUsersUpdated(lstGUsers)
            If bIsSoftwareEvent = False AndAlso lstRGUsers.Count > 0 Then RaiseGroupsUsersRemoved(lstRGUsers)
            ' The deletion checks use the id stubs gathered over the whole loop, which batching
            ' never clears: lstAllUsers for users and lstPics for pictures.
            If bIsFullUpdate = True Then
                Dim deletedRecords As List(Of BaseData) = GetDeletedRecords("users", lstAllUsers, True, Nothing)
                If deletedRecords IsNot Nothing AndAlso deletedRecords.Count > 0 Then RaiseUsersRemoved(deletedRecords)
                Dim deletedPictures As List(Of BaseData) = GetDeletedRecords("pictures", lstPics, True, Nothing)
                If deletedPictures IsNot Nothing AndAlso deletedPictures.Count > 0 Then RaisePicturesRemoved(deletedPictures)
            End If
            If bCreatedLocalTransaction Then
                trans.Commit()
            End If
        Catch ex As Exception
            If bCreatedLocalTransaction AndAlso trans IsNot Nothing Then trans.Rollback()

            bResult = False
            sResult = GetExceptionText(ex, 25)
            RaiseLoggedEvent("Error in Update Users: " + sResult, Logging.LOG_TYPE.Error)
        Finally
            If bCreatedLocalTransaction Then
                If trans IsNot Nothing Then trans.Dispose() : trans = Nothing
                If conn IsNot Nothing Then
                    If conn.State <> ConnectionState.Closed Then conn.Close()
                    conn.Dispose()
                    conn = Nothing
                End If
            End If
        End Try
        RaiseLoggedEvent("End Update Users:  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)
        Return bResult
    End Function

    ''' <summary>
    ''' Fetches each Guid through the SDK and maps it with the first delegate that is set, in the
    ''' order related-data, dual, join-table, hashtable lookup, loop-list; if none is set,
    ''' mapDataFunction is used. The records are passed to updatedFunction. A caller-supplied
    ''' lstData switches off batching, so all records accumulate in it. With bFullUpdate, ids of
    ''' every mapped record are checked against sXPETableName to find deletions. Returns False only
    ''' when an exception reaches the outer catch.
    ''' </summary>
    Private Function UpdateGenericGenetecTableFromListOfEntityGuids(tEntityType As Genetec.Sdk.EntityType, lstGUIDs As List(Of Guid), sXPETableName As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, mapDualDataFunction As BaseDataLookupTableTwoResultsDelegateMapData, mapJoinTableFromSingleRecord As BaseDataJoinTableDelegateMapDataList, mapWithHTLookup As BaseDataHTLookupTableDelegateMapData, mapWithLoopList As BaseDataLoopDelegateMapData, htLookup As Hashtable, updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted, Optional bFullUpdate As Boolean = True, Optional bSoftwareEvent As Boolean = False, Optional ByRef lstData As List(Of BaseData) = Nothing, Optional conn As System.Data.Common.DbConnection = Nothing, Optional trans As System.Data.Common.DbTransaction = Nothing) As Boolean
        Dim bResult As Boolean = True        'Assume Success
        Dim bCreatedLocalTransaction As Boolean = False
        RaiseLoggedEvent("Start Internal Update " & sXPETableName & ":  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)
        Try
            Dim bFirstRun As Boolean = True
            ' bFirstRun records whether this method created the list; only a list created here is
            ' flushed in batches.
            If lstData Is Nothing Then
                lstData = New List(Of BaseData)
            Else
                bFirstRun = False
            End If

            ' lstAllUsers holds an id-only stub for every record mapped here, whatever the entity
            ' type, for the deletion check at the end.
            Dim lstAllUsers As New List(Of BaseData)
            Dim cfs2 As Genetec.Sdk.Entities.CustomFields.ICustomFieldService = Nothing
            ' The custom field service is fetched only when the loop-list mapper is used, because
            ' it is the only delegate that takes it.
            If mapWithLoopList IsNot Nothing Then
                Dim sys_conf As Genetec.Sdk.Entities.SystemConfiguration = _sdk.GetEntity(Genetec.Sdk.Entities.SystemConfiguration.SystemConfigurationGuid)
                cfs2 = CType(sys_conf, Genetec.Sdk.Entities.SystemConfiguration).CustomFieldService
            End If

            ' A connection and transaction are opened here only when the caller gave none and one
            ' of the three delegates that take a connection is set. bCreatedLocalTransaction then
            ' makes this method commit, roll back and dispose them. The loop-list mapper also
            ' receives conn and trans but is not one of the three, so it gets whatever the caller
            ' passed.
            If conn Is Nothing And (mapRelatedDataFunction IsNot Nothing Or mapDualDataFunction IsNot Nothing Or mapJoinTableFromSingleRecord IsNot Nothing) Then
                bCreatedLocalTransaction = True
                Dim sResult As String = ""
                conn = g_dbConn.CreateDbConnection(sResult)
                conn.Open()
                trans = conn.BeginTransaction()
            End If

            Dim iCount As Integer = 0
            For Each eGuid As Guid In lstGUIDs
                Dim bd As BaseData = Nothing
                Dim entRecord As Object
                Try
                    entRecord = _sdk.GetEntity(eGuid)
                Catch ex As Exception
                    ' Only privilege errors are skipped; other SDK errors end the run through the
                    ' outer catch. Skipped Guids are not counted in iCount.
                    If ex.Message.Contains("sufficient privileges") Then
                        RaiseLoggedEvent("Found " + tEntityType.ToString + " that Genetec User does not have access to. Skipping Guid- " & eGuid.ToString, Logging.LOG_TYPE.Debug)
                        Continue For
                    Else
                        Throw ex
                    End If
                End Try

                If mapRelatedDataFunction IsNot Nothing Then
                    bd = mapRelatedDataFunction.Invoke(entRecord, conn, trans)
                ElseIf mapDualDataFunction IsNot Nothing Then
                    Dim bGroup As BaseData = Nothing
                    ' The dual mapper returns a main record in bd and a group record in bGroup.
                    ' bGroup is collected here and bd by the shared step below.
                    mapDualDataFunction.Invoke(entRecord, conn, trans, bd, bGroup)

                    If bGroup IsNot Nothing Then
                        lstData.Add(bGroup)
                        Dim gu As New BaseData
                        gu.external_id = bGroup.external_id
                        lstAllUsers.Add(gu)

                    End If
                ElseIf mapJoinTableFromSingleRecord IsNot Nothing Then
                    ' The join-table mapper yields a list, so bd stays Nothing, and each item is
                    ' added and tracked here.
                    Dim lstT As List(Of BaseData) = mapJoinTableFromSingleRecord.Invoke(entRecord, conn, trans)
                    If lstT IsNot Nothing AndAlso lstT.Count > 0 Then
                        lstData.AddRange(lstT)
                        For Each bdT As BaseData In lstT
                            Dim gu As New BaseData
                            gu.external_id = bdT.external_id
                            lstAllUsers.Add(gu)
                        Next
                    End If
                ElseIf mapWithHTLookup IsNot Nothing Then
                    bd = mapWithHTLookup.Invoke(entRecord, htLookup)
                ElseIf mapWithLoopList IsNot Nothing Then
                    bd = mapWithLoopList.Invoke(entRecord, cfs2, conn, trans, lstData)
                Else
                    bd = mapDataFunction.Invoke(entRecord)
                End If

                If bd IsNot Nothing Then
                    lstData.Add(bd)
                    Dim gu As New BaseData
                    gu.external_id = bd.external_id
                    lstAllUsers.Add(gu)
                End If

                If iCount Mod 100 = 0 Then RaiseLoggedEvent("Retrieving Genetec " + tEntityType.ToString + " " & iCount & "/" & lstGUIDs.Count, Logging.LOG_TYPE.Debug)

                ' Flushing happens at iCount 10000, 20000 and so on, after that Guid's record has
                ' been added. With 25000 Guids that each map to one record, the flushes carry
                ' 10001 and 10000 records, and the final call after the loop carries the remaining
                ' 4999. lstAllUsers is not cleared, so the deletion check still sees every id.
                If bFirstRun AndAlso iCount > 0 AndAlso iCount Mod 10000 = 0 AndAlso updatedFunction IsNot Nothing Then
                    If lstData.Count > 0 Then
                        updatedFunction.Invoke(lstData)
                    End If
                    lstData.Clear()
                End If
                iCount += 1
            Next
            RaiseLoggedEvent("Retrieving Genetec " + tEntityType.ToString + " " & iCount & "/" & lstGUIDs.Count, Logging.LOG_TYPE.Debug)

            If updatedFunction IsNot Nothing Then
                ' On an incremental run with MSMQ enabled, the records are not passed on here.
                ' They stay in lstData, which the caller receives by reference.
                If bFullUpdate = True OrElse (m_bEnableMSMQ = False AndAlso bFullUpdate = False) Then
                    If lstData.Count > 0 Then updatedFunction.Invoke(lstData)
                End If
            End If

            ' Deletions are computed only on a full update.
            If deletedFunction IsNot Nothing And bFullUpdate = True Then
                Dim deletedRecords As List(Of BaseData) = GetDeletedRecords(sXPETableName, lstAllUsers, True, Nothing)
                If deletedRecords.Count > 0 Then deletedFunction.Invoke(deletedRecords)
            End If
            ' A connection supplied by the caller is neither committed nor closed here; its owner
            ' does that.
            If bCreatedLocalTransaction Then trans.Commit()
        Catch ex As Exception
            If bCreatedLocalTransaction Then trans.Rollback()
            bResult = False
            RaiseLoggedEvent("Error : " & GetExceptionText(ex, 25), Logging.LOG_TYPE.Error)
        Finally
            If trans IsNot Nothing And bCreatedLocalTransaction Then
                trans.Dispose() : trans = Nothing
            End If
            If conn IsNot Nothing And bCreatedLocalTransaction Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose() : conn = Nothing
            End If
        End Try
        RaiseLoggedEvent("End Internal Update " & sXPETableName & ":  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)

        Return bResult
    End Function

    ''' <summary>
    ''' Lists every entity of tEntityType with an entity configuration report and runs the list
    ''' method above over all of them as a full, non-software update. When a database-backed mapper
    ''' is set, the connection and transaction are opened here and passed down. The inner method
    ''' then uses them, and this method owns commit, rollback and disposal.
    ''' </summary>
    Private Function UpdateGenericGenetecTable(tEntityType As Genetec.Sdk.EntityType, sXPETableName As String, mapDataFunction As BaseDataDelegateMapData, mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, mapDualDataFunction As BaseDataLookupTableTwoResultsDelegateMapData, mapJoinTableFromSingleRecord As BaseDataJoinTableDelegateMapDataList, mapWithHTLookup As BaseDataHTLookupTableDelegateMapData, mapWithLoop As BaseDataLoopDelegateMapData, htLookup As Hashtable, updatedFunction As DelegateRecordsUpdated, deletedFunction As DelegateRecordDeleted) As Boolean
        Dim bResult As Boolean = True        'Assume Success
        Dim conn As System.Data.Common.DbConnection = Nothing
        Dim oTrans As System.Data.Common.DbTransaction = Nothing
        RaiseLoggedEvent("Start Update " & sXPETableName & ":  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)
        Try
            Dim qry = CType(_sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.EntityConfiguration), Queries.EntityConfigurationQuery)
            qry.EntityTypeFilter.Add(tEntityType)
            ' Whether related data is downloaded with the query follows the m_bDownloadRelatedData
            ' setting.
            qry.DownloadAllRelatedData = m_bDownloadRelatedData
            Dim result As QueryCompletedEventArgs = qry.Query()
            ' If the query fails or returns Nothing, no records change and False is returned.
            If (result IsNot Nothing AndAlso result.Success) Then
                Dim sResult As String = ""
                If mapRelatedDataFunction IsNot Nothing Or mapDualDataFunction IsNot Nothing Or mapJoinTableFromSingleRecord IsNot Nothing Then conn = g_dbConn.CreateDbConnection(sResult) : conn.Open() : oTrans = conn.BeginTransaction()
                Dim lstGuids As New List(Of Guid)
                ' The first column of each result row is taken as the entity Guid, converted
                ' implicitly under Option Strict Off.
                For Each cardrow As DataRow In result.Data.Rows
                    lstGuids.Add(cardrow(0))
                Next
                ' Passing Nothing for lstData makes the inner method create its own list and flush
                ' it in batches of 10000.
                bResult = UpdateGenericGenetecTableFromListOfEntityGuids(tEntityType, lstGuids, sXPETableName, mapDataFunction, mapRelatedDataFunction, mapDualDataFunction, mapJoinTableFromSingleRecord, mapWithHTLookup, mapWithLoop, htLookup, updatedFunction, deletedFunction, True, False, Nothing, conn, oTrans)
            Else
                bResult = False
                RaiseLoggedEvent("Entity configuration query failed for " & sXPETableName, Logging.LOG_TYPE.Error)
            End If
            ' The inner method catches its own errors and returns False instead of throwing, so
            ' this commit runs whatever it returned. Only exceptions raised in this method reach
            ' the rollback.
            If oTrans IsNot Nothing Then oTrans.Commit()
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            bResult = False
            RaiseLoggedEvent("Error : " & GetExceptionText(ex, 25), Logging.LOG_TYPE.Error)
        Finally
            If oTrans IsNot Nothing Then oTrans.Dispose() : oTrans = Nothing
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Open Then conn.Close()
                conn.Dispose() : conn = Nothing
            End If
        End Try
        RaiseLoggedEvent("End Update " & sXPETableName & ":  " & Now().ToLongTimeString, Logging.LOG_TYPE.Debug)
        Return bResult
    End Function
End Class
