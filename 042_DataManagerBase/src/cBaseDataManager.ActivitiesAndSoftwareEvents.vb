' Moves the activity rows queued for this data manager into the data manager, adding or modifying
' each one by type, and routes software events either to a message queue or straight to the
' database. SendXPressEntryActivitiesToDM reads the activities_for_data_managers queue in batches
' and groups the queue rows by type and activity id. It hands each group to
' SendXPEActivitiesOfTypeToDM, then passes the queue ids of the returned objects to
' XPEActivitiesForDMSentHandler, all inside one transaction per batch. StartWatchingTables and
' StopWatchingTables switch between the message queue and a one-second timer that drives
' ProcessSoftwareEvents, and InsertSoftwareEventObject picks its path by the same m_bEnableMSMQ
' flag. The serialize and deserialize members are overridable, so a subclass can change the event
' format in both directions at once.
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities
Imports Ralvaria.Models
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.MessageQueue
Imports System.Threading

Partial Public MustInherit Class cBaseDataManager
    Implements IDataManager

    'Unique identifier for this specific Data Manager

    ' Database connection

    'if True, activities should be sent to other DMs to create a shadow data set for redundancy

    'if True, use an MSMQ to record incoming software events


    Public Overridable Function SendXPressEntryActivitiesToDM(sender As Object) As Boolean Implements IDataManager.SendXPressEntryActivitiesToDM

        'Send the pending activities to the DM.

        If Not m_bActivitiesToDM Then
            ' When sending to the DM is switched off, nothing is read, nothing is logged, and the
            ' caller gets False.
            Return False
        End If

        Dim sErr As String = ""
        ' Stays True after the loop, so the only False results are the disabled switch above and a
        ' batch read that returns no row collection; exceptions inside a batch end the loop
        ' without changing it.
        Dim retVal As Boolean = True

        RaiseLoggedEvent("Entering SendXPressEntryActivitiesToDM", LOG_TYPE.DEBUG)

        Dim conn As System.Data.Common.DbConnection = Nothing
        Dim trans As System.Data.Common.DbTransaction = Nothing

        ' Starts True so the loop reads at least one batch; each pass then resets it from the size
        ' of the batch just read.
        Dim bFullBufferRead As Boolean = True

        'Another constraint on # of activities to send.
        'If a lot of activities are waiting to be sent,
        'The transaction might be too large leading to a server timeout. The below will
        'break up the processing in chunks of configured activity_sending_limit
        'until no activities are left to process
        Dim iActivityLimit As Integer = My.Settings.activity_sending_limit
        ' A zero or negative setting would make TOP select nothing, so the ACTIVITY_LIMIT constant
        ' is used instead.
        If iActivityLimit <= 0 Then
            iActivityLimit = ACTIVITY_LIMIT
        End If

        ' Each pass opens its own connection and transaction and commits one batch. With a limit
        ' of 500 and 1200 pending rows, the reads return 500, 500 and 200, and the short third
        ' read stops the loop. With exactly 1000 pending, a third read returns 0 rows and ends it.
        ' Rows left at processed = 0 by a failed send are read again by a later pass or call.
        While bFullBufferRead = True

            'activity id/ids of the activities_for_data_managers rows
            Dim lstActivityIDsAlarm As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            ' Each dictionary maps an id in the type's source table to every queue row id pointing
            ' at it, so several queue rows for one activity cause one send but are all marked
            ' processed together. The User dictionary holds muster activities and UserImg holds
            ' user row updates.
            Dim lstActivityIDsUser As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsVerify As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsBadge As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsUserImg As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsBadgeImg As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsPicture As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))
            Dim lstActivityIDsGroup As New Dictionary(Of Integer, System.Collections.Generic.List(Of Integer))

            Try
                ' Only unprocessed rows addressed to this DM's guid are taken, lowest queue id
                ' first, so the queue is drained in insertion order.
                Dim sSQLForXpeActivities = "SELECT TOP " & iActivityLimit & "  * from activities_for_data_managers adm " &
                    " WHERE processed = 0 AND adm.dm_guid= '" & m_DMGuid.ToString & "' ORDER by id ASC"

                Dim blk As System.Data.DataRowCollection
                ' Every query, add, modify and processed-flag update of the batch runs in this one
                ' transaction, so a failure anywhere rolls the whole batch back.
                conn = g_dbConn.CreateDbConnection("")
                conn.Open()
                trans = conn.BeginTransaction()

                blk = Nothing
                Try
                    ' A read that throws ends the loop after this pass, and its exception text is
                    ' appended to sErr for the log entry below.
                    blk = g_dbConn.GetDataRowsBySQL(sSQLForXpeActivities, conn, trans, sErr)
                Catch ex As Exception
                    bFullBufferRead = False
                    sErr &= GetExceptionText(ex, 25)
                End Try

                If blk Is Nothing Then
                    RaiseLoggedEvent("Error when Sending Activities: " & sErr, LOG_TYPE.ERROR)
                    ' The Finally block still runs on this Return, rolling back the open
                    ' transaction and closing the connection.
                    Return False
                End If

                'Keep looping only while a full buffer was read
                bFullBufferRead = (blk.Count >= iActivityLimit)


                ' An empty batch skips the commit, and the Finally block then rolls back the
                ' untouched transaction.
                If blk.Count > 0 Then

                    For Each row As DataRow In blk

                        ' activity_id points into the per-type source table, while id is the queue
                        ' row's own key; -1 replaces null values.
                        Dim iActivityid As Integer = NullToInteger(row.Item("activity_id"), -1)
                        Dim iActivityType As ActivityType = NullToInteger(row.Item("activity_type"), -1)
                        Dim iActivityCreatedByXpeid As Integer = NullToInteger(row.Item("id"), -1)

                        ' Rows with a type not listed here are never sent, and their queue rows
                        ' stay unprocessed.
                        Select Case iActivityType
                            Case ActivityType.ALARM_ACTIVITY
                                If lstActivityIDsAlarm.ContainsKey(iActivityid) Then
                                    lstActivityIDsAlarm.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsAlarm.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.MUSTER_ACTIVITY
                                If lstActivityIDsUser.ContainsKey(iActivityid) Then
                                    lstActivityIDsUser.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsUser.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.VERIFY_ACTIVITY
                                If lstActivityIDsVerify.ContainsKey(iActivityid) Then
                                    lstActivityIDsVerify.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsVerify.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.BADGE_ACTIVITY
                                If lstActivityIDsBadge.ContainsKey(iActivityid) Then
                                    lstActivityIDsBadge.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsBadge.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.USER_ROW_UPDATE
                                If lstActivityIDsUserImg.ContainsKey(iActivityid) Then
                                    lstActivityIDsUserImg.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsUserImg.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.BADGE_ROW_UPDATE
                                If lstActivityIDsBadgeImg.ContainsKey(iActivityid) Then
                                    lstActivityIDsBadgeImg.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsBadgeImg.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.PICTURE_ROW_UPDATE
                                If lstActivityIDsPicture.ContainsKey(iActivityid) Then
                                    lstActivityIDsPicture.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsPicture.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If

                            Case ActivityType.GROUP_USER_ROW_UPDATE
                                If lstActivityIDsGroup.ContainsKey(iActivityid) Then
                                    lstActivityIDsGroup.Item(iActivityid).Add(iActivityCreatedByXpeid)
                                Else
                                    lstActivityIDsGroup.Add(iActivityid, New List(Of Integer) From {iActivityCreatedByXpeid})
                                End If
                        End Select
                    Next

                    'Send the activities of each type
                    Dim LstUserImgAct As List(Of BaseData) = Nothing
                    ' Row updates for users, group memberships, badges and pictures are sent
                    ' before the alarm, muster, verify and badge activities of the same batch.
                    If lstActivityIDsUserImg.Count > 0 Then
                        LstUserImgAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.USER_ROW_UPDATE, lstActivityIDsUserImg, Nothing, Nothing, conn, trans)
                    End If

                    Dim lstGroupAct As List(Of BaseData) = Nothing
                    If lstActivityIDsGroup.Count > 0 Then
                        lstGroupAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.GROUP_USER_ROW_UPDATE, lstActivityIDsGroup, Nothing, Nothing, conn, trans)
                    End If

                    Dim LstBadgeImgAct As List(Of BaseData) = Nothing
                    If lstActivityIDsBadgeImg.Count > 0 Then
                        LstBadgeImgAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.BADGE_ROW_UPDATE, lstActivityIDsBadgeImg, Nothing, Nothing, conn, trans)
                    End If

                    Dim LstPictureAct As List(Of BaseData) = Nothing
                    If lstActivityIDsPicture.Count > 0 Then
                        LstPictureAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.PICTURE_ROW_UPDATE, lstActivityIDsPicture, Nothing, Nothing, conn, trans)
                    End If

                    Dim lstAlarmAct As List(Of BaseData) = Nothing
                    If lstActivityIDsAlarm.Count > 0 Then
                        lstAlarmAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.ALARM_ACTIVITY, lstActivityIDsAlarm, Nothing, Nothing, conn, trans)
                    End If

                    Dim lstUserAct As List(Of BaseData) = Nothing
                    If lstActivityIDsUser.Count > 0 Then
                        lstUserAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.MUSTER_ACTIVITY, lstActivityIDsUser, Nothing, Nothing, conn, trans)
                    End If

                    Dim lstVerifyAct As List(Of BaseData) = Nothing
                    If lstActivityIDsVerify.Count > 0 Then
                        ' The verify results are appended to the muster list so that the badge
                        ' call below matches badges against both muster and verify activities.
                        lstVerifyAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.VERIFY_ACTIVITY, lstActivityIDsVerify, Nothing, Nothing, conn, trans)
                        'the badge activities are matched against these as well
                        If lstUserAct Is Nothing Then lstUserAct = New List(Of BaseData)
                        For Each i In lstVerifyAct
                            lstUserAct.Add(i)
                        Next
                    End If

                    'badge activities need the muster data
                    Dim lstBadgeAct As List(Of BaseData) = Nothing
                    If lstActivityIDsBadge.Count > 0 Then
                        ' lstUserAct is passed as lstMusterActs, so a badge activity identical to
                        ' a muster or verify activity returned above is not added a second time.
                        lstBadgeAct = SendXPEActivitiesOfTypeToDM(sender, Ralvaria.Models.modXPEModelDataTypes.ActivityType.BADGE_ACTIVITY, lstActivityIDsBadge, lstUserAct, Nothing, conn, trans)
                    End If

                    'Collect the ids of all processed rows
                    Dim lstActivitiesFinished As New List(Of Integer)
                    ' Each returned object's id is looked up in its type's dictionary to recover
                    ' every queue row id pointing at it; an object whose id is not a key there
                    ' contributes nothing.
                    If lstAlarmAct IsNot Nothing Then
                        For Each x In lstAlarmAct
                            If lstActivityIDsAlarm.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsAlarm.Item(x.id))
                            End If
                        Next
                    End If

                    ' At this point lstUserAct also holds the verify results, and their ids are
                    ' looked up in the muster dictionary.
                    If lstUserAct IsNot Nothing Then
                        For Each x In lstUserAct
                            If lstActivityIDsUser.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsUser.Item(x.id))
                            End If
                        Next
                    End If

                    If lstVerifyAct IsNot Nothing Then
                        For Each x In lstVerifyAct
                            If lstActivityIDsVerify.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsVerify.Item(x.id))
                            End If
                        Next
                    End If

                    If lstBadgeAct IsNot Nothing Then
                        For Each x In lstBadgeAct
                            If lstActivityIDsBadge.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsBadge.Item(x.id))
                            End If
                        Next
                    End If

                    If LstUserImgAct IsNot Nothing Then
                        For Each x In LstUserImgAct
                            If lstActivityIDsUserImg.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsUserImg.Item(x.id))
                            End If
                        Next
                    End If

                    If lstGroupAct IsNot Nothing Then
                        For Each x In lstGroupAct
                            If lstActivityIDsGroup.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsGroup.Item(x.id))
                            End If
                        Next
                    End If

                    If LstBadgeImgAct IsNot Nothing Then
                        For Each x In LstBadgeImgAct
                            If lstActivityIDsBadgeImg.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsBadgeImg.Item(x.id))
                            End If
                        Next
                    End If

                    If LstPictureAct IsNot Nothing Then
                        For Each x In LstPictureAct
                            If lstActivityIDsPicture.ContainsKey(x.id) Then
                                lstActivitiesFinished.AddRange(lstActivityIDsPicture.Item(x.id))
                            End If
                        Next
                    End If


                    ' Only queue rows behind returned objects are flagged; rows whose send met a
                    ' connection failure are left out and stay processed = 0.
                    If lstActivitiesFinished.Count > 0 Then
                        'Say that the activities were successfully sent to the server
                        XPEActivitiesForDMSentHandler(lstActivitiesFinished, conn, trans)
                    End If

                    ' The commit writes the flags and the activity work together; trans is set to
                    ' Nothing so the Finally block does not roll back a committed transaction.
                    trans.Commit()
                    trans.Dispose()
                    trans = Nothing
                End If
            Catch ex As Exception
                ' Any failure inside the batch ends the loop, so a batch that keeps failing is not
                ' retried within this call.
                bFullBufferRead = False
                If trans IsNot Nothing Then
                    trans.Rollback()
                    trans.Dispose()
                    trans = Nothing
                End If
            Finally
                ' This is reached with a live transaction after the early Return and after an
                ' empty batch; rolling back there leaves no changes behind.
                If trans IsNot Nothing Then
                    trans.Rollback()
                    trans.Dispose()
                    trans = Nothing
                End If

                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                    conn = Nothing
                End If
            End Try

        End While

        RaiseLoggedEvent("Done with SendXPressEntryActivitiesToDM", LOG_TYPE.DEBUG)

        SendXPressEntryActivitiesToDM = retVal
    End Function

    ''' <summary>
    ''' Loads the source rows for one activity type, pushes each into the data manager, and returns
    ''' the objects whose queue rows may be marked processed. It returns Nothing when the dictionary
    ''' has no keys. lstMusterActs is consulted only for the badge, muster and verify types.
    ''' </summary>
    Protected Overridable Function SendXPEActivitiesOfTypeToDM(ByVal sender As Object, ByVal iType As ActivityType, lstActivityIDs As Dictionary(Of Integer, System.Collections.Generic.List(Of Integer)), Optional ByVal lstMusterActs As List(Of BaseData) = Nothing, Optional ByVal objAdditionalInput As Object = Nothing, Optional ByVal conn As System.Data.Common.DbConnection = Nothing, Optional ByVal trans As System.Data.Common.DbTransaction = Nothing) As List(Of BaseData)
        Dim sSQL As String = ""
        Dim sErr As String = ""
        Dim sIDList As String = ""

        ' Keys 7 and 12 give "7,12,", which becomes "7,12" once the trailing comma is trimmed.
        For Each activityId As Integer In lstActivityIDs.Keys
            sIDList &= activityId & ","
        Next
        sIDList = sIDList.TrimEnd(",")

        If String.IsNullOrEmpty(sIDList) Then
            Return Nothing
        End If

        Select Case iType
            Case ActivityType.BADGE_ACTIVITY
                ' Badge activities that already carry an external_id are filtered out, as are
                ' deleted verify and alarm activities and muster activities that have a muster_id;
                ' filtered ids simply do not come back from the query.
                sSQL = "SELECT * from badge_activities LEFT OUTER JOIN badges on badge_activities.badge_id = badges.id " &
                            " WHERE (badge_activities.external_id IS NULL OR badge_activities.external_id = '') " &
                            " AND badge_activities.id IN (" & sIDList & ") " &
                            " ORDER BY badge_activities.updated_at ASC"

            Case ActivityType.VERIFY_ACTIVITY
                sSQL = "SELECT * from verify_activities " &
                " WHERE  verify_activities.deleted_at IS NULL " &
                " AND verify_activities.id IN (" & sIDList & ") " &
                 " ORDER BY verify_activities.updated_at ASC"
            Case ActivityType.MUSTER_ACTIVITY
                sSQL = "SELECT m1.*, 1 FROM muster_activities m1" &
                    " LEFT JOIN users ON users.id = m1.user_id" &
                    " WHERE m1.muster_id IS NULL" &
                    " AND m1.deleted_at IS NULL AND m1.id IN (" & sIDList & ")"

            Case ActivityType.ALARM_ACTIVITY
                sSQL = "SELECT * FROM alarm_activities" &
                    " WHERE deleted_at IS NULL" &
                 " AND id IN (" & sIDList & ") ORDER BY alarm_activities.updated_at ASC"
            Case ActivityType.USER_ROW_UPDATE
                sSQL = "SELECT * FROM users WHERE id IN (" & sIDList & ")"
            Case ActivityType.BADGE_ROW_UPDATE
                sSQL = "SELECT * FROM badges WHERE id IN (" & sIDList & ")"
            Case ActivityType.PICTURE_ROW_UPDATE
                sSQL = "SELECT * FROM pictures WHERE id IN (" & sIDList & ")"
            Case ActivityType.GROUP_USER_ROW_UPDATE
                sSQL = "SELECT * FROM groups_users WHERE id IN (" & sIDList & ")"
        End Select

        Dim blk As System.Data.DataRowCollection = Nothing
        Dim lstActivities As New List(Of BaseData)
        Dim lstDataErrActivities As New List(Of BaseData)
        Dim bHaveTypeOfRecordNotFound As Boolean = False

        RaiseLoggedEvent("DB Query:  " & sSQL, LOG_TYPE.DEBUG)
        Try
            'Get the activities
            blk = g_dbConn.GetDataRowsBySQL(sSQL, conn, trans, sErr)


            ' When the filters leave no row at all, each requested id gets a bare BaseData so the
            ' caller marks every queue row processed. If only some rows come back, the missing ids
            ' are not returned and their queue rows stay unprocessed.
            If blk.Count = 0 Then
                'None of the records were found; mark all of them as processed
                For Each i As Integer In lstActivityIDs.Keys
                    Dim be As New BaseData
                    be.id = i
                    lstActivities.Add(be)
                Next

            Else
                'Fill these activities up with data and send them
                For Each row As DataRow In blk
                    Dim act As BaseData = Nothing
                    ' True routes the activity types to AddActivity; the row-update types below
                    ' clear it and set bIsUpdateOp, which routes them to ModifyExternalRecord.
                    Dim bIgnoreAddActivityStep As Boolean = True ' Add operation
                    Dim bIsUpdateOp As Boolean = False ' Edit & Delete

                    'Get the data objects
                    Select Case iType
                        Case ActivityType.BADGE_ACTIVITY
                            act = New BadgeActivityData(row)
                        Case ActivityType.MUSTER_ACTIVITY
                            act = New MusterActivityData(row)
                        Case ActivityType.VERIFY_ACTIVITY
                            act = New VerifyActivityData(row)
                        Case ActivityType.ALARM_ACTIVITY
                            act = New AlarmActivityData(row)
                        Case ActivityType.USER_ROW_UPDATE
                            act = New UserData(row)
                            bIgnoreAddActivityStep = False
                            bIsUpdateOp = True
                        Case ActivityType.GROUP_USER_ROW_UPDATE
                            act = New GroupUserData(row)
                            bIgnoreAddActivityStep = False
                            bIsUpdateOp = True
                        Case ActivityType.BADGE_ROW_UPDATE
                            act = New BadgeData(row)
                            bIgnoreAddActivityStep = False
                            bIsUpdateOp = True
                        Case ActivityType.PICTURE_ROW_UPDATE
                            act = New PictureData(row)
                            bIgnoreAddActivityStep = False
                            bIsUpdateOp = True
                    End Select

                    'An activity that matches one of the given muster activities is not added
                    If Not lstMusterActs Is Nothing Then
                        ' A match needs user, reader, badge number and timestamp to be equal. A
                        ' matching badge activity ends up with both flags False, so neither
                        ' AddActivity nor ModifyExternalRecord runs. iResult then keeps its start
                        ' value of 2, which lands in the data-error case, so the activity is still
                        ' marked processed.
                        For Each actUser As ActivityData In lstMusterActs
                            Select Case iType
                                Case ActivityType.BADGE_ACTIVITY, ActivityType.MUSTER_ACTIVITY, ActivityType.VERIFY_ACTIVITY
                                    ' The cast expects act to be an ActivityData, which the three
                                    ' types allowed in this case produce.
                                    With CType(act, ActivityData)
                                        If actUser.user_id = .user_id AndAlso actUser.reader_id = .reader_id AndAlso actUser.badge_no = .badge_no AndAlso actUser.timestamp = .timestamp Then
                                            bIgnoreAddActivityStep = False
                                            Exit For
                                        End If
                                    End With

                            End Select
                        Next
                    End If

                    sErr = ""
                    ' 2 is the result that stands when neither call below runs.
                    Dim iResult As ACTIVITY_RESULT = CType(2, ACTIVITY_RESULT)
                    If bIgnoreAddActivityStep Then

                        iResult = AddActivity(act, sender, sErr, conn, trans)

                    ElseIf bIsUpdateOp Then
                        iResult = ModifyExternalRecord(act, sender, sErr, conn, trans)
                        If iResult <> ACTIVITY_RESULT.SUCCESS Then
                            RaiseLoggedEvent("Error in ModifyExternalRecord: " & sErr, LOG_TYPE.ERROR)
                        End If
                    End If

                    ' Codes -2 and -1 are left out of the result so the queue row is retried
                    ' later. Codes 1, 2 and 3 are still returned and marked processed, and any
                    ' other code leaves the row unmarked.
                    Select Case iResult
                        Case -2, -1
                            'Connection/Communication Failure
                            'Activity not marked processed
                            RaiseLoggedEvent("Connection Error in AddActivity with ID " & row.Item("id") & ". Retry in SendXPressEntryActivitiesToDM: " & sErr, LOG_TYPE.ERROR)
                        Case 1, 2
                            'Ignore this error. Invalid data issue
                            'mark "processed"
                            RaiseLoggedEvent("Data / Other Error in AddActivity with ID " & row.Item("id") & ": " & sErr, LOG_TYPE.ERROR)
                            lstDataErrActivities.Add(act)
                        Case 0
                            'Succesfully added activity into table
                            lstActivities.Add(act)
                        Case 3
                            ' Code 3 counts as handled, but it suppresses the all-successful debug
                            ' message below.
                            bHaveTypeOfRecordNotFound = True
                            lstActivities.Add(act)
                    End Select

                Next

                If Not bHaveTypeOfRecordNotFound AndAlso lstActivities.Count > 0 Then
                    'we successfully processed all activities
                    RaiseLoggedEvent(lstActivities.Count & " activities successfully processed!", LOG_TYPE.DEBUG)
                End If

                ' Data-error activities are merged only after the loop, so if an exception stops
                ' the loop, the ones gathered before it are not returned.
                If lstDataErrActivities.Count > 0 Then
                    'Some Data errors occured with Activities; these are marked processed as well.
                    RaiseLoggedEvent(lstDataErrActivities.Count & " activities with data / other errors marked processed.", LOG_TYPE.DEBUG)
                    lstActivities.AddRange(lstDataErrActivities)
                    lstDataErrActivities.Clear()
                End If
            End If 'If blk.Count = 0 Then

        Catch ex As Exception
            ' The exception is logged and whatever lstActivities holds so far is still returned to
            ' the caller.
            RaiseLoggedEvent("Error in SendXPressEntryActivitiesToDM: " & ex.Message & vbCrLf & sErr, LOG_TYPE.ERROR)
        End Try

        SendXPEActivitiesOfTypeToDM = lstActivities
    End Function


    ''' <summary>
    ''' Runs on the caller's connection and transaction, so the processed flags commit or roll back
    ''' together with the batch that was sent. For example, ids 15, 16 and 20 give WHERE id IN
    ''' (15,16,20).
    ''' </summary>
    Public Sub XPEActivitiesForDMSentHandler(lst As List(Of Integer), conn As System.Data.Common.DbConnection, trans As System.Data.Common.DbTransaction)
        'update activities_for_data_managers with processed =1
        Dim sErr As String = ""

        ' The count is logged before the empty check, so an empty list still produces this log
        ' entry.
        RaiseLoggedEvent("XPE Activities Sent for DM " & lst.Count, LOG_TYPE.DATABASE)

        Try

            'mark these activities as sent
            If lst.Count = 0 Then Exit Sub
            Dim sIDList As String = ""
            For Each i In lst
                sIDList &= i & ","
            Next
            If String.IsNullOrEmpty(sIDList) Then
                Exit Sub
            End If
            sIDList = sIDList.TrimEnd(",")
            g_dbConn.ExecuteNonQuery("UPDATE activities_for_data_managers set processed=1,updated_at=NOW() WHERE id IN (" & sIDList & ")", sErr, conn, trans)
        Catch ex As Exception
            RaiseLoggedEvent("Error in XPEActivitiesForDMSentHandler: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
            ' Rethrowing hands the failure to the caller's Catch, which rolls back the batch so
            ' none of its queue rows are flagged.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' With the message queue enabled, events arrive through it; otherwise the queue is stopped and
    ''' a polling timer may take over.
    ''' </summary>
    Public Overridable Sub StartWatchingTables() Implements IDataManager.StartWatchingTables


        'Starts the watching of real-time and missed events
        If m_bEnableMSMQ Then
            StartMessageQueue()
        Else
            StopMessageQueue()

            ' The timer is started only in these two programs (named by the AppDomain: under mono-service the
            ' process is mono-service).
            Dim sProgram As String = IO.Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName)
            If sProgram = "XPressEntryService" OrElse sProgram = "XPressEntryDataManagerTestApp" Then
                ' The timer runs only when the process name matches one of the two programs and
                ' DoesChildDeclareFunction reports ProcessSoftwareEvents for the runtime type; any
                ' other host gets neither queue nor timer.
                If DoesChildDeclareFunction("ProcessSoftwareEvents", Me.GetType) Then

                    'Process every second
                    SyncLock objProcessSoftwareEventsLock
                        ' The lock keeps concurrent starts from creating two timers, and an
                        ' existing timer is re-armed rather than replaced. Both arguments of 1000
                        ' mean a first tick after one second and one tick every second after that.
                        If tmrProcessSoftwareEvents Is Nothing Then
                            tmrProcessSoftwareEvents = New System.Threading.Timer(New TimerCallback(AddressOf ProcessSoftwareEvents), Nothing, 1000, 1000)
                        Else
                            tmrProcessSoftwareEvents.Change(1000, 1000)
                        End If
                    End SyncLock
                End If
            End If

        End If


    End Sub

    Public Overridable Sub StopWatchingTables() Implements IDataManager.StopWatchingTables


        'Stop watching the table

        StopMessageQueue()

        ' Changing to Infinite stops further ticks before disposal, and clearing the field lets a
        ' later StartWatchingTables build a new timer.
        If tmrProcessSoftwareEvents IsNot Nothing Then
            tmrProcessSoftwareEvents.Change(Timeout.Infinite, Timeout.Infinite)
            tmrProcessSoftwareEvents.Dispose()
            tmrProcessSoftwareEvents = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Paired with DeserializeSoftwareEventObject; a subclass that overrides one should override
    ''' the other so queued text can be read back.
    ''' </summary>
    Public Overridable Function SerializeSoftwareEventObject(ByVal obj As Object) As String

        SerializeSoftwareEventObject = SerializeDatatoB64(obj)

    End Function

    Protected Overridable Function DeserializeSoftwareEventObject(ByVal obj As String) As Object
        DeserializeSoftwareEventObject = DeSerializeDataFromB64(obj)
    End Function

    Protected Overridable Function GetDeserializedObjectEventText(ByVal obj As String) As String

        ' Returns an empty string unless a subclass overrides it.
        GetDeserializedObjectEventText = ""
    End Function
    ''' <summary>
    ''' The interface implementation forwards to the overridable method, so interface callers reach
    ''' a subclass's override.
    ''' </summary>
    Private Function IDataManager_GetDeserializedObjectEventText(obj As String) As String Implements IDataManager.GetDeserializedObjectEventText
        Return GetDeserializedObjectEventText(obj)
    End Function

    Protected Function InsertSoftwareEventObject(ByVal obj As Object, ByRef sErr As String, Optional sUniqueExternalID As String = "",
                                                    Optional ByVal bAlreadySerialized As Boolean = False, Optional ByVal lType As modDataManagerEnums.LISTS = modDataManagerEnums.LISTS.ALL) As Boolean
        'Is DM configured to write to MSMQ?
        Dim retVal As Boolean = True

        ' Follows the same switch as StartWatchingTables. sUniqueExternalID and lType reach only
        ' the database path; the queue path ignores them.
        If m_bEnableMSMQ Then
            'Yes
            'Just write to the MSMQ buffer
            retVal = InsertSoftwareEventObjectIntoMessageQueue(obj, sErr, bAlreadySerialized)
        Else
            'No
            'Write directly to the database
            retVal = InsertSoftwareEventObjectIntoDatabase(obj, lType, False, sErr, sUniqueExternalID, bAlreadySerialized)
        End If

        ' A failure on either path is logged here with the sErr text that path left behind.
        If Not retVal Then
            RaiseLoggedEvent("Failed TypeOf insert software event into queue- " & sErr, LOG_TYPE.ERROR)
        End If

        InsertSoftwareEventObject = retVal

    End Function

    ''' <summary>
    ''' Returns False and logs for a null object or for any exception from serializing or sending;
    ''' otherwise it returns True once the send completes.
    ''' </summary>
    Protected Overridable Function InsertSoftwareEventObjectIntoMessageQueue(ByVal obj As Object, ByRef sErr As String, Optional ByVal bAlreadySerialized As Boolean = False) As Boolean
        Dim retVal As Boolean = False
        If obj IsNot Nothing Then
            Try

                Dim objToSend As Object = Nothing

                ' bAlreadySerialized lets a caller pass text already produced by
                ' SerializeSoftwareEventObject without encoding it twice.
                If bAlreadySerialized = False Then
                    'Serialize the object before queueing
                    objToSend = SerializeSoftwareEventObject(obj)
                Else
                    objToSend = obj
                End If
                msgQProcessor.SendMessage(objToSend)

                retVal = True

            Catch ex As Exception
                RaiseLoggedEvent("Error in Message Queue Insert: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                retVal = False
            End Try
        Else
            RaiseLoggedEvent("Message Queue object is null", LOG_TYPE.ERROR)
            retVal = False
        End If
        InsertSoftwareEventObjectIntoMessageQueue = retVal

    End Function

End Class
