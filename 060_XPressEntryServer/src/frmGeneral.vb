' Settings page that loads general options from g_Settings and My.Settings into its controls, lets
' the user edit them, and writes them back when the host calls SaveData. m_bFillingFields is True
' while controls are being filled, so the shared change handlers raise SetRecordDirty only for
' edits made after LoadData has finished. The main app functions are kept as one comma-joined
' string of the checked items, in the order they appear in the list, and the drag and drop
' handlers change that order. The camera combo lists DirectShow video input devices, and picking a
' device fills a second combo with that device's capabilities. The access count reset hour is
' stored in 24-hour form and shown as a 12-hour value with an AM/PM choice.
Imports System.Runtime.InteropServices
Imports AForge.Video.DirectShow
Imports Ralvaria.Forms
Imports Ralvaria.DatabaseSync

Partial Public Class frmGeneral
    Implements ISubSettingsForm

    ''' <summary>
    ''' Starts as True, so events raised while the designer initializes the controls, and during
    ''' LoadData, do not mark the record dirty. LoadData sets it back to False when it finishes.
    ''' </summary>
    Private m_bFillingFields As Boolean = True

    Public Event SetRecordDirty(obj As Boolean) Implements ISubSettingsForm.SetRecordDirty

    ''' <summary>
    ''' The order of steps matters: the flag is set first and cleared last, so every control
    ''' assignment in between stays silent.
    ''' </summary>
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True

        Dim saAppFunctions() As String = Nothing
        ' An empty setting leaves the array as Nothing. Splitting "" would give one empty element,
        ' which would then be added as a blank checked item.
        If g_Settings.MainAppFunction <> "" Then
            saAppFunctions = g_Settings.MainAppFunction.Split(","c)
        End If

        chkMainAppFunction.Items.Clear()
        If saAppFunctions IsNot Nothing AndAlso saAppFunctions.Length > 0 Then
            For Each appFunction In saAppFunctions
                ' Saved functions are added checked and in their saved order, so the stored string
                ' holds both the selection and the display order.
                chkMainAppFunction.Items.Add(appFunction, True)
            Next
        End If

        ' Known functions that are missing from the saved list are added unchecked after it. For
        ' example, "Muster,Alarms" gives the list Muster, Alarms (both checked), then Entry /
        ' Exit, Events and Questionnaire (unchecked).
        If Not chkMainAppFunction.Items.Contains("Entry / Exit") Then chkMainAppFunction.Items.Add("Entry / Exit", False)
        If Not chkMainAppFunction.Items.Contains("Muster") Then chkMainAppFunction.Items.Add("Muster", False)
        If Not chkMainAppFunction.Items.Contains("Events") Then chkMainAppFunction.Items.Add("Events", False)
        If Not chkMainAppFunction.Items.Contains("Questionnaire") Then chkMainAppFunction.Items.Add("Questionnaire", False)
        If Not chkMainAppFunction.Items.Contains("Alarms") Then chkMainAppFunction.Items.Add("Alarms", False)
        cboCameraToUse.Items.Clear()
        cboCameraSettingsToUse.Items.Clear()

        Dim VideoSource As VideoCaptureDevice = Nothing
        '--------Camera Selection
        Dim videoSources = New FilterInfoCollection(FilterCategory.VideoInputDevice)
        ' Each device shows its friendly name and keeps its DirectShow moniker string as the ID.
        ' The moniker is what gets saved and what opens the device.
        For Each videoCaptureDevice As FilterInfo In videoSources
            cboCameraToUse.Items.Add(New ItemWithID(videoCaptureDevice.Name, videoCaptureDevice.MonikerString))
        Next videoCaptureDevice

        ' Restores the saved camera by matching its moniker. If no device matches, nothing is
        ' selected and VideoSource stays Nothing, so the capability list comes out empty. Setting
        ' SelectedIndex here does not trigger the refill handler, because that handler exits while
        ' filling; the refill is called explicitly below instead.
        If Not String.IsNullOrEmpty(My.Settings.CameraToUse) Then
            For ctr As Integer = 0 To cboCameraToUse.Items.Count - 1
                Dim itm As ItemWithID = CType(cboCameraToUse.Items(ctr), ItemWithID)
                If itm.ID = My.Settings.CameraToUse Then
                    VideoSource = New VideoCaptureDevice(itm.ID)
                    cboCameraToUse.SelectedIndex = ctr
                    Exit For
                End If
            Next
        End If

        refillCameraSettingsToUse(VideoSource)
        ' CameraSettingsToUse is an index into the device's capability list, the same index
        ' refillCameraSettingsToUse stores as the item ID. A value of -1 means no capability is
        ' chosen.
        If My.Settings.CameraSettingsToUse > -1 Then
            ItemWithID.SetComboEntry(cboCameraSettingsToUse, My.Settings.CameraSettingsToUse, False)
        Else
            cboCameraSettingsToUse.SelectedIndex = -1
        End If

        chkHighlightOccupants.Checked = g_Settings.HighlightOccupants
        numOccupantHighlight_1.Value = g_Settings.OccupantHighlightDuration_1
        numOccupantHighlight_2.Value = g_Settings.OccupantHighlightDuration_2
        numOccupantHighlight_3.Value = g_Settings.OccupantHighlightDuration_3
        lblOccupantHighlight_1.BackColor = g_Settings.OccupantHighlightColor_1
        lblOccupantHighlight_2.BackColor = g_Settings.OccupantHighlightColor_2
        lblOccupantHighlight_3.BackColor = g_Settings.OccupantHighlightColor_3

        chkUpdateUserZoneOnVerification.Checked = g_Settings.UpdateUserCurrentZoneOnVerify

        chkShowBadgeNumbersInOccupancyAndMuster.Checked = g_Settings.ShowBadgeNumbersInOccupancyAndMuster

        txtAutoExituser.Text = g_Settings.ExitUserAfterTime
        chkAutoExitWithoutBadgeActivity.Checked = g_Settings.AutoExitWithoutActivity

        nudThumbnailQuality.Value = g_Settings.ThumbnailQuality
        nudThumbnailSize.Value = g_Settings.ThumbnailSize

        nudTileImageW.Value = g_Settings.TileImageSize.Width
        nudTileImageH.Value = g_Settings.TileImageSize.Height

        nudMusterTileW.Value = g_Settings.MusterTileSize.Width
        nudMusterTileH.Value = g_Settings.MusterTileSize.Height
        nudOccupancyTileW.Value = g_Settings.OccupancyTileSize.Width
        nudOccupancyTileH.Value = g_Settings.OccupancyTileSize.Height

        nudAutoExitCheckInterval.Value = g_Settings.AutoExitCheckInSeconds
        txtTimestampDisplayFormat.Text = g_Settings.TimestampDisplayFormat

        chkEnableUserAccessCountReset.Checked = g_Settings.EnableUserAccessCountResetTime
        ' Turns the stored 24-hour value into the 12-hour number control and the AM/PM combo.
        SetUserAccessCountResetTime(g_Settings.UserAccessCountResetTime)

        chkEnforceStrictPassword.Checked = g_Settings.EnforceStrictPassword
        nudPasswordExpirationDays.Value = g_Settings.PasswordExpirationDays

        m_bFillingFields = False
    End Sub

    ''' <summary>
    ''' Walks the items in their current display order and joins the checked ones with commas, then
    ''' trims the trailing comma. For example, with Entry / Exit and Alarms checked the result is
    ''' "Entry / Exit,Alarms"; with nothing checked it returns "".
    ''' </summary>
    Public Function GetAppFunctionsFromChkBoxes() As String
        Dim sAppFunctions = ""
        For i = 0 To chkMainAppFunction.Items.Count - 1
            If chkMainAppFunction.GetItemChecked(i) Then
                sAppFunctions += chkMainAppFunction.Items(i).ToString & ","
            End If
        Next
        sAppFunctions = sAppFunctions.TrimEnd(","c)
        Return sAppFunctions
    End Function

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' Compared before any assignment, so bReloadFrmMain is set only when a highlight value or
        ' the app function string differs from what is stored. Doing the assignments first would
        ' make every comparison equal.
        Dim sAppFunction = GetAppFunctionsFromChkBoxes()

        If g_Settings.HighlightOccupants <> chkHighlightOccupants.Checked OrElse
            g_Settings.OccupantHighlightDuration_1 <> numOccupantHighlight_1.Value OrElse
            g_Settings.OccupantHighlightDuration_2 <> numOccupantHighlight_2.Value OrElse
            g_Settings.OccupantHighlightDuration_3 <> numOccupantHighlight_3.Value OrElse
            g_Settings.OccupantHighlightColor_1 <> lblOccupantHighlight_1.BackColor OrElse
            g_Settings.OccupantHighlightColor_2 <> lblOccupantHighlight_2.BackColor OrElse
            g_Settings.OccupantHighlightColor_3 <> lblOccupantHighlight_3.BackColor OrElse
            g_Settings.MainAppFunction <> sAppFunction Then
            frmSettings1.bReloadFrmMain = True
        End If

        g_Settings.MainAppFunction = GetAppFunctionsFromChkBoxes()

        g_Settings.HighlightOccupants = chkHighlightOccupants.Checked
        g_Settings.OccupantHighlightDuration_1 = numOccupantHighlight_1.Value
        g_Settings.OccupantHighlightDuration_2 = numOccupantHighlight_2.Value
        g_Settings.OccupantHighlightDuration_3 = numOccupantHighlight_3.Value
        g_Settings.OccupantHighlightColor_1 = lblOccupantHighlight_1.BackColor
        g_Settings.OccupantHighlightColor_2 = lblOccupantHighlight_2.BackColor
        g_Settings.OccupantHighlightColor_3 = lblOccupantHighlight_3.BackColor

        g_Settings.UpdateUserCurrentZoneOnVerify = chkUpdateUserZoneOnVerification.Checked
        ' CDec converts the text as typed. Text that is not numeric makes the conversion throw,
        ' and the settings after this line are then not assigned.
        g_Settings.ExitUserAfterTime = CDec(txtAutoExituser.Text)
        g_Settings.AutoExitWithoutActivity = chkAutoExitWithoutBadgeActivity.Checked
        g_Settings.ShowBadgeNumbersInOccupancyAndMuster = chkShowBadgeNumbersInOccupancyAndMuster.Checked

        g_Settings.ThumbnailQuality = nudThumbnailQuality.Value
        g_Settings.ThumbnailSize = nudThumbnailSize.Value
        g_Settings.TileImageSize = New System.Drawing.Size(nudTileImageW.Value, nudTileImageH.Value)

        g_Settings.MusterTileSize = New Size(nudMusterTileW.Value, nudMusterTileH.Value)
        g_Settings.OccupancyTileSize = New Size(nudOccupancyTileW.Value, nudOccupancyTileH.Value)

        g_Settings.AutoExitCheckInSeconds = nudAutoExitCheckInterval.Value
        ' The camera is saved as its moniker string, or "" when no device is selected.
        If cboCameraToUse.SelectedIndex > -1 Then
            My.Settings.CameraToUse = ItemWithID.GetComboIDValue(cboCameraToUse, Nothing)
        Else
            My.Settings.CameraToUse = ""
        End If
        ' The capability is saved as its list index, or -1 when none is selected.
        If cboCameraSettingsToUse.SelectedIndex > -1 Then
            My.Settings.CameraSettingsToUse = ItemWithID.GetComboIDValue(cboCameraSettingsToUse, Nothing)
        Else
            My.Settings.CameraSettingsToUse = -1
        End If
        ' Only My.Settings is persisted by this call. The g_Settings values in this method are
        ' just assigned.
        My.Settings.Save()

        g_Settings.TimestampDisplayFormat = txtTimestampDisplayFormat.Text
        g_Settings.EnableUserAccessCountResetTime = chkEnableUserAccessCountReset.Checked
        ' Converts the 12-hour controls back to 24-hour form. For example, 12 PM gives 12, 3 PM
        ' gives 15, 12 AM gives 0 and 5 AM gives 5. If no AM/PM item is selected, the number is
        ' used unchanged.
        Dim resetHour24 = CInt(nudUserAccessCountResetTime.Value)
        If cboUserAccessCountResetTimeAmPm.SelectedItem IsNot Nothing Then
            Dim AmPm = cboUserAccessCountResetTimeAmPm.SelectedItem.ToString
            If AmPm = "PM" AndAlso nudUserAccessCountResetTime.Value <> 12 Then
                resetHour24 += 12
            ElseIf AmPm = "AM" AndAlso nudUserAccessCountResetTime.Value = 12 Then
                resetHour24 = 0
            End If
        End If

        g_Settings.UserAccessCountResetTime = resetHour24
        g_Settings.EnforceStrictPassword = chkEnforceStrictPassword.Checked
        g_Settings.PasswordExpirationDays = nudPasswordExpirationDays.Value
    End Sub

    Private Sub chkReaderAutoPrintEnrolledBadges_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Returns this instance so the host settings window can show and embed the page.
    ''' </summary>
    Public Function GetForm() As Windows.Forms.Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

#Region "Drag/Drop list items"

    ''' <summary>
    ''' Index of the item under the mouse at the last MouseDown, or -1 when the press was not on an
    ''' item. Both the drop and the click-toggle logic read it.
    ''' </summary>
    Dim IndexToMove As Integer = -1

    Private Sub chkMainAppFunction_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles chkMainAppFunction.DragDrop
        ' DragEventArgs carries screen coordinates, so the point is translated to the list's
        ' client area before hit-testing.
        Dim pt As New Point(e.X, e.Y)
        Dim ptClient As Point = chkMainAppFunction.PointToClient(pt) ' Translate screen coord. to client window coord.
        Dim iDrop As Integer = chkMainAppFunction.IndexFromPoint(ptClient)

        If iDrop >= 0 Then
            ' Also get the state of the currently dragged item
            If iDrop = IndexToMove Then
                'This happens when your are  checking/unchecking the box. We need to manually check them manually 
                Dim bButtonState As Boolean = chkMainAppFunction.GetItemChecked(iDrop)
                chkMainAppFunction.SetItemChecked(iDrop, Not bButtonState)
            Else
                'Dragging and reordering the app functions happens here

                Dim ItemText
                ' The payload is the item text that MouseMove handed to DoDragDrop.
                ItemText = e.Data.GetData(GetType(String)) 'Get the drag text

                ' The checked state is read before removal and set again after insertion, so the
                ' item keeps its state when it moves. For example, with five items, moving index 0
                ' to index 3 removes it first and then inserts it at position 3 of the shortened
                ' list.
                Dim bButtonState As Boolean = chkMainAppFunction.GetItemChecked(IndexToMove)
                chkMainAppFunction.Items.RemoveAt(IndexToMove)
                chkMainAppFunction.Items.Insert(iDrop, ItemText.ToString)
                chkMainAppFunction.SetItemChecked(iDrop, bButtonState)
            End If

        End If
    End Sub

    Private Sub chkMainAppFunction_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkMainAppFunction.MouseDown
        ' Records which item the drag or click started on; this is -1 when the press lands on
        ' empty space.
        IndexToMove = chkMainAppFunction.IndexFromPoint(e.X, e.Y)
    End Sub

    Private Sub chkMainAppFunction_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkMainAppFunction.MouseMove
        ' Starts a move drag once the left button is held over an item. DoDragDrop does not return
        ' until the drop finishes or is cancelled.
        If (IndexToMove >= 0) And (e.Button = Windows.Forms.MouseButtons.Left) Then
            chkMainAppFunction.DoDragDrop(chkMainAppFunction.Items(IndexToMove), DragDropEffects.Move)
        End If
    End Sub

    Private Sub chkMainAppFunction_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkMainAppFunction.MouseUp
        ' Releasing the mouse over the same item it was pressed on toggles that item's check
        ' state.
        Dim iDrop As Integer = chkMainAppFunction.IndexFromPoint(e.X, e.Y)
        If iDrop = IndexToMove AndAlso iDrop > -1 Then
            Dim bButtonState As Boolean = chkMainAppFunction.GetItemChecked(iDrop)
            chkMainAppFunction.SetItemChecked(iDrop, Not bButtonState)
        End If
    End Sub

    ''' <summary>
    ''' Although it is named DragEnter, this handles DragOver. Setting Move on each pass is what
    ''' lets the list accept the drop.
    ''' </summary>
    Public Sub chkMainAppFunction_DragEnter(ByVal sender As Object,
   ByVal e As System.Windows.Forms.DragEventArgs) Handles chkMainAppFunction.DragOver
        'When dragging the item
        e.Effect = DragDropEffects.Move
    End Sub

    ''' <summary>
    ''' One handler shared by most input controls. Any change after loading tells the host that
    ''' there are unsaved edits.
    ''' </summary>
    Private Sub GeneralSettingsChanged(sender As Object, e As System.EventArgs) Handles chkAutoExitWithoutBadgeActivity.CheckedChanged, chkShowBadgeNumbersInOccupancyAndMuster.CheckedChanged, chkUpdateUserZoneOnVerification.CheckedChanged, txtAutoExituser.TextChanged, nudAutoExitCheckInterval.ValueChanged,
        txtTimestampDisplayFormat.TextChanged, cboCameraSettingsToUse.SelectedIndexChanged, cboCameraToUse.SelectedIndexChanged,
        nudMusterTileH.ValueChanged, nudMusterTileW.ValueChanged, nudOccupancyTileW.ValueChanged, nudOccupancyTileH.ValueChanged, nudTileImageW.ValueChanged, nudTileImageH.ValueChanged,
        nudThumbnailSize.TextChanged, nudThumbnailQuality.TextChanged, cboUserAccessCountResetTimeAmPm.SelectedValueChanged, nudUserAccessCountResetTime.ValueChanged,
        chkEnforceStrictPassword.CheckedChanged, nudPasswordExpirationDays.ValueChanged,
        chkHighlightOccupants.CheckedChanged, numOccupantHighlight_1.ValueChanged, numOccupantHighlight_2.ValueChanged, numOccupantHighlight_3.ValueChanged,
        chkEnableUserAccessCountReset.CheckedChanged
        If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
    End Sub

#End Region

    Private Sub chkHighlightEntrants_CheckedChanged(sender As Object, e As EventArgs) Handles chkHighlightOccupants.CheckedChanged
        ' The duration and colour controls for highlighting can be used only while highlighting is
        ' turned on.
        pnlHighlightEntrants.Enabled = chkHighlightOccupants.Checked
    End Sub

    Private Sub btnPictures_Click(sender As Object, e As EventArgs) Handles btnPictures.Click
        Dim sMessage As String = ""
        ' Yes sets thumbnails_created to 0 on every pictures row and then regenerates the
        ' thumbnails; No regenerates without that reset; Cancel only reports that the action was
        ' cancelled. Quality and size come from the current control values, even if they have not
        ' been saved.
        Dim dr As DialogResult = MsgBox("Do you want to clear the current thumbnails first?" & vbCrLf & "This can take a while", vbYesNoCancel, "Please be sure")
        If dr = Windows.Forms.DialogResult.Yes Then
            Dim shouldClearThumbnails = "UPDATE pictures set thumbnails_created=0"
            ExecuteNonQuery(shouldClearThumbnails, "", Nothing, Nothing, 0)
            ConvertPicturesToThumbnails(sMessage, frmSplashScreen.lblProgress, Nothing, Nothing, nudThumbnailQuality.Value, nudThumbnailSize.Value, AddressOf UpdateUI)
        ElseIf dr = Windows.Forms.DialogResult.No Then
            ConvertPicturesToThumbnails(sMessage, frmSplashScreen.lblProgress, Nothing, Nothing, nudThumbnailQuality.Value, nudThumbnailSize.Value, AddressOf UpdateUI)
        Else
            sMessage = "Action Cancelled"
        End If
        ' Shows whatever message the chosen branch left in sMessage.
        MsgBox(sMessage)
    End Sub


    Private Sub lblOccupantHighlight_1_Click(sender As Object, e As EventArgs) Handles lblOccupantHighlight_1.Click
        ' The three colour labels share ColorDialog1. Cancelling the dialog keeps the label's
        ' current colour. SaveData stores the label colours and compares them when deciding
        ' whether to reload.
        Dim result As DialogResult = ColorDialog1.ShowDialog()
        If (result = DialogResult.OK) Then
            lblOccupantHighlight_1.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub lblOccupantHighlight_2_Click(sender As Object, e As EventArgs) Handles lblOccupantHighlight_2.Click
        Dim result As DialogResult = ColorDialog1.ShowDialog()
        If (result = DialogResult.OK) Then
            lblOccupantHighlight_2.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub lblOccupantHighlight_3_Click(sender As Object, e As EventArgs) Handles lblOccupantHighlight_3.Click
        Dim result As DialogResult = ColorDialog1.ShowDialog()
        If (result = DialogResult.OK) Then
            lblOccupantHighlight_3.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub FlowLayoutPanel1_Paint(sender As Object, e As PaintEventArgs) Handles FlowLayoutPanel1.Paint

    End Sub

    Private Sub chkMainAppFunction_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles chkMainAppFunction.ItemCheck
        ' ItemCheck fires for user clicks and also for the SetItemChecked calls made by the drag
        ' handlers, so reordering or toggling marks the page dirty.
        If Not m_bFillingFields Then RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub cboCameraToUse_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCameraToUse.SelectedIndexChanged
        ' Skipped while filling, because LoadData opens the saved device itself and refills the
        ' capability list.
        If m_bFillingFields Then Exit Sub
        If cboCameraToUse.SelectedItem IsNot Nothing Then
            cboCameraSettingsToUse.Enabled = True
            Dim selectedItm As ItemWithID = cboCameraToUse.SelectedItem
            ' Opens the chosen device by its moniker just to read its capabilities. The refill
            ' clears any earlier capability selection.
            Dim VideoSource As New VideoCaptureDevice(selectedItm.ID)
            refillCameraSettingsToUse(VideoSource)
        Else
            cboCameraSettingsToUse.Enabled = False
        End If
    End Sub

    Private Sub refillCameraSettingsToUse(videoSource As VideoCaptureDevice)
        cboCameraSettingsToUse.Items.Clear()
        If videoSource IsNot Nothing Then
            ' Each capability is listed as height, width and average frame rate, with its position
            ' in the list as its ID. When videoSource is Nothing, the list is left empty.
            Dim videoDevices As List(Of VideoCapabilities) = videoSource.VideoCapabilities.ToList
            For Index = 0 To videoDevices.Count - 1
                Dim vid = videoDevices(Index)
                Dim sDisplay As String = ""
                sDisplay = String.Format("Height: {0} Width: {1} Frame Rate: {2}", vid.FrameSize.Height, vid.FrameSize.Width, vid.AverageFrameRate)
                cboCameraSettingsToUse.Items.Add(New ItemWithID(sDisplay, Index))
            Next
        End If
    End Sub

    Private Sub btnDefaultTileImageSize_Click(sender As Object, e As EventArgs) Handles btnDefaultTileImageSize.Click
        ' Restores the default tile image size of 100 by 100. Changing the values raises the
        ' shared handler, which marks the page dirty.
        nudTileImageH.Value = 100
        nudTileImageW.Value = 100
    End Sub

    Private Sub btnDefaultMusterTileSize_Click(sender As Object, e As EventArgs) Handles btnDefaultMusterTileSize.Click
        ' Restores the default muster tile size, 250 wide by 150 high.
        nudMusterTileH.Value = 150
        nudMusterTileW.Value = 250
    End Sub

    Private Sub btnDefaultOccupancyTileSize_Click(sender As Object, e As EventArgs) Handles btnDefaultOccupancyTileSize.Click
        ' Restores the default occupancy tile size, 250 wide by 150 high.
        nudOccupancyTileH.Value = 150
        nudOccupancyTileW.Value = 250
    End Sub

    Private Sub chkEnableUserAccessCountReset_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableUserAccessCountReset.CheckedChanged
        ' The hour, AM/PM and label controls for the reset time can be used only while the reset
        ' is enabled.
        SetUserAccessCountResetTimeControls(chkEnableUserAccessCountReset.Checked)
    End Sub

    Private Sub SetUserAccessCountResetTimeControls(ByVal bEnable As Boolean)
        nudUserAccessCountResetTime.Enabled = bEnable
        cboUserAccessCountResetTimeAmPm.Enabled = bEnable
        lblUserAccessCountResetTime.Enabled = bEnable
    End Sub

    Private Sub SetUserAccessCountResetTime(ByVal hour24 As Integer)
        ' Selects the first AM/PM item before the computed value is applied.
        cboUserAccessCountResetTimeAmPm.SelectedIndex = 0
        Dim hour12 As Integer
        Dim AmPm As String
        ' Maps 24-hour to 12-hour form: 0 becomes 12 AM, 9 becomes 9 AM, 12 becomes 12 PM and 17
        ' becomes 5 PM. SaveData reverses this mapping.
        If hour24 = 0 Then
            hour12 = 12
            AmPm = "AM"
        ElseIf hour24 < 12 Then
            hour12 = hour24
            AmPm = "AM"
        ElseIf hour24 = 12 Then
            hour12 = 12
            AmPm = "PM"
        Else
            hour12 = hour24 - 12
            AmPm = "PM"
        End If
        nudUserAccessCountResetTime.Value = hour12
        cboUserAccessCountResetTimeAmPm.SelectedItem = AmPm
    End Sub

    Private Sub lblTimestampFormat_DoubleClick(sender As Object, e As EventArgs) Handles lblTimestampFormat.DoubleClick
        ' Double-clicking the label fills in the current culture's short date pattern followed by
        ' its long time pattern. In en-US, for example, that gives "M/d/yyyy h:mm:ss tt".
        txtTimestampDisplayFormat.Text = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
    End Sub
End Class
