' Drives the Messages tab of the main form and holds a few general helpers. Picking a control
' message type decides which input panel is shown. The send button checks the inputs, builds the
' message text for that type and saves one message per recipient reader inside a single
' transaction, then reloads the tab. Context-menu items and buttons acknowledge, unacknowledge or
' delete messages with direct SQL and then refresh the unread alert. The acknowledge-all button
' reads the filter dictionary m_dicMessageSearchFilterParameters, which the search button fills
' through the filter dialog; the remaining helpers filter digits, read MSI properties, prompt the
' user and soft-delete or restore child rows.
Imports XPressEntry.modLoggedInUser
Imports XPressEntry.clsAppConfig
Imports Ralvaria.Forms
Imports MailBee
Imports Ralvaria.Utilities
Imports System.Data.Common
Imports Ralvaria.DatabaseSync.modDatabase
Imports ScheduleTimer

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

#Region "Member Variables"
    Private dd As Boolean

#End Region

#Region "Form Specific Things"
    Private Sub FillMessagesFileCombo()
        ' Lists only files whose deleted_at is NULL, newest first. Each entry is shown as "version
        ' : file_name" using the SQL || concatenation operator, and the row id is kept as the
        ' item's ID.
        FillComboBoxFromDB(cboMessageFileName, "SELECT version || ' : ' || file_name as file_name, id FROM download_files WHERE deleted_at IS NULL ORDER BY created_at DESC", "", True, -1, True, "file_name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
    End Sub
    Private Sub cboMessageType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboMessageType.SelectedIndexChanged
        ' The cast gives Nothing when no item is selected, so clearing the combo leaves the panels
        ' unchanged.
        Dim selMessageType = CType(cboMessageType.SelectedItem, ItemWithID)
        If Not selMessageType Is Nothing Then
            Select Case CType(selMessageType.ID, XPE_CONTROL_MESSAGES)
                ' The acknowledgement message types have no body, so selecting one leaves the
                ' panels exactly as they were.
                Case XPE_CONTROL_MESSAGES.CUSTOM_MESSAGE_ACK, XPE_CONTROL_MESSAGES.INSTALL_HH_SOFTWARE_ACK, XPE_CONTROL_MESSAGES.RESTART_SOFTWARE_ACK _
                                     , XPE_CONTROL_MESSAGES.RESTART_HH_ACK, XPE_CONTROL_MESSAGES.UPLOAD_AND_CHECK_HH_DB_ACK, XPE_CONTROL_MESSAGES.VACUUM_HH_DATABASE_ACK _
                                     , XPE_CONTROL_MESSAGES.RUN_SCRIPT_ACK, XPE_CONTROL_MESSAGES.REMOTE_CONTROL_ACK, XPE_CONTROL_MESSAGES.RUN_SQL_ACK, XPE_CONTROL_MESSAGES.RUN_SCALAR_SQL_ACK _
                                     , XPE_CONTROL_MESSAGES.DB_INTEGRITY_CHECK_ACK, XPE_CONTROL_MESSAGES.DB_RESET_AND_UPDATE_ACK
                Case XPE_CONTROL_MESSAGES.CUSTOM_MESSAGE
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()

                    pnlCustomMessage.BringToFront()
                    ' The custom-message panel is shared by several types, so its header has to be
                    ' reset here in case another type changed it.
                    lblCustomMessageHeader.Text = GetLocalizedResource("frmMain_10069_Custom_Message")

                Case XPE_CONTROL_MESSAGES.INSTALL_HH_SOFTWARE
                    pnlMessageFileInfo.Show()
                    pnlCustomMessage.Hide()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()

                    pnlMessageFileInfo.BringToFront()

                Case XPE_CONTROL_MESSAGES.RESTART_HH
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.Show()

                    pnlMessageOther.BringToFront()
                    txtMessageOtherInfo.Text = GetLocalizedResource("frmMain_10080_This_will_restart_the_device_as_if_youd_pressed_the_reset_button")

                Case XPE_CONTROL_MESSAGES.RESTART_SOFTWARE
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Hide()
                    pnlMessageOther.Show()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()
                    txtMessageOtherInfo.Text = GetLocalizedResource("frmMain_10086_This_will_restart_just_the_handheld_software")

                Case XPE_CONTROL_MESSAGES.UPLOAD_AND_CHECK_HH_DB
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.Show()
                    pnlMessageOther.BringToFront()
                    txtMessageOtherInfo.Text = GetLocalizedResource("frmMain_10092_This_will_Upload_a_copy_of_the_handheld_database_and_validate_the_data_integrity")

                Case XPE_CONTROL_MESSAGES.VACUUM_HH_DATABASE
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Hide()
                    pnlMessageOther.Show()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()
                    txtMessageOtherInfo.Text = GetLocalizedResource("frmMain_10098_This_will_compress_and_defragment_the_handheld_dataabse_It_can_take_a_while")

                Case XPE_CONTROL_MESSAGES.RUN_SCRIPT
                    lblCustomMessageHeader.Text = GetLocalizedResource("frmMain_10100_bat_or_other_script_file")
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.REMOTE_CONTROL
                    lblCustomMessageHeader.Text = GetLocalizedResource("frmMain_10106_IP_or_Name_of_Remote_Control_Host")
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.RUN_SQL
                    lblCustomMessageHeader.Text = "SQL Non-Query"
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.RUN_SCALAR_SQL
                    lblCustomMessageHeader.Text = "Scalar SQL Query"
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.UPLOAD_FILE
                    lblCustomMessageHeader.Text = "Send File to Server"
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.DB_INTEGRITY_CHECK
                    lblCustomMessageHeader.Text = "Run a DB Integrity Check on Device"
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.DB_RESET_AND_UPDATE
                    lblCustomMessageHeader.Text = "Wipe the device and have it download all data again."
                    pnlMessageFileInfo.Hide()
                    pnlCustomMessage.Show()
                    pnlMessageOther.Hide()
                    pnlResendActivity.Hide()
                    pnlMessageOther.BringToFront()

                Case XPE_CONTROL_MESSAGES.RESEND_BADGE_ACTIVITIES

                    ' Clearing both pickers makes each new resend request start from fresh dates
                    ' rather than from the last range entered.
                    dtpActStartDate.ResetText()
                    dtpActEndDate.ResetText()

                    pnlResendActivity.Show()
                    pnlCustomMessage.Hide()
                    pnlMessageOther.Hide()
                    pnlMessageFileInfo.Hide()

                    pnlResendActivity.BringToFront()

            End Select
        End If
    End Sub

    Private Sub btnSendCanned_Click(sender As System.Object, e As System.EventArgs) Handles btnSendCanned.Click
        Dim selReader As ItemWithID
        Dim selReaderID As Integer = -1
        Dim sMsg As String = ""
        Dim iSourceUser As Integer = -1
        Dim bSendToAllReadersInsteadOfIndividual As Boolean = False

        ' One timestamp is taken before the loop so that every recipient row saved below carries
        ' the same UTC check-in time.
        Dim dtCheckInTime As String = Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")
        Dim selCMT As XPE_CONTROL_MESSAGES = XPE_CONTROL_MESSAGES.NULL

        ' Gives NULL when no message type is chosen, which the check below rejects before any
        ' other validation runs.
        selCMT = ItemWithID.GetComboIDValue(cboMessageType, XPE_CONTROL_MESSAGES.NULL)
        If selCMT = XPE_CONTROL_MESSAGES.NULL Then
            MsgBox(GetLocalizedResource("frmMain_10126_Message_Type_is_Required"), MsgBoxStyle.Exclamation, GetLocalizedResource("frmMain_10126_1_Warning"))
            Exit Sub
        End If

        If selCMT = XPE_CONTROL_MESSAGES.INSTALL_HH_SOFTWARE Then
            If cboMessageFileName.SelectedItem Is Nothing Then
                MsgBox("A file must be selected.", MsgBoxStyle.Exclamation, GetLocalizedResource("frmMain_10126_1_Warning"))
                Exit Sub
            End If
            ' Produces two lines, for example "ROUTE=/files/file_id=7" followed by "ARGS=" and the
            ' extra arguments text; the ARGS line is still present when that text is empty.
            sMsg = "ROUTE=/files/file_id=" & cboMessageFileName.SelectedItem.ID & ControlChars.CrLf & "ARGS=" & txtAdditionArguments.Text
        ElseIf selCMT = XPE_CONTROL_MESSAGES.RESEND_BADGE_ACTIVITIES Then
            ' Only the date part is compared with the current moment, so a start date of today
            ' passes because its midnight is already in the past.
            If dtpActStartDate.Value.Date <= Now() Then
                If dtpActEndDate.Value.Date <= Now() Then

                Else
                    MsgBox("Activity start date and end date could not be in future.")
                    Exit Sub
                End If
            Else
                MsgBox("Activity start date and end date could not be in future.")
                Exit Sub
            End If

            If dtpActEndDate.Value.Date < dtpActStartDate.Value.Date Then
                MsgBox("Activity end date could not be greater than start date.")
                Exit Sub
            End If


            ' The range is sent as two UTC timestamps joined by "&", start first, for example
            ' "2023-01-01 05:00:00&2023-01-05 05:00:00".
            sMsg = dtpActStartDate.Value.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss") & "&" & dtpActEndDate.Value.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sMsg = txtMessage.Text
        End If

        iSourceUser = LoggedInUser.UserID

        'If the first one is selected, send the message to everyone
        If clbMessageReaders.SelectedIndices.Count = 0 Then
            MsgBox(GetLocalizedResource("frmMain_10141_Must_have_a_reader_selected"), MsgBoxStyle.Exclamation, GetLocalizedResource("frmMain_10126_1_Warning"))
            Exit Sub
        ElseIf clbMessageReaders.GetSelected(0) Then
            bSendToAllReadersInsteadOfIndividual = True
        End If

        Dim conn As DbConnection = Nothing
        Dim trans As DbTransaction = Nothing

        Dim sErr As String = ""

        Try
            conn = NewDBConnection(g_sConn)
            conn.Open()
            ' All recipient rows share one transaction, so a failure on any reader leaves none of
            ' the messages saved.
            trans = conn.BeginTransaction

            If bSendToAllReadersInsteadOfIndividual Then
                ' In broadcast mode SaveMessage is called once for every item in the list, using
                ' the ID of each item.
                For Each selReader In clbMessageReaders.Items
                    selReaderID = selReader.ID
                    SaveMessage(selCMT, sMsg, iSourceUser, selReaderID, -1, dtCheckInTime, 1, sErr, conn, trans)
                Next
            Else
                ' Recipients here come from the checked boxes, whereas the validation above tested
                ' the list selection.
                For i As Integer = 0 To clbMessageReaders.CheckedIndices.Count - 1
                    'Skip everyone, unless the user explicitely selects that as the first item
                    selReaderID = CInt(CType(clbMessageReaders.Items(clbMessageReaders.CheckedIndices(i)), ItemWithID).ID)
                    SaveMessage(selCMT, sMsg, iSourceUser, selReaderID, -1, dtCheckInTime, 1, sErr, conn, trans)
                Next
            End If

            ' After a successful commit trans is set to Nothing, so the Finally block rolls back
            ' only when an exception stopped the code before this point.
            trans.Commit()

            trans.Dispose()
            trans = Nothing
        Catch ex As Exception
            ' A failed save is written to the application log and no dialog is shown; the tab is
            ' still reloaded below.
            AddToAppSpecificDatabaseLog(GetLocalizedResource("frmMain_10175_Error_Saving_Message_") & GetExceptionText(ex, 25), CType(1, Logging.LOG_TYPE), CType(0, Logging.LOG_SOURCE))
        Finally
            'Not sure what else to do if this throws an exception
            If Not trans Is Nothing Then
                trans.Rollback()
                trans.Dispose()
                trans = Nothing
            End If
            If Not conn Is Nothing Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try

        ' Runs whether or not the save succeeded, so the grid always reflects what is actually
        ' stored in the database.
        LoadMessagesTab()
        XPE_UpdateCachedVersionsResponse()
    End Sub

    Private Sub MarkAcknowledgedToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MarkAcknowledgedToolStripMenuItem.Click
        If dgvMessages.SelectedRows.Count > 0 Then
            Dim ids As String = ""
            For Each selRow As DataGridViewRow In dgvMessages.SelectedRows
                ' Builds a comma-separated id list; for example, rows with ids 4 and 9 give "4,9,"
                ' and the TrimEnd below reduces this to "4,9".
                Dim iMessageID As Integer = CType(selRow.DataBoundItem("id"), Integer)
                ids &= iMessageID & ","
                ' The row font and the bound "acknowledged" value are updated in place, so the
                ' grid matches the database without a reload.
                selRow.DefaultCellStyle.Font = New System.Drawing.Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Regular)
                selRow.DataBoundItem("acknowledged") = True
            Next

            ids = ids.TrimEnd(","c)

            ' A single UPDATE covers every selected row. updated_at is stamped with the database's
            ' NOW() rather than the client clock.
            Dim sql As String = "UPDATE messages set acknowledged = 1, updated_at=NOW() " &
                " WHERE id IN (" & ids & ")"
            Dim sErr As String = ""
            ExecuteNonQuery(sql, sErr, Nothing, Nothing, 0)
            UpdateMessagesAlert()
        End If
    End Sub

    Private Sub MarkUnacknowledgedToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MarkUnacknowledgedToolStripMenuItem.Click
        If dgvMessages.SelectedRows.Count > 0 Then
            Dim ids As String = ""
            For Each selRow As DataGridViewRow In dgvMessages.SelectedRows
                Dim iMessageID As Integer = CType(selRow.DataBoundItem("id"), Integer)
                ids &= iMessageID & ","
                ' Bold marks a message as unread in the grid, which mirrors the regular font used
                ' when marking it read.
                selRow.DefaultCellStyle.Font = New System.Drawing.Font(dgvMessages.DefaultCellStyle.Font, FontStyle.Bold)
                selRow.DataBoundItem("acknowledged") = False
            Next

            ids = ids.TrimEnd(","c)

            Dim sql As String = "UPDATE messages set acknowledged = 0, updated_at=NOW() WHERE id IN (" & ids & ")"
            Dim sErr As String = ""
            ExecuteNonQuery(sql, sErr, Nothing, Nothing, 0)

            UpdateMessagesAlert()
        End If
    End Sub

    Private Sub ToolStripMenuItemDeleteMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDeleteMessage.Click
        If dgvMessages.SelectedRows.Count > 0 Then
            Dim ids As String = ""
            For Each selRow As DataGridViewRow In dgvMessages.SelectedRows
                Dim iMessageID As Integer = CType(selRow.DataBoundItem("id"), Integer)
                ids &= iMessageID & ","
                ' The rows are removed from the grid here and the database delete below uses the
                ' collected ids, so the tab is not reloaded afterwards.
                dgvMessages.Rows.Remove(selRow)
            Next

            ids = ids.TrimEnd(","c)

            Dim sql As String = "DELETE FROM messages WHERE id IN (" & ids & ")"
            Dim sErr As String = ""
            ExecuteNonQuery(sql, sErr, Nothing, Nothing, 0)

            ' Refreshes the unread alert so that it no longer counts the deleted messages.
            UpdateMessagesAlert()
        End If
    End Sub

    Private Sub btnAcknowledgeAllMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAcknowledgeAllMessages.Click
        Dim sWhere As String = ""
        ' The filter comes from the search dialog, and an empty or missing WhereClause means no
        ' filter is active.
        If Not m_dicMessageSearchFilterParameters Is Nothing AndAlso m_dicMessageSearchFilterParameters.ContainsKey("WhereClause") Then
            sWhere = m_dicMessageSearchFilterParameters("WhereClause")
        End If

        Dim eDR As DialogResult = DialogResult.Cancel
        ' The confirmation text depends on whether every message or only the filtered ones would
        ' be marked.
        If sWhere = "" Then
            eDR = MsgBox(GetLocalizedResource("frmMain_13207_Are_you_sure_you_want_to_mark_ALL_messages_as_read"), MsgBoxStyle.OkCancel, GetLocalizedResource("frmMain_13207_1_Mark_All_Read"))
        Else
            eDR = MsgBox(GetLocalizedResource("frmMain_13209_Are_you_sure_you_want_to_mark_all_filtered_messages_as_read"), MsgBoxStyle.OkCancel, GetLocalizedResource("frmMain_13209_1_Mark_Filtered_Messages_Read"))
        End If

        If eDR = DialogResult.OK Then
            Dim sql As String = "UPDATE messages SET acknowledged=1, updated_at=NOW() " &
                "WHERE (acknowledged=0 or acknowledged is null)" & IIf(sWhere = "", "", " AND (" & sWhere.Replace("[m].", "") & ")")
            Dim sErr As String = ""
            ExecuteNonQuery(sql, sErr, Nothing, Nothing, 0)

            UpdateMessagesAlert()
            LoadMessagesTab()
        End If
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' The dialog receives the shared filter dictionary. Only OK refreshes the alert and the
        ' grid, so Cancel leaves the current view as it is.
        Dim ePromptDialogResult As DialogResult = My.Forms.frmMessageSearchFilter.ShowMessageSearchFilterForm(m_dicMessageSearchFilterParameters)

        If ePromptDialogResult = DialogResult.OK Then
            UpdateMessagesAlert()
            LoadMessagesTab()
        End If
    End Sub
#End Region

    Public Function ParseDigits(ByVal strRawValue As String) As String
        Dim strCookedDigits As String = ""

        ' A VB string comparison treats Nothing and "" as equal, so both inputs return an empty
        ' string here.
        If strRawValue = Nothing Then
            Return strCookedDigits
        Else
            'Filter the string to numbers only
            For Each c As Char In strRawValue.ToCharArray
                ' Char.IsDigit also accepts Unicode decimal digits from other scripts. For
                ' example, "A1-b2 3" gives "123".
                If Char.IsDigit(c) Then
                    strCookedDigits += CStr(c)
                End If
            Next

            ParseDigits = strCookedDigits
            Exit Function
        End If

    End Function

    Public Function GetMsiInfo(ByVal msiPath As String, ByVal info As String) As String
        Dim Product As String = String.Empty
        Dim oDb As WindowsInstaller.Database = Nothing
        Dim oView As WindowsInstaller.View = Nothing
        Try
            ' Windows Installer is created late-bound through its COM ProgID, so no interop
            ' reference is needed to open the package.
            Dim oInstaller As WindowsInstaller.Installer = Activator.CreateInstance(Type.GetTypeFromProgID("WindowsInstaller.Installer"))
            oDb = oInstaller.OpenDatabase(msiPath, 0)
            ' msiOpenDatabaseModeReadOnly 
            oView = oDb.OpenView(String.Format("SELECT Value FROM Property WHERE Property='{0}'", info))
            oView.Execute(Nothing)
            ' Fetch returns Nothing when the property is not defined, and the result then stays
            ' String.Empty; field 1 of the record holds the Value column.
            Dim oRecord As WindowsInstaller.Record = oView.Fetch()
            If oRecord IsNot Nothing Then
                Product = oRecord(1)
            End If
        Catch ex As Exception
        Finally
            ' The Catch above swallows every error, so callers receive String.Empty on any
            ' failure. Closing the view is wrapped separately so that the COM objects are still
            ' released even if Close throws.
            If oView IsNot Nothing Then
                Try
                    oView.Close()
                Catch
                End Try
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oView)
            End If
            If oDb IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDb)
            End If
        End Try
        Return Product
    End Function

    Private Sub GiveOptionToLogin(ByVal sMsg As String)

        ' The login prompt is appended on a new line after the caller's text, and LogInOut runs
        ' only when the user answers Yes.
        If MsgBox(sMsg & ControlChars.NewLine & GetLocalizedResource("frmMain_6807_Would_you_like_to_login_to_XPressEntry"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            LogInOut()
        End If

    End Sub

    Private Function ConfirmDialog(ByVal sMsg As String, Optional ByVal sheader As String = Nothing) As Boolean
        ' When sheader is Nothing, MsgBox uses the application name as the dialog title.
        If MsgBox(sMsg, MsgBoxStyle.YesNo, sheader) = MsgBoxResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DeleteOrRestoreRelatedRows(ByVal sTableName As String, ByVal sRelatedTableName As String, ByVal sRelatedFieldName As String, _
                              ByVal sRelatedFieldValue As Integer, ByVal bUnDelete As Boolean, ByVal conn As DbConnection, _
                              ByVal trans As DbTransaction, ByRef sErr As String, ByVal dDeletedAt As DateTime, Optional ByVal sAdditionalWhere As String = "", _
                              Optional ByVal sAssociatedTable As String = "", Optional ByVal sAssociatedField As String = "", _
                              Optional ByVal bActuallyDelete As Boolean = False) As Integer

        ' The caller's incoming error text is saved here and restored at the end unless this call
        ' reports a FAILURE.
        Dim sSaveErr As String = sErr
        Dim sSQL As String = ""

        'I don't think we use this anymore.  But just to be safe, there's an associated field that gets set with the same deleted datetime
        If bUnDelete Then
            Dim sAssociatedFieldVals As String = ""
            ' When an associated table is given, the ids of its rows that are still deleted are
            ' collected, so that children pointing at them stay deleted.
            If sAssociatedTable <> "" And sAssociatedField <> "" Then
                Dim dtValues As DataTable = GetDataTableBySQL("SELECT id FROM " & sAssociatedTable & " WHERE id IN(SELECT " & sAssociatedField & " FROM " & sRelatedTableName & " WHERE " & sRelatedFieldName & _
                                                                "= '" & sRelatedFieldValue & "') AND deleted_at IS NOT NULL", conn, trans, sErr)
                If Not dtValues Is Nothing AndAlso dtValues.Rows.Count > 0 Then
                    For Each drRow As DataRow In dtValues.Rows
                        sAssociatedFieldVals &= drRow("id") & ", "
                    Next
                    If sAssociatedFieldVals.Length > 2 Then
                        ' Drops the trailing ", " separator, so "5, 8, " becomes "5, 8".
                        sAssociatedFieldVals = sAssociatedFieldVals.Substring(0, sAssociatedFieldVals.Length - 2)
                    End If
                End If
            End If

            sSQL = "UPDATE " & sRelatedTableName & " SET updated_at=NOW(), deleted_at=NULL WHERE " & sRelatedFieldName & "= '" & sRelatedFieldValue & "'"
            ' Rows are matched by a window of one minute on each side of the parent's deletion
            ' time in UTC; for example, 10:00:30 UTC restores rows deleted between 09:59:30 and
            ' 10:01:30.
            sSQL &= " AND (datetime(deleted_at) > '" & Format(dDeletedAt.ToUniversalTime.AddMinutes(-1), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "' AND " & _
                                                 " datetime(deleted_at) < '" & Format(dDeletedAt.ToUniversalTime.AddMinutes(1), "yyyy-MM-dd HH:mm:ss.FFFFFFF") & "') "
            If sAssociatedFieldVals <> "" Then
                sSQL &= " AND " & sAssociatedField & " NOT IN(" & sAssociatedFieldVals & ")"
            End If
        Else
            ' bActuallyDelete removes the rows permanently, whereas the default path only stamps
            ' deleted_at.
            If bActuallyDelete Then
                sSQL = "DELETE FROM " & sRelatedTableName & "  WHERE " & sRelatedFieldName & "= '" & sRelatedFieldValue & "'"
            Else
                ' Rows that are already soft-deleted keep their earlier deleted_at, so a later
                ' restore of this parent, which uses the time window, does not bring them back.
                sSQL = "UPDATE " & sRelatedTableName & " SET updated_at=NOW(), deleted_at=NOW() WHERE deleted_at IS NULL AND " & sRelatedFieldName & "= '" & sRelatedFieldValue & "'"
            End If

        End If

        If sAdditionalWhere <> "" Then
            ' The extra condition is joined with AND to whichever statement was built, including
            ' restore and hard delete.
            sSQL &= " AND " & sAdditionalWhere
        End If

        Dim iRecsAffected As Integer = ExecuteNonQuery(sSQL, sErr, conn, trans, 0)
        ' Only errors containing "FAILURE" replace the caller's text; any other message from this
        ' call is discarded.
        If Not sErr.Contains("FAILURE") Then
            sErr = sSaveErr
        End If

        ' Returns the affected-row count reported by ExecuteNonQuery so that callers can tell how
        ' many children changed.
        Return iRecsAffected

    End Function

End Class
