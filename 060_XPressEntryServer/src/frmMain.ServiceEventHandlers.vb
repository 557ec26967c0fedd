' Receives callbacks from the background service layer (alarms, activity batches, user zone
' changes, sync status and service state) and updates the main form's grids, trees, status-strip
' labels and the muster and alarms windows. Every public handler that can be called from another
' thread reposts itself with BeginInvoke and returns, so the real work always runs on the UI
' thread. The four sync flags are written by SyncStatusChanged and read by ShowImportStatus to
' colour the status labels. The form also logs unexpected exceptions to a file on the desktop, and
' when it closes it saves its layout to settings and stamps the newest server_activities row.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.XPressEntry

Partial Public Class frmMain
    Inherits frmRTLBase

    ''' <summary>
    ''' When True, FormClosing skips the exit confirmation and closes straight away.
    ''' </summary>
    Public m_bOverrideExitMsgBox As Boolean = False
    Public m_bLoadingForm As Boolean = True
    Private m_bImageChanged As Boolean = False
    Private m_bDBContainsAdminUser As Boolean = False
    Private m_bDBAddingFirstAdmin As Boolean = False
    Private m_bDeletedRecord As Boolean = False
    Private sOldNodeIndex As String = "-1"
    Private m_bReloadingTreeView As Boolean = False
    Private m_bHideExitUser As Boolean = False
    Private m_bAlarmsTabOn As Boolean = False

    Private lstUserFingerprints As New List(Of FingerprintData)
    Private m_iSelectedFingerprint As Integer = -1
    Private iLastIndex As Integer = -1


    Private WithEvents SaveFileDialog1 As New SaveFileDialog

    Private WithEvents OpenFileDialog1 As New OpenFileDialog

    Private WithEvents OpenFileDialog2 As New OpenFileDialog

    ''' <summary>
    ''' These flags are set only by SyncStatusChanged and are read by ShowImportStatus to choose
    ''' each label's colour.
    ''' </summary>
    Private m_bFullSyncRunning As Boolean = False
    Private m_bActivitySyncRunning As Boolean = False
    Private m_bOccupancySyncRunning As Boolean = False
    Private m_bPartialSyncRunning As Boolean = False

    Private m_iClickedTrvZoneID As Integer = -1
    Private m_iSelectedUserID As Integer = -1
    Private sLastNodeName As String = ""
    Private sLastTabName As String = ""
    Private bInsideUpdateDisplay As Boolean = False

    '' To store the scrollable index for the Listview
    Private m_htScrollingIndexes As New Hashtable

    Private m_LastSeenDictionary As New ConcurrentDictionary(Of Integer, DateTime)

    Private m_bFillingLog As Boolean = False
    Private m_iLastPage As Integer = -1
    Private m_iPageLocation As Integer = -1
    Private m_iPageSize As Integer = 10
    Private oZoneOccupancyUpdateTimerLock As Object = New Object()
    Private objtmrUpdateZoneOccupancyLock As Object = New Object
    Private dtZoneOccupancyActuallyUpdated As DateTime = New DateTime(1970, 1, 1)
    Private dtZoneOccupancyUpdateRequested As DateTime = New DateTime(1970, 1, 1)
    Private m_tsZoneOccupancyForcedUpdate As TimeSpan = New TimeSpan(0, 0, 10)
    Private m_tsZoneOccupancyUpdateTimer As TimeSpan = New TimeSpan(0, 0, 2)

    Public Sub New()

        ' Both exception hooks are attached before InitializeComponent, so they are already in
        ' place for everything the form does afterwards.
        AddHandler System.Windows.Forms.Application.ThreadException, New ThreadExceptionEventHandler(AddressOf OnThreadException)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionEventRaised

        m_bLoadingForm = True

        InitializeComponent()

        ' Runs after InitializeComponent because it works on controls that must already exist.
        ApplyRTL()

    End Sub

    ''' <summary>
    ''' Appends the exception text to a file on the desktop. If that write fails, the IO error's
    ''' message is shown instead.
    ''' </summary>
    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)

        Dim sfile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "XPressEntryError.txt")
        Try
            Using sw As New IO.StreamWriter(sfile, True)
                sw.WriteLine(modGeneral.GetExceptionText(e.Exception, 25))
                sw.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ' The flag is set before the modal box and cleared after it. A second exception raised
        ' while the box is open (the dialog keeps pumping messages) is still written to the file
        ' but does not open another box.
        Static bFirstException As Boolean = False

        If bFirstException = False Then
            bFirstException = True
            MessageBox.Show(GetLocalizedResource("frmMain_13008_Unexpected_Application_Error__Log_saved_to_desktop_file") & vbCrLf & sfile & vbCrLf & GetLocalizedResource("frmMain_13009_Please_email_this_file_to_supportralvariacom_and_describe_what_you_were_doing"))
            bFirstException = False
        End If

    End Sub

    ''' <summary>
    ''' Acts only when the runtime reports the exception as terminating. TryCast gives Nothing when
    ''' ExceptionObject is not an Exception.
    ''' </summary>
    Public Sub UnhandledExceptionEventRaised(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        If e.IsTerminating Then
            Dim sfile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "XPressEntryError.txt")
            Try
                Using sw As New IO.StreamWriter(sfile, True)
                    sw.WriteLine(modGeneral.GetExceptionText(TryCast(e.ExceptionObject, Exception), 25))
                    sw.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

            ' Works the same way as in OnThreadException: the flag keeps nested failures from
            ' stacking message boxes while the first box is open.
            Static bFirstException As Boolean = False

            If bFirstException = False Then
                bFirstException = True
                MessageBox.Show(GetLocalizedResource("frmMain_13031_Critical_Application_Error__Log_saved_to_desktop_file") & vbCrLf & sfile & vbCrLf & GetLocalizedResource("frmMain_13009_Please_email_this_file_to_supportralvariacom_and_describe_what_you_were_doing"))
                bFirstException = False
            End If
        End If
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyClass.FormClosing

        ' Answering No cancels the close before anything is stopped or saved.
        If m_bOverrideExitMsgBox = False Then
            If (MsgBox(GetLocalizedResource("frmMain_326_Are_you_sure_you_would_like_to_exit"), MsgBoxStyle.YesNo)) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' Errors while closing the child forms are swallowed so that shutdown can carry on.
        Try
            If frmManualEnterExit.Visible Then
                frmManualEnterExit.Close()
            End If
            If frmSettings1.Visible Then
                frmSettings1.Close()
            End If
        Catch ex As Exception

        End Try

        modXpressEntry.StopXPressReportsServers()

        Try
            ' Marks the most recent server_activities row (by timestamp) as checked in at the time
            ' of closing. Failures are ignored, so a database that can't be reached never blocks
            ' exit.
            Dim sSQL As String = "UPDATE server_activities SET checked_in_at=NOW(),updated_at=NOW() WHERE " +
                                 "id = (SELECT id from server_activities ORDER BY timestamp DESC LIMIT 1)"
            Dim sConnError = ""
            modDatabase.ExecuteNonQuery(sSQL, sConnError, Nothing, Nothing, 0)
        Catch ex As Exception
        End Try

        ' Saves the panel collapse states, the splitter positions and the window bounds so the
        ' layout can be put back next time.
        My.Settings._ZonesDoorsHidden = SplConMain.Panel1Collapsed
        My.Settings._ActivityHidden = SplConMainFilterAndActivity.Panel1Collapsed
        My.Settings._splitcontainer_1_splitterdistance = SplConMain.SplitterDistance
        My.Settings._splitcontainer_2_splitterdistance = SplConMainFilterAndActivity.SplitterDistance
        My.Settings._frmMainHeight = Me.Height
        My.Settings._frmMainWidth = Me.Width
        My.Settings._frmMainLeft = Me.Left
        My.Settings._frmMainTop = Me.Top
        My.Settings.Save()


    End Sub

    ''' <summary>
    ''' Called from another thread, this posts itself to the UI thread and returns at once; on the
    ''' second pass InvokeRequired is False and the body runs. The alarms window is updated only
    ''' when it is open.
    ''' </summary>
    Public Sub AlarmCreatedHandler(alarmData As AlarmActivityData)
        If InvokeRequired Then
            BeginInvoke(New AlarmCreatedHandlerDelegate(AddressOf AlarmCreatedHandler), {alarmData})
            Exit Sub
        End If

        If g_frmAlarms IsNot Nothing Then
            g_frmAlarms.AddAlarmsToList(alarmData)
        End If

        OpenErrorMsg(("PANIC ALERT " & alarmData.description), Logging.LOG_TYPE.WARNING)
        UpdateAlarmsCount()

    End Sub

    ''' <summary>
    ''' Handles one batch of activity. Grid rows are added per item, but each view refresh runs at
    ''' most once, after the whole batch, however many items asked for it.
    ''' </summary>
    Public Sub ActivityCreatedHandler(lstInfo As List(Of ActivityData))

        If InvokeRequired Then
            BeginInvoke(New ActivityCreatedHandlerDelegate(AddressOf ActivityCreatedHandler), {lstInfo})
            Exit Sub
        End If

        Dim s As New Stopwatch
        s.Start()

        ' The null check comes after the marshalling, so a Nothing batch is also posted to the UI
        ' thread before it is dropped.
        If lstInfo Is Nothing Then Exit Sub

        Dim bUpdateDisplay As Boolean = False
        Dim bUpdateReaderColor As Boolean = False
        Dim bUpdateAlert As Boolean = False
        Dim bUpdateActivityTree As Boolean = False

        ' The muster window, when open, gets the whole batch before any grid work starts.
        If g_frmMuster IsNot Nothing Then
            g_frmMuster.HandleServerActivity(lstInfo)
        End If

        ' One connection, built from the read-only connection string, is opened for the batch and
        ' shared by every AddSingleRecordToGrid call. It is closed only after the loop and the
        ' grid trimming.
        Dim objConn = modDatabase.NewDBConnection(modDatabase.g_sConn & modXpressEntry.ReadOnlyString, DB_TYPES.UNSPECIFIED)
        objConn.Open()
        Dim iRow As Integer = 0
        For Each activity In lstInfo
            Try

                If TypeOf activity Is ReaderActivityData Then
                    Dim info1 = DirectCast(activity, ReaderActivityData)
                    ' A reader record with no logout time calls for a node colour refresh; one
                    ' that has a logout time calls for an activity tree reload instead.
                    If info1.logged_out_at Is Nothing Then
                        bUpdateReaderColor = True
                    Else
                        bUpdateActivityTree = True
                    End If
                End If

                If TypeOf activity Is BadgeActivityData Then

                    ' The cutoff comes from the recent-activity filter setting. Badge records at
                    ' or before it are neither added to the grid nor counted for a display update.
                    Dim dtActivityTimeConstraint As DateTime = modXpressEntry.ConvertCboFilterIndexToDate(My.Settings._recent_activity_time_constant)

                    If activity.timestamp > dtActivityTimeConstraint Then

                        ' The fourth argument is True only for the batch's last item. For a batch
                        ' of 3, only iRow 2 equals Count - 1.
                        modXpressEntry.AddSingleRecordToGrid(dgvRecentAct, activity, True, iRow = lstInfo.Count - 1, objConn, Nothing)

                        lblAHNewRecords.Visible = True

                    End If

                    If activity.timestamp > dtActivityTimeConstraint Then bUpdateDisplay = True

                End If


            Catch ex As System.Exception
                ' An error on one item shows a box and the loop moves on to the next item.
                MsgBox(GetLocalizedResource("frmMain_2556_Error_Updating_Views_") & ex.Message)
            End Try
            ' Incremented outside the Try, so iRow stays in step with the item's position even
            ' after an error.
            iRow += 1
        Next activity

        ' Removes rows from the bottom until the count equals the configured maximum. For example,
        ' with a maximum of 100 and 103 rows, the last 3 rows are removed. Layout is suspended
        ' while the rows are removed.
        If dgvRecentAct.Rows.Count > My.Settings._recent_activity_max_records Then
            dgvRecentAct.SuspendLayout()
            While dgvRecentAct.Rows.Count > My.Settings._recent_activity_max_records
                dgvRecentAct.Rows.RemoveAt(dgvRecentAct.Rows.Count - 1)
            End While
            dgvRecentAct.ResumeLayout()
        End If

        objConn.Close()
        objConn.Dispose()

        If bUpdateActivityTree Then LoadActivityTreeView()
        If bUpdateDisplay Then UpdateDisplay(False)
        If bUpdateReaderColor Then UpdateColorOfReaderNodes(Nothing)
        If bUpdateAlert Then UpdateMessagesAlert() : LoadMessagesTab()

    End Sub

    ''' <summary>
    ''' Forwards zone changes only when the muster window is open; otherwise they are dropped.
    ''' </summary>
    Public Sub UserZoneChangedHandler(lst As List(Of UserLastZoneData))

        If InvokeRequired Then
            BeginInvoke(New UserZoneChangedHandlerDelegate(AddressOf UserZoneChangedHandler), {lst})
            Exit Sub
        End If

        If g_frmMuster IsNot Nothing Then
            g_frmMuster.UserZoneChangedHandler(lst)
        End If

    End Sub

    ''' <summary>
    ''' Stores the user ID first, then switches to the activity history tab. The history view is
    ''' reached through the tab change, not through a direct call.
    ''' </summary>
    Public Sub UserHistoryClicked(sUserId As String)

        If InvokeRequired Then
            BeginInvoke(New UserHistoryClickedDelegate(AddressOf UserHistoryClicked), sUserId)
            Exit Sub
        End If

        m_sEmpIDToViewHistoryOf = sUserId
        tcMainTabs.SelectedTab = tabActivityHistory

    End Sub

    ''' <summary>
    ''' The list itself is not read; any update just recounts the alarms.
    ''' </summary>
    Public Sub AlarmUpdated(lst As List(Of AlarmActivityData))
        If InvokeRequired Then
            BeginInvoke(New AlarmUpdatedDelegate(AddressOf AlarmUpdated), {lst})
            Exit Sub
        End If

        UpdateAlarmsCount()
    End Sub

    Public Sub ShowErrorMessage(smsg As String)

        If InvokeRequired Then
            BeginInvoke(New ShowErrorMessageDelegate(AddressOf ShowErrorMessage), {smsg})
            Exit Sub
        End If

        OpenErrorMsg(smsg, Logging.LOG_TYPE.ERROR)

    End Sub

    Public Sub ReaderStreamConnected(rData As ReaderData)

        If InvokeRequired Then
            BeginInvoke(New ReaderStreamDelegate(AddressOf ReaderStreamConnected), {rData})
            Exit Sub
        End If

    End Sub

    Public Sub ReaderStreamDisconnected(rData As ReaderData)

        If InvokeRequired Then
            BeginInvoke(New ReaderStreamDelegate(AddressOf ReaderStreamDisconnected), {rData})
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' The Static last state starts at -1, so the first call always paints the label. Later calls
    ''' that repeat the state change nothing, including the tooltip, even when sErr differs.
    ''' </summary>
    Public Sub DisplayServiceState(oState As Integer, sErr As String)

        If InvokeRequired Then
            BeginInvoke(New DisplayServiceStateDelegate(AddressOf DisplayServiceState), {oState, sErr})
            Exit Sub
        End If

        Static iLastState As Integer = -1

        If iLastState <> oState Then
            iLastState = oState
            ' The tooltip is cleared on every state change and only the SomeError case fills it,
            ' so it is non-blank only while an error is shown. A state not listed below clears the
            ' tooltip but leaves the label text and colour as they were.
            tsServiceStatus.ToolTipText = ""
            Select Case oState
                Case APIServicesState.RunningInWinforms, APIServicesState.RunningInService
                    tsServiceStatus.ForeColor = Color.DarkGreen
                    tsServiceStatus.Text = GetLocalizedResource("frmMain_15973_Service_Running_Locally")

                Case APIServicesState.RunningRemotely
                    tsServiceStatus.ForeColor = Color.Blue
                    tsServiceStatus.Text = GetLocalizedResource("frmMain_15976_Service_Running_on_") & My.Settings.SynchronizerMachineName

                Case APIServicesState.SomeError
                    tsServiceStatus.ForeColor = Color.Red
                    tsServiceStatus.Text = GetLocalizedResource("frmMain_15979_Service_Error")
                    tsServiceStatus.ToolTipText = sErr
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Opens the details box only when the tooltip holds text, which happens only after a SomeError
    ''' state.
    ''' </summary>
    Private Sub tsServiceStatus_Click(sender As Object, e As EventArgs) Handles tsServiceStatus.Click
        If tsServiceStatus.ToolTipText.Trim.Length > 0 Then
            MsgBox(tsServiceStatus.ToolTipText, MsgBoxStyle.OkOnly, GetLocalizedResource("frmMain_16162_Details_of_Service_Error") & vbCrLf & tsServiceStatus.ToolTipText.Trim)
        End If
    End Sub

    Public Sub SyncStatusChanged(DMGuid As Guid, st As modXPEModelDataTypes.SyncType, bRunning As Boolean, bupdate As Boolean)

        If InvokeRequired Then
            BeginInvoke(New SyncStatusChangedDelegate(AddressOf SyncStatusChanged), {DMGuid, st, bRunning, bupdate})
            Exit Sub
        End If

        ' A sync type not listed here changes no flag, but the labels are still redrawn from the
        ' current flags.
        Select Case st
            Case modXPEModelDataTypes.SyncType.FullSync
                m_bFullSyncRunning = bRunning
            Case modXPEModelDataTypes.SyncType.PartialDataSync
                m_bPartialSyncRunning = bRunning
            Case modXPEModelDataTypes.SyncType.OccupancySync
                m_bOccupancySyncRunning = bRunning
            Case modXPEModelDataTypes.SyncType.DMActivitySync
                m_bActivitySyncRunning = bRunning
        End Select

        ShowImportStatus()

    End Sub

    ''' <summary>
    ''' The four sync labels and their separator are shown only when at least one data manager
    ''' setting is configured. Each label is lime green while its sync runs and transparent when
    ''' idle.
    ''' </summary>
    Private Sub ShowImportStatus()
        If g_Settings.DataManagerSettingsList.Count > 0 Then
            tsLblActivitySync.Visible = True
            tsLblOccupancySync.Visible = True
            tsLblPartial.Visible = True
            tsLblFull.Visible = True
            tsSeparator1.Visible = True

            If m_bActivitySyncRunning Then
                tsLblActivitySync.BackColor = Color.LimeGreen
            Else
                tsLblActivitySync.BackColor = Color.Transparent
            End If

            If m_bOccupancySyncRunning Then
                tsLblOccupancySync.BackColor = Color.LimeGreen
            Else
                tsLblOccupancySync.BackColor = Color.Transparent
            End If

            If m_bPartialSyncRunning Then
                tsLblPartial.BackColor = Color.LimeGreen
            Else
                tsLblPartial.BackColor = Color.Transparent
            End If

            If m_bFullSyncRunning Then
                tsLblFull.BackColor = Color.LimeGreen
            Else
                tsLblFull.BackColor = Color.Transparent
            End If
        Else

            tsLblActivitySync.Visible = False
            tsLblOccupancySync.Visible = False
            tsLblPartial.Visible = False
            tsLblFull.Visible = False
            tsSeparator1.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Only the full sync asks for confirmation. The partial, occupancy and activity labels below
    ''' start their sync straight away on a double click. All four pass Guid.Empty.
    ''' </summary>
    Private Sub tsLblFull_DoubleClick(sender As Object, e As EventArgs) Handles tsLblFull.DoubleClick

        If MsgBox(GetLocalizedResource("frmMain_16938_This_will_run_a_full_sync_Press_Yes_to_Continue"), MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_16938_1_Are_you_sure")) = MsgBoxResult.Yes Then
            modXPEFormHelpers.XPE_DataManagerFullSync(Guid.Empty)
        End If

    End Sub

    Private Sub tsLblPartial_DoubleClick(sender As Object, e As EventArgs) Handles tsLblPartial.DoubleClick
        modXPEFormHelpers.XPE_DataManagerPartialSync(Guid.Empty)
    End Sub

    Private Sub tsLblOccupancySync_DoubleClick(sender As Object, e As EventArgs) Handles tsLblOccupancySync.DoubleClick
        modXPEFormHelpers.XPE_DataManagerOccupancySync(Guid.Empty)
    End Sub

    Private Sub tsLblActivitySync_DoubleClick(sender As Object, e As EventArgs) Handles tsLblActivitySync.DoubleClick
        modXPEFormHelpers.XPE_DataManagerActivitySync(Guid.Empty)
    End Sub

End Class
