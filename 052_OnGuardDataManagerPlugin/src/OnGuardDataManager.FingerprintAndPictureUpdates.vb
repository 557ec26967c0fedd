' Copies fingerprint and photo data from the OnGuard server into the local model, and creates
' OnGuard logical alarm sources and devices for local door readers. Each transfer path takes
' person ids and splits them into batches of OR-joined PERSONID filters. It queries
' Lnl_MultimediaObject through the OpenAccess API when m_bUseOpenAccess is set, or through a WMI
' ManagementScope otherwise. Each returned object is mapped to BaseData, and each batch is passed
' to RaiseFingerPrintsUpdated or RaisePicturesUpdated. CheckForUpdatedFingerprintsAndUpdate
' compares OnGuard change stamps with the FINGERPRINTS table to choose whose fingerprints to
' reload. UpdateAllPictures drives a full refresh for every active local user.
Imports System.Data.Common
Imports DataManagerBase
Imports Newtonsoft.Json.Linq
Imports ParallelExtensionsExtras
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Forms
Imports System.Management

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' Refreshes fingerprints only for persons whose OnGuard data changed or has no local row. When
    ''' lstUsers is Nothing, every fingerprint object is checked. An empty list returns True at
    ''' once, with a note in sErr and no query. Otherwise only the listed PERSONIDs are checked. The
    ''' method returns False when loading the OnGuard index fails or an exception is caught.
    ''' </summary>
    Public Function CheckForUpdatedFingerprintsAndUpdate(lstUsers As List(Of String), ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        ' AddListOfOnGuardUsersToHTBySQL fills this with one entry per OnGuard person key. Its
        ' values are later compared as text with FINGERPRINTS.external_data, so both must hold the
        ' change stamp in the same string form.
        Dim dtUserIndex As Hashtable = New Hashtable()
        Dim sSql As String = "SELECT PERSONID,LASTCHANGED FROM Lnl_MultimediaObject WHERE OBJECTTYPE=" + m_sfingerprint_type_ids + " "
        ' sSql is the full SELECT used on the WMI path, and sWhere is the bare filter used on the
        ' OpenAccess path. The True/False argument passed to AddListOfOnGuardUsersToHTBySQL tells
        ' it which form it received.
        Dim sWhere As String = "OBJECTTYPE=" + m_sfingerprint_type_ids + " "
        Try
            'get user external id:lastupdated
            Dim sFullSQL As String = sSql
            If lstUsers IsNot Nothing Then
                If lstUsers.Count > 0 Then
                    Dim i As Integer = 0
                    ' OpenAccess batches hold 100 persons and WMI batches hold 250, which keeps
                    ' each filter string bounded. Example with 230 ids on OpenAccess: i=0 covers
                    ' entries 0–99, i=100 covers 100–199, and i=200 covers 200–229 before the
                    ' inner loop exits at j=230.
                    If m_bUseOpenAccess Then
                        While i < lstUsers.Count
                            ' The filter is rebuilt from scratch for each batch, so PERSONIDs from
                            ' earlier batches don't pile up.
                            sWhere = "OBJECTTYPE=" + m_sfingerprint_type_ids & " AND ("
                            For j As Integer = i To i + 100 - 1
                                If j >= lstUsers.Count Then Exit For
                                Dim sItem As String = lstUsers(j)
                                ' Ids are inserted without quotes here, so each entry must already
                                ' be a numeric PERSONID.
                                sWhere += "PERSONID=" & sItem & " OR "
                            Next
                            ' This strips the trailing " OR " (four characters) left by the last
                            ' id. A batch is never empty at this point, because i < Count
                            ' guarantees at least one id.
                            sWhere = sWhere.Substring(0, sWhere.Length - 4)
                            sWhere += ")"
                            i += 100
                            ' Results build up in dtUserIndex across batches. The first batch that
                            ' fails stops the loop and leaves bSuccess False.
                            bSuccess = AddListOfOnGuardUsersToHTBySQL(dtUserIndex, sWhere, True, sErr)
                            If bSuccess = False Then Exit While
                        End While
                    Else
                        While i < lstUsers.Count
                            ' The WMI path appends the batch's OR list to the full SELECT, where
                            ' the OpenAccess path uses the filter alone.
                            sFullSQL = sSql & " AND ("
                            For j As Integer = i To i + 250 - 1
                                If j >= lstUsers.Count Then Exit For
                                Dim sItem As String = lstUsers(j)
                                sFullSQL += "PERSONID=" & sItem & " OR "
                            Next
                            sFullSQL = sFullSQL.Substring(0, sFullSQL.Length - 4)
                            sFullSQL += ")"
                            i += 250
                            bSuccess = AddListOfOnGuardUsersToHTBySQL(dtUserIndex, sFullSQL, False, sErr)
                            If bSuccess = False Then Exit While
                        End While
                    End If
                ElseIf lstUsers.Count = 0 Then
                    ' An empty list counts as success, so callers treat "nothing to check" the
                    ' same as "all up to date".
                    sErr = "No Users Requested for checking"
                    Return True
                End If
            Else
                If m_bUseOpenAccess Then
                    ' With no list given, sWhere still holds the plain OBJECTTYPE filter from its
                    ' declaration, so every fingerprint object is loaded.
                    bSuccess = AddListOfOnGuardUsersToHTBySQL(dtUserIndex, sWhere, True, sErr)
                Else
                    sFullSQL = sSql
                    bSuccess = AddListOfOnGuardUsersToHTBySQL(dtUserIndex, sFullSQL, False, sErr)
                End If
            End If

            If bSuccess = True Then
                Dim lstUpdateUsers As New List(Of String)
                Dim dtLastUpdated As New Hashtable

                'look into the fingerprint database and find all the users that are currently on file
                'see if their lastupdate in the database is the same to what is in onguard and if not then flag them
                'then if we have a remaining user list, get those users and compare if has fingerprint and db none, update
                sSql = "SELECT external_id, external_data FROM FINGERPRINTS WHERE external_id IS NOT NULL"

                RaiseLoggedEvent("DB Query: " & sSql, LOG_TYPE.VERBOSE)
                ' This reads every local fingerprint row, not only the requested users. Rows for
                ' persons outside dtUserIndex are only recorded in dtLastUpdated.
                Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSql)
                Dim iCount As Integer = 0
                For Each row As DataRow In rows
                    ' RemoveDMPrefix strips the local prefix so the key matches the PERSONID form
                    ' used as keys in dtUserIndex.
                    Dim sExternal As String = RemoveDMPrefix(NullToString(row("external_id"), ""))
                    Dim sLastChanged As String = NullToString(row("external_data"), "")
                    If dtUserIndex.ContainsKey(sExternal) = True Then
                        ' Any textual difference queues the person, including an empty
                        ' external_data. Example: an OnGuard stamp "A" against a local "B" adds
                        ' that person to the update list.
                        If dtUserIndex(sExternal) <> sLastChanged Then
                            'this user's last changed is different to what we have in the onguard server so we can add them to the list to update
                            lstUpdateUsers.Add(sExternal)
                        End If
                    End If
                    ' This is recorded for every row so the next pass can find OnGuard persons
                    ' that have no local fingerprint row. A person queued above is already in this
                    ' table, so the next pass does not queue them again.
                    dtLastUpdated(sExternal) = sLastChanged
                    ' Progress is logged every 5000 rows. The test runs before the increment and
                    ' skips zero, so the messages read 5000, 10000 and so on.
                    If iCount Mod 5000 = 0 Then
                        If iCount > 0 Then
                            RaiseLoggedEvent("Getting list of users to update fingerprint: " & iCount, LOG_TYPE.INFORMATION)
                        End If
                    End If
                    iCount += 1
                Next
                RaiseLoggedEvent("Done Getting list of users to update fingerprint: " & iCount, LOG_TYPE.INFORMATION)
                'if there are fingerprints on onguard that are not in the external dataase then they need to be added
                iCount = 0
                ' This second pass queues persons who have fingerprints on OnGuard but no row at
                ' all in FINGERPRINTS.
                For Each sOnGuardUser As String In dtUserIndex.Keys
                    If dtLastUpdated.ContainsKey(sOnGuardUser) = False Then
                        lstUpdateUsers.Add(sOnGuardUser)
                    End If
                    iCount += 1
                Next
                RaiseLoggedEvent("There are " & lstUpdateUsers.Count & " users whose fingerprints need updating", LOG_TYPE.VERBOSE)
                If lstUpdateUsers.Count > 0 Then
                    bSuccess = RunFingerprintUpdateforListofUsers(lstUpdateUsers)
                End If
            Else
                Me.RaiseLoggedEvent("Error in CheckForUpdatedFingerprintsAndUpdate: " & sErr, LOG_TYPE.ERROR)
            End If
        Catch ex As Exception
            Me.RaiseLoggedEvent("Error in CheckForUpdatedFingerprintsAndUpdate: " & GetExceptionText(ex), LOG_TYPE.ERROR)
            bSuccess = False
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Loads full fingerprint objects for the given persons in batches and raises
    ''' RaiseFingerPrintsUpdated once per non-empty batch, so handlers receive the data in steps.
    ''' PersonIndexHT is built once from the local users table, keyed by external_id, and is passed
    ''' to OnGuardMapFingerprint for every object.
    ''' </summary>
    Private Function RunFingerprintUpdateforListofUsers(lstUserExternals As List(Of String)) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim PersonIndexHT As Hashtable = GetTableMappingsIntoHashTable("users", "external_id")

            If m_bUseOpenAccess Then
                Dim sWhere As String
                Dim iFingerprintCount As Integer
                Dim i As Integer
                ' iFingerprintCount is never assigned, so the running total starts at 0.
                Dim iFingerprintTotalCount As Integer = iFingerprintCount
                ' The For bound is inclusive, so when Count is a multiple of the batch size the
                ' last pass starts at Count. That pass builds an empty person list and leaves
                ' through the Exit For below. Example: 200 ids with a size of 100 give passes at
                ' 0, 100 and 200, and the last one exits. m_iPictureQuerySize must be positive for
                ' the loop to advance.
                For i = 0 To lstUserExternals.Count Step m_iPictureQuerySize
                    sWhere = "(OBJECTTYPE=" + m_sfingerprint_type_ids + ") AND ("
                    Dim lstBaseData As New List(Of BaseData)
                    Dim sPersonListAND As String = ""

                    For j As Integer = i To i + (m_iPictureQuerySize - 1)
                        If (j >= lstUserExternals.Count) Then Exit For
                        If (j <> i) Then sPersonListAND = sPersonListAND + " OR "
                        sPersonListAND = sPersonListAND + "PERSONID = " & lstUserExternals(j)
                    Next
                    If sPersonListAND = "" Then Exit For
                    sPersonListAND = sPersonListAND + ")"
                    sWhere = sWhere + sPersonListAND
                    RaiseLoggedEvent("OpenAccess Query:  " & sWhere, LOG_TYPE.VERBOSE)
                    Dim oResults As Object = Nothing
                    ' This requests page 1 with a page size of m_iPictureQuerySize, which matches
                    ' the batch size. oResults is enumerated right after, so the call must fill
                    ' it.
                    GetOpenAccessData("Lnl_MultimediaObject", False, oResults, 1, m_iPictureQuerySize, "", -1, sWhere, "1.9")
                    For Each dma As Object In oResults
                        lstBaseData.Add(OnGuardMapFingerprint(dma, PersonIndexHT))
                        iFingerprintTotalCount += 1
                        ' Logs at the first object and then after every LOG_PRINT_PAGE_COUNT more
                        ' (1, N+1, 2N+1…). The line after the loop logs the total at the end of
                        ' each batch.
                        If iFingerprintTotalCount Mod LOG_PRINT_PAGE_COUNT = 1 Then
                            RaiseLoggedEvent("Lnl_MultimediaObject (FP) " & iFingerprintTotalCount, LOG_TYPE.INFORMATION)
                        End If
                    Next
                    RaiseLoggedEvent("Lnl_MultimediaObject (FP) " & iFingerprintTotalCount, LOG_TYPE.INFORMATION)

                    If lstBaseData.Count > 0 Then
                        RaiseFingerPrintsUpdated(lstBaseData)
                        ' The list is cleared after the event fires. Handlers must therefore
                        ' consume or copy it before returning, because a kept reference will later
                        ' be empty.
                        lstBaseData.Clear()
                    End If
                Next
            Else
                ' On the WMI path sWhere holds the whole SELECT prefix, and each id below is
                ' wrapped in single quotes.
                Dim sWhere As String = "SELECT * FROM Lnl_MultimediaObject WHERE OBJECTTYPE=" + m_sfingerprint_type_ids + " AND ("
                Dim sFullSQL As String = "OBJECTTYPE=" + m_sfingerprint_type_ids + " AND ("
                Dim iFingerprintTotalCount As Integer = 0
                For i As Integer = 0 To lstUserExternals.Count Step 249
                    Dim lstBaseData As New List(Of BaseData)
                    Dim sPersonListAND As String = ""
                    For j As Integer = i To i + 249
                        If (j >= lstUserExternals.Count) Then Exit For
                        If (j <> i) Then sPersonListAND = sPersonListAND + " OR "
                        sPersonListAND = sPersonListAND + "PERSONID = '" & lstUserExternals(j) & "'"
                    Next
                    ' The same exit as the OpenAccess path ends the loop when a pass starts past
                    ' the last id.
                    If sPersonListAND = "" Then Exit For
                    sPersonListAND = sPersonListAND + ")"
                    Dim sQuery As String = sWhere + sPersonListAND
                    RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)
                    Dim sErr As String = ""
                    ' A new scope is obtained for every batch. If it cannot connect, the method
                    ' returns False at once, but batches already raised have been delivered and
                    ' stay delivered.
                    Dim scope As ManagementScope = TestScopeConnect(sErr)
                    If scope Is Nothing Then
                        RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                        Return False
                    End If
                    Dim queryCollection As New ManagementObjectSearcher(scope, New ObjectQuery(sQuery))
                    Dim moc As ManagementObjectCollection = queryCollection.Get

                    For Each mo As ManagementObject In moc
                        lstBaseData.Add(OnGuardMapFingerprint(mo, PersonIndexHT))
                        iFingerprintTotalCount += 1
                        If iFingerprintTotalCount Mod LOG_PRINT_PAGE_COUNT = 1 Then
                            RaiseLoggedEvent("Lnl_MultimediaObject Fingerprint " & iFingerprintTotalCount, LOG_TYPE.INFORMATION)
                        End If
                    Next
                    ' The searcher and its collection are disposed after each batch, releasing WMI
                    ' resources before the next query.
                    queryCollection.Dispose()
                    queryCollection = Nothing
                    moc.Dispose()
                    moc = Nothing
                    RaiseLoggedEvent("Lnl_MultimediaObject Fingerprint " & iFingerprintTotalCount, LOG_TYPE.INFORMATION)

                    If lstBaseData.Count > 0 Then
                        RaiseFingerPrintsUpdated(lstBaseData)
                        lstBaseData.Clear()
                    End If
                Next
            End If

        Catch ex As Exception
            RaiseLoggedEvent("UpdateFingerprints Error " & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        Return bSuccess
    End Function


    ''' <summary>
    ''' Photo counterpart of the WMI fingerprint path. It uses the same batching and quoted ids but
    ''' filters on DATATYPE=0 AND OBJECTTYPE=1. Each object is mapped with OnGuardMapPicture, and
    ''' each non-empty batch is raised through RaisePicturesUpdated. The only path that returns
    ''' False is a failed scope connection.
    ''' </summary>
    Private Function RunPicturesUpdateforListofUsers(lstUserExternals As List(Of String)) As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim sWhere As String = "SELECT * FROM Lnl_MultimediaObject WHERE DATATYPE=0 AND OBJECTTYPE=1 AND ("
            Dim iPhotoTotalCount As Integer = 0
            For i As Integer = 0 To lstUserExternals.Count Step 249
                Dim lstBaseData As New List(Of BaseData)
                Dim sPersonListAND As String = ""
                For j As Integer = i To i + 249
                    If (j >= lstUserExternals.Count) Then Exit For
                    If (j <> i) Then sPersonListAND = sPersonListAND + " OR "
                    sPersonListAND = sPersonListAND + "PERSONID = '" & lstUserExternals(j) & "'"
                Next
                ' Ends the loop when a pass starts past the last id, which happens on the
                ' inclusive final step.
                If sPersonListAND = "" Then Exit For
                sPersonListAND = sPersonListAND + ")"
                Dim sQuery As String = sWhere + sPersonListAND
                RaiseLoggedEvent("Management Query:  " & sQuery, LOG_TYPE.VERBOSE)
                Dim sErr As String = ""
                ' The scope is fetched per batch, so a connection lost midway stops the run after
                ' the batches already raised.
                Dim scope As ManagementScope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                    Return False
                End If
                Dim queryCollection As New ManagementObjectSearcher(scope, New ObjectQuery(sQuery))
                Dim moc As ManagementObjectCollection = queryCollection.Get

                For Each mo As ManagementObject In moc
                    lstBaseData.Add(OnGuardMapPicture(mo))
                    iPhotoTotalCount += 1
                    If iPhotoTotalCount Mod LOG_PRINT_PAGE_COUNT = 1 Then
                        RaiseLoggedEvent("Lnl_MultimediaObject " & iPhotoTotalCount, LOG_TYPE.INFORMATION)
                    End If
                Next
                queryCollection.Dispose()
                queryCollection = Nothing
                moc.Dispose()
                moc = Nothing
                RaiseLoggedEvent("Lnl_MultimediaObject " & iPhotoTotalCount, LOG_TYPE.INFORMATION)
                If lstBaseData.Count > 0 Then
                    RaisePicturesUpdated(lstBaseData)
                    lstBaseData.Clear()
                End If
            Next
        Catch ex As Exception
            RaiseLoggedEvent("UpdateAllPictures " & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' OpenAccess photo variant. It uses unquoted numeric ids, batches of m_iPictureQuerySize and
    ''' the same photo filter, and fetches a single page per batch sized to the batch. The inclusive
    ''' loop bound ends in the same empty-batch exit.
    ''' </summary>
    Private Function RunPicturesUpdateforListofUsersOpenAccess(lstUserExternals As List(Of String)) As Boolean
        Dim bSuccess As Boolean = True

        Try
            Dim sWhere As String
            Dim iPhotoCount As Integer
            Dim i As Integer
            ' iPhotoCount is never assigned, so the total starts at 0 and counts across all
            ' batches.
            Dim iPhotoTotalCount As Integer = iPhotoCount
            For i = 0 To lstUserExternals.Count Step m_iPictureQuerySize
                sWhere = "DATATYPE=0 AND OBJECTTYPE=1 AND ("
                Dim lstBaseData As New List(Of BaseData)
                Dim sPersonListAND As String = ""

                For j As Integer = i To i + (m_iPictureQuerySize - 1)
                    If (j >= lstUserExternals.Count) Then Exit For
                    If (j <> i) Then sPersonListAND = sPersonListAND + " OR "
                    sPersonListAND = sPersonListAND + "PERSONID = " & lstUserExternals(j)
                Next
                If sPersonListAND = "" Then Exit For
                sPersonListAND = sPersonListAND + ")"
                sWhere = sWhere + sPersonListAND
                RaiseLoggedEvent("Management Query:  " & sWhere, LOG_TYPE.VERBOSE)
                Dim oResults As Object = Nothing
                GetOpenAccessData("Lnl_MultimediaObject", False, oResults, 1, m_iPictureQuerySize, "", -1, sWhere, "1.0")
                For Each dma As Object In oResults
                    lstBaseData.Add(OnGuardMapPicture(dma))
                    iPhotoTotalCount += 1
                    If iPhotoTotalCount Mod LOG_PRINT_PAGE_COUNT = 1 Then
                        RaiseLoggedEvent("Lnl_MultimediaObject " & iPhotoTotalCount, LOG_TYPE.INFORMATION)
                    End If
                Next
                RaiseLoggedEvent("Lnl_MultimediaObject " & iPhotoTotalCount, LOG_TYPE.INFORMATION)

                If lstBaseData.Count > 0 Then
                    RaisePicturesUpdated(lstBaseData)
                    lstBaseData.Clear()
                End If
            Next
        Catch ex As Exception
            RaiseLoggedEvent("UpdateAllPictures " & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Makes sure one OnGuard logical source named m_sAlarmLogicalSourceName exists, plus one
    ''' logical device for each local reader attached to a door. The name of each newly created
    ''' device is written back to readers.external_data_2. The method returns False when the reader
    ''' prefix is empty or an exception is caught. When m_bUseOpenAccess is off it does nothing and
    ''' returns True.
    ''' </summary>
    Public Function CreateLogicalSourceAndDevices(ByRef sErr As String) As Boolean
        Dim bSuccess As Boolean = True
        Dim lstFailedValidationResults As New List(Of BaseData)
        Dim cn As DbConnection = Nothing
        Dim trn As DbTransaction = Nothing
        Dim iTotalLogicalSources As Integer = 0
        ' -1 means the source id is unknown. Devices are only created while this holds a real id.
        Dim iLogicalSourceId As Integer = -1

        If String.IsNullOrEmpty(m_sAlarmLogicalDeviceReaderPrefix) Then
            sErr = "No Prefix for Readers is added for the Logical Devices"
            Return False
        End If
        Try

            If m_bUseOpenAccess Then
                Dim jResultTotal As JObject
                'Now add the logical Source if its already don't then query for that
                Dim sFilter As String = String.Format("NAME = ""{0}""", m_sAlarmLogicalSourceName)
                jResultTotal = m_cOpenAccess.RequestInstances("Lnl_LogicalSource", 1, -1, "", -1, sFilter, bSuccess, sErr, "1.0")
                ' TryParse yields 0 when count is missing or unparseable, which leads to a
                ' creation attempt.
                Integer.TryParse(jResultTotal.SelectToken("count"), iTotalLogicalSources)

                If iTotalLogicalSources > 0 Then

                    RaiseLoggedEvent("Logical Source exists by name:  " & m_sAlarmLogicalSourceName, LOG_TYPE.VERBOSE)
                    Dim jaResults As JArray = jResultTotal.SelectToken("item_list")
                    If jaResults.Count > 0 Then
                        ' The ID comes from the first item's property_value_map, so if several
                        ' sources share the name, the first one returned is used.
                        Integer.TryParse(CType(CType(jaResults(0), JObject).SelectToken("property_value_map"), JObject).SelectToken("ID"), iLogicalSourceId)
                    Else
                        RaiseLoggedEvent("Error Addding Logical Source " & m_sAlarmLogicalSourceName & "! Source Id not found" & sErr, LOG_TYPE.ERROR)
                    End If
                Else
                    RaiseLoggedEvent("Logical Source " & m_sAlarmLogicalSourceName & " does not exists, Create it.", LOG_TYPE.VERBOSE)
                    ' The call returns the new id, or -1 on failure. A -1 keeps iLogicalSourceId
                    ' unknown, so every device below is then logged as an error instead of being
                    ' created.
                    iLogicalSourceId = m_cOpenAccess.PostOpenAccessInstancesToOnguard("Lnl_LogicalSource", m_sAlarmLogicalSourceName, sErr, -1)
                    If iLogicalSourceId <> -1 Then
                        RaiseLoggedEvent("Logical Source Created - " & iLogicalSourceId, LOG_TYPE.VERBOSE)
                    Else
                        RaiseLoggedEvent("Error Addding Logical Source " & m_sAlarmLogicalSourceName & " to onguard! " & sErr, LOG_TYPE.ERROR)
                    End If
                End If

                ' One connection opened here serves both the reader query and every UPDATE. The
                ' Finally block closes and disposes it.
                cn = g_dbConn.CreateDbConnection()
                cn.Open()
                Dim sSQL = ""
                Dim sExtIDRule = ""
                If Me.GetExternalIDPrefix <> "" Then
                    sExtIDRule = " AND external_id LIKE '" & Me.GetExternalIDPrefix.Replace("'", "''") & "%' "
                End If

                ' Selects readers that are the entry or exit reader of at least one door, are not
                ' soft-deleted, and have a non-empty external_id. A reader linked to several doors
                ' can come back on more than one row. After the first of those rows creates the
                ' device, the later rows find it by name and skip it.
                sSQL = "SELECT r.id, r.name, r.external_data_2 as logical_device_name from readers r
                           LEFT JOIN doors as entry_door on entry_door.external_entry_reader_id=r.id
                           LEFT JOIN doors as exit_door on exit_door.external_exit_reader_id=r.id
                   where (entry_door.id IS NOT NULL OR exit_door.id IS NOT NULL) AND r.deleted_at IS NULL and r.external_id IS NOT NULL AND r.external_id <> '' " & sExtIDRule
                RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.VERBOSE)

                For Each dr As DataRow In g_dbConn.GetDataRowsBySQL(sSQL, cn)

                    ' Example: prefix "ALM" and reader name "Lobby" give the device name
                    ' "ALM_Lobby". Readers that share a name therefore map to the same device.
                    Dim sLogicalDeviceName As String = m_sAlarmLogicalDeviceReaderPrefix & "_" & dr("name")
                    'Now add the logical devices if it's already don't then query for those devices
                    RaiseLoggedEvent("Checking Logical Device :  " & sLogicalDeviceName & " exists in open access or not", LOG_TYPE.VERBOSE)
                    iTotalLogicalSources = 0
                    sFilter = String.Format("NAME = ""{0}""", sLogicalDeviceName)
                    jResultTotal = m_cOpenAccess.RequestInstances("Lnl_LogicalDevice", 1, -1, "", -1, sFilter, bSuccess, sErr, "1.0")
                    Integer.TryParse(jResultTotal.SelectToken("count"), iTotalLogicalSources)
                    ' An existing device is not relinked. readers.external_data_2 is only written
                    ' when the device is created here.
                    If iTotalLogicalSources > 0 Then
                        'Logical Device is already added so lets skip it for now
                        RaiseLoggedEvent("Logical Device exists by name:  " & sLogicalDeviceName, LOG_TYPE.VERBOSE)
                        sErr = "Logical Source and Devices added."
                    Else
                        RaiseLoggedEvent("Logical Device " & sLogicalDeviceName & " does not exists, Create it.", LOG_TYPE.VERBOSE)
                        If iLogicalSourceId <> -1 Then
                            Dim iLogicalDeviceId As Integer = m_cOpenAccess.PostOpenAccessInstancesToOnguard("Lnl_LogicalDevice", sLogicalDeviceName, sErr, iLogicalSourceId)
                            If iLogicalDeviceId <> -1 Then
                                RaiseLoggedEvent("Logical Device Created - " & iLogicalDeviceId, LOG_TYPE.VERBOSE)
                                ' Single quotes in the name are doubled. trn is Nothing, so each
                                ' UPDATE runs outside any transaction on the shared connection.
                                sSQL = "UPDATE readers SET external_data_2='" & sLogicalDeviceName.Replace("'", "''") & "' WHERE id = " & dr("id")
                                RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.VERBOSE)
                                Dim iAffected As Integer = g_dbConn.ExecuteNonQuery(sSQL, sErr, cn, trn)
                                RaiseLoggedEvent(CType(iAffected, String) & " Logical Device updated for Reader " & dr("name"), LOG_TYPE.INFORMATION)
                                ' After a success sErr holds this message, but a later row whose
                                ' call fails replaces it with that call's error text.
                                sErr = "Logical Source and Devices added."
                            Else
                                RaiseLoggedEvent("Error Addding Logical Device " & sLogicalDeviceName & " to onguard! " & sErr, LOG_TYPE.ERROR)
                            End If
                        Else
                            RaiseLoggedEvent("Error Addding Logical Device " & sLogicalDeviceName & " to onguard! Source Id not found" & sErr, LOG_TYPE.ERROR)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Only the exception message is logged, and sErr is replaced with a generic message
            ' for the caller.
            RaiseLoggedEvent("Exception: " & ex.Message, LOG_TYPE.ERROR)
            sErr = "Error on creating logical source/devices"
            bSuccess = False
        Finally
            If Not cn Is Nothing Then
                If cn.State = ConnectionState.Open Then cn.Close()
                cn.Dispose()
                cn = Nothing
            End If
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Collects the external ids of all active local users, filtered by this manager's prefix when
    ''' one is set. It runs the photo refresh through OpenAccess or WMI, then the fingerprint
    ''' refresh when m_bsync_fingerprints_from_onguard is set. When the fingerprint refresh runs,
    ''' its result replaces the photo result as the return value.
    ''' </summary>
    Public Function UpdateAllPictures() As Boolean
        Dim bSuccess As Boolean = True
        Try
            Dim lstUsers As New List(Of String)
            Dim sSql As String = "SELECT external_id from users where deleted_at IS NULL and external_id IS NOT NULL AND external_id <> '' "
            If Not String.IsNullOrEmpty(Me.GetExternalIDPrefix) Then
                sSql = sSql & " AND external_id LIKE '" & Me.GetExternalIDPrefix.Replace("'", "''") & "%'"
            End If
            Dim results As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSql)
            For Each row As DataRow In results
                Dim user As New BaseData
                ' RemoveDMPrefix turns local external ids into the PERSONID form the batch queries
                ' expect. The SQL already excludes null and empty ids.
                lstUsers.Add(RemoveDMPrefix(NullToString(row("external_id"), "")))
            Next
            If m_bUseOpenAccess Then
                bSuccess = RunPicturesUpdateforListofUsersOpenAccess(lstUsers)
            Else
                bSuccess = RunPicturesUpdateforListofUsers(lstUsers)
            End If
            If m_bsync_fingerprints_from_onguard Then bSuccess = RunFingerprintUpdateforListofUsers(lstUsers)
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent("UpdateAllPictures " & modGeneral.GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        Return bSuccess
    End Function

End Class
