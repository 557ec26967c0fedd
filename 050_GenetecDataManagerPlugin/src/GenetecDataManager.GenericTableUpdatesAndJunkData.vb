' Reads every entity of one Genetec entity type page by page through the SDK's entity
' configuration report and maps each entity to BaseData with the one mapper the caller supplies.
' Mapped records, cardholder pictures and group memberships go to the update callback and events
' in batches. Keys of everything seen are kept across all pages. Once paging ends, they go to
' GetDeletedRecords for the table, pictures and group-user links, and what it returns goes to the
' delete callback and removal events. A separate routine creates test cardholders with badges in
' batched SDK transactions.
Imports System.Data.Common
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Genetec.Sdk
Imports Genetec.Sdk.Credentials
Imports Genetec.Sdk.Entities
Imports Genetec.Sdk.Entities.CustomFields
Imports Genetec.Sdk.Enums
Imports Genetec.Sdk.Queries
Imports RestSharp
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntry

Partial Public Class GenetecDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Mapper shapes accepted by UpdateGenericTableAsync. The caller passes one, and for
    ''' non-cardholder types the first non-null one in that method's fixed check order decides how
    ''' each entity is mapped.
    ''' </summary>
    Public Delegate Function BaseDataDelegateMapData(dr As Object) As BaseData
    Public Delegate Function BaseDataHTLookupTableDelegateMapData(dr As Object, ByVal ht As Hashtable) As BaseData
    Public Delegate Function BaseDataDelegateCustomFieldMapData(dr As Object, ByVal cf As ICustomFieldService) As BaseData
    Public Delegate Function BaseDataLookupTableDelegateMapData(dr As Object, ByVal conn As DbConnection, ByVal trans As DbTransaction) As BaseData
    ''' <summary>
    ''' The two ByRef outputs let one entity yield two records: d1 takes the common path as the main
    ''' record, and d2 is queued directly by the caller.
    ''' </summary>
    Public Delegate Sub BaseDataLookupTableTwoResultsDelegateMapData(dr As Object, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef d1 As BaseData, ByRef d2 As BaseData)
    Public Delegate Function BaseDataJoinTableDelegateMapDataList(dr As Object, ByVal conn As DbConnection, ByVal trans As DbTransaction) As List(Of BaseData)
    Public Delegate Function BaseDataLoopDelegateMapData(dr As Object, ByVal cf As ICustomFieldService, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef loopList As List(Of BaseData)) As BaseData
    Public Delegate Sub DelegateRecordsUpdated(ByVal lst As List(Of BaseData))
    Public Delegate Sub DelegateRecordDeleted(ByVal lst As List(Of BaseData))

    ''' <summary>
    ''' Inside this class an unqualified DayOfWeek refers to this enum rather than System.DayOfWeek.
    ''' Its values 0 to 6 match that type's numbering.
    ''' </summary>
    Private Enum DayOfWeek
        Sunday = 0
        Monday = 1
        Tuesday = 2
        Wednesday = 3
        Thursday = 4
        Friday = 5
        Saturday = 6
    End Enum

    ''' <summary>
    ''' Returns True only when a short final page was reached with no exception. Any exception is
    ''' logged and gives False. updatedFunction is invoked whenever records are pending and
    ''' deletedFunction whenever deletions are returned, so callers pass both.
    ''' </summary>
    Private Async Function UpdateGenericTableAsync(ByVal tEntityType As EntityType, ByVal sXPETableName As String, Optional ByVal mapDataFunction As BaseDataDelegateMapData = Nothing, Optional ByVal mapDataFunctionWithCustomField As BaseDataDelegateCustomFieldMapData = Nothing, Optional ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData = Nothing, Optional ByVal mapDualDataFunction As BaseDataLookupTableTwoResultsDelegateMapData = Nothing, Optional ByVal mapJoinTableFromSingleRecord As BaseDataJoinTableDelegateMapDataList = Nothing, Optional ByVal mapWithHTLookup As BaseDataHTLookupTableDelegateMapData = Nothing, Optional ByVal htLookup As Hashtable = Nothing, Optional ByVal updatedFunction As DelegateRecordsUpdated = Nothing, Optional ByVal deletedFunction As DelegateRecordDeleted = Nothing) As Task(Of Boolean)
        Dim bUpdatedSuccesssfully As Boolean = False
        Dim qryEntityConfig As EntityConfigurationQuery
        Dim bAllPagesRead As Boolean = False
        Dim lstGenericRecords As New List(Of BaseData)
        ' Holds a key for every mapped record across all pages and is never cleared during paging,
        ' so the deletion check after the loop sees the whole set.
        Dim lstValidFrom As New List(Of BaseData)
        Dim lstPictures As New List(Of BaseData)
        Dim lstGroupsUsers As New List(Of BaseData)
        ' Kept apart from lstGroupsUsers because that list is cleared after each batch, while
        ' these keys must survive until the final removal check.
        Dim lstGroupsUsersKeys As New List(Of BaseData)
        ' Keys of every picture seen, checked against the pictures table after paging.
        Dim lstValidUntil As New List(Of BaseData)
        Dim lstAccessRuleGuids As New List(Of Guid)
        Dim customFieldService As ICustomFieldService = Nothing
        Dim _conn As DbConnection = Nothing
        Dim _trans As DbTransaction = Nothing
        Dim iLoopCount As Integer = 0
        ' Set when any picture or access-rule read fails. The picture and group-user key lists
        ' would then be incomplete, so their removal checks are skipped rather than reporting rows
        ' that still exist as gone.
        Dim bChildReadFailed As Boolean = False
        Try
            RaiseLoggedEvent("Start Update " & sXPETableName & ":  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
            ' Cardholders are always mapped by GenetecMapUser, which takes the custom field
            ' service, even when no custom-field mapper is passed.
            If tEntityType = EntityType.Cardholder OrElse mapDataFunctionWithCustomField IsNot Nothing Then
                Dim sys As SystemConfiguration = _sdk.GetEntity(SystemConfiguration.SystemConfigurationGuid)
                customFieldService = sys.CustomFieldService
            End If
            qryEntityConfig = _sdk.ReportManager.CreateReportQuery(Genetec.Sdk.ReportType.EntityConfiguration)
            qryEntityConfig.EntityTypeFilter.Add(tEntityType)
            If tEntityType = EntityType.Cardholder Then
                'For test issuances
                qryEntityConfig.EntityTypeFilter.Add(CType(22, EntityType))
            End If
            qryEntityConfig.DownloadAllRelatedData = True
            qryEntityConfig.Page = 1
            qryEntityConfig.PageSize = m_iPageSize
            ' A connection is opened only for mappers that take one and stays open across all
            ' pages. Its lookups run without a transaction: the batches below are written on the
            ' program's own connections meanwhile, which an open transaction here would lock out.
            If mapRelatedDataFunction IsNot Nothing OrElse mapDualDataFunction IsNot Nothing OrElse mapJoinTableFromSingleRecord IsNot Nothing Then
                _conn = g_dbConn.CreateDbConnection("")
                _conn.Open()
            End If
            Do Until bAllPagesRead
                ' Wraps the SDK's Begin/EndQuery pair in a Task so the page fetch is awaited
                ' instead of blocking.
                Dim cqea As QueryCompletedEventArgs = Await Task.Factory.FromAsync(Of QueryCompletedEventArgs)(qryEntityConfig.BeginQuery(Nothing, Nothing), AddressOf qryEntityConfig.EndQuery, TaskCreationOptions.None)
                If cqea.Success Then
                    ' A full page means more may follow. With a page size of 500, 500 rows
                    ' requests page 2, while 120 rows ends the loop. If the total is an exact
                    ' multiple of the page size, one extra query returns 0 rows and ends it.
                    If cqea.Data.Rows.Count >= m_iPageSize Then
                        qryEntityConfig.Page += 1
                    Else
                        bUpdatedSuccesssfully = True
                        bAllPagesRead = True
                    End If
                    RaiseLoggedEvent("Downloading Next " & If(bAllPagesRead, cqea.Data.Rows.Count, m_iPageSize) & " Genetec " & tEntityType.ToString & " records.", Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION)

                    For Each dr As DataRow In cqea.Data.Rows


                        Dim entity As Entity = Nothing
                        Try
                            ' Column 0 of each report row holds the entity Guid used to load the
                            ' full entity.
                            entity = _sdk.GetEntity(CType(dr.Item(0), Guid))
                        Catch ee As Exception
                            ' Privilege failures are recognised by message text and only skip that
                            ' row. Any other error ends the whole update through the outer Catch.
                            If ee.Message.Contains("sufficient privileges") Then
                                RaiseLoggedEvent("Found " & tEntityType.ToString & " that Genetec User does not have access to. Skipping Guid- " & dr.Item(0).ToString, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                                Continue For
                            Else
                                Throw ee
                            End If
                        End Try


                        Dim basedata As BaseData = Nothing
                        ' For cardholders this branch is taken even if a mapper delegate was
                        ' passed.
                        If tEntityType = EntityType.Cardholder Then
                            Dim ch As Cardholder = entity
                            basedata = GenetecMapUser(ch, customFieldService)
                            If ch IsNot Nothing Then
                                ' Any failure while reading the picture or access rules is
                                ' logged and not rethrown, so the cardholder record is still passed on, possibly
                                ' without its picture or memberships.
                                Try
                                    If ch.Picture IsNot Nothing Then
                                        ' The picture key is the prefix plus the cardholder Guid,
                                        ' and the same key goes into lstValidUntil for the removal
                                        ' check.
                                        Dim pd As New PictureData With {.external_id = GetExternalIDPrefix() & dr.Item(0).ToString}
                                        Using ms As New MemoryStream()
                                            ' The bitmap is stored as JPEG bytes.
                                            ' MemoryStream.ToArray still returns the buffer after
                                            ' Close.
                                            ch.Picture.Save(ms, ImageFormat.Jpeg)
                                            ms.Close()
                                            pd.picture = ms.ToArray()
                                        End Using
                                        lstPictures.Add(pd)
                                        Dim pd2 As New BaseData With {.external_id = pd.external_id}
                                        lstValidUntil.Add(pd2)
                                    End If


                                    If ch.AccessRules IsNot Nothing AndAlso ch.AccessRules.Count > 0 Then
                                        For Each gr As Guid In ch.AccessRules
                                            ' The key joins rule Guid and cardholder Guid with an
                                            ' underscore, so each rule/cardholder pair gets its
                                            ' own row key.
                                            Dim gu As New GroupUserData With {.external_id = GetExternalIDPrefix() & gr.ToString & "_" & ch.Guid.ToString}
                                            ' The group's database id is resolved from the groups
                                            ' table by its external_id, built with the same prefix
                                            ' the group records use.
                                            gu.group_id = g_dbConn.GetIDFromField(GetExternalIDPrefix() & gr.ToString, "groups", "external_id", -1, False, _conn, _trans)
                                            basedata.lstDependencies.Add(New BaseDataDependency("user_id", gu))
                                            lstGroupsUsers.Add(gu)
                                            lstGroupsUsersKeys.Add(New GroupUserData With {.external_id = GetExternalIDPrefix() & gr.ToString & "_" & ch.Guid.ToString})
                                        Next
                                    End If

                                Catch ex As Exception
                                    bChildReadFailed = True
                                    RaiseLoggedEvent("Error reading picture or access rules for cardholder " & ch.Guid.ToString & ": " & GetExceptionText(ex), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
                                End Try
                            End If
                        ElseIf mapDataFunctionWithCustomField IsNot Nothing Then
                            basedata = mapDataFunctionWithCustomField.Invoke(entity, customFieldService)
                        ElseIf mapRelatedDataFunction IsNot Nothing Then
                            basedata = mapRelatedDataFunction.Invoke(entity, _conn, _trans)
                        ElseIf mapDualDataFunction IsNot Nothing Then
                            Dim d2 As BaseData = Nothing
                            mapDualDataFunction.Invoke(entity, _conn, _trans, basedata, d2)
                            ' Only d2 is queued here; basedata, set through ByRef, is queued by
                            ' the common step below.
                            If d2 IsNot Nothing Then
                                lstGenericRecords.Add(d2)
                                lstValidFrom.Add(New BaseData With {.external_id = d2.external_id})
                            End If
                        ElseIf mapJoinTableFromSingleRecord IsNot Nothing Then
                            Dim lst As List(Of BaseData) = mapJoinTableFromSingleRecord.Invoke(entity, _conn, _trans)
                            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                                lstGenericRecords.AddRange(lst)
                                For Each c As BaseData In lst
                                    lstValidFrom.Add(New BaseData With {.external_id = c.external_id})
                                Next
                            End If
                            ' A join-table entity counts once toward the batch counter however
                            ' many rows it produced, and basedata stays Nothing, so the common
                            ' step adds nothing.
                            iLoopCount += 1
                        ElseIf mapWithHTLookup IsNot Nothing Then
                            basedata = mapWithHTLookup.Invoke(entity, htLookup)
                        Else
                            basedata = mapDataFunction.Invoke(entity)
                        End If


                        If basedata IsNot Nothing Then
                            iLoopCount += 1
                            lstGenericRecords.Add(basedata)
                            lstValidFrom.Add(New BaseData With {.external_id = basedata.external_id})
                        End If

                        ' iLoopCount does not advance for skipped or unmapped entities, so the
                        ' same count can be logged more than once.
                        If iLoopCount Mod 100 = 0 Then RaiseLoggedEvent("Total Genetec " & tEntityType.ToString & " Retrieved: " & iLoopCount, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)

                        ' Flushes every 1000 counted entities within a page to bound list sizes.
                        ' Whatever remains is flushed at the end of the page below.
                        If iLoopCount Mod 1000 = 0 And iLoopCount <> 0 Then
                            If lstGenericRecords.Count > 0 Then
                                updatedFunction.Invoke(lstGenericRecords)
                                lstGenericRecords.Clear()
                            End If

                            If lstPictures.Count > 0 Then
                                RaisePicturesUpdated(lstPictures)
                                lstPictures.Clear()
                            End If

                            If lstGroupsUsers.Count > 0 Then
                                RaiseGroupsUsersUpdated(lstGroupsUsers)
                                lstGroupsUsers.Clear()
                            End If
                        End If

                    Next
                    ' End-of-page flush, so every page is written before the next query.
                    If lstGenericRecords.Count > 0 Then
                        updatedFunction.Invoke(lstGenericRecords)
                        lstGenericRecords.Clear()
                    End If

                    If lstPictures.Count > 0 Then
                        RaisePicturesUpdated(lstPictures)
                        lstPictures.Clear()
                    End If

                    If lstGroupsUsers.Count > 0 Then
                        RaiseGroupsUsersUpdated(lstGroupsUsers)
                        lstGroupsUsers.Clear()
                    End If

                Else
                    ' A failed page throws, which skips all deletion checks after the loop and
                    ' returns False.
                    Throw New Exception("Genetec " & tEntityType.ToString & " query failed on page " & qryEntityConfig.Page)
                End If
            Loop


            ' Deletions are looked for only after every page was read without error, so a partial
            ' run never reports records as deleted.
            If lstValidFrom.Count > 0 Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords(sXPETableName, lstValidFrom, True)
                If lstDeleted.Count > 0 Then deletedFunction.Invoke(lstDeleted)
                lstValidFrom.Clear()
            End If

            ' Pictures are checked against their table by key, and any picture not seen in this
            ' run is passed to RaisePicturesRemoved.
            If lstValidUntil.Count > 0 AndAlso Not bChildReadFailed Then
                'Images don't have soft deletes, I just need to remove the ones that are no longer needed.
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("pictures", lstValidUntil, True)
                If lstDeleted.Count > 0 Then RaisePicturesRemoved(lstDeleted)
                lstValidUntil.Clear()
            End If


            ' Group-user links not seen in this run are reported as removed, unless a child read
            ' failed.
            If lstGroupsUsersKeys.Count > 0 AndAlso Not bChildReadFailed Then
                Dim lstDeleted As List(Of BaseData) = GetDeletedRecords("groups_users", lstGroupsUsersKeys, True)
                If lstDeleted.Count > 0 Then RaiseGroupsUsersRemoved(lstDeleted)
                lstGroupsUsersKeys.Clear()
            End If

            If _trans IsNot Nothing Then _trans.Commit()
        Catch ex As Exception
            If _trans IsNot Nothing Then _trans.Rollback()
            bUpdatedSuccesssfully = False
            RaiseLoggedEvent("Error : " & GetExceptionText(ex), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR)
        Finally
            ' Runs on success and failure alike, so the lookup connection opened for relational
            ' mappers is always closed and disposed.
            If _trans IsNot Nothing Then _trans.Dispose() : _trans = Nothing
            If _conn IsNot Nothing Then
                If _conn.State = ConnectionState.Open Then _conn.Close()
                _conn.Dispose()
                _conn = Nothing
            End If
        End Try
        RaiseLoggedEvent("End Update " & sXPETableName & ":  " & Now.ToLongTimeString, Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
        Return bUpdatedSuccesssfully
    End Function

    ''' <param name="count">Number of junk cardholders to add</param>
    Public Async Sub GenerateJunkData(ByVal count As Integer)
    End Sub

    ''' <summary>
    ''' Creates cardholders in full batches of 50. The count is divided with floating-point division
    ''' and converted with banker's rounding. For 120, 2.4 + 1 becomes 3 batches, or 150
    ''' cardholders. For 125, 3.5 rounds to 4, or 200. Returns False only if something outside the
    ''' batch loop throws.
    ''' </summary>
    Private Async Function GenerateJunkCardholders(count As Integer) As Task(Of Boolean)
        Dim success = True
        Dim loopCount = 50
        Dim midLoopCount = 0
        Dim loops As Integer = (count / loopCount) + 1
        Dim rnd = New Random()
        Dim errors = 0
        Dim madePictures As Boolean = False
        Dim facePath As String = "C:\\Github\\XPressEntry-Desktop\\XPressEntryForms\\Resources\\blank_face.gif"
        Dim bmpFace As Bitmap = Nothing
        ' A picture is attached only when the image file exists at that path.
        If File.Exists(facePath) Then
            madePictures = True
            bmpFace = New Bitmap(facePath)
        End If

        Try
            ' Stops after all batches or after 30 failed batches. A failed batch does not advance
            ' midLoopCount, so it is retried with the same names.
            While midLoopCount < loops And errors < 30
                Try
                    ' All 50 creations of a batch run in one SDK transaction, so an exception from
                    ' any of them counts as one batch error.
                    Await _sdk.TransactionManager.ExecuteTransactionAsync(
Sub()
    For i As Integer = 1 To loopCount
        Dim max = Integer.MaxValue
        ' Random.Next excludes its upper bound, so the card number ranges from 1000 to
        ' Integer.MaxValue minus 1.
        Dim wiegand = rnd.Next(1000, max)
        ' Numbers stay unique across batches. For example, batch index 2 with i = 1 gives 1 + 50 ×
        ' 2 = 101.
        Dim uniqueCount As Integer = i + (loopCount * midLoopCount)
        Dim ch = CType(_sdk.CreateEntity("Cardholder 2 " & uniqueCount, EntityType.Cardholder), Cardholder)
        Dim badge = CType(_sdk.CreateEntity("Badge 2 " & uniqueCount, EntityType.Credential), Credential)

        ch.FirstName = "Cardholder 2"
        ch.LastName = "Last 2" & uniqueCount
        badge.Format = New WiegandCsn32CredentialFormat(wiegand)
        ch.Credentials.Add(badge)
        ' The same Bitmap instance is assigned to every cardholder, so it is disposed only once,
        ' after all batches.
        If madePictures AndAlso bmpFace IsNot Nothing Then
            ch.Picture = bmpFace
        End If
    Next
End Sub)

                    RaiseLoggedEvent("Junk data batch " & midLoopCount & " of " & loops & " created", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                    midLoopCount += 1
                Catch eee As Exception
                    errors += 1
                    RaiseLoggedEvent("Junk data batch error #" & errors & " of 30", Ralvaria.Utilities.Logging.LOG_TYPE.DEBUG)
                End Try
            End While
        Catch ex As Exception
            success = False
        Finally
            ' Disposes the shared face bitmap after every batch has finished or failed.
            If bmpFace IsNot Nothing Then bmpFace.Dispose()
        End Try

        Return success
    End Function
End Class
