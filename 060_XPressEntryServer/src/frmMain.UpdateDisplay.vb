Imports System.Threading
Imports System.Linq
Imports Ralvaria
Imports Ralvaria.RFID
Imports Ralvaria.Models
Imports System.Drawing
Imports System.Collections
Imports System.Net.Mail
Imports Ralvaria.Utilities.modGeneral
Imports XPressEntryAPIServiceInterface.modAPIInterface
Imports System.ServiceModel
Imports XPressEntryAPIServiceInterface
Imports Ralvaria.DatabaseSync
Imports System.Data.SQLite
Imports WeifenLuo.WinFormsUI.Docking
Imports ScheduleTimer
Imports System.Threading.Tasks
Imports System.Data.Common

Partial Public Class frmMain
    Inherits Ralvaria.Forms.frmRTLBase

#Region "Subs"

    ''' <summary>
    ''' Update actual has the ability to bypass the event loop - use with caution. It reads the activity queue and occupancy tables as well as
    ''' Controls on the form to display results based on the filtering criteria the user has configured in settings on the form.
    ''' </summary>
    ''' <param name="bForceUpdate">Refreshes the occupancy and filtered activity even if nothing has changed since the last update.</param>
    Public Async Function RunUpdateDisplayActualAsync(Optional ByVal bForceUpdate As Boolean = False) As Threading.Tasks.Task
        ' Updates are also skipped while the form is still loading.
        If (bInsideUpdateDisplay = True) Or (m_bLoadingForm = True) Then
            Exit Function
        End If
        Dim timer As New Stopwatch
        timer.Start()
        ' The flag is set before the first Await, so a display update that starts while this one
        ' is suspended leaves at the check above; the Finally block always clears it.
        bInsideUpdateDisplay = True
        Dim bSkipOccupancyUpdate As Boolean = False
        Try
            If tcMainTabs.SelectedTab Is tabMain Then
                Dim dbConn As DbConnection = Nothing
                Dim dRefreshStart As DateTime = UtcNowForDBInsert()
                Dim bRefreshed As Boolean = False
                Try
                    dbConn = NewDBConnection(g_sConn & modXpressEntry.ReadOnlyString(), -1)
                    Await dbConn.OpenAsync()
                    Dim dbComm As DbCommand
                    dbComm = NewDbCommand("SELECT COUNT(id) from activity_queue", dbConn)
                    lblActivityQueueCount.Text = Await dbComm.ExecuteScalarAsync
                    Dim tnSelectedNode As TreeNode
                    tnSelectedNode = FindHighlightedMainNode()

                    Dim inactivityTimeOut As Integer = modXpressEntry.GetReaderSetting(-1, "inactivity_time", dbConn, Nothing)
                    If inactivityTimeOut <> 0 Then
                        Me.UpdateColorOfReaderNodes(dbConn)
                    End If
                    ' A forced update skips the change check and always reloads zone occupancy and
                    ' the filtered activity.
                    If bForceUpdate = True Then
                        bSkipOccupancyUpdate = False
                        GoTo SkipNodeCheck
                    End If
                    ' The change check runs only when the same node is still selected on the main
                    ' tab. Any other case goes straight to a full reload.
                    If sLastNodeName = tnSelectedNode.Text AndAlso sLastTabName = tabMain.Name Then
                        Dim s_datetime As String = Format(Me.dLastUpdateTime, "yyyy-MM-dd HH:mm:ss")
                        Dim liParams As New List(Of DbParameter)
                        liParams.Add(modDatabase.NewDbParameter("updated_at", DbType.DateTime2, dLastUpdateTime, -1))
                        ' Any user_occupancy row updated at or after the last refresh time counts
                        ' as a change. A count of zero lets the occupancy reload be skipped.
                        Dim comm As DbCommand = modDatabase.NewDbCommand("SELECT COUNT(id) FROM user_occupancy WHERE updated_at >= @updated_at", dbConn)
                        comm.Parameters.AddRange(liParams.ToArray)
                        Dim oExists As Object = Await comm.ExecuteScalarAsync
                        If oExists = 0 Then bSkipOccupancyUpdate = True
                    Else
                        GoTo SkipNodeCheck
                    End If
SkipNodeCheck:
                    ' True only for a node with image index 0 while the filter view is at index 0.
                    ' It is passed on as the occupancy-view flag.
                    Dim tnNodeCount As Boolean = IIf(tnSelectedNode.ImageIndex = 0, (cboFilterView.SelectedIndex = 0), False)
                    If bSkipOccupancyUpdate = False Then
                        UpdateZoneOccupancies(dbConn)
                        Await FillFilteredActivity(tnSelectedNode, tnNodeCount, My.Settings._filter_activity_max_records, dbConn)
                    Else
                        ' Even when the reload is skipped, the occupancy view still has its
                        ' time-inside values refreshed.
                        If tnNodeCount = True Then UpdateUsersTimeInside()
                    End If
                    sLastNodeName = tnSelectedNode.Text
                    bRefreshed = True
                Catch ex As Exception
                    AddToAppSpecificDatabaseLog("UpdateDisplay:" & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
                Finally
                    If dbConn IsNot Nothing Then
                        If dbConn.State = ConnectionState.Open Then
                            dbConn.Close()
                        End If
                        dbConn.Dispose()
                    End If
                End Try
                ' This is set to the time taken before the reads, and only when no error was caught. The
                ' next change check compares updated_at against it.
                If bRefreshed Then dLastUpdateTime = dRefreshStart
            Else
                If tcMainTabs.SelectedTab Is tabMuster Then
                    ' Moved out of the UI thread so as to prevent the UI from locking up on frequent updates
                End If
            End If
            sLastTabName = tcMainTabs.SelectedTab.Name
            If Not tcMainTabs.SelectedTab Is tabMain Then
                ' Clearing the node name makes the same-node check fail on the next main-tab
                ' update, so that update does a full reload.
                sLastNodeName = "" ' Make sure the next update does not exit right away...
            End If
        Catch ex As Exception
            'This catch can be caught when running interactively, and the user closes the form while the function is running
        Finally
            bInsideUpdateDisplay = False
        End Try
    End Function

    ''' <summary>
    ''' Fills the filtered activity list at the bottom of the display form. It either shows the occupancy view
    ''' or the filtered activity, and sets the caption above the list.
    ''' </summary>
    Private Async Function FillFilteredActivity(ByVal tnSelectedNode As TreeNode, ByVal bShowOccupancy As Boolean, ByVal iRecordLimit As Integer, Optional ByVal conn As DbConnection = Nothing) As Task(Of Boolean)
        If tnSelectedNode Is Nothing Then Return False
        ' The exit-user menu item applies only to the occupancy view, where each row is a user inside.
        m_bHideExitUser = Not bShowOccupancy
        Dim dStartingTime As DateTime = ConvertCboFilterIndexToDate(My.Settings._filter_activity_time_constant)

        ' The label's first 13 characters are dropped and at most 30 are kept. A label of 13
        ' characters or fewer gives an empty filter.
        Dim sFilterOn As String = IIf(Len(lblFilterOn.Text) > 13, Mid(lblFilterOn.Text, 14, 30), "")
        If bShowOccupancy = True Then
            Await LoadOccupancyView(chkShowImagesFilteredAct.Checked, tnSelectedNode, tnSelectedNode.ImageIndex, sFilterOn, iRecordLimit, conn)
        Else
            If chkShowImagesFilteredAct.Checked = True Then
                LoadFilteredActivityListView(tnSelectedNode, lsvFilteredAct, ilsFilteredAct, dStartingTime, sFilterOn, iRecordLimit, conn)
            Else
                LoadDataGrid(tnSelectedNode, dgvFilteredAct, dStartingTime, sFilterOn, iRecordLimit, My.Settings._display_filtered_activity_images, False, conn)
            End If
        End If
        Dim sTemp As Object = tnSelectedNode.Text
        If tnSelectedNode.ImageIndex = 0 Then
            Dim iStart As Integer = InStrRev(sTemp, "(", -1, CompareMethod.Text)
            If cboFilterView.SelectedIndex = 1 Then
                sTemp = GetLocalizedResource("frmMain_3294_Recent_Activity")
            Else
                If Not String.IsNullOrEmpty(sTemp) Then
                    ' For "Lobby (5)", iStart is 7, so the result is "Lobby (" + occupancy text +
                    ' "5)". With no "(", the occupancy text prefixes the whole name.
                    sTemp = Mid(sTemp, 1, iStart) & GetLocalizedResource("frmMain_3296_Occupancy_") & sTemp.Substring(iStart).TrimEnd(")") & ")"
                End If
            End If
        ElseIf tnSelectedNode.ImageIndex = 1 Then
            sTemp = modXpressEntry.g_Settings.NCPluralDoor & GetLocalizedResource("frmMain_3299__Activity_") & sTemp
        ElseIf tnSelectedNode.ImageIndex = 2 Then
            sTemp = GetLocalizedResource("frmMain_3301_Reader_Activity_") & sTemp
        End If
        ' The caption is capped at 50 characters.
        sTemp = Mid(sTemp, 1, 50)
        lblFilteredAct.Text = sTemp
        cboFilterView.Visible = If(tnSelectedNode.ImageIndex = 0, True, False)
    End Function
#End Region

End Class
