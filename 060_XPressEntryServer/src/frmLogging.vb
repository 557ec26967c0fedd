' A settings page for logging: the log level for each of five sources, log size and age limits,
' purge timing and whether GUIDs go into the data manager log, all kept in g_Settings. The host
' calls LoadData to fill the controls from g_Settings and SaveData to copy them back and store
' them through SaveLogging. The m_bfillingFields flag is True while LoadData fills the controls,
' so their change events don't raise SetRecordDirty and only user edits mark the page dirty. The
' purge button runs an immediate purge through the service passed to the constructor.
Imports System.Data.SQLite
Imports Ralvaria.Utilities
Imports XPressEntry

Public Class frmLogging
    Implements ISubSettingsForm
    ''' <summary>
    ''' Starts True, so change events that fire before the first LoadData finishes never flag the
    ''' page dirty; LoadData sets it back to False as its last step.
    ''' </summary>
    Private m_bfillingFields As Boolean = True
    Private m_cXPEService As IXPressEntryAPI = Nothing

    Sub New(ByVal api As IXPressEntryAPI)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_cXPEService = api
    End Sub
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        m_bFillingFields = True
        cboLogLevelDataManager.Items.Clear()
        cboLogLevelDesktop.Items.Clear()
        cboLogLevelHandheld.Items.Clear()
        cboLogLevelRFID.Items.Clear()
        cboLogLevelService.Items.Clear()
        ' Each combo gets one entry per LOG_TYPE value, showing the enum name with the value as
        ' its ID, so a selected item's ID can be stored straight back as the level.
        For Each [type] As Logging.LOG_TYPE In System.Enum.GetValues(GetType(Logging.LOG_TYPE))
            cboLogLevelDataManager.Items.Add(New Ralvaria.Forms.ItemWithID([type].ToString, [type]))
            cboLogLevelDesktop.Items.Add(New Ralvaria.Forms.ItemWithID([type].ToString, [type]))
            cboLogLevelHandheld.Items.Add(New Ralvaria.Forms.ItemWithID([type].ToString, [type]))
            cboLogLevelRFID.Items.Add(New Ralvaria.Forms.ItemWithID([type].ToString, [type]))
            cboLogLevelService.Items.Add(New Ralvaria.Forms.ItemWithID([type].ToString, [type]))
        Next

        ' Selects the entry whose ID matches the stored level for each source.
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboLogLevelDataManager, g_Settings.LogLevelDataManager, False)
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboLogLevelDesktop, g_Settings.LogLevelDesktop, False)
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboLogLevelRFID, g_Settings.LogLevelRFID, False)
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboLogLevelService, g_Settings.LogLevelService, False)
        Ralvaria.Forms.ItemWithID.SetComboEntry(cboLogLevelHandheld, g_Settings.LogLevelHandheld, False)

        nudMaxLogSize.Value = g_Settings.MaxLogSize
        nudMaxLogAge.Value = g_Settings.MaxLogAge
        nudPurgeTiming.Value = g_Settings.LogPurgeMinutes

        chkIncludeGUIDInLog.Checked = g_Settings.IncludeGUIDINDataManagerLog
        'Set this last after selection trigger any modification flagging
        m_bFillingFields = False
    End Sub

    Private Sub btnPurgeLogNow_Click(sender As Object, e As EventArgs) Handles btnPurgeLogNow.Click
        Try
            ' Uses the age and size currently shown in the boxes, even if they are not saved yet;
            ' any failure is written to the database log as an error under the DATA_MANAGER source
            ' instead of being shown.
            m_cXPEService.RunActivityAndLogPurge(nudMaxLogAge.Value, nudMaxLogSize.Value)
        Catch ex As Exception
            Logging.DatabaseLogger.AddToDatabaseLog("Error purging logs and activities: " & ex.Message, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DATA_MANAGER)
        End Try

    End Sub

    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' WaitToUpdateDB is True while the fields are assigned and is cleared before SaveLogging
        ' is called.
        g_Settings.WaitToUpdateDB = True
        g_Settings.MaxLogSize = nudMaxLogSize.Value
        g_Settings.MaxLogAge = nudMaxLogAge.Value
        g_Settings.LogPurgeMinutes = nudPurgeTiming.Value
        g_Settings.IncludeGUIDINDataManagerLog = chkIncludeGUIDInLog.Checked
        ' If nothing is selected, level 1 is stored rather than keeping the old value; the same
        ' rule applies to the four lines below.
        If (cboLogLevelDataManager.SelectedItem Is Nothing = True) Then g_Settings.LogLevelDataManager = 1 Else g_Settings.LogLevelDataManager = cboLogLevelDataManager.SelectedItem.ID
        If (cboLogLevelDesktop.SelectedItem Is Nothing = True) Then g_Settings.LogLevelDesktop = 1 Else g_Settings.LogLevelDesktop = cboLogLevelDesktop.SelectedItem.ID
        If (cboLogLevelRFID.SelectedItem Is Nothing = True) Then g_Settings.LogLevelRFID = 1 Else g_Settings.LogLevelRFID = cboLogLevelRFID.SelectedItem.ID
        If (cboLogLevelService.SelectedItem Is Nothing = True) Then g_Settings.LogLevelService = 1 Else g_Settings.LogLevelService = cboLogLevelService.SelectedItem.ID
        If (cboLogLevelHandheld.SelectedItem Is Nothing = True) Then g_Settings.LogLevelHandheld = 1 Else g_Settings.LogLevelHandheld = cboLogLevelHandheld.SelectedItem.ID

        g_Settings.WaitToUpdateDB = False

        Dim strError As String = ""
        ' SaveLogging reports a failure through strError; a non-empty message is shown to the
        ' user, and a successful save shows nothing.
        g_Settings.SaveLogging(strError, Nothing, Nothing)
        If strError <> "" Then MessageBox.Show(strError, "Logging", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Private Sub LoggingSettingsChanged(sender As Object, e As EventArgs) Handles cboLogLevelDataManager.SelectedIndexChanged, _
     cboLogLevelHandheld.SelectedIndexChanged, cboLogLevelDesktop.SelectedIndexChanged, cboLogLevelRFID.SelectedIndexChanged, _
     cboLogLevelService.SelectedIndexChanged, nudMaxLogAge.ValueChanged, nudMaxLogSize.ValueChanged, nudPurgeTiming.ValueChanged, _
     chkIncludeGUIDInLog.CheckedChanged
        ' Raised only after LoadData has finished, so filling the controls from code doesn't count
        ' as an edit.
        If m_bfillingFields = False Then RaiseEvent SetRecordDirty(True)
    End Sub

    Public Event SetRecordDirty(dirty As Boolean) Implements ISubSettingsForm.SetRecordDirty

End Class
