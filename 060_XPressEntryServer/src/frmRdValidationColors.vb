' Edits how a reader profile shows validation results: the fore and back colors for unknown,
' invalid and valid badges, extra colors for each invalid reason, per-company color and message
' overrides in a grid, and the badge layout chosen for unknown, granted and denied outcomes.
' LoadReaderProfile fills every control from a ReaderProfileData while m_bFillingFields keeps
' those programmatic changes from raising SetRecordDirty. User edits raise SetRecordDirty so the
' host can mark the record changed. SaveReaderProfile writes the controls back into the same
' object. The colored panels and grid button cells act as swatches, so their BackColor is the
' stored value. LoadReaderProfile must run before btnAdd is used, because btnAdd reads the colors
' it cached.
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports System.ComponentModel
Public Class frmRdValidationColors

    Implements ISubReaderProfileSettings

    ''' <summary>
    ''' Holds the preview window last shown, so choosing "None" can close it.
    ''' </summary>
    Dim m_frmBadgeLayoutPreview As frmBadgeLayoutPreview = Nothing
    ''' <summary>
    ''' True only while LoadReaderProfile is filling controls; SetRecordDirtyLocal checks it to
    ''' ignore changes made by loading.
    ''' </summary>
    Dim m_bFillingFields As Boolean = False
    ''' <summary>
    ''' The custom_colors string as it was loaded. btnAdd parses it to seed new company rows, so new
    ''' rows take the loaded colors, not any colors changed on screen since then.
    ''' </summary>
    Dim customColorsCopy As String
    ''' <summary>
    ''' Per-company overrides. On load it is the profile's own list object, since List is a
    ''' reference type. On save it is cleared, refilled from the grid and assigned back.
    ''' </summary>
    Private m_companyList As New List(Of CompanyColors)
    Private col As DataGridViewComboBoxColumn

    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubReaderProfileSettings.SetRecordDirty

    ''' <summary>
    ''' Every dirty notification from user edits goes through here, including RecordDirty events
    ''' from the DynamicCustomColors panels. Changes made during loading therefore do not mark the
    ''' record changed.
    ''' </summary>
    Private Sub SetRecordDirtyLocal()

        If Not m_bFillingFields Then

            RaiseEvent SetRecordDirty(True)

        End If

    End Sub

#Region "Public Interface"
    Public Sub LoadReaderProfile(ByVal drProfile As DataRow, ByVal profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.LoadReaderProfile
        ' Set first so every control change below stays silent. It is cleared only at the end of
        ' the method.
        m_bFillingFields = True

        ' Rows and the list are reset before LoadDataGrid, so rows from a previously loaded
        ' profile do not remain.
        dgvCompanyValidationColors.Rows.Clear()
        m_companyList = New List(Of CompanyColors)

        ' NullToString lets btnAdd parse this later even when the profile has no custom colors.
        customColorsCopy = NullToString(profileObj.custom_colors)
        If Not IsNothing(profileObj.company_validation_colors) Then
            m_companyList = profileObj.company_validation_colors
        End If
        LoadDataGrid()

        Dim pnlForeColor_U As Color
        Dim pnlBackColor_U As Color
        Dim pnlForeColor_R As Color
        Dim pnlBackColor_R As Color
        Dim pnlForeColor_O As Color
        Dim pnlBackColor_O As Color

        ' Fills the six colors through ByRef arguments: _U is unknown, _R is invalid and _O is
        ' valid.
        ParseCustomColors(NullToString(profileObj.custom_colors), pnlForeColor_U, pnlBackColor_U, pnlForeColor_R, pnlBackColor_R, pnlForeColor_O, pnlBackColor_O)

        pnlUnknownForeColor.BackColor = pnlForeColor_U
        pnlUnknownBackColor.BackColor = pnlBackColor_U
        SetLabelForeAndBack(Me.lblUnknownColor, Me.pnlUnknownForeColor.BackColor, Me.pnlUnknownBackColor.BackColor)

        ' Rebuilds the per-reason invalid color panels from the semicolon list that
        ' BuildInvalidcolors produces.
        LoadInvalidColorPanels(NullToString(profileObj.invalid_colors))
        pnlInvalidForeColor.BackColor = pnlForeColor_R
        pnlInvalidBackColor.BackColor = pnlBackColor_R
        SetLabelForeAndBack(Me.lblInvalidColor, Me.pnlInvalidForeColor.BackColor, Me.pnlInvalidBackColor.BackColor)

        pnlValidForeColor.BackColor = pnlForeColor_O
        pnlValidBackColor.BackColor = pnlBackColor_O
        SetLabelForeAndBack(Me.lblValidColor, Me.pnlValidForeColor.BackColor, Me.pnlValidBackColor.BackColor)

        Dim sBadgeLayoutIDUnknown As String = ""
        Dim sBadgeLayoutIDGranted As String = ""
        Dim sBadgeLayoutIDDenied As String = ""

        Dim sCustomBadgeLayouts As String = profileObj.custom_badge_layouts

        ' A value of "-1" is treated like an empty one, meaning no layout settings are stored.
        If Not String.IsNullOrEmpty(sCustomBadgeLayouts) AndAlso sCustomBadgeLayouts <> "-1" Then
            ' Reads a key from the "&key=id" string that SaveReaderProfile writes.
            sBadgeLayoutIDUnknown = ParseURL(sCustomBadgeLayouts, "unknown_badge_layout")
            sBadgeLayoutIDGranted = ParseURL(sCustomBadgeLayouts, "granted_badge_layout")
            sBadgeLayoutIDDenied = ParseURL(sCustomBadgeLayouts, "denied_badge_layout")
        End If

        ' A missing ID becomes "-1", which matches the "None" entry that FillBadgeLayoutComboBoxes
        ' appends.
        If String.IsNullOrEmpty(sBadgeLayoutIDUnknown) Then
            sBadgeLayoutIDUnknown = "-1"
        End If

        If String.IsNullOrEmpty(sBadgeLayoutIDGranted) Then
            sBadgeLayoutIDGranted = "-1"
        End If

        If String.IsNullOrEmpty(sBadgeLayoutIDDenied) Then
            sBadgeLayoutIDDenied = "-1"
        End If

        FillBadgeLayoutComboBoxes(cboUnknownBadgeLayout, sBadgeLayoutIDUnknown)
        FillBadgeLayoutComboBoxes(cboDeniedBadgeLayout, sBadgeLayoutIDDenied)
        FillBadgeLayoutComboBoxes(cboGrantedBadgeLayout, sBadgeLayoutIDGranted)

        m_bFillingFields = False

    End Sub

    ''' <summary>
    ''' Lists the non-deleted badge layouts by name, adds "None" with ID "-1" at the end, then
    ''' selects the first item whose ID equals sBadgeLayoutID. For example, "-1" selects the last
    ''' item. If no ID matches, the selection is left as FillComboBoxFromDB set it. The DirectCast
    ''' requires every item to be an ItemWithID.
    ''' </summary>
    Public Sub FillBadgeLayoutComboBoxes(ByVal cboBadgeLayout As ComboBox, ByVal sBadgeLayoutID As String)

        FillComboBoxFromDB(cboBadgeLayout, "SELECT name, id FROM badge_layouts WHERE deleted_at IS NULL ORDER BY name", "", False, -1, True, "name", Nothing, Nothing, False, False, "DO_NOT_INCLUDE", "DO_NOT_INCLUDE")
        cboBadgeLayout.Items.Add(New ItemWithID("None", "-1"))
        For i As Integer = 0 To cboBadgeLayout.Items.Count - 1
            If DirectCast(cboBadgeLayout.Items(i), ItemWithID).ID = sBadgeLayoutID Then
                cboBadgeLayout.SelectedIndex = i
                Exit For
            End If
        Next

    End Sub

    Public Sub SaveReaderProfile(ByVal updateCommand As System.Data.Common.DbCommand, ByRef profileObj As ReaderProfileData) Implements ISubReaderProfileSettings.SaveReaderProfile

        ' The stored colors are the panels' BackColor values, kept in sync by pnl_Click and the
        ' reset buttons.
        profileObj.custom_colors = BuildCustomColorsB64(pnlUnknownForeColor.BackColor, pnlUnknownBackColor.BackColor,
                                                        pnlInvalidForeColor.BackColor, pnlInvalidBackColor.BackColor,
                                                        pnlValidForeColor.BackColor, pnlValidBackColor.BackColor)
        profileObj.invalid_colors = BuildInvalidcolors()

        ' Built as "&unknown_badge_layout=3&granted_badge_layout=-1&denied_badge_layout=7", with a
        ' leading ampersand. The load path reads it back with ParseURL.
        Dim sCustomBadgeLayouts As String = ""

        Dim selectedLayout As ItemWithID = DirectCast(cboUnknownBadgeLayout.SelectedItem, ItemWithID)

        ' With no selection the key is left out, and loading then defaults that layout to "-1".
        If selectedLayout IsNot Nothing Then
            sCustomBadgeLayouts += "&unknown_badge_layout=" & selectedLayout.ID
        End If

        selectedLayout = DirectCast(cboGrantedBadgeLayout.SelectedItem, ItemWithID)

        If selectedLayout IsNot Nothing Then
            sCustomBadgeLayouts += "&granted_badge_layout=" & selectedLayout.ID
        End If

        selectedLayout = DirectCast(cboDeniedBadgeLayout.SelectedItem, ItemWithID)

        If selectedLayout IsNot Nothing Then
            sCustomBadgeLayouts += "&denied_badge_layout=" & selectedLayout.ID
        End If

        ' If all three combos have no selection this is an empty string, which loading treats as
        ' no layouts.
        profileObj.custom_badge_layouts = sCustomBadgeLayouts

        SaveValidationCompanyGrid(profileObj)
    End Sub

    ''' <summary>
    ''' Handles btnResetColorUnknown. It restores the default unknown colors and refreshes the
    ''' preview label to match the swatches.
    ''' </summary>
    Private Sub btnResetColorOverdue_Click(sender As Object, e As EventArgs) Handles btnResetColorUnknown.Click

        pnlUnknownBackColor.BackColor = DEFAULT_BACKGROUND_COLOR_UNKNOWN
        pnlUnknownForeColor.BackColor = DEFAULT_FOREGROUND_COLOR_UNKNOWN
        SetLabelForeAndBack(Me.lblUnknownColor, Me.pnlUnknownForeColor.BackColor, Me.pnlUnknownBackColor.BackColor)

        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' Handles btnResetColorInvalid. It restores the default invalid colors and refreshes their
    ''' preview label.
    ''' </summary>
    Private Sub btnResetColorUpcoming_Click(sender As Object, e As EventArgs) Handles btnResetColorInvalid.Click

        pnlInvalidBackColor.BackColor = DEFAULT_BACKGROUND_COLOR_INVALID
        pnlInvalidForeColor.BackColor = DEFAULT_FOREGROUND_COLOR_INVALID
        SetLabelForeAndBack(Me.lblInvalidColor, Me.pnlInvalidForeColor.BackColor, Me.pnlInvalidBackColor.BackColor)

        SetRecordDirtyLocal()

    End Sub

    ''' <summary>
    ''' Handles btnResetColorValid. It restores the default valid colors and refreshes their preview
    ''' label.
    ''' </summary>
    Private Sub btnResetColorRegular_Click(sender As Object, e As EventArgs) Handles btnResetColorValid.Click

        pnlValidBackColor.BackColor = DEFAULT_BACKGROUND_COLOR_VALID
        pnlValidForeColor.BackColor = DEFAULT_FOREGROUND_COLOR_VALID
        SetLabelForeAndBack(Me.lblValidColor, Me.pnlValidForeColor.BackColor, Me.pnlValidBackColor.BackColor)

        SetRecordDirtyLocal()
    End Sub
#End Region

    ''' <summary>
    ''' The label previews a pair: the foreground swatch becomes its text color and the background
    ''' swatch its back color.
    ''' </summary>
    Private Sub SetLabelForeAndBack(ctlLabel As Control, ByVal colorFore As Color, ByVal colorBack As Color)
        ctlLabel.ForeColor = colorFore
        ctlLabel.BackColor = colorBack

    End Sub

    ''' <summary>
    ''' Walks the flow panel in display order and writes "reason;fore;back;" for each entry, leaving
    ''' a trailing semicolon. For example, reason "Expired" with White fore (ToArgb -1) and Red back
    ''' (ToArgb -65536) gives "Expired;-1;-65536;".
    ''' </summary>
    Public Function BuildInvalidcolors() As String
        Dim invalidColorString As String = ""
        Try
            ' The typed loop variable casts each child control. A control of another type throws,
            ' and the catch below returns the string built up to that point.
            For Each ctrl As DynamicCustomColors In flpInvalidColors.Controls
                Dim setting As InvalidDisplayColor = ctrl.GetValues()

                'Format ("InvalidReason1;ForeColor;BackColor;InvalidReason2;ForeColor2;BackColor2")
                invalidColorString = invalidColorString & setting.sInvalidReason & ";" &
                    setting.Forecolor.ToArgb & ";" &
                    setting.Backcolor.ToArgb & ";"
            Next

        Catch ex As Exception
            ' The error is logged and not rethrown, so saving goes on with the partial string.
            AddToAppSpecificDatabaseLog("Error building Invalid Color String:" & GetExceptionText(ex), Logging.LOG_TYPE.ERROR)
        End Try

        Return invalidColorString
    End Function

    Private Sub LoadInvalidColorPanels(ByVal sValues As String)
        Dim invalidColorList As List(Of InvalidDisplayColor) = ParseInvalidColors(sValues)
        My.Forms.frmSettings1.m_frmRdValidationColors.flpInvalidColors.Controls.Clear()

        ' When parsing returns Nothing, no reason panels are added.
        If (Not invalidColorList Is Nothing) Then
            For Each invalidColorSet As InvalidDisplayColor In invalidColorList

                Dim newpanel As New DynamicCustomColors(invalidColorSet)

                ' The handler is hooked before the panel is added, so edits inside the panel mark
                ' the record dirty through the guard.
                AddHandler newpanel.RecordDirty, AddressOf SetRecordDirtyLocal

                flpInvalidColors.Controls.Add(newpanel)
            Next

        End If

    End Sub

    Private Sub PanelClick(sender As Object, e As EventArgs)
        Dim cd As New ColorDialog()
        Dim panel As Panel = DirectCast(sender, Panel)
        cd.Color = panel.BackColor
        If cd.ShowDialog() = DialogResult.OK Then
            panel.BackColor = IIf(cd.Color = Color.Transparent, Color.White, cd.Color)
        End If
    End Sub

    ''' <summary>
    ''' Shared by all six swatches. The dialog opens on the swatch's current color, and Transparent
    ''' is stored as White. The record is marked dirty only when the user presses OK.
    ''' </summary>
    Private Sub pnl_Click(sender As Object, e As EventArgs) Handles _
        pnlUnknownForeColor.Click, pnlInvalidForeColor.Click, pnlValidForeColor.Click, pnlUnknownBackColor.Click, pnlInvalidBackColor.Click, pnlValidBackColor.Click

        Dim cd As New ColorDialog()
        Dim panel As Panel = DirectCast(sender, Panel)
        cd.Color = panel.BackColor

        If cd.ShowDialog() = DialogResult.OK Then

            panel.BackColor = IIf(cd.Color = Color.Transparent, Color.White, cd.Color)

            ' Only the preview label of the pair that holds the clicked swatch is refreshed.
            If (panel Is pnlUnknownBackColor Or panel Is pnlUnknownForeColor) Then
                SetLabelForeAndBack(Me.lblUnknownColor, Me.pnlUnknownForeColor.BackColor, Me.pnlUnknownBackColor.BackColor)
            ElseIf (panel Is pnlValidBackColor Or panel Is pnlValidForeColor) Then
                SetLabelForeAndBack(Me.lblValidColor, Me.pnlValidForeColor.BackColor, Me.pnlValidBackColor.BackColor)
            ElseIf (panel Is pnlInvalidBackColor Or panel Is pnlInvalidForeColor) Then
                SetLabelForeAndBack(Me.lblInvalidColor, Me.pnlInvalidForeColor.BackColor, Me.pnlInvalidBackColor.BackColor)
            End If
            SetRecordDirtyLocal()

        End If

    End Sub

    Private Sub btnPreviewBadgeLayout_Click(sender As Object, e As EventArgs) Handles btnPreviewUnknownBadgeLayout.Click

        ShowfrmBadgeLayoutPreview(cboUnknownBadgeLayout)

    End Sub

    Private Sub btnPreviewDeniedBadgeLayout_Click(sender As Object, e As EventArgs) Handles btnPreviewDeniedBadgeLayout.Click

        ShowfrmBadgeLayoutPreview(cboDeniedBadgeLayout)

    End Sub

    Private Sub btnPreviewGrantedBadgeLayout_Click(sender As Object, e As EventArgs) Handles btnPreviewGrantedBadgeLayout.Click

        ShowfrmBadgeLayoutPreview(cboGrantedBadgeLayout)

    End Sub

    ''' <summary>
    ''' SelectedItem is an Object here, so .ID is late-bound. The value goes through CStr and CDbl
    ''' so "-1" is compared as a number. "None" closes any open preview and shows a message. Any
    ''' other item is shown through GetInstance, and the returned form is kept for a later close.
    ''' </summary>
    Public Sub ShowfrmBadgeLayoutPreview(ByVal cboBadgeLayout As ComboBox)
        If CDbl(CStr(cboBadgeLayout.SelectedItem.ID)) = -1 Then
            If Not m_frmBadgeLayoutPreview Is Nothing Then
                m_frmBadgeLayoutPreview.Close()
            End If
            MsgBox("No Badge layout to display")
        Else
            m_frmBadgeLayoutPreview = frmBadgeLayoutPreview.GetInstance(DirectCast(cboBadgeLayout.SelectedItem, ItemWithID))
            m_frmBadgeLayoutPreview.Show()
            m_frmBadgeLayoutPreview.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Adds an unselected company row (company_id -1) whose granted colors come from the loaded
    ''' valid pair and whose denied colors come from the loaded invalid pair.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        Dim pnlForeColor_U As Color
        Dim pnlBackColor_U As Color
        Dim pnlForeColor_R As Color
        Dim pnlBackColor_R As Color
        Dim pnlForeColor_O As Color
        Dim pnlBackColor_O As Color

        ParseCustomColors(customColorsCopy, pnlForeColor_U, pnlBackColor_U, pnlForeColor_R, pnlBackColor_R, pnlForeColor_O, pnlBackColor_O)

        Dim companyColor As New CompanyColors With {
            .company_id = -1,
            .company_name = "",
            .valid_fore = pnlForeColor_O.ToArgb,
            .valid_back = pnlBackColor_O.ToArgb,
            .invalid_fore = pnlForeColor_R.ToArgb,
            .invalid_back = pnlBackColor_R.ToArgb,
            .granted_message = "",
            .denied_message = ""
            }

        ' The ItemWithID is passed as the new row's first cell value. SetColors must follow at
        ' once, because it styles the last row.
        dgvCompanyValidationColors.Rows.Add(New ItemWithID(companyColor.company_name, CStr(companyColor.company_id)))
        SetColors(companyColor)

        ' Raised directly, not through SetRecordDirtyLocal, so it does not check m_bFillingFields.
        RaiseEvent SetRecordDirty(True)

    End Sub

    ''' <summary>
    ''' Styles the grid's last row, so callers run it right after Rows.Add. The parameter is Object,
    ''' so members are read late-bound. A null color becomes -1, which FromArgb turns into opaque
    ''' white (0xFFFFFFFF). Granted columns take valid_* and denied columns take invalid_*.
    ''' </summary>
    Private Sub SetColors(ByVal CompanyColors As Object)

        Dim CellGForeColor As DataGridViewButtonCell = dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnGForeColor")
        Dim CellGBackColor As DataGridViewButtonCell = dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnGBackColor")
        Dim CellDForeColor As DataGridViewButtonCell = dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnDForeColor")
        Dim CellDBackColor As DataGridViewButtonCell = dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnDBackColor")

        Me.SetColorForCell(CellGForeColor, Color.FromArgb(CInt(NullToLong(CompanyColors.valid_fore, -1))))
        Me.SetColorForCell(CellGBackColor, Color.FromArgb(CInt(NullToLong(CompanyColors.valid_back, -1))))
        Me.SetColorForCell(CellDForeColor, Color.FromArgb(CInt(NullToLong(CompanyColors.invalid_fore, -1))))
        Me.SetColorForCell(CellDBackColor, Color.FromArgb(CInt(NullToLong(CompanyColors.invalid_back, -1))))

    End Sub

    Private Sub SetColorForCell(ByVal btnCell As DataGridViewButtonCell, ByVal color As Color)
        ' This style BackColor is what SaveValidationCompanyGrid reads back as the stored color.
        btnCell.Style.BackColor = color
        ' A flat button cell draws its style BackColor, so the cell shows as a color swatch. It is
        ' deselected so the selection highlight does not cover the swatch.
        btnCell.FlatStyle = FlatStyle.Flat
        btnCell.Selected = False
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click

        ' Only the first selected row is removed, even when several are selected.
        If dgvCompanyValidationColors.SelectedRows.Count > 0 Then
            Dim selectedIndex As Integer = dgvCompanyValidationColors.SelectedRows(0).Index
            If selectedIndex > -1 Then
                dgvCompanyValidationColors.Rows.RemoveAt(selectedIndex)
                RaiseEvent SetRecordDirty(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each of the four color columns opens a picker for the clicked cell. RowIndex &gt; -1 leaves
    ''' out clicks on the column header.
    ''' </summary>
    Private Sub dgvCompanyValidationColors_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvCompanyValidationColors.CellClick

        If e.ColumnIndex = dgvCompanyValidationColors.Columns("ColumnGForeColor").Index AndAlso e.RowIndex > -1 Then
            Dim button As DataGridViewButtonCell = DirectCast(dgvCompanyValidationColors.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewButtonCell)
            Me.GetColorForCell(sender, button)
        End If

        If e.ColumnIndex = dgvCompanyValidationColors.Columns("ColumnGBackColor").Index AndAlso e.RowIndex > -1 Then
            Dim button As DataGridViewButtonCell = DirectCast(dgvCompanyValidationColors.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewButtonCell)
            Me.GetColorForCell(sender, button)
        End If

        If e.ColumnIndex = dgvCompanyValidationColors.Columns("ColumnDForeColor").Index AndAlso e.RowIndex > -1 Then
            Dim button As DataGridViewButtonCell = DirectCast(dgvCompanyValidationColors.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewButtonCell)
            Me.GetColorForCell(sender, button)
        End If

        If e.ColumnIndex = dgvCompanyValidationColors.Columns("ColumnDBackColor").Index AndAlso e.RowIndex > -1 Then
            Dim button As DataGridViewButtonCell = DirectCast(dgvCompanyValidationColors.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewButtonCell)
            Me.GetColorForCell(sender, button)
        End If

    End Sub

    Private Sub dgvCompanyValidationColors_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvCompanyValidationColors.CurrentCellDirtyStateChanged

        ' Committing on every dirty change stores a combo box choice in the cell at once, instead
        ' of waiting for the cell to lose focus.
        dgvCompanyValidationColors.CommitEdit(DataGridViewDataErrorContexts.Commit)

    End Sub

    ''' <summary>
    ''' Binds the company combo column to the non-deleted companies, with ID as the value member. It
    ''' then adds one row per stored override. If the query returns Nothing the combo list is empty.
    ''' </summary>
    Private Sub LoadDataGrid()
        Dim companies As List(Of ItemWithID) = New List(Of ItemWithID)
        Dim sql As String = "SELECT name, id FROM companies WHERE deleted_at IS NULL ORDER BY name"
        Dim dataTableDevices As DataTable
        Dim sError As String = ""
        dataTableDevices = GetDataTableBySQL(sql, Nothing, Nothing, sError)

        If dataTableDevices IsNot Nothing Then
            For Each drDevice As DataRow In dataTableDevices.Rows
                companies.Add(New ItemWithID(CStr(drDevice.Item("name")), CStr(drDevice.Item("id"))))
            Next
        End If

        Dim column As DataGridViewComboBoxColumn = DirectCast(dgvCompanyValidationColors.Columns("ColumnCompany"), DataGridViewComboBoxColumn)

        column.DataSource = companies
        column.DataPropertyName = "NAME"
        column.DisplayMember = "NAME"
        column.ValueMember = "ID"

        If m_companyList IsNot Nothing AndAlso m_companyList.Count > 0 Then
            Try
                For Each companyColor As CompanyColors In m_companyList
                    dgvCompanyValidationColors.Rows.Add(New ItemWithID(companyColor.company_name, CStr(companyColor.company_id)))
                    ' A stored row's company cell is made read-only, so its company cannot be
                    ' changed, only the row removed.
                    DirectCast(dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnCompany"), DataGridViewComboBoxCell).ReadOnly = True
                    Me.SetColors(companyColor)
                    Dim cellMessage_Granted As DataGridViewTextBoxCell = DirectCast(dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnGMessage"), DataGridViewTextBoxCell)
                    Dim cellMessage_Denied As DataGridViewTextBoxCell = DirectCast(dgvCompanyValidationColors.Rows(dgvCompanyValidationColors.Rows.Count - 1).Cells("ColumnDMessage"), DataGridViewTextBoxCell)

                    cellMessage_Granted.Value = companyColor.granted_message
                    cellMessage_Denied.Value = companyColor.denied_message

                Next

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens on the grid's BackColor rather than the cell's current color. Transparent
    ''' is stored as White, and the record is marked dirty only on OK.
    ''' </summary>
    Private Sub GetColorForCell(sender As Object, button As DataGridViewButtonCell)
        Dim cd As New ColorDialog()
        Dim dgvOrigin As DataGridView = DirectCast(sender, DataGridView)
        cd.Color = dgvOrigin.BackColor
        Dim iColorPicked As Color
        If cd.ShowDialog() = DialogResult.OK Then
            iColorPicked = IIf(cd.Color = Color.Transparent, Color.White, cd.Color)
            SetColorForCell(button, iColorPicked)
            SetRecordDirtyLocal()
        End If
    End Sub

    Private Sub SaveValidationCompanyGrid(ByVal profileObj As ReaderProfileData)

        ' Clearing here also empties the list object the profile received at load, because the
        ' list was assigned by reference.
        If m_companyList IsNot Nothing AndAlso m_companyList.Count > 0 Then
            m_companyList.Clear()
        End If
        Dim selectedCompany As ItemWithID

        For Each row As DataGridViewRow In dgvCompanyValidationColors.Rows

            Dim companyColor As New CompanyColors
            Dim cell As DataGridViewComboBoxCell = DirectCast(row.Cells("ColumnCompany"), DataGridViewComboBoxCell)
            ' A row added in code holds an ItemWithID. After the user picks from the combo, the
            ' cell holds the raw ID value, and the name comes from FormattedValue instead.
            If TypeOf (cell.Value) Is ItemWithID Then
                selectedCompany = DirectCast(cell.Value, ItemWithID)
            Else
                selectedCompany = New ItemWithID(CStr(cell.FormattedValue), CStr(cell.Value))
            End If
            companyColor.company_name = selectedCompany.Name
            companyColor.company_id = CInt(selectedCompany.ID)
            ' A row still at -1 is skipped after a prompt; each such row shows its own message.
            If CDbl(selectedCompany.ID) = -1 Then
                MsgBox(GetLocalizedResource("select_company_prompt"))
                Continue For
            End If
            ' Only name and ID are set when this check runs, so duplicate detection depends on how
            ' CompanyColors defines equality over those fields.
            If m_companyList.Contains(companyColor) Then
                MsgBox(GetLocalizedResource("duplicate_company_prompt"))
                Continue For
            End If

            Dim CellGForeColor As DataGridViewButtonCell = DirectCast(row.Cells("ColumnGForeColor"), DataGridViewButtonCell)
            Dim CellGBackColor As DataGridViewButtonCell = DirectCast(row.Cells("ColumnGBackColor"), DataGridViewButtonCell)
            Dim CellDForeColor As DataGridViewButtonCell = DirectCast(row.Cells("ColumnDForeColor"), DataGridViewButtonCell)
            Dim CellDBackColor As DataGridViewButtonCell = DirectCast(row.Cells("ColumnDBackColor"), DataGridViewButtonCell)

            ' The colors are read back from the cell style BackColor that SetColorForCell set.
            companyColor.valid_fore = CellGForeColor.Style.BackColor.ToArgb
            companyColor.valid_back = CellGBackColor.Style.BackColor.ToArgb
            companyColor.invalid_fore = CellDForeColor.Style.BackColor.ToArgb
            companyColor.invalid_back = CellDBackColor.Style.BackColor.ToArgb
            companyColor.granted_message = CStr(row.Cells("ColumnGMessage").Value)
            companyColor.denied_message = CStr(row.Cells("ColumnDMessage").Value)
            m_companyList.Add(companyColor)
        Next
        profileObj.company_validation_colors = m_companyList
    End Sub

    ''' <summary>
    ''' Handling this event, even with an empty body, stops the grid from showing its default
    ''' data-error dialog.
    ''' </summary>
    Private Sub dgvCompanyValidationColors_DataError(sender As Object, e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvCompanyValidationColors.DataError

    End Sub

#Region "InvalidColorSection"

    ''' <summary>
    ''' Adds a blank reason entry and marks the record dirty. Its RecordDirty is hooked like the
    ''' loaded entries.
    ''' </summary>
    Private Sub btnAddInvalidColor_Click(sender As Object, e As EventArgs) Handles btnAddInvalidColor.Click
        Dim newpanel As New DynamicCustomColors()
        AddHandler newpanel.RecordDirty, AddressOf SetRecordDirtyLocal
        flpInvalidColors.Controls.Add(newpanel)

        SetRecordDirtyLocal()
    End Sub

    ''' <summary>
    ''' Removes the reason panel whose TextBox has focus. The inner Exit For leaves only the inner
    ''' loop, so the outer loop checks panelToRemove to stop too.
    ''' </summary>
    Private Sub btnRemoveInvalidColor_Click(sender As Object, e As EventArgs)
        Dim panelToRemove As Panel = Nothing

        For Each pnl As Control In Me.flpInvalidColors.Controls

            For Each ctrl As Control In pnl.Controls

                If TypeOf (ctrl) Is TextBox AndAlso ctrl.Focused Then

                    panelToRemove = pnl

                    Exit For

                End If
            Next
            If panelToRemove IsNot Nothing Then Exit For
        Next

        If panelToRemove IsNot Nothing Then

            ' The panel is hidden and detached before it is disposed, so it stops drawing before
            ' its handle is released.
            panelToRemove.Hide()

            panelToRemove.Parent.Controls.Remove(panelToRemove)
            panelToRemove.Dispose()

            panelToRemove = Nothing

            SetRecordDirtyLocal()

        End If
    End Sub

    Private Sub Panel13_Paint(sender As Object, e As PaintEventArgs)

    End Sub
#End Region
End Class
