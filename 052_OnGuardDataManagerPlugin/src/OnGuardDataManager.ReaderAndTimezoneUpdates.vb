' Keeps local data in step with OnGuard segments, readers, timezones, timezone intervals and
' cardholder pictures, reading from either the OpenAccess interface or WMI depending on
' m_bUseOpenAccess. Segments are read straight from the live source and upserted into a local
' LNL_Segment table. Readers, timezones and intervals are read from temp tables on connTempTables,
' mapped to data objects, checked against local records for deletions, and announced through the
' Raise...Updated and Raise...Removed events. Picture checking fetches OnGuard LASTCHANGED stamps
' in batches into a hashtable and compares them with the PICTURES table to pick the users whose
' pictures need refreshing. All paths share g_dbConn and the paging and batch-size fields.
Imports System.Data.Common
Imports DataManagerBase.ModuleConstants
Imports System.Management
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports System.Net.WebRequestMethods
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports OnGuardDataManagerPlugin.modOnGuardHelper
Imports OnGuardDataManagerPlugin.modWinPACS
Imports System.Web
Imports DataManagerBase.cBaseDataManager
Imports OnGuardDataManagerPlugin.modOpenAccess
Imports Ralvaria.Forms

Partial Public Class OnGuardDataManager
    Inherits DataManagerBase.cBaseDataManager

    ''' <summary>
    ''' Appears that this is only going to be used for OnGuard
    ''' </summary>
    Public Function GetAndUpdateSegmentsList(ByRef lstSegments As List(Of ItemWithID),
                                             conn As DbConnection,
                                             ByRef sErr As String) As Boolean
        ' The list is replaced on entry, so on return it holds only the segments read during this
        ' call.
        lstSegments = New List(Of ItemWithID)()
        Dim alItems As New List(Of BaseData)

        Dim bRet As Boolean
        Dim aaData As Object = Nothing


        Dim lst_str As New List(Of String)
        Dim lst_obj As New List(Of Object)
        Dim i As Integer = 0
        ' Records whether this call opened the connection itself, so that Finally disposes only a
        ' connection this method owns and never one the caller passed in.
        Dim bOpenedConn As Boolean = False

        Try
            If conn Is Nothing Then
                conn = g_dbConn.CreateDbConnection("")

                conn.Open()
                bOpenedConn = True
            End If

            ' The version and create statement are placed in the shared hashtables before
            ' CreateTableIfNecessary, which reads both back for LNL_Segment.
            g_htOnGuardTableVersions.Item("LNL_Segment") = 1

            g_htOnGuardTableCreateStatements.Item("LNL_Segment") = "(INTERNAL_ID INTEGER PRIMARY KEY, ID VARCHAR(255), NAME TEXT)"

            If Not g_dbConn.CreateTableIfNecessary("LNL_Segment", g_htOnGuardTableCreateStatements.Item("LNL_Segment"),
                    g_htOnGuardTableVersions.Item("LNL_Segment"), sErr, conn, Nothing, Nothing, Nothing) Then
                Return False
            End If

            ' With OpenAccess, aaData comes back Nothing when there is nothing to read, and this
            ' counts as success with an empty list.
            If m_bUseOpenAccess Then
                GetOpenAccessData("lnl_segment", True, aaData, 1, m_iPageSize, "", -1, "", "1.0")

                If aaData Is Nothing Then
                    Return True
                End If
            Else
                ' TestScopeConnect returns Nothing on failure with the reason in sErr, which is
                ' logged before returning False.
                Dim wmiScope As ManagementScope = TestScopeConnect(sErr)

                If wmiScope Is Nothing Then

                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                    Return False
                End If

                Dim sWMIQuery As String = "SELECT * FROM Lnl_Segment"
                RaiseLoggedEvent("Management Query:  " & sWMIQuery, LOG_TYPE.DEBUG)

                Dim oquery As New ObjectQuery(sWMIQuery)
                Using searcher1 As New ManagementObjectSearcher(wmiScope, oquery)
                    aaData = searcher1.Get()
                End Using



            End If

            ' aaData is typed Object, so the loop and the ("ID") and ("NAME") indexers are bound
            ' at run time, and one loop body serves both the OpenAccess result and the WMI
            ' collection.
            For Each oItem As Object In aaData


                'Add to the lstsegments (the ones that are passed the function)
                If (Not lstSegments Is Nothing) Then
                    lstSegments.Add(New ItemWithID(oItem("NAME"), oItem("ID")))
                End If

                ' lst_str and lst_obj are parallel column-name and value lists reused for each
                ' item, so they are cleared and only ID and NAME are written for every segment.
                lst_str.Clear()
                lst_obj.Clear()

                lst_str.Add("ID")
                lst_obj.Add(oItem("ID"))


                lst_str.Add("NAME")
                lst_obj.Add(oItem("NAME"))


                ' Upsert lookup: single quotes in the ID are doubled, so ab'c is queried as
                ' 'ab''c'. A positive INTERNAL_ID means the row exists and is updated, otherwise a
                ' new row is inserted.
                Dim nRecordNum As Integer = g_dbConn.ExecuteScalarQuery("SELECT INTERNAL_ID FROM Lnl_Segment WHERE ID = '" & Replace(NullToString(oItem("ID"), ""), "'", "''") & "'", "", conn, Nothing, "")

                'If it finds it, do an update
                If (nRecordNum > 0) Then
                    ' Any failed write returns False straight away, and rows already written for
                    ' earlier segments stay in the table.
                    If (g_dbConn.UpdateRecord(lst_str, lst_obj, "Lnl_Segment", "", " WHERE INTERNAL_ID=" & nRecordNum, 0, conn, Nothing, sErr, False) < 0) Then
                        Return False
                    End If
                Else
                    If (Not g_dbConn.InsertRecord(lst_str, lst_obj, "Lnl_Segment", 0, conn, Nothing, sErr, False, -1)) Then
                        Return False
                    End If
                End If

                i += 1
                ' Logs progress at the 1st, 51st, 101st item and so on. The line after the loop
                ' logs the final count.
                If (i Mod 50 = 1) Then
                    RaiseLoggedEvent("DB Insert of Lnl_Segment " & i, LOG_TYPE.DEBUG)
                End If

            Next
            RaiseLoggedEvent("DB Insert of Lnl_Segment " & i, LOG_TYPE.DEBUG)

        Catch ex As Exception
            ' Exceptions become sErr text and False, and the Finally block still runs.
            sErr = GetExceptionText(ex, 25)
            Return False
        Finally
            ' Only the WMI collection needs disposing here. OpenAccess results are left as they
            ' are.
            If TypeOf aaData Is ManagementObjectCollection Then
                DirectCast(aaData, ManagementObjectCollection).Dispose()
            End If
            If bOpenedConn AndAlso conn IsNot Nothing Then
                conn.Dispose()
            End If
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Returns Nothing unless exactly one door row matches, so both a missing and a duplicated
    ''' external_id give Nothing. Otherwise the four columns are copied into a new DoorData.
    ''' </summary>
    Private Function FindDoor(external_id As String, conn As DbConnection, trans As DbTransaction) As DoorData
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from doors WHERE external_id='" & Replace(external_id, "'", "''") & "'", conn, trans, "")

        If dr Is Nothing OrElse dr.Count <> 1 Then
            Return Nothing
        End If

        Dim data As New DoorData
        data.external_id = dr(0)("external_id")
        data.name = dr(0)("name")
        data.zone_1_id = dr(0)("zone_1_id")
        data.zone_2_id = dr(0)("zone_2_id")

        Return data
    End Function

    ''' <summary>
    ''' Builds ReaderData from the Lnl_Panel, Lnl_ReaderEntersArea and Lnl_Reader temp tables, adds
    ''' a zone and a guid to each reader, then raises update and removal events.
    ''' </summary>
    Private Function UpdateReaders(ByRef connTempTables As DbConnection) As Boolean
        Dim bRet As Boolean = True
        Dim alReaders As New List(Of BaseData)

        Dim sSQL As String = "SELECT * FROM Lnl_Panel"

        RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.DEBUG)

        Dim alDeletedReaders As New List(Of BaseData)

        Try

            'First load all panels
            Dim alPanels As New List(Of BaseData)

            Dim dr As DataRow

            ' Panels are held as external_id = ID and external_data = NAME and passed to
            ' OnGuardMapReader for every reader row.
            For Each dr In g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, "")
                Dim oData As New BaseData
                oData.external_id = dr("ID")
                oData.external_data = dr("NAME")
                alPanels.Add(oData)

            Next

            Dim sIDForDefaultReaderProfile As String
            Dim iIDForDefaultReaderProfile As Integer

            ' Looks up the id of the reader_profiles row named Default. An empty result leaves the
            ' integer at 0.
            sIDForDefaultReaderProfile = g_dbConn.GetFieldFromField("Default", "reader_profiles", "id", "", connTempTables, Nothing, "name", "")
            'Get the default reader profile id
            If sIDForDefaultReaderProfile <> "" Then
                iIDForDefaultReaderProfile = CType(sIDForDefaultReaderProfile, Integer)
            End If

            Dim drReadersInAreas As DataRowCollection

            'Get Readers in Areas

            sSQL = "SELECT * FROM Lnl_ReaderEntersArea"


            RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.DEBUG)

            drReadersInAreas = g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, "")

            sSQL = "SELECT * FROM Lnl_Reader"

            RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.DEBUG)


            For Each dr In g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, "")
                Dim oReader As ReaderData = OnGuardMapReader(dr, alPanels)

                'Get the zone_id based on the alReadersInAreas

                For Each drZone As DataRow In drReadersInAreas
                    Dim sID As String
                    Dim sExit As String

                    'reader1 and reader 2
                    sExit = drZone("READER").ToString.Replace(",", ":").Replace("Lnl_Reader.", "").Replace("PanelID", "").Replace("""", "").Replace("ReaderID", "").Replace("=", "")

                    If (oReader.external_id = sExit) Then
                        ' The AREA path is reduced the same way, for example Lnl_Area.ID=5 becomes
                        ' ID=5 and then 5, while commas become AND. The first matching area row
                        ' decides the zone, because of the Exit For.
                        sID = drZone("AREA").ToString.Replace(",", " AND ").Replace("Lnl_Area.", "").Replace("ID", "").Replace("=", "").Replace("""", "")
                        oReader.zone_id = FindXPEZoneID(False, sID, connTempTables)
                        Exit For
                    End If
                Next

                'Add it to the  alReaders
                alReaders.Add(oReader)
            Next

            'Now find the readers that have changed
            'They return their guid
            Dim drGuids As DataRowCollection
            ' Only live readers that have both a non-empty external_id and a non-empty guid are
            ' used to carry guids over.
            sSQL = "SELECT external_id, guid from readers where deleted_at IS NULL " _
                        & " AND external_id IS NOT NULL AND external_id <> ''" _
                        & " AND guid IS NOT NULL AND guid <> '' "

            drGuids = g_dbConn.GetDataRowsBySQL(sSQL, connTempTables, Nothing, "")

            For Each dr In drGuids
                'Link the external_id to the exit_reader_id
                For Each oneReader As ReaderData In alReaders
                    ' The local external_id is passed through RemoveDMPrefix before comparing, and
                    ' the first reader that matches takes the guid.
                    If oneReader.external_id = RemoveDMPrefix(NullToString(dr("external_id"), "")) Then
                        oneReader.guid = NullToString(dr("guid"), "")
                        Exit For
                    End If
                Next
            Next


            'Now see if any readers where deleted.  We will get a list of all the readers in awhere it is set up as a card reader

            alDeletedReaders = GetDeletedRecords("readers", alReaders, True, connTempTables)


        Catch ex As Exception
            RaiseLoggedEvent("Exception: " & ex.Message, LOG_TYPE.ERROR)
            bRet = False
        End Try

        ' Readers mapped before an exception are still raised as updated, but removals are raised
        ' only when bRet is still True, so a failed pass reports no deletions.
        If alReaders.Count > 0 Then
            RaiseReadersUpdated(alReaders)
        End If

        If bRet And alDeletedReaders.Count > 0 Then
            RaiseReadersRemoved(alDeletedReaders)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Same flow as UpdateReaders for Lnl_Timezone rows: map each row, find deletions in the
    ''' timezones table, then raise events.
    ''' </summary>
    Private Function UpdateTimezones(ByRef connTempTables As DbConnection) As Boolean
        Dim bRet As Boolean
        bRet = True
        Dim alTimezones As New List(Of BaseData)
        Dim alDeletedTimezones As New List(Of BaseData)


        Dim sSql As String = ""

        Try
            sSql = "SELECT * FROM Lnl_Timezone"
            RaiseLoggedEvent("DB Query:  " & sSql, LOG_TYPE.DEBUG)

            For Each dr As DataRow In g_dbConn.GetDataRowsBySQL(sSql, connTempTables, Nothing, "")
                Dim oData As TimezoneData = OnGuardMapTimezone(dr)

                alTimezones.Add(oData)
            Next

            'Now see if any were deleted
            alDeletedTimezones = GetDeletedRecords("timezones", alTimezones, True, connTempTables)

        Catch ex As Exception
            RaiseLoggedEvent("UpdateTimezones Exception: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try

        ' Partial results are still raised after an error, but removals are raised only on a clean
        ' pass.
        If alTimezones.Count > 0 Then
            RaiseTimezonesUpdated(alTimezones)
        End If
        If bRet And alDeletedTimezones.Count > 0 Then
            RaiseTimezonesRemoved(alDeletedTimezones)
        End If
        Return bRet
    End Function


    ''' <summary>
    ''' Same flow for Lnl_TimezoneInterval. OnGuardMapTimezoneInterval also receives the temp
    ''' connection and True.
    ''' </summary>
    Private Function UpdateTimezoneIntervals(ByRef connTempTables As DbConnection) As Boolean
        Dim bRet As Boolean
        bRet = True
        Dim alTimezoneIntervals As New List(Of BaseData)
        Dim alDeletedTimezoneIntervals As New List(Of BaseData)


        Dim sSql As String = ""
        Dim dr As DataRow

        Try
            sSql = "SELECT * FROM Lnl_TimezoneInterval"
            RaiseLoggedEvent("DB Query:  " & sSql, LOG_TYPE.DEBUG)

            For Each dr In g_dbConn.GetDataRowsBySQL(sSql, connTempTables, Nothing, "")

                Dim oData As TimezoneIntervalData = OnGuardMapTimezoneInterval(dr, connTempTables, True)

                alTimezoneIntervals.Add(oData)
            Next

            'Now see if any were deleted
            alDeletedTimezoneIntervals = GetDeletedRecords("timezone_intervals", alTimezoneIntervals, True, connTempTables)

        Catch ex As Exception
            RaiseLoggedEvent("UpdateTimezoneIntervals Exception: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try

        If alTimezoneIntervals.Count > 0 Then
            RaiseTimezoneIntervalsUpdated(alTimezoneIntervals)
        End If
        ' Removals are withheld whenever mapping or the deletion check threw.
        If bRet And alDeletedTimezoneIntervals.Count > 0 Then
            RaiseTimezoneIntervalsRemoved(alDeletedTimezoneIntervals)
        End If
        Return bRet
    End Function


    ''' <summary>
    ''' Adds PersonID to LASTCHANGED pairs into htOnGuardUsers. With OpenAccess, sSQL is a filter
    ''' passed to GetOpenAccessData. With WMI, it is a full query.
    ''' </summary>
    Private Function AddListOfOnGuardUsersToHTBySQL(ByRef htOnGuardUsers As Hashtable, sSQL As String, bOpenAcess As Boolean,
                                                    ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True

        Dim data As Object = Nothing
        Dim iCount As Integer = 0


        Try

            If bOpenAcess Then

                GetOpenAccessData("Lnl_MultimediaObject", True, data, 1, m_iPageSize, "", -1, sSQL, "1.0")

                ' Nothing from OpenAccess means no matching pictures, which is treated as success.
                If data Is Nothing Then
                    Return True
                End If
            Else
                Dim wmiScope As ManagementScope = TestScopeConnect(sErr)

                If wmiScope Is Nothing Then
                    sErr = "Failed to create WMI Connection Scope: " & sErr
                    RaiseLoggedEvent(sErr, LOG_TYPE.ERROR)
                    Return False
                End If

                Dim oquery As ObjectQuery = New ObjectQuery(sSQL)
                Dim searcher1 As ManagementObjectSearcher = New ManagementObjectSearcher(wmiScope, oquery)
                RaiseLoggedEvent("Management Query: " & sSQL, LOG_TYPE.DEBUG)

                data = searcher1.Get()
            End If

            ' Items with an empty PersonID are skipped. A repeated PersonID overwrites the earlier
            ' stamp, so the last one read wins.
            For Each oPictures As Object In data
                Dim personID As String = NullToString(oPictures("PersonID"), "")
                Dim LASTCHANGED As String = NullToString(oPictures("LASTCHANGED"), "")

                If Not String.IsNullOrEmpty(personID) Then
                    htOnGuardUsers(personID) = LASTCHANGED
                End If

                ' Logs every 100 items after the first.
                If iCount Mod 100 = 0 AndAlso iCount > 0 Then
                    RaiseLoggedEvent("WMI Lnl_MultiMediaObject partial query: " & iCount, LOG_TYPE.VERBOSE)
                End If
                iCount += 1
            Next
        Catch ex As Exception
            sErr = GetExceptionText(ex, 25)
            bRet = False
        End Try

        Return bRet
    End Function

  
    ''' <summary>
    ''' Collects OnGuard picture stamps for the given users, or for all users when lstUsers is
    ''' Nothing, then updates those whose stamp differs from PICTURES or who have no local picture
    ''' row.
    ''' </summary>
    Public Function CheckForUpdatedPicturesAndUpdate(lstUsers As List(Of String), ByRef sErr As String) As Boolean
        Dim bRet As Boolean = True
        Dim htOnGuardUsers As New Hashtable

        ' sSQL is a full WMI query, while sSQL2 is only the filter that OpenAccess expects.
        Dim sSQL As String = "SELECT PERSONID,LASTCHANGED FROM Lnl_MultimediaObject WHERE DATATYPE=0 AND OBJECTTYPE=1 "
        Dim sSQL2 As String = "DATATYPE=0 AND OBJECTTYPE=1 "

        Try
            Dim sSQLIter As String = sSQL 'This will be the concatendated query if users is not null

            ' Users are queried in batches. For example, with a batch size of 2 and users 10, x
            ' and 12, the first filter ends in AND (PERSONID=10) and the second in AND
            ' (PERSONID=12). Entries that do not parse as numbers are skipped.
            If Not lstUsers Is Nothing AndAlso lstUsers.Count > 0 Then
                Dim iOrIndex As Integer = 0

                'Below, for each query to OnGuard, we should only ask for up to m_iPictureQuerySize users in a search query
                'If 0 users sent in, don't check
                If (m_bUseOpenAccess) Then
                    While iOrIndex < lstUsers.Count()
                        sSQL2 = "DATATYPE=0 AND OBJECTTYPE=1 AND ("

                        For i As Integer = iOrIndex To (iOrIndex + m_iPictureQuerySize - 1) Step 1
                            If i >= lstUsers.Count Then
                                Exit For
                            End If
                            Dim sOneLine As String = lstUsers.Item(i)
                            Dim lPersonID As Long
                            If sOneLine IsNot "" AndAlso Long.TryParse(sOneLine, lPersonID) Then
                                sSQL2 = sSQL2 & "PERSONID=" & lPersonID.ToString() & " OR "
                            End If
                        Next
                        ' Removes the trailing " OR " (four characters) before closing the
                        ' bracket.
                        sSQL2 = sSQL2.Substring(0, sSQL2.Length - 4)
                        sSQL2 = sSQL2 & ")"
                        iOrIndex = iOrIndex + m_iPictureQuerySize


                        ' The first failing batch stops the loop, and bRet and sErr carry that
                        ' failure on.
                        bRet = AddListOfOnGuardUsersToHTBySQL(htOnGuardUsers, sSQL2, True, sErr)
                        If Not bRet Then
                            Exit While
                        End If
                    End While
                Else
                    While iOrIndex < lstUsers.Count()
                        sSQLIter = sSQL & " AND ("

                        ' The WMI path uses a fixed batch of 250 person IDs per query.
                        For i As Integer = iOrIndex To (iOrIndex + 250 - 1) Step 1
                            If i >= lstUsers.Count Then
                                Exit For
                            End If
                            Dim sOneLine As String = lstUsers.Item(i)
                            Dim lPersonID As Long
                            If Long.TryParse(sOneLine, lPersonID) Then
                                sSQLIter = sSQLIter & "PERSONID=" & lPersonID.ToString() & " OR "
                            End If
                        Next
                        sSQLIter = sSQLIter.Substring(0, sSQLIter.Length - 4)
                        sSQLIter = sSQLIter & ")"
                        iOrIndex = iOrIndex + 250


                        bRet = AddListOfOnGuardUsersToHTBySQL(htOnGuardUsers, sSQLIter, False, sErr)
                        If Not bRet Then
                            Exit While
                        End If
                    End While
                End If
            Else
                ' An empty list means nothing was requested, so it returns True with a message. A
                ' Nothing list falls through to one unfiltered query.
                If Not lstUsers Is Nothing AndAlso lstUsers.Count = 0 Then  'If it is passed in as an empty list, then not checking
                    sErr = "No Users Requested for checking"
                    Return True
                Else
                    If (m_bUseOpenAccess) Then
                        bRet = AddListOfOnGuardUsersToHTBySQL(htOnGuardUsers, sSQL2, True, sErr)
                    Else
                        sSQLIter = sSQL
                        bRet = AddListOfOnGuardUsersToHTBySQL(htOnGuardUsers, sSQLIter, False, sErr)
                    End If

                End If
            End If

            'If we were successful (bRet) where users have changed
            If bRet Then
                Dim alUserChanged As New List(Of String)

                'Now query the database and find each onguard with changed pictures
                Dim drPictures As DataRowCollection
                Dim htPics As New Hashtable

                ' Reads the local PICTURES table on a connection supplied by g_dbConn.
                ' external_data holds the LASTCHANGED stamp last stored for that person.
                sSQL = "SELECT external_id, external_data FROM PICTURES WHERE external_id IS NOT NULL"
                RaiseLoggedEvent("DB Query: " & sSQL, LOG_TYPE.DEBUG)
                drPictures = g_dbConn.GetDataRowsBySQL(sSQL, Nothing, Nothing, "")
                Dim iCount As Integer = 0
                For Each dr As DataRow In drPictures

                    Dim ID As String = RemoveDMPrefix(NullToString(dr("external_id"), ""))
                    Dim sLastChanged As String = NullToString(dr("external_data"), "")

                    'If there was a picture

                    If htOnGuardUsers.ContainsKey(ID) AndAlso htOnGuardUsers.Item(ID) <> sLastChanged Then
                        alUserChanged.Add(ID)
                    End If
                    htPics(ID) = sLastChanged

                    If iCount Mod 5000 = 0 AndAlso iCount > 0 Then
                        RaiseLoggedEvent("Getting list of users to update picture: " & iCount, LOG_TYPE.VERBOSE)
                    End If
                    iCount += 1
                Next
                RaiseLoggedEvent("Done Getting list of users to update picture: " & iCount, LOG_TYPE.VERBOSE)



                'If the pictures was not there before, do update
                iCount = 0
                ' OnGuard users with no local picture row are added too. IDs added by the loop
                ' above are already in htPics, so this loop skips them.
                For Each strUser As String In htOnGuardUsers.Keys
                    If Not htPics.ContainsKey(strUser) Then
                        alUserChanged.Add(strUser)
                    End If
                    iCount += 1
                Next

                RaiseLoggedEvent("There are " & alUserChanged.Count & " users whose pictures need updating", LOG_TYPE.DEBUG)

                'Now call our update routine for these users
                If (alUserChanged.Count > 0) Then
                    ' The update routine matches the active source, and its result becomes the
                    ' return value.
                    If (m_bUseOpenAccess) Then
                        bRet = RunPicturesUpdateforListofUsersOpenAccess(alUserChanged)

                    Else
                        bRet = RunPicturesUpdateforListofUsers(alUserChanged)
                    End If
                End If
            Else
                RaiseLoggedEvent("Error in CheckForUpdatedPictures: " & sErr, LOG_TYPE.ERROR)

            End If


        Catch ex As Exception
            ' Unexpected exceptions are logged and reported as False.
            RaiseLoggedEvent("Error in CheckForUpdatedPictures: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            bRet = False
        End Try
        Return bRet
    End Function

End Class
