' Edits the display names the program uses for doors, users, zones, companies and first and last
' names, a list of user-defined fields kept in the udfs table, and three badge-defined fields kept
' in g_Settings. The host settings form calls LoadData to fill the text boxes and both grids, and
' m_bFillingFields stays True while it does so that the change handlers do not report edits. Edits
' and row moves raise SetRecordDirty. SaveData writes the text boxes and badge rows back to
' g_Settings and syncs the user-field grid to the database in one transaction. When any name or
' field changed, it refreshes the door, zone and user labels. New user-field rows carry an id
' below 1 until they are saved, and are then replaced by the rows read back from the database.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntryServer.frmSettings1
Imports XPressEntryServer.modXPEFormHelpers

Public Class frmNamingConventions
    Implements ISubSettingsForm

    ''' <summary>
    ''' The badge grid always holds exactly this many rows, BDF1 to BDF3, so code below can address
    ''' Rows(0) to Rows(2) once the row count has been checked against this value.
    ''' </summary>
    Const iTotalNumberOfBDF = 3

    ''' <summary>
    ''' Starts True so that TextChanged and CellValueChanged events raised while the form is first
    ''' built and filled do not mark the record dirty, and LoadData sets it back to False only after
    ''' its last assignment.
    ''' </summary>
    Dim m_bFillingFields As Boolean = True

    ''' <summary>
    ''' Raised with True by NamingConventionsChanged and by the row remove and drag handlers, so the
    ''' host knows there are unsaved changes.
    ''' </summary>
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' Order matters: the old settings are read before anything is written, so the comparisons
    ''' below can tell whether a reload of the display names is needed.
    ''' </summary>
    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        Dim udfList As New List(Of UDFData)
        Dim dt = GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL")
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                udfList.Add(New UDFData(row))
            Next
        End If

        ' SaveNamingConventionsGrid assigns new UDFWithType instances to these settings, so Equals
        ' below compares the values held before the save with the ones built from the grid rows.
        Dim bdf1 As UDFWithType = g_Settings.NCBDFWithType1
        Dim bdf2 As UDFWithType = g_Settings.NCBDFWithType2
        Dim bdf3 As UDFWithType = g_Settings.NCBDFWithType3
        Dim ncDoor = g_Settings.NCDoor
        Dim ncPluralDoor = g_Settings.NCPluralDoor
        Dim ncUser = g_Settings.NCUser
        Dim ncPluralUser = g_Settings.NCPluralUser
        Dim ncZone = g_Settings.NCZone
        Dim ncPluralZone = g_Settings.NCPluralZone
        Dim ncCompany = g_Settings.NCCompany
        Dim ncPluralCompany = g_Settings.NCPluralCompanies
        Dim ncFirstName = g_Settings.NCFirstName
        Dim ncLastName = g_Settings.NCLastName

        ' Any difference between a stored name and its text box sets the shared reload flag; the
        ' flag is only ever set to True here, never cleared.
        If ncDoor <> txtNCDoor.Text OrElse ncPluralDoor <> txtNCPluralDoor.Text OrElse ncUser <> txtNCUser.Text OrElse
            ncPluralUser <> txtNCPluralUser.Text OrElse ncZone <> txtNCZone.Text OrElse ncPluralZone <> txtNCPluralZone.Text OrElse
            ncCompany <> txtNCCompany.Text OrElse ncPluralCompany <> txtNCPluralCompany.Text OrElse ncFirstName <> txtNCFirstName.Text OrElse
            ncLastName <> txtNCLastName.Text Then
            bReloadFrmMain = True
        End If

        ' The text boxes are copied into g_Settings without trimming or validation, so an empty
        ' box stores an empty name.
        g_Settings.NCUser = txtNCUser.Text
        g_Settings.NCZone = txtNCZone.Text
        g_Settings.NCDoor = txtNCDoor.Text
        g_Settings.NCCompany = txtNCCompany.Text
        g_Settings.NCPluralUser = txtNCPluralUser.Text
        g_Settings.NCPluralZone = txtNCPluralZone.Text
        g_Settings.NCPluralDoor = txtNCPluralDoor.Text
        g_Settings.NCPluralCompanies = txtNCPluralCompany.Text
        g_Settings.NCFirstName = txtNCFirstName.Text
        g_Settings.NCLastName = txtNCLastName.Text

        Dim bChanged As Boolean = False
        ' Writes the user-field grid to the database and the badge rows to g_Settings; bChanged
        ' comes back True when at least one udfs row was inserted, updated or soft-deleted.
        SaveNamingConventionsGrid(bChanged)

        ' For example, renaming BDF2 from an empty name to a new one makes
        ' NCBDFWithType2.Equals(bdf2) False, so the labels are refreshed even though no text box
        ' changed.
        If bReloadFrmMain OrElse g_Settings.NCBDFWithType1.Equals(bdf1) = False OrElse
           g_Settings.NCBDFWithType2.Equals(bdf2) = False OrElse
           g_Settings.NCBDFWithType3.Equals(bdf3) = False Then
            bReloadFrmMain = True
        End If

        If bChanged Then bReloadFrmMain = True
        ' The three refresh calls run only when a name, a badge field or a user field actually
        ' changed, which avoids relabelling on a save with no edits.
        If bReloadFrmMain Then
            SetNCDoorsText()
            SetNCZonesText()
            SetNCUsersText()
        End If
    End Sub

    ''' <summary>
    ''' Sets the guard first because every assignment below raises TextChanged or CellValueChanged,
    ''' which would otherwise raise SetRecordDirty.
    ''' </summary>
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True

        txtNCDoor.Text = g_Settings.NCDoor
        txtNCUser.Text = g_Settings.NCUser
        txtNCZone.Text = g_Settings.NCZone
        txtNCCompany.Text = g_Settings.NCCompany
        txtNCPluralDoor.Text = g_Settings.NCPluralDoor
        txtNCPluralUser.Text = g_Settings.NCPluralUser
        txtNCPluralZone.Text = g_Settings.NCPluralZone
        txtNCPluralCompany.Text = g_Settings.NCPluralCompanies
        txtNCFirstName.Text = g_Settings.NCFirstName
        txtNCLastName.Text = g_Settings.NCLastName

        ' Columns are created only on the first load; later loads reuse them and only rebuild the
        ' combo items and rows.
        If dgvUserDefinedFields.Columns.GetColumnCount(DataGridViewElementStates.None) = 0 Then
            AddColumnsToUserDataGrid()
        End If
        ' The combo shows NAME and stores ID, so cell values must match an item's ID;
        ' AddUDFToDataGrid writes the numeric type as a string for this column.
        Dim userColType = CType(dgvUserDefinedFields.Columns("colType"), DataGridViewComboBoxColumn)
        userColType.Items.Clear()
        userColType.Items.Add(New ItemWithID("TextBox", UDFWithType.UDF_TYPES.TextBox))
        userColType.Items.Add(New ItemWithID("CheckBox", UDFWithType.UDF_TYPES.CheckBox))
        userColType.Items.Add(New ItemWithID("DateTime", UDFWithType.UDF_TYPES.DateTime))
        userColType.ValueMember = "ID"
        userColType.DisplayMember = "NAME"

        ' Rows are cleared and refilled from the database in display_index order, which drops any
        ' unsaved rows or edits in the grid.
        dgvUserDefinedFields.Rows.Clear()
        Dim sSQL = "SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index ASC"
        Dim dt = GetDataTableBySQL(sSQL)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                Dim udf As New UDFData(row)
                AddUDFToDataGrid(udf)
            Next
        End If

        ' The badge type combo offers only TextBox and CheckBox, while the user-field combo above
        ' also offers DateTime.
        If dgvBadgeDefinedFields.Columns.GetColumnCount(DataGridViewElementStates.None) = 0 Then
            AddColumnsToBadgeDataGrid()
        End If

        ' When the grid does not hold exactly three rows it is rebuilt from g_Settings, GUIDs
        ' included; otherwise only the names are refreshed and the existing GUID cells are kept.
        If dgvBadgeDefinedFields.Rows.Count <> iTotalNumberOfBDF Then
            Dim badgeColType = CType(dgvBadgeDefinedFields.Columns("colBadgeType"), DataGridViewComboBoxColumn)
            badgeColType.Items.Clear()
            badgeColType.Items.Add(New ItemWithID("TextBox", UDFWithType.UDF_TYPES.TextBox))
            badgeColType.Items.Add(New ItemWithID("CheckBox", UDFWithType.UDF_TYPES.CheckBox))
            badgeColType.ValueMember = "ID"
            badgeColType.DisplayMember = "NAME"

            dgvBadgeDefinedFields.Rows.Clear()
            dgvBadgeDefinedFields.Rows.Add("BDF1", g_Settings.NCBDFWithType1.Guid.ToString(), g_Settings.NCBDFWithType1.sName)
            dgvBadgeDefinedFields.Rows.Add("BDF2", g_Settings.NCBDFWithType2.Guid.ToString(), g_Settings.NCBDFWithType2.sName)
            dgvBadgeDefinedFields.Rows.Add("BDF3", g_Settings.NCBDFWithType3.Guid.ToString(), g_Settings.NCBDFWithType3.sName)
        Else
            ' Row 0 is BDF1, row 1 is BDF2 and row 2 is BDF3, the order in which the rebuild
            ' branch adds them.
            dgvBadgeDefinedFields.Rows(0).Cells("colBadgeName").Value = g_Settings.NCBDFWithType1.sName
            dgvBadgeDefinedFields.Rows(1).Cells("colBadgeName").Value = g_Settings.NCBDFWithType2.sName
            dgvBadgeDefinedFields.Rows(2).Cells("colBadgeName").Value = g_Settings.NCBDFWithType3.sName
        End If

        ' The type is written with ToString("D"), the decimal number of the enum, so it matches
        ' the ID stored by the combo items.
        dgvBadgeDefinedFields.Rows(0).Cells("colBadgeGlobal").Value = g_Settings.NCBDFWithType1.bShowGlobally
        dgvBadgeDefinedFields.Rows(1).Cells("colBadgeGlobal").Value = g_Settings.NCBDFWithType2.bShowGlobally
        dgvBadgeDefinedFields.Rows(2).Cells("colBadgeGlobal").Value = g_Settings.NCBDFWithType3.bShowGlobally
        dgvBadgeDefinedFields.Rows(0).Cells("colBadgeType").Value = g_Settings.NCBDFWithType1.iType.ToString("D")
        dgvBadgeDefinedFields.Rows(1).Cells("colBadgeType").Value = g_Settings.NCBDFWithType2.iType.ToString("D")
        dgvBadgeDefinedFields.Rows(2).Cells("colBadgeType").Value = g_Settings.NCBDFWithType3.iType.ToString("D")
        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Clears the badge names and sets every badge field back to TextBox and not global, while
    ''' keeping the GUIDs from g_Settings; nothing is saved until SaveData runs.
    ''' </summary>
    Private Sub ResetNamingConventionsBadgeGridToDefault()
        If dgvBadgeDefinedFields.Columns.GetColumnCount(DataGridViewElementStates.None) = 0 Then
            AddColumnsToBadgeDataGrid()
        End If

        ' Same rebuild rule as in LoadData: the grid is rebuilt only when it does not hold exactly
        ' three rows.
        If dgvBadgeDefinedFields.Rows.Count <> iTotalNumberOfBDF Then
            Dim badgeColType = CType(dgvBadgeDefinedFields.Columns("colBadgeType"), DataGridViewComboBoxColumn)
            badgeColType.Items.Clear()
            badgeColType.Items.Add(New ItemWithID("TextBox", UDFWithType.UDF_TYPES.TextBox))
            badgeColType.Items.Add(New ItemWithID("CheckBox", UDFWithType.UDF_TYPES.CheckBox))
            badgeColType.ValueMember = "ID"
            badgeColType.DisplayMember = "NAME"

            dgvBadgeDefinedFields.Rows.Clear()
            dgvBadgeDefinedFields.Rows.Add("BDF1", g_Settings.NCBDFWithType1.Guid.ToString(), "")
            dgvBadgeDefinedFields.Rows.Add("BDF2", g_Settings.NCBDFWithType2.Guid.ToString(), "")
            dgvBadgeDefinedFields.Rows.Add("BDF3", g_Settings.NCBDFWithType3.Guid.ToString(), "")
        Else
            ' Unlike LoadData, this does not set m_bFillingFields, so after a load the cell
            ' changes here raise SetRecordDirty through NamingConventionsChanged.
            For i = 0 To dgvBadgeDefinedFields.Rows.Count - 1
                dgvBadgeDefinedFields.Rows(i).Cells("colBadgeName").Value = ""
            Next
        End If

        ' CInt(...).ToString gives the decimal form of the enum, the same form LoadData writes
        ' with ToString("D").
        dgvBadgeDefinedFields.Rows(0).Cells("colBadgeGlobal").Value = False
        dgvBadgeDefinedFields.Rows(1).Cells("colBadgeGlobal").Value = False
        dgvBadgeDefinedFields.Rows(2).Cells("colBadgeGlobal").Value = False
        dgvBadgeDefinedFields.Rows(0).Cells("colBadgeType").Value = CInt(UDFWithType.UDF_TYPES.TextBox).ToString
        dgvBadgeDefinedFields.Rows(1).Cells("colBadgeType").Value = CInt(UDFWithType.UDF_TYPES.TextBox).ToString
        dgvBadgeDefinedFields.Rows(2).Cells("colBadgeType").Value = CInt(UDFWithType.UDF_TYPES.TextBox).ToString
    End Sub

    ''' <summary>
    ''' Compares the grid with the live udfs rows and sorts each grid row into insert, update or
    ''' soft-delete lists, then writes them all in one transaction that is committed or rolled back
    ''' in Finally.
    ''' </summary>
    Private Function SaveUDFGrid(ByRef bUDFChanged As Boolean) As Boolean
        ' Starts False and is set only by the UpdateRecord and InsertRecord calls, so the commit
        ' in Finally depends on the result of the last write made.
        Dim bSuccess As Boolean = False
        Dim sErrorMsg As String = ""
        Dim bFailed As Boolean = False
        Dim dbConn As Data.Common.DbConnection = Nothing
        Dim tranSQL As Data.Common.DbTransaction = Nothing

        Dim udfAdd As New List(Of UDFData)
        Dim udfUpdate As New List(Of UDFData)
        Dim udfDelete As New List(Of UDFData)

        Try
            ' The connection and transaction are created here so that the read below and every
            ' write run inside the same transaction.
            dbConn = NewDBConnection(g_sConn)
            dbConn.Open()
            tranSQL = dbConn.BeginTransaction()

            ' dt becomes the working set: each grid row with a matching id removes its row, so
            ' whatever is left at the end is a field that was removed from the grid.
            Dim dt = GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL", dbConn, tranSQL, sErrorMsg)

            ' A grid row with no id counts as new: CInt of an empty cell gives 0, and the check
            ' below treats any id below 1 as an insert.
            For Each row As DataGridViewRow In dgvUserDefinedFields.Rows
                Dim thisUDF As New UDFData()
                thisUDF.id = CInt(row.Cells("colID").Value)
                thisUDF.display_index = CInt(row.Cells("colIndex").Value)
                thisUDF.name = CStr(row.Cells("colName").Value)
                thisUDF.udf_type = CInt(row.Cells("colType").Value)
                thisUDF.show_globally = CBool(row.Cells("colGlobal").Value)
                thisUDF.show_status = CBool(row.Cells("colShowStatus").Value)
                thisUDF.user_profile_ids = NullToString(row.Cells("colUserProfiles").Tag)

                ' New rows carry -1 from btnAdd_Click, so they are inserted without being looked
                ' up in dt.
                If NullToInteger(row.Cells("colID").Value, -1) < 1 Then
                    ' this is new
                    udfAdd.Add(thisUDF)
                Else
                    ' this is an update
                    ' remove this from datatable.
                    For iIndex = dt.Rows.Count - 1 To 0 Step -1
                        ' The loop walks backwards so that RemoveAt on the matched row does not
                        ' shift the rows still to be visited.
                        Dim drModifiers = dt.Rows(iIndex)
                        If NullToInteger(drModifiers("id"), -1) = thisUDF.id Then
                            If NullToString(drModifiers("name"), "") <> thisUDF.name _
                                Or NullToInteger(drModifiers("display_index"), -1) <> thisUDF.display_index _
                                Or NullToString(drModifiers("user_profile_ids"), "") <> thisUDF.user_profile_ids _
                                Or NullToBoolean(drModifiers("show_globally")) <> thisUDF.show_globally _
                                Or NullToBoolean(drModifiers("show_status")) <> thisUDF.show_status _
                                Or NullToInteger(drModifiers("udf_type"), -1) <> thisUDF.udf_type Then

                                udfUpdate.Add(thisUDF)
                            End If
                            ' The matched row is removed whether or not it changed, so an
                            ' unchanged field is neither updated nor deleted. Example: grid ids 5,
                            ' 7 and -1 against live ids 5, 7 and 9 leave only 9 in dt, which is
                            ' then soft-deleted, while -1 is inserted.
                            dt.Rows.RemoveAt(iIndex)
                            Exit For
                        End If
                    Next
                End If

            Next

            ' Rows left in dt had no matching grid row, so they are removed by the soft delete
            ' below.
            If dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim deletedUDF As New UDFData(row)
                    udfDelete.Add(deletedUDF)
                Next
            End If

            ' Time to update the database.
            Dim sColList As New List(Of String)
            Dim oValueList As New List(Of Object)

            ' A delete sets deleted_at rather than removing the row, which drops it from every
            ' query that filters on deleted_at IS NULL.
            sColList.Add("updated_at")
            sColList.Add("deleted_at")
            oValueList.Add(UtcNowForDBInsert)
            oValueList.Add(UtcNowForDBInsert)
            ' Deletes run first, then updates, then inserts, all in the same transaction.
            For Each udf In udfDelete
                Dim records As Integer = 0
                bSuccess = UpdateRecord(sColList, oValueList, "udfs", g_sConn, " WHERE id=" & udf.id, records, dbConn, tranSQL, sErrorMsg, False)
                ' A failed call or a negative record count throws, which lands in the Catch and
                ' makes Finally roll back every write made so far.
                If Not bSuccess OrElse records < 0 Then Throw New Exception(sErrorMsg)
                If records > 0 Then
                    bUDFChanged = True
                End If
            Next

            ' The column list is rebuilt for updates, and the value list below is filled in the
            ' same order, one value per column.
            sColList.Clear()
            sColList.Add("name")
            sColList.Add("display_index")
            sColList.Add("udf_type")
            sColList.Add("show_globally")
            sColList.Add("show_status")
            sColList.Add("user_profile_ids")
            sColList.Add("updated_at")
            ' Only rows whose name, index, type, flags or profile ids differ from the database row
            ' reach this list.
            For Each udf In udfUpdate
                oValueList.Clear()
                oValueList.Add(udf.name)
                oValueList.Add(udf.display_index)
                oValueList.Add(udf.udf_type)
                oValueList.Add(udf.show_globally)
                oValueList.Add(udf.show_status)
                oValueList.Add(udf.user_profile_ids)
                oValueList.Add(UtcNowForDBInsert)

                Dim records As Integer = 0
                bSuccess = UpdateRecord(sColList, oValueList, "udfs", g_sConn, " WHERE id = " & udf.id, records, dbConn, tranSQL, sErrorMsg, False)
                If Not bSuccess OrElse records < 0 Then Throw New Exception(sErrorMsg)
                If records > 0 Then
                    bUDFChanged = True
                End If
            Next

            ' Inserts reuse the update columns plus created_at, so the two timestamps added below
            ' fill updated_at and then created_at.
            sColList.Add("created_at")
            For Each udf In udfAdd
                oValueList.Clear()
                oValueList.Add(udf.name)
                oValueList.Add(udf.display_index)
                oValueList.Add(udf.udf_type)
                oValueList.Add(udf.show_globally)
                oValueList.Add(udf.show_status)
                oValueList.Add(udf.user_profile_ids)
                oValueList.Add(UtcNowForDBInsert)
                oValueList.Add(UtcNowForDBInsert)

                ' InsertRecord reports the new row's id through udfid; the grid row itself still
                ' carries its old id until FixGridAfterAdd replaces it.
                Dim udfid As Integer = -1
                bSuccess = InsertRecord(sColList, oValueList, "udfs", g_sConn, -1, dbConn, tranSQL, sErrorMsg, False, udfid)
                ' The id is stored on the list item before the success check, so a failed insert
                ' leaves whatever udfid holds.
                udf.id = udfid
                If Not bSuccess Then Throw New Exception(sErrorMsg)
                If bSuccess Then
                    bUDFChanged = True
                End If
            Next

        Catch ex As Exception
            bSuccess = False
            bFailed = True
            sErrorMsg = ex.Message
        Finally
            ' The commit or rollback happens before the transaction and connection are disposed,
            ' and runs even when an exception was caught.
            If tranSQL IsNot Nothing Then
                If bSuccess Then
                    tranSQL.Commit()
                Else
                    tranSQL.Rollback()
                End If
            End If

            If tranSQL IsNot Nothing Then
                tranSQL.Dispose()
                tranSQL = Nothing
            End If
            If dbConn IsNot Nothing Then
                If dbConn.State <> ConnectionState.Closed Then dbConn.Close()
                dbConn.Dispose()
                dbConn = Nothing
            End If
        End Try

        ' The error message is shown only after the transaction and connection have been released.
        If bFailed Then
            MsgBox(sErrorMsg, vbExclamation)
        End If
        ' Runs only when rows were queued for insert and the transaction was committed.
        If bSuccess AndAlso udfAdd.Count > 0 Then
            FixGridAfterAdd()
        End If
        ' After a successful save that touched any row, the full live list is read again in
        ' display order and passed to XPE_XPEUDFsUpdated.
        If bSuccess And (udfAdd.Count > 0 Or udfDelete.Count > 0 Or udfUpdate.Count > 0) Then
            ' get a list of all udfs.
            Dim dt = GetDataTableBySQL("SELECT * FROM udfs WHERE deleted_at IS NULL ORDER BY display_index ASC ")
            Dim udfList As New List(Of UDFData)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    udfList.Add(New UDFData(row))
                Next
            End If
            ' Receives every non-deleted udf, not just the changed ones.
            XPE_XPEUDFsUpdated(udfList)
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' The return value of SaveUDFGrid is not used here; bUDFChanged is passed through by reference
    ''' to the caller.
    ''' </summary>
    Private Sub SaveNamingConventionsGrid(ByRef bUDFChanged As Boolean)
        SaveUDFGrid(bUDFChanged)

        ' Each badge row is matched by its colBDFNumber text rather than its position, so row
        ' order in the grid does not matter.
        For Each row As DataGridViewRow In dgvBadgeDefinedFields.Rows
            If row.Cells("colBDFNumber").Value = "BDF1" Then
                ' The type cell holds the numeric string written by LoadData or by the reset,
                ' which CType turns back into an Integer.
                g_Settings.NCBDFWithType1 = New UDFWithType(
                                                            row.Cells("colBadgeGuid").Value, row.Cells("colBadgeName").Value,
                                                            CType(row.Cells("colBadgeType").Value, Integer), row.Cells("colBadgeGlobal").Value)
            ElseIf row.Cells("colBDFNumber").Value = "BDF2" Then
                g_Settings.NCBDFWithType2 = New UDFWithType(
                                                            row.Cells("colBadgeGuid").Value, row.Cells("colBadgeName").Value,
                                                            CType(row.Cells("colBadgeType").Value, Integer), row.Cells("colBadgeGlobal").Value)
            ElseIf row.Cells("colBDFNumber").Value = "BDF3" Then
                g_Settings.NCBDFWithType3 = New UDFWithType(
                                                            row.Cells("colBadgeGuid").Value, row.Cells("colBadgeName").Value,
                                                            CType(row.Cells("colBadgeType").Value, Integer), row.Cells("colBadgeGlobal").Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The order of Columns.Add below fixes which cells Rows.Add fills: index, id, name, then
    ''' global, show status, type and profiles.
    ''' </summary>
    Private Sub AddColumnsToUserDataGrid()
        Dim udfColIndex As New DataGridViewTextBoxColumn()
        Dim udfColID As New DataGridViewTextBoxColumn()
        Dim udfColName As New DataGridViewTextBoxColumn()
        Dim udfColGlobal As New DataGridViewCheckBoxColumn()
        Dim udfColShowStatus As New DataGridViewCheckBoxColumn()
        Dim udfColType As New DataGridViewComboBoxColumn()
        Dim udfColUserProfiles As New DataGridViewButtonColumn()

        ' The code finds cells by these names rather than by position, so renaming a column here
        ' means changing every Cells(...) lookup too.
        udfColIndex.Name = "colIndex"
        udfColID.Name = "colID"
        udfColName.Name = "colName"
        udfColType.Name = "colType"
        udfColGlobal.Name = "colGlobal"
        udfColShowStatus.Name = "colShowStatus"
        udfColUserProfiles.Name = "colUserProfiles"

        udfColIndex.FillWeight = 30
        udfColIndex.HeaderText = "Index"
        udfColIndex.ReadOnly = True
        udfColID.HeaderText = "Guid"
        udfColID.Visible = False
        udfColName.HeaderText = "Name"
        udfColGlobal.HeaderText = "Global"
        udfColShowStatus.HeaderText = "Show Status"
        udfColType.HeaderText = "Field Type"
        udfColUserProfiles.HeaderText = "User Profiles"

        ' AddUDFToDataGrid passes three values to Rows.Add, which land in colIndex, colID and
        ' colName because they are added first.
        dgvUserDefinedFields.Columns.Add(udfColIndex)
        dgvUserDefinedFields.Columns.Add(udfColID)
        dgvUserDefinedFields.Columns.Add(udfColName)
        dgvUserDefinedFields.Columns.Add(udfColGlobal)
        dgvUserDefinedFields.Columns.Add(udfColShowStatus)
        dgvUserDefinedFields.Columns.Add(udfColType)
        dgvUserDefinedFields.Columns.Add(udfColUserProfiles)

    End Sub

    ''' <summary>
    ''' The first three columns take the number, GUID and name values passed to Rows.Add in LoadData
    ''' and the reset.
    ''' </summary>
    Private Sub AddColumnsToBadgeDataGrid()
        Dim colNumber As New DataGridViewTextBoxColumn()
        Dim badgeColID As New DataGridViewTextBoxColumn()
        Dim badgeColName As New DataGridViewTextBoxColumn()
        Dim badgeColGlobal As New DataGridViewCheckBoxColumn()
        Dim badgeColType As New DataGridViewComboBoxColumn()

        colNumber.Name = "colBDFNumber"
        badgeColID.Name = "colBadgeGuid"
        badgeColName.Name = "colBadgeName"
        badgeColType.Name = "colBadgeType"
        badgeColGlobal.Name = "colBadgeGlobal"

        colNumber.FillWeight = 30
        colNumber.HeaderText = "#"
        colNumber.ReadOnly = True
        badgeColID.HeaderText = "Guid"
        badgeColID.Visible = False
        badgeColName.HeaderText = "Name"
        badgeColGlobal.HeaderText = "Global"
        badgeColType.HeaderText = "Field Type"

        dgvBadgeDefinedFields.Columns.Add(colNumber)
        dgvBadgeDefinedFields.Columns.Add(badgeColID)
        dgvBadgeDefinedFields.Columns.Add(badgeColName)
        dgvBadgeDefinedFields.Columns.Add(badgeColGlobal)
        dgvBadgeDefinedFields.Columns.Add(badgeColType)
    End Sub

    ''' <summary>
    ''' Gives the host settings form this form instance to show.
    ''' </summary>
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' One handler covers every text box and both grids, so any edit made after loading marks the
    ''' record dirty.
    ''' </summary>
    Private Sub NamingConventionsChanged(sender As Object, e As EventArgs) Handles txtNCDoor.TextChanged, txtNCUser.TextChanged,
        txtNCZone.TextChanged, txtNCCompany.TextChanged, txtNCPluralUser.TextChanged, txtNCPluralDoor.TextChanged, txtNCPluralZone.TextChanged,
        txtNCPluralCompany.TextChanged, txtNCFirstName.TextChanged, txtNCLastName.TextChanged, dgvUserDefinedFields.CellValueChanged,
        dgvBadgeDefinedFields.CellValueChanged
        ' Skipped while LoadData fills the controls, so loading never counts as an edit.
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub

    ''' <summary>
    ''' Only the text boxes are reset; g_Settings is untouched until SaveData runs, and each
    ''' assignment raises TextChanged, which marks the record dirty.
    ''' </summary>
    Private Sub btnSettingsResetNamingConventions_Click(sender As Object, e As EventArgs) Handles btnSettingsResetNamingConventions.Click
        If MsgBox(GetLocalizedResource(
                                      "frmSettings_738_This_will_reset_the_Naming_Conventions_to_the_DefaultsUserUsersDoorDoorsZoneZonesCertificateCertificates"),
                 vbYesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm")) = vbYes Then

            ' The defaults come from localized resources, so they follow the current language.
            txtNCDoor.Text = GetLocalizedResource("frmSettings_740_Door")
            txtNCPluralDoor.Text = GetLocalizedResource("frmSettings_741_Doors")
            txtNCUser.Text = GetLocalizedResource("frmMain_10587_User")
            txtNCPluralUser.Text = GetLocalizedResource("frmSettings_743_Users")
            txtNCZone.Text = GetLocalizedResource("frmSettings_744_Zone")
            txtNCPluralZone.Text = GetLocalizedResource("frmSettings_745_Zones")
            txtNCCompany.Text = GetLocalizedResource("frmSettings_528_Company")
            txtNCPluralCompany.Text = GetLocalizedResource("frmSettings_529_Companies")
            ' First and last name have no default and are reset to empty.
            txtNCFirstName.Text = ""
            txtNCLastName.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The badge reset is separate from the naming reset above and asks for no confirmation.
    ''' </summary>
    Private Sub btnSettingsResetBadgeNaming_Click(sender As Object, e As EventArgs) Handles btnSettingsResetBadgeNaming.Click
        ResetNamingConventionsBadgeGridToDefault()
    End Sub

    ''' <summary>
    ''' Handling DataError, for example a combo value with no matching item, stops the grid from
    ''' showing its default error dialog.
    ''' </summary>
    Private Sub dgvUserDefinedFields_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvBadgeDefinedFields.DataError, dgvUserDefinedFields.DataError
        ' do nothing, just stop the crash.
    End Sub

#Region "User Defined Fields"

    ''' <summary>
    ''' Only clicks on a data row of the profiles button column act; the header row has index -1.
    ''' </summary>
    Private Sub dgvUserDefinedFields_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvUserDefinedFields.CellClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = dgvUserDefinedFields.Columns("colUserProfiles").Index Then
            ' column that has all user profiles.
            Dim sUserProfileIDs = NullToString(dgvUserDefinedFields.Rows(e.RowIndex).Cells(e.ColumnIndex).Tag)
            Dim sName = NullToString(dgvUserDefinedFields.Rows(e.RowIndex).Cells("colName").Value)
            ' The dialog gets the current comma-separated ids from the cell Tag and the field
            ' name, and a Nothing result leaves the cell unchanged.
            Dim lProfiles As List(Of ItemWithID) = frmUserProfilesForNC.GetfrmUserProfilesForNC(sUserProfileIDs, sName)
            If lProfiles IsNot Nothing Then
                Dim userProfileCell As DataGridViewButtonCell = dgvUserDefinedFields.Rows(e.RowIndex).Cells(e.ColumnIndex)
                ' The label rule matches AddUDFToDataGrid: more than one profile, one profile by
                ' name, or none meaning all profiles.
                If lProfiles.Count > 1 Then
                    userProfileCell.Value = "Multiple User Profiles"
                ElseIf lProfiles.Count = 1 Then
                    userProfileCell.Value = lProfiles(0).Name
                Else
                    userProfileCell.Value = "All User Profiles"
                End If

                ' The ids are joined with trailing commas and the ends trimmed; for example ids 4
                ' and 9 give "4,9," and then "4,9", while an empty list stores "".
                sUserProfileIDs = ""
                For Each profile In lProfiles
                    sUserProfileIDs &= profile.ID & ","
                Next
                ' The trimmed string goes into the Tag, which SaveUDFGrid reads as
                ' user_profile_ids.
                If sUserProfileIDs.Length > 0 Then
                    sUserProfileIDs = sUserProfileIDs.Trim(","c)
                End If
                userProfileCell.Tag = sUserProfileIDs
            End If


        End If
    End Sub

    ''' <summary>
    ''' Adds an unsaved field to the grid only; it reaches the database when SaveData runs.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim udf As New UDFData()
        ' An id of -1 marks the row as new for AddUDFToDataGrid, SaveUDFGrid and FixGridAfterAdd.
        udf.id = -1
        ' AddUDFToDataGrid ignores this value for new rows and numbers the row by the grid count
        ' instead.
        udf.display_index = dgvUserDefinedFields.Rows.Count
        udf.name = "NEW UDF"
        udf.udf_type = UDFWithType.UDF_TYPES.TextBox
        udf.user_profile_ids = ""
        udf.show_globally = False
        udf.show_status = False
        AddUDFToDataGrid(udf)
    End Sub

    ''' <summary>
    ''' Appends one row for the field, then finds it again as the last row to set the remaining
    ''' cells.
    ''' </summary>
    Private Sub AddUDFToDataGrid(udf As UDFData)
        ' New rows are numbered by position: with 3 rows in the grid the new row gets index 4,
        ' while saved rows keep their stored display_index.
        If udf.id < 1 Then
            dgvUserDefinedFields.Rows.Add(dgvUserDefinedFields.Rows.Count + 1, udf.id, udf.name)
        Else
            dgvUserDefinedFields.Rows.Add(udf.display_index, udf.id, udf.name)
        End If

        ' Rows.Count - 1 is the row just added, because Rows.Add appends at the end.
        dgvUserDefinedFields.Rows(dgvUserDefinedFields.Rows.Count - 1).Cells("colGlobal").Value = udf.show_globally
        dgvUserDefinedFields.Rows(dgvUserDefinedFields.Rows.Count - 1).Cells("colType").Value = udf.udf_type.ToString()
        dgvUserDefinedFields.Rows(dgvUserDefinedFields.Rows.Count - 1).Cells("colShowStatus").Value = udf.show_status

        ' The profile names are read only for the label; the Tag below always keeps the stored id
        ' string.
        Dim lProfiles As New List(Of ItemWithID)
        If String.IsNullOrEmpty(udf.user_profile_ids) = False Then
            ' only whole numbers go into the query.
            Dim lProfileIDs As New List(Of String)
            For Each sProfileID In udf.user_profile_ids.Split(","c)
                Dim iProfileID As Integer
                If Integer.TryParse(sProfileID.Trim(), iProfileID) Then lProfileIDs.Add(iProfileID.ToString())
            Next
            ' Entries that are not whole numbers are dropped, so a string with no valid ids skips
            ' the lookup and shows "All User Profiles".
            If lProfileIDs.Count > 0 Then
                Dim sErrorMesage As String = ""
                ' add all profile names.
                Dim dt As DataTable = GetDataTableBySQL("SELECT * From user_profiles WHERE id IN(" & String.Join(",", lProfileIDs) & ") AND deleted_at IS NULL", Nothing, Nothing, sErrorMesage)
                If dt IsNot Nothing Then
                    For Each row As DataRow In dt.Rows
                        lProfiles.Add(New ItemWithID(CStr(row("name")), CStr(row("id"))))
                    Next
                Else
                    'Something went wrong. BLANK user profile list.
                End If
            End If
        End If

        ' The Tag keeps udf.user_profile_ids as stored, even when the lookup found fewer or no
        ' profiles, so an unchanged row saves back the same ids.
        Dim userProfilesCell As DataGridViewButtonCell = dgvUserDefinedFields.Rows(dgvUserDefinedFields.Rows.Count - 1).Cells("colUserProfiles")
        userProfilesCell.Tag = udf.user_profile_ids
        ' Same label rule as in the click handler: more than one profile, one by name, or none
        ' meaning all.
        If lProfiles.Count > 1 Then
            userProfilesCell.Value = "Multiple User Profiles"
        ElseIf lProfiles.Count = 1 Then
            userProfilesCell.Value = lProfiles(0).Name
        Else
            userProfilesCell.Value = "All User Profiles"
        End If
        dgvUserDefinedFields.Rows(dgvUserDefinedFields.Rows.Count - 1).Cells("colUserProfiles").Tag = udf.user_profile_ids
    End Sub

    ''' <summary>
    ''' Removing a row only changes the grid; SaveUDFGrid later soft-deletes it because its id no
    ''' longer appears among the grid rows.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        If dgvUserDefinedFields.SelectedRows.Count > 0 Then
            ' Only the first selected row is removed.
            Dim iIndex = dgvUserDefinedFields.SelectedRows(0).Index
            If iIndex > -1 Then
                dgvUserDefinedFields.Rows.RemoveAt(iIndex)
                ' Renumbering raises CellValueChanged for the moved rows, and the dirty event is
                ' raised directly as well, since a removal changes no cell.
                FixDisplayIndexInGrid()
                RaiseEvent SetRecordDirty(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after a committed save that inserted rows, because the grid rows for new fields still
    ''' carry an id below 1 while the database now holds their real ids.
    ''' </summary>
    Private Sub FixGridAfterAdd()
        ' this adds the new records and adds the index value
        Dim iHighestIDInGrid As Integer = -1
        ' Walks backwards so that removing a row does not skip the next one, and records the
        ' highest saved id still in the grid.
        For iRow = dgvUserDefinedFields.Rows.Count - 1 To 0 Step -1
            Dim row = dgvUserDefinedFields.Rows(iRow)
            ' Rows with an id below 1 are the ones just inserted; they are dropped and read back
            ' from the database below.
            If row.Cells("colID").Value < 1 Then
                ' current out of date. Remove from grid.
                dgvUserDefinedFields.Rows.RemoveAt(iRow)
            ElseIf row.Cells("colID").Value > iHighestIDInGrid Then
                iHighestIDInGrid = row.Cells("colID").Value
            End If
        Next

        ' Only rows with a higher id than any in the grid are fetched; for example with ids 3 and
        ' 8 in the grid the query adds "AND id > 8".
        Dim sSQL As String = "SELECT * FROM udfs WHERE deleted_at IS NULL"
        ' When every row in the grid was new, the highest id stays -1 and all live fields are
        ' fetched.
        If iHighestIDInGrid > 0 Then
            sSQL &= " AND id > " & iHighestIDInGrid
        End If
        Dim sErrorMesage As String = ""
        Dim dt = GetDataTableBySQL(sSQL, Nothing, Nothing, sErrorMesage)
        If dt IsNot Nothing Then
            ' Each new field is appended at the end of the grid with its saved display_index.
            For Each dr As DataRow In dt.Rows
                Dim udf = New UDFData(dr)
                AddUDFToDataGrid(udf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Set by MouseDown to the row under the pointer, or -1 when the press is not on a row;
    ''' DragDrop removes this row.
    ''' </summary>
    Private rowIndexFromMouseDown As Integer
    Private rowIndexOfItemUnderMouseToDrop As Integer

    ''' <summary>
    ''' A drag starts only while the left button is held and the pointer has left the drag box set
    ''' by MouseDown.
    ''' </summary>
    Private Sub dgvUserDefinedFields_MouseMove(sender As Object, e As MouseEventArgs) Handles dgvUserDefinedFields.MouseMove
        If (e.Button And MouseButtons.Left) = MouseButtons.Left Then
            ' If the mouse moves outside the rectangle, start the drag.
            If dragBoxFromMouseDown <> Rectangle.Empty Then
                ' Contains uses the same client coordinates as the box, and the row object is
                ' passed as the drag data.
                If dragBoxFromMouseDown.Contains(e.X, e.Y) = False Then
                    Dim row As DataGridViewRow = dgvUserDefinedFields.Rows(rowIndexFromMouseDown)
                    dgvUserDefinedFields.DoDragDrop(row, DragDropEffects.Move)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rectangle.Empty means no drag is armed, which happens when the press was not on a row.
    ''' </summary>
    Private dragBoxFromMouseDown As Rectangle

    ''' <summary>
    ''' HitTest returns -1 for the header or empty space, which disarms the drag.
    ''' </summary>
    Private Sub dgvUserDefinedFields_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvUserDefinedFields.MouseDown
        rowIndexFromMouseDown = dgvUserDefinedFields.HitTest(e.X, e.Y).RowIndex
        If rowIndexFromMouseDown <> -1 Then
            Dim dragSize As Size = SystemInformation.DragSize
            ' The box has the system drag size centred on the press point; for example a 4 by 4
            ' size at (100, 50) gives a box from (98, 48).
            dragBoxFromMouseDown = New Rectangle(New Point(CInt(e.X - (dragSize.Width / 2)), CInt(e.Y - (dragSize.Height / 2))), dragSize)
        Else
            ' An empty box keeps MouseMove from starting a drag.
            dragBoxFromMouseDown = Rectangle.Empty
        End If
    End Sub

    ''' <summary>
    ''' Every drag over the grid is allowed as a move, so DragDrop always sees the Move effect.
    ''' </summary>
    Private Sub dgvUserDefinedFields_DragOver(sender As Object, e As DragEventArgs) Handles dgvUserDefinedFields.DragOver
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>
    ''' Drag and drop only reorders the rows; the new order reaches the database through
    ''' display_index when SaveData runs.
    ''' </summary>
    Private Sub dgvUserDefinedFields_DragDrop(sender As Object, e As DragEventArgs) Handles dgvUserDefinedFields.DragDrop
        ' The mouse locations are relative to the screen, so they must be 
        ' converted to client coordinates.
        Dim clientPoint As Point = dgvUserDefinedFields.PointToClient(New Point(e.X, e.Y))

        ' Get the row index of the item the mouse is below. 
        rowIndexOfItemUnderMouseToDrop = dgvUserDefinedFields.HitTest(clientPoint.X, clientPoint.Y).RowIndex

        ' If the drag operation was a move then remove and insert the row.
        If e.Effect = DragDropEffects.Move Then
            ' The row is taken from the drag data as set by MouseMove.
            Dim rowToMove As DataGridViewRow = TryCast(e.Data.GetData(GetType(DataGridViewRow)), DataGridViewRow)
            ' A drop below the last row or on the header gives -1, and then nothing is moved.
            If rowIndexOfItemUnderMouseToDrop > -1 Then
                ' The source row is removed before it is inserted, so the target index counts rows
                ' after the removal; dragging row 0 onto row 2 of four rows leaves it at index 2.
                dgvUserDefinedFields.Rows.RemoveAt(rowIndexFromMouseDown)
                dgvUserDefinedFields.Rows.Insert(rowIndexOfItemUnderMouseToDrop, rowToMove)
                ' Renumbering after the move keeps colIndex equal to the row position, which
                ' SaveUDFGrid saves as display_index.
                FixDisplayIndexInGrid()
                RaiseEvent SetRecordDirty(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets colIndex to the 1-based row position, for example rows 1, 3 and 4 after a removal
    ''' become 1, 2 and 3.
    ''' </summary>
    Private Sub FixDisplayIndexInGrid()
        ' this fixes only the display index values incase the grid was moved.
        For i = 0 To dgvUserDefinedFields.Rows.Count - 1
            ' Only cells that differ are written, so CellValueChanged fires just for rows whose
            ' number changed.
            If CInt(dgvUserDefinedFields.Rows(i).Cells("colIndex").Value) <> i + 1 Then
                dgvUserDefinedFields.Rows(i).Cells("colIndex").Value = i + 1
            End If
        Next
    End Sub

#End Region


End Class
