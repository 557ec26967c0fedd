' Moves data between the local database and OnGuard: it uploads attachment images as WMI
' multimedia objects, pushes pending reader login and logout activities in transactional batches,
' and drains the LNL_UpdatedUsers queue from a one-shot timer. AddUserToCheckForPictures queues a
' person ID and restarts that timer with a 7 second delay. A burst of queued users is therefore
' processed once, seven seconds after the last one. The timer callback checks pictures and, when
' enabled, fingerprints for the queued people, then deletes only the queue rows it read. On
' failure the rows stay and the timer is rescheduled for 30 seconds, with m_oTimerLock guarding
' each replacement or disposal of the timer.
Imports System.Data.Common
Imports System.Management
Imports System.Security.Principal
Imports DataManagerBase
Imports Newtonsoft.Json
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.modGeneral

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

    ''' <summary>
    ''' In this file it is used only as an offset added to attachment_id to form the OnGuard
    ''' ObjectType, so attachment_id 3 becomes ObjectType 13.
    ''' </summary>
    Private Const LOG_PRINT_PAGE_COUNT As Integer = 10



    ''' <summary>
    ''' Creates one Lnl_MultimediaObject instance over WMI from the row's image bytes; returns False
    ''' with sErr set when the scope cannot be opened or any WMI step throws.
    ''' </summary>
    Private Function UploadAttachmentToOnGuard(dr As DataRow, ByRef sErr As String) As Boolean
        Try
            WindowsIdentity.GetCurrent().Impersonate()
            Dim oScope = TestScopeConnect(sErr)

            If oScope Is Nothing Then
                RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.Error)
                Return False
            End If

            Dim oPath As New ManagementPath("Lnl_MultimediaObject")
            Dim oClassObj As New ManagementClass(oScope, oPath, Nothing)
            Dim oBlob As ManagementObject = oClassObj.CreateInstance()

            ' The image column is cast straight to a byte array, so a row without image bytes
            ' fails here and is reported through the Catch.
            Dim oData = CType(dr("image"), Byte())

            ' The DM prefix is stripped from the external id before the remaining text is
            ' converted to OnGuard's integer person id.
            oBlob("PersonID") = NullToInteger(RemoveDMPrefix(NullToString(dr("user_external_id"))))
            oBlob("ObjectType") = NullToInteger(dr("attachment_id")) + LOG_PRINT_PAGE_COUNT
            oBlob("DataType") = 0
            oBlob("Data") = oData
            ' CreateOnly makes Put add a new instance rather than update an existing one; a
            ' rejected Put throws and ends in the Catch below.
            Dim oPutOptions As New PutOptions : oPutOptions.Type = PutType.CreateOnly
            oBlob.Put(oPutOptions)
            Return True

        Catch ex As Exception
            RaiseLoggedEvent("UploadAttachment Exception: " & GetExceptionText(ex, 25), LOG_TYPE.Error)
            sErr = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Pushes reader activities whose login or logout has not been processed, in pages of up to 100
    ''' rows, marking each page processed in the same transaction that AddReaderActivity used.
    ''' </summary>
    Public Sub SendXPELoginActivitiesToDM()
        If String.IsNullOrEmpty(m_sDataConduITSourceName) Then
            RaiseLoggedEvent("DataConduIT Source Name is empty", LOG_TYPE.Error)
            Exit Sub
        End If

        RaiseLoggedEvent("Entering SendXPELoginActivitiesToDM", LOG_TYPE.INFORMATION)
        Dim iRowCount As Integer = 1
        ' iRowCount starts at 1 only to enter the loop; each pass fetches the oldest pending rows
        ' by updated_at.
        While iRowCount > 0

            Dim sSQL As String = ""
            sSQL = "SELECT *, readers.name as reader_name, doors.name as door_name, users.last_name || ', ' || users.first_name as user_name  from reader_activities " _
             & " LEFT JOIN readers on readers.id= reader_activities.reader_id " _
             & " LEFT JOIN users on users.id= reader_activities.user_id " _
             & " LEFT JOIN doors on doors.id= reader_activities.door_id " _
             & " WHERE ((login_processed = 0 AND logged_in_at IS NOT NULL) or (logout_processed = 0 AND logged_out_at IS NOT NULL)) ORDER BY reader_activities.updated_at ASC " _
             & " LIMIT " & 100 & " "

            Dim drs As DataRowCollection = Nothing
            Dim sActivities As New List(Of BaseData)

            Dim tDbConn As DbConnection = Nothing
            Dim tDBTrans As DbTransaction = Nothing
            RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.Verbose)
            Try
                tDbConn = g_dbConn.CreateDbConnection()

                tDbConn.Open()
                ' One transaction per page is shared by AddReaderActivity and both UPDATE
                ' statements below.
                tDBTrans = tDbConn.BeginTransaction

                drs = g_dbConn.GetDataRowsBySQL(sSQL, tDbConn, tDBTrans)

                iRowCount = drs.Count
                For Each dr As DataRow In drs
                    Dim sErr = ""
                    Dim tLastUpdate = CDate(dr.Item("updated_at"))
                    AddReaderActivity(dr, sErr, tDbConn, tDBTrans)

                    Dim activityData As New BaseData
                    activityData.external_id = dr.Item("id")

                    sActivities.Add(activityData)

                Next

                If sActivities.Count > 0 Then

                    Dim sErr = ""

                    Dim ids As String = ""
                    For Each activityData As BaseData In sActivities
                        ids &= activityData.external_id & ","
                    Next
                    ' Three fetched rows with ids 5, 7 and 9 give the list "5,7,9" for the IN
                    ' clauses.
                    ids = ids.TrimEnd(",")

                    ' Login and logout flags are set separately, each only where its timestamp
                    ' exists, so a row with both events pending is cleared in one pass.
                    sSQL = "UPDATE reader_activities set login_processed=1,updated_at=NOW() WHERE logged_in_at IS NOT NULL AND login_processed = 0 AND id IN (" & ids & ")"
                    Dim iUpdated As Integer = g_dbConn.ExecuteNonQuery(sSQL, sErr, tDbConn, tDBTrans)
                    RaiseLoggedEvent(iUpdated & " Login Activities Processed", LOG_TYPE.INFORMATION)

                    sSQL = "UPDATE reader_activities set logout_processed=1,updated_at=NOW() WHERE logged_out_at IS NOT NULL AND logout_processed = 0 AND id IN (" & ids & ")"
                    iUpdated = g_dbConn.ExecuteNonQuery(sSQL, sErr, tDbConn, tDBTrans)
                    RaiseLoggedEvent(iUpdated & " Logout Activities Processed", LOG_TYPE.INFORMATION)

                End If


            Catch ex As Exception
                RaiseLoggedEvent("Error in SendXPELoginActivitiesToDM: " & vbCrLf & GetExceptionText(ex, 25), LOG_TYPE.Error)
                ' Forcing the count to zero stops the paging loop after an error.
                iRowCount = 0

            Finally
                ' The transaction is committed and the connection closed on every exit from the
                ' Try, including after an exception.
                If tDBTrans IsNot Nothing Then
                    tDBTrans.Commit()
                    tDBTrans.Dispose()
                    tDBTrans = Nothing
                End If

                If tDbConn IsNot Nothing Then
                    If tDbConn.State = ConnectionState.Open Then tDbConn.Close()
                    tDbConn.Dispose()
                    tDbConn = Nothing
                End If
            End Try


            ' A short page means no more pending rows: 250 pending rows run as pages of 100, 100
            ' and 50, and the loop ends after the 50.
            If iRowCount < 100 Then iRowCount = 0
        End While


    End Sub


    ''' <summary>
    ''' Downloads OnGuard activities only when activities come from DM; the result is True either
    ''' way.
    ''' </summary>
    Public Overrides Function UpdateActivities(sender As Object) As Boolean

        If m_bActivitiesFromDM Then
            DownloadOnGuardActivities(m_sLastDMActivity)
        End If

        Return True
    End Function

    Public Overrides Sub ProcessSoftwareEvents()
        MyBase.ProcessSoftwareEvents()

    End Sub
    ''' <summary>
    ''' Stopping the timer with Infinite before disposing it prevents further callbacks from being
    ''' scheduled; any exception here is ignored.
    ''' </summary>
    Private Sub CleanupUserUpdateTimer()
        Try
            SyncLock m_oTimerLock
                If m_tmrUserUpdatePictures IsNot Nothing Then

                    m_tmrUserUpdatePictures.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)


                    m_tmrUserUpdatePictures.Dispose()
                    m_tmrUserUpdatePictures = Nothing
                End If
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Replaces any pending timer, so each call restarts the countdown instead of adding a second
    ''' timer.
    ''' </summary>
    Private Sub StartUsersUpdateTimer(Optional iNumSeconds As Integer = 10)
        CleanupUserUpdateTimer()
        SyncLock m_oTimerLock
            If (Not m_bStopTimer) And (Not m_bRunningFullSync) Then
                ' Due time is in milliseconds and the period is Infinite, so the callback fires
                ' once; the state object is a boxed copy of m_bStopTimer at scheduling time.
                m_tmrUserUpdatePictures = New Threading.Timer(AddressOf ProcessUpdatedUserImagesTimer, m_bStopTimer, iNumSeconds * 1000, Threading.Timeout.Infinite)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues a person for a picture and fingerprint check, one LNL_UpdatedUsers row per PERSONID,
    ''' then restarts the processing timer.
    ''' </summary>
    Private Sub AddUserToCheckForPictures(sUserExternalID As String)
        Dim sErr = ""
        Dim dbConn As DbConnection = Nothing
        Dim dbTrans As DbTransaction = Nothing

        Try
            dbConn = g_dbConn.CreateDbConnection()
            dbConn.Open()
            dbTrans = dbConn.BeginTransaction

            ' A null ID becomes empty, and single quotes are doubled so the value stays inside the
            ' SQL string literal.
            Dim sSafeID As String = If(sUserExternalID, "").Replace("'", "''")
            Dim sSql = "SELECT * FROM LNL_UpdatedUsers WHERE PERSONID='" & sSafeID & "'"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL(sSql, dbConn, dbTrans, sErr)
            If dt IsNot Nothing Then
                If dt.Rows.Count = 0 Then
                    sSql = "INSERT INTO LNL_UpdatedUsers (PERSONID) VALUES ('" & sSafeID & "')"
                    If g_dbConn.ExecuteNonQuery(sSql, sErr, dbConn, dbTrans) < 1 Then
                        RaiseLoggedEvent("Error in AddUserToCheckForPictures", LOG_TYPE.Error)
                    End If
                    ' Only the insert path commits; when the user is already queued, the
                    ' transaction is disposed without writing anything.
                    dbTrans.Commit()
                Else
                    RaiseLoggedEvent("AddUsersToCheckForPictures: User already exists in table: " & sUserExternalID & ".  Skipping Insert", LOG_TYPE.Verbose)
                End If
            Else
                RaiseLoggedEvent("Failed to check if user exists in AddUsersToCheckForPictures: " & sErr, LOG_TYPE.Error)
            End If

        Catch ex As Exception
            RaiseLoggedEvent("Failed to AddUserToCheckForPictures: " & ex.Message, LOG_TYPE.Error)
        Finally
            If dbTrans IsNot Nothing Then
                dbTrans.Dispose()
                dbTrans = Nothing
            End If

            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then
                    dbConn.Close()
                    dbConn.Dispose()
                End If
                dbConn = Nothing
            End If

        End Try

        ' Runs even after a failure, so calls arriving 3 seconds apart keep pushing processing
        ' back until 7 seconds after the last call.
        StartUsersUpdateTimer(7)
    End Sub

    ''' <summary>
    ''' Timer callback that reads the whole LNL_UpdatedUsers queue, syncs pictures and optionally
    ''' fingerprints for those people, and deletes the handled rows.
    ''' </summary>
    Private Sub ProcessUpdatedUserImagesTimer(oStopTimer As Object)
        ' The state is the boxed stop flag captured when the timer was created.
        If oStopTimer = True Then Exit Sub

        ' The Static flag keeps its value between calls and makes an overlapping call return
        ' immediately.
        Static bInFunction As Boolean = False
        If bInFunction Then Exit Sub

        bInFunction = True

        RaiseLoggedEvent("Entering ProcessUpdatedUserImagesTimer ", LOG_TYPE.INFORMATION)

        Dim sSql As String
        Dim sErr As String

        sSql = "SELECT ID,PERSONID FROM LNL_UpdatedUsers"
        sErr = ""

        RaiseLoggedEvent("SQL: " & sSql, LOG_TYPE.Verbose)
        Dim bSuccess As Boolean = True

        ' The queue is read without a transaction; a Nothing result means the read failed, and
        ' sErr holds the reason.
        Dim dr As DataRowCollection = g_dbConn.GetDataRowsBySQL(sSql, Nothing, Nothing, sErr)
        If dr Is Nothing Then

            RaiseLoggedEvent("Error Processing LNL_UpdatedUsers: " & sErr, LOG_TYPE.Error)

            'Can't lock this table without shutting down OnGuard 
            If sErr.Contains("is Locked") Then

                ' A locked table counts as a failure and leads to a 30 second retry; any other
                ' read error leaves bSuccess True, so no retry is scheduled here.
                bSuccess = False
                'lets longer before polling again
                StartUsersUpdateTimer(30)

            End If
        Else

            Dim ids As New List(Of String)
            Dim userExternalIDs As New List(Of String)
            For Each row As DataRow In dr
                ids.Add(NullToString(row.Item("ID"), ""))
                userExternalIDs.Add(NullToString(row.Item("PERSONID"), ""))
            Next
            If userExternalIDs.Count > 0 Then

                bSuccess = CheckForUpdatedPicturesAndUpdate(userExternalIDs, sErr)

                ' Fingerprints are checked only when syncing them is enabled and the picture step
                ' succeeded.
                If m_bsync_fingerprints_from_onguard Then
                    If bSuccess Then

                        bSuccess = CheckForUpdatedFingerprintsAndUpdate(userExternalIDs, sErr)

                    End If
                End If


                If bSuccess Then
                    'delete the rows
                    sSql = "DELETE FROM LNL_UpdatedUsers WHERE ID IN ("
                    ' Only the IDs read at the start are deleted, so rows queued during processing
                    ' remain for the next run; IDs 4 and 9 give "DELETE FROM LNL_UpdatedUsers
                    ' WHERE ID IN (4,9)".
                    For Each sID As String In ids
                        sSql &= sID & ","
                    Next
                    sSql = sSql.TrimEnd(",")
                    sSql = sSql & ")"
                    sErr = ""
                    ' Any non-negative count, including zero rows deleted, counts as success.
                    bSuccess = g_dbConn.ExecuteNonQuery(sSql, sErr) >= 0

                    If Not bSuccess Then
                        RaiseLoggedEvent("Failed to Delete Data from LNL_UPdatedUsers: " & sErr, LOG_TYPE.Error)
                    Else
                        sErr = ""
                    End If
                Else
                    RaiseLoggedEvent("Failed to Check For Updated Pictures: " & sErr, LOG_TYPE.Error)

                End If

            End If

        End If


        ' On failure the queue rows are left in place and retried after 30 seconds; on success the
        ' timer is not restarted until another user is queued.
        If Not bSuccess Then StartUsersUpdateTimer(30)

        RaiseLoggedEvent("Done with ProcessUpdatedUserImagesTimer ", LOG_TYPE.INFORMATION)


        bInFunction = False

    End Sub


End Class
