' Lists the non-deleted rows of the badge_printers table in a Windows Forms dialog, shows the
' selected row's name and serialized page settings, and lets the user add, clone, edit, delete or
' pick a row. On load the list is filled and an entry is selected, which fires
' SelectedIndexChanged and loads that row's details into the text boxes. Editing a text box while
' viewing switches the form into editing mode through RecordIsDirty. The shared m_Mode field
' decides which buttons are enabled and whether SaveBadgePrinter inserts or updates. The two
' public Show functions seed the id, name and data fields before ShowDialog and copy them back to
' the caller only when the dialog returns OK.
Imports System.Data.Common
Imports System.Drawing.Printing
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports System.Windows.Forms
Imports Ralvaria.DatabaseSync
Imports XPressBadge

Public Class frmBadgePrinters

    Inherits Ralvaria.Forms.frmRTLBase

    ''' <summary>
    ''' The mode drives both the button states set in EnableDisableCrudControls and which database
    ''' call SaveBadgePrinter makes; ADDING and CLONING both insert a new row.
    ''' </summary>
    Public Enum ActionMode
        ADDING_RECORD
        EDITING_RECORD
        CLONING_RECORD
        VIEWING_RECORD
        SELECTING_RECORD
    End Enum

    Private WithEvents RTBWrapper As cRTBWrapper = New cRTBWrapper()
    Private m_Mode As ActionMode = ActionMode.VIEWING_RECORD
    ''' <summary>
    ''' True while LoadPrinterInformation fills the text boxes, so the TextChanged events it causes
    ''' do not mark the record dirty.
    ''' </summary>
    Private m_bChangingRecord As Boolean = False
    Private m_bClearingFields As Boolean = False
    Private m_bLoading As Boolean = False
    ''' <summary>
    ''' Once true, RecordIsDirty returns at once; it is reset only after a successful save or a
    ''' cancel.
    ''' </summary>
    Private m_bRecordIsDirty As Boolean = False
    Private m_SupportedFieldTypes() As String = New String() {"String", "Date", "Time"}
    ''' <summary>
    ''' -1 means no record; Load preselects a list entry only when this holds a real id.
    ''' </summary>
    Private m_iBadgePrinterID As Integer = -1
    Private m_sBadgePrinterName As String = ""
    Private m_sBadgePrinterSerializedData As String = ""
    Private bSelectFiles As Boolean = False


    ''' <summary>
    ''' Opens the form modally in selecting mode. The caller's ByRef variables are overwritten only
    ''' on OK, which btnSelectRecord_Click sets; closing any other way leaves them as they were
    ''' passed in.
    ''' </summary>
    Public Function ShowFrmFilesSelection(ByRef iFileID As Integer, ByRef sFileName As String, ByRef sFileData As String) As DialogResult

        bSelectFiles = True
        m_iBadgePrinterID = iFileID
        m_sBadgePrinterName = sFileName
        m_sBadgePrinterSerializedData = sFileData
        m_Mode = ActionMode.SELECTING_RECORD
        Dim iResult As DialogResult = Me.ShowDialog()
        If iResult = Windows.Forms.DialogResult.OK Then
            sFileName = m_sBadgePrinterName
            iFileID = m_iBadgePrinterID
            sFileData = m_sBadgePrinterSerializedData
        End If
        Return iResult

    End Function

    ''' <summary>
    ''' Same hand-off as ShowFrmFilesSelection, but the form starts in EDITING_RECORD, so Load
    ''' enables Save and Cancel and disables the list.
    ''' </summary>
    Public Function ShowFrmFilesEditing(ByRef iFileID As Integer, ByRef sFileName As String, ByRef sFileData As String) As DialogResult

        bSelectFiles = True
        m_iBadgePrinterID = iFileID
        m_sBadgePrinterName = sFileName
        m_sBadgePrinterSerializedData = sFileData
        m_Mode = ActionMode.EDITING_RECORD
        Dim iResult As DialogResult = Me.ShowDialog()
        If iResult = Windows.Forms.DialogResult.OK Then
            sFileName = m_sBadgePrinterName
            iFileID = m_iBadgePrinterID
            sFileData = m_sBadgePrinterSerializedData
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' The shortcuts work only in ADDING, CLONING or EDITING mode. Ctrl+C cancels rather than
    ''' copies.
    ''' </summary>
    Private Sub frmReportFiles_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If m_Mode <> ActionMode.VIEWING_RECORD And m_Mode <> ActionMode.SELECTING_RECORD Then

            'Save Record (Ctrl + S)
            If e.KeyCode = Keys.S AndAlso e.Modifiers = Keys.Control Then
                btnSave_Click(sender, e)
            End If

            'Undo Changes (Ctrl + C)
            If e.Modifiers = Keys.Control Then
                If e.KeyCode = Keys.C Then
                    btnCancel_Click(sender, e)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' The mode is applied before the list is filled, so the buttons match how the caller opened
    ''' the form. Filling the list selects the first entry; if the passed id is found, that entry
    ''' replaces it, otherwise the first entry stays selected.
    ''' </summary>
    Private Sub frmFiles_load(sender As Object, e As EventArgs) Handles Me.Load
        m_bLoading = True
        EnableDisableCrudControls(m_Mode)
        LoadBadgePrintersListBox()
        If lsBadgePrinters.Items.Count = 0 Then
            EnableDisable(False)
        End If
        m_bLoading = False
        If m_iBadgePrinterID <> -1 Then
            For Each item As ItemWithID In lsBadgePrinters.Items
                If item.ID = m_iBadgePrinterID Then
                    lsBadgePrinters.SelectedItem = item
                    Exit Sub
                End If
            Next
        End If
    End Sub


    Private Sub lsFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lsBadgePrinters.SelectedIndexChanged
        LoadPrinterInformation()
    End Sub

    ''' <summary>
    ''' Moves the form from viewing into editing on the first user change only. It returns early if
    ''' already dirty, while fields are being reloaded or cleared, in any mode other than VIEWING
    ''' (so edits in selecting mode never change the mode), or when no list entry is selected.
    ''' </summary>
    Private Sub RecordIsDirty()
        If m_bRecordIsDirty Then
            Return
        End If
        If m_bChangingRecord Then
            Return
        End If
        If m_bClearingFields Then
            Return
        End If
        If m_Mode <> ActionMode.VIEWING_RECORD Then
            Return
        End If
        If lsBadgePrinters.SelectedItem Is Nothing Then
            Return
        End If
        m_bRecordIsDirty = True
        EnableDisableCrudControls(ActionMode.EDITING_RECORD)
    End Sub

    Private Sub RecordDirty() Handles txtName.TextChanged, txtSerializedPrinterData.TextChanged
        RecordIsDirty()
    End Sub

    ''' <summary>
    ''' Clearing the fields can fire TextChanged and briefly switch to EDITING; the next call sets
    ''' ADDING afterwards, so the save inserts. The print dialog opens at once to capture settings;
    ''' if it is cancelled, the data box stays empty.
    ''' </summary>
    Private Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click

        ClearFields()
        EnableDisable(True)
        EnableDisableCrudControls(ActionMode.ADDING_RECORD)
        btnOpenFile_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Keeps the loaded serialized settings and blanks only the name, so saving inserts a copy
    ''' under a new name.
    ''' </summary>
    Private Sub btnClone_Click(sender As Object, e As EventArgs) Handles btnClone.Click

        txtName.Text = ""
        EnableDisable(True)
        EnableDisableCrudControls(ActionMode.CLONING_RECORD)

    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        DeleteBadgePrinter()

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        SaveBadgePrinter()

    End Sub

    ''' <summary>
    ''' The form closes only when the save succeeded, because only success resets the mode to
    ''' VIEWING; after a failure it stays open in the edit mode.
    ''' </summary>
    Private Sub btnSaveAndClose_Click(sender As Object, e As EventArgs) Handles btnSaveAndClose.Click
        SaveBadgePrinter()
        If m_Mode = ActionMode.VIEWING_RECORD Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the selected row from the database, discarding unsaved edits. After Add, the
    ''' previously selected row is what comes back.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ClearFields()
        LoadPrinterInformation()
        EnableDisableCrudControls(ActionMode.VIEWING_RECORD)
        m_bRecordIsDirty = False
    End Sub

    Private Sub ClearFields()
        txtName.Text = ""
        txtSerializedPrinterData.Text = ""
    End Sub

    ''' <summary>
    ''' Stores the mode and sets the buttons for one of three groups: selecting, any edit mode, or
    ''' viewing. In edit modes the list is disabled so the selection cannot change underneath
    ''' unsaved input.
    ''' </summary>
    Private Sub EnableDisableCrudControls(mode As ActionMode)

        m_Mode = mode

        If m_Mode = ActionMode.SELECTING_RECORD Then
            btnClone.Enabled = True
            btnDelete.Enabled = True
            btnNew.Enabled = True
            btnCancel.Enabled = False
            btnSave.Enabled = False
            btnSaveAndClose.Enabled = False
            lblAction.Visible = False
            lsBadgePrinters.Enabled = True
            btnSelectRecord.Visible = True
            btnSelectRecord.Enabled = False
            btnOpenFile.Enabled = False
        Else
            If m_Mode <> ActionMode.VIEWING_RECORD Then
                btnClone.Enabled = False
                btnDelete.Enabled = False
                btnNew.Enabled = False
                btnCancel.Enabled = True
                btnSave.Enabled = True
                btnSaveAndClose.Enabled = True
                lsBadgePrinters.Enabled = False
            Else
                btnClone.Enabled = True
                btnDelete.Enabled = True
                btnNew.Enabled = True
                btnCancel.Enabled = False
                btnSave.Enabled = False
                btnSaveAndClose.Enabled = False
                lblAction.Visible = False
                lsBadgePrinters.Enabled = True
                btnOpenFile.Enabled = True
            End If
        End If

        ' The label is shown for every mode except VIEWING, which hides it below.
        lblAction.Visible = True
        Select Case m_Mode
            Case ActionMode.SELECTING_RECORD
                lblAction.Text = "Select Record"
            Case ActionMode.ADDING_RECORD
                lblAction.Text = "Adding Record"
            Case ActionMode.CLONING_RECORD
                lblAction.Text = "Cloning Record"
            Case ActionMode.EDITING_RECORD
                lblAction.Text = "Editing Record"
            Case ActionMode.VIEWING_RECORD
                lblAction.Visible = False
        End Select

    End Sub

    ''' <summary>
    ''' Toggles the input boxes and the printer picker together.
    ''' </summary>
    Private Sub EnableDisable(bEnable As Boolean)
        txtSerializedPrinterData.Enabled = bEnable
        txtName.Enabled = bEnable
        btnOpenFile.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Deletes the selected row after a Yes/No confirmation; nothing happens when no entry is
    ''' selected.
    ''' </summary>
    Private Sub DeleteBadgePrinter()
        Dim sError As String = ""

        Dim badgePrinter As ItemWithID = lsBadgePrinters.SelectedItem
        If badgePrinter IsNot Nothing Then
            If MsgBox("Are you sure you want to delete " + badgePrinter.Name + "?", MsgBoxStyle.YesNo) = vbYes Then
                ' The row is removed from the list only after the database call reports success.
                If DeleteRecordWithFlag("badge_printers", "WHERE id=" & badgePrinter.ID, sError, 0, Nothing, Nothing) Then
                    lsBadgePrinters.Items.Remove(badgePrinter)
                    FlashAlert("Success", , Color.Green)
                    btnSelectRecord.Enabled = True
                Else
                    FlashAlert("Failed to Delete")
                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds two parallel lists in which index i of lstFields names the column for index i of
    ''' lstValues. updated_at is always written; created_at is added only for inserts.
    ''' </summary>
    Private Sub SaveBadgePrinter()

        Dim sError As String = ""

        Dim bSuccess As Boolean = False
        Dim lstFields As New List(Of String)
        Dim lstValues As New List(Of Object)

        Dim sBadgeName As String = txtName.Text.Trim


        Dim sSerializedPrinter As String = txtSerializedPrinterData.Text.Trim

        lstFields.Add("name")
        lstValues.Add(sBadgeName.Trim)

        lstFields.Add("serialized_printerinfo")
        lstValues.Add(sSerializedPrinter)


        lstFields.Add("updated_at")
        lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

        Select Case m_Mode

            Case ActionMode.CLONING_RECORD, ActionMode.ADDING_RECORD

                lstFields.Add("created_at")
                lstValues.Add(Ralvaria.DatabaseSync.modDatabase.UtcNowForDBInsert())

                Dim newId As Integer = -1
                ' newId is read after the call as the inserted row's id; the new entry is appended
                ' and selected, which reloads its details.
                bSuccess = modDatabase.InsertRecord(lstFields, lstValues, "badge_printers", g_sConn, 0, Nothing, Nothing, "", True, newId)

                If bSuccess Then

                    Dim newBadgePrinter As New ItemWithID(sBadgeName, newId.ToString())
                    lsBadgePrinters.Items.Add(newBadgePrinter)
                    lsBadgePrinters.SetSelected(lsBadgePrinters.Items.Count - 1, True)

                End If

            Case ActionMode.EDITING_RECORD

                ' Updates only the selected row; with no selection and an empty list the user is
                ' told there is nothing to edit.
                Dim badgePrinter As ItemWithID = lsBadgePrinters.SelectedItem
                If badgePrinter IsNot Nothing Then

                    bSuccess = modDatabase.UpdateRecord(lstFields, lstValues, "badge_printers", g_sConn,
                                                                "WHERE id =" & badgePrinter.ID, 0, Nothing, Nothing, sError, True)

                Else
                    If lsBadgePrinters.Items.Count <= 0 Then
                        MsgBox("No records available to edit", MsgBoxStyle.OkOnly)
                    End If
                End If

        End Select

        ' After success the selected entry is removed and reinserted at the same index with the
        ' saved name so the list shows the new text. Example: the entry at index 2 renamed from
        ' "A" to "B" is removed, its Name set to "B", inserted at 2 and reselected.
        If bSuccess Then

            FlashAlert("Save Successful", , Color.Green)
            EnableDisableCrudControls(ActionMode.VIEWING_RECORD)
            m_bRecordIsDirty = False

            Dim badgePrinter As ItemWithID = lsBadgePrinters.SelectedItem
            If badgePrinter IsNot Nothing Then

                Dim iIndex As Integer = lsBadgePrinters.SelectedIndex

                lsBadgePrinters.Items.Remove(badgePrinter)
                badgePrinter.Name = sBadgeName
                lsBadgePrinters.Items.Insert(iIndex, badgePrinter)
                lsBadgePrinters.SetSelected(iIndex, True)
            End If
        Else
            FlashAlert("Save Failed")
        End If

    End Sub

    Private Sub LoadBadgePrintersListBox()

        lsBadgePrinters.Items.Clear()
        Dim Rows As DataRowCollection

        ' Soft-deleted rows are excluded and names come back sorted; entries added later by
        ' SaveBadgePrinter are appended at the end until the list is reloaded.
        Dim sSQL As String = "SELECT * from badge_printers where deleted_at IS NULL order by name asc "

        Dim sError As String = ""
        Rows = GetDataRowsBySQL(sSQL, Nothing, Nothing, sError, -1)

        If Rows IsNot Nothing Then
            For Each r As DataRow In Rows
                If r IsNot Nothing Then
                    lsBadgePrinters.Items.Add(New ItemWithID(NullToString(r.Item("name"), ""), CStr(r.Item("id"))))
                End If
            Next
        End If

        ' Selecting the first entry fires SelectedIndexChanged, which loads its details.
        If lsBadgePrinters.Items.Count > 0 Then
            lsBadgePrinters.SetSelected(0, True)
        End If

    End Sub

    ''' <summary>
    ''' Fields are cleared first, so a missing selection leaves them empty but still enabled. If the
    ''' row cannot be read, the error is shown and the inputs are not re-enabled.
    ''' </summary>
    Private Sub LoadPrinterInformation()

        m_bChangingRecord = True
        ClearFields()

        Dim sError As String = ""

        Dim badgePrinter As ItemWithID = lsBadgePrinters.SelectedItem
        If badgePrinter IsNot Nothing Then

            Dim drFile As DataRow = GetDataRowFromTable(badgePrinter.ID, "badge_printers", "", sError, Nothing, Nothing)

            If drFile IsNot Nothing Then

                txtName.Text = NullToString(drFile.Item("name"), "")

                txtSerializedPrinterData.Text = NullToString(drFile.Item("serialized_printerinfo"), "")

                ' Select becomes usable only after a row's details have loaded.
                btnSelectRecord.Enabled = True
            Else
                MsgBox("Error!:" & sError)
                m_bChangingRecord = False
                Exit Sub
            End If

        End If

        EnableDisable(True)
        m_bChangingRecord = False

    End Sub

    ''' <summary>
    ''' Hides the alert one timer interval after FlashAlert started the timer.
    ''' </summary>
    Private Sub tmrResult_Tick(sender As Object, e As EventArgs) Handles tmrResult.Tick
        lblFlashAlert.Visible = False
        tmrResult.Enabled = False
    End Sub

    Private Sub FlashAlert(sText As String, Optional iLength As Integer = 3000, Optional cBackColor As System.Drawing.Color = Nothing)
        ' Color is a structure, so an omitted argument is the empty Color and compares equal to
        ' Nothing; callers that give no colour get red.
        If cBackColor = Nothing Then
            cBackColor = Color.Red
        End If
        lblFlashAlert.BackColor = cBackColor
        lblFlashAlert.Visible = True
        lblFlashAlert.BringToFront()
        lblFlashAlert.Text = sText
        tmrResult.Enabled = True
    End Sub

    ''' <summary>
    ''' Serializes the DefaultPageSettings of the printer chosen in the system print dialog into the
    ''' data box; cancelling the dialog changes nothing.
    ''' </summary>
    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click

        Dim loPrintDialog As New PrintDialog
        Dim pageSettings As PrinterSettings

        If loPrintDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

            pageSettings = loPrintDialog.PrinterSettings

            Dim serializedPrinter As String = modXpressEntry.SerializePrintObject(Of PageSettings)(pageSettings.DefaultPageSettings)

            txtSerializedPrinterData.Text = serializedPrinter
            RecordIsDirty()

        End If

    End Sub

    ''' <summary>
    ''' Copies the current text box contents, which may be unsaved edits, and the selected id.
    ''' Setting DialogResult closes the modal form and returns OK to the Show function that opened
    ''' it.
    ''' </summary>
    Private Sub btnSelectRecord_Click(sender As Object, e As EventArgs) Handles btnSelectRecord.Click
        m_sBadgePrinterSerializedData = txtSerializedPrinterData.Text
        m_sBadgePrinterName = txtName.Text

        Dim badgePrinter As ItemWithID = lsBadgePrinters.SelectedItem
        If badgePrinter IsNot Nothing Then
            m_iBadgePrinterID = badgePrinter.ID
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles btnPrintTest.Click

    End Sub


End Class
