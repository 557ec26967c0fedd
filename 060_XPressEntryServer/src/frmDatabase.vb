' Settings sub-form for the database connection and the default report files. It shows the
' connection type and a connection string with the password hidden, lets the user edit two report
' file paths, and offers maintenance actions: open the database folder, shrink, wipe default
' reports and change database. LoadData fills the fields from globals while m_bFillingFields holds
' back dirty notifications, so later edits raise SetRecordDirty. SaveData writes only the two
' report paths back to g_Settings, and GetForm hands this form to the hosting settings window.
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Utilities

Public Class frmDatabase
    Implements ISubSettingsForm

    ''' <summary>
    ''' Starts True so that TextChanged events fired before the first LoadData do not mark the
    ''' record dirty.
    ''' </summary>
    Dim m_bFillingFields As Boolean = True

    Private Sub frmDatabase_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub
    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Set before the text boxes are filled, because each assignment fires
        ' DatabaseTypeValueChanged.
        m_bFillingFields = True
        txtDBType.Text = cDb.GetDbConnNameType(g_iConnType)

        ' The connection string is shown for display only, and SaveData never writes it back.
        txtDbConnectionString.Text = cStartupImportData.HideDBPassword(g_sConn)

        txtUpdatedDefaultReportFilesLocation.Text = g_Settings.UpdatedDefaultReportFilesLocation
        txtUpdatedDefaultReportLocation.Text = g_Settings.UpdatedDefaultReportLocation
        ' The SQLite options panel is visible only when the connection type is Sqlite.
        If g_iConnType = DB_TYPES.Sqlite Then
            pnlSQLiteOptions.Show()
        Else
            pnlSQLiteOptions.Hide()
        End If
        ' Cleared last so that only the user's own edits count as changes.
        m_bFillingFields = False
    End Sub

    Private Sub btnShowDbFolder_Click(sender As Object, e As EventArgs) Handles btnShowDbFolder.Click
        Dim str As String = ParseConnectionString(g_sConn, "Data Source=")
        ' Keeps the Data Source path up to and including its last backslash. For "C:\Data\x.db",
        ' InStrRev gives 8, so the result is "C:\Data\". With no backslash, InStrRev gives 0 and
        ' the folder string becomes empty.
        str = str.Substring(0, InStrRev(str, "\"))
        Process.Start("explorer.exe", str)
    End Sub

    Private Sub btnShrinkDB_Click(sender As Object, e As EventArgs) Handles btnShrinkDB.Click
        ' Only Sqlite actually shrinks; Mysql and OleDb just show a message.
        Select Case g_iConnType
            Case DB_TYPES.Mysql
                MsgBox("Shrinking Mysql database Not yet supported")
            Case DB_TYPES.OleDb
                MsgBox("Shrinking OleDb database Not yet supported")
            Case DB_TYPES.Sqlite
                If MsgBox(GetLocalizedResource("frmSettings_1979_This_will_shrink_the_database_but_can_take_a_long_time_Do_you_want_to_proceed"), vbYesNo) = vbYes Then
                    ' VACUUM rebuilds the SQLite file so that freed pages are released, which is
                    ' why the prompt warns that it can be slow.
                    ExecuteNonQuery("vacuum", "", Nothing, Nothing, 0)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Only the two report paths are persisted, since the type and connection string are not edited
    ''' here.
    ''' </summary>
    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        g_Settings.UpdatedDefaultReportFilesLocation = txtUpdatedDefaultReportFilesLocation.Text
        g_Settings.UpdatedDefaultReportLocation = txtUpdatedDefaultReportLocation.Text

    End Sub

    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    ''' <summary>
    ''' One handler for all four text boxes, ignored while LoadData is filling them.
    ''' </summary>
    Private Sub DatabaseTypeValueChanged(sender As Object, e As EventArgs) Handles txtDBType.TextChanged, txtDbConnectionString.TextChanged, txtUpdatedDefaultReportFilesLocation.TextChanged, txtUpdatedDefaultReportLocation.TextChanged
        If m_bFillingFields Then Exit Sub
        RaiseEvent SetRecordDirty(True)
    End Sub

    Private Sub btnChangeUpdatedDefaultReportLocation_Click(sender As Object, e As EventArgs) Handles btnChangeUpdatedDefaultReportLocation.Click
        ' OpenFileDialog2 is shared with the other browse button, so its name, title and filter
        ' are reset on each use.
        OpenFileDialog2.FileName = "*.sql"
        OpenFileDialog2.Title = "Select SQL File for Default Reports"
        OpenFileDialog2.Filter = "SQL Files (*.SQL)|*.SQL| All files (*.*)|*.*"
        If OpenFileDialog2.ShowDialog() = DialogResult.OK Then
            txtUpdatedDefaultReportLocation.Text = OpenFileDialog2.FileName
        End If
    End Sub

    Private Sub btnChangeUpdatedDefaultReportFilesLocation_Click(sender As Object, e As EventArgs) Handles btnChangeUpdatedDefaultReportFilesLocation.Click
        OpenFileDialog2.FileName = "*.sql"
        OpenFileDialog2.Title = "Select SQL File for Default Reports"
        OpenFileDialog2.Filter = "SQL Files (*.SQL)|*.SQL| All files (*.*)|*.*"
        If OpenFileDialog2.ShowDialog() = DialogResult.OK Then
            txtUpdatedDefaultReportFilesLocation.Text = OpenFileDialog2.FileName
        End If
    End Sub

    Private WithEvents SaveFileDialog1 As New SaveFileDialog
    Private WithEvents OpenFileDialog1 As New OpenFileDialog
    Private WithEvents OpenFileDialog2 As New OpenFileDialog


    ''' <summary>
    ''' After confirmation, seven separate delete statements empty the report, filter, section, file
    ''' and scheduled-report tables in this order.
    ''' </summary>
    Private Sub btnWipeDefaultReports_Click(sender As Object, e As EventArgs) Handles btnWipeDefaultReports.Click
        If MsgBox("This will Wipe ALL Default Reports in the XPressEntry Database." & vbCrLf & "Don't use this if you don't know what it does. Hit Yes to continue.", MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm")) = MsgBoxResult.Yes Then
            ExecuteNonQuery("delete from xpr_files;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_filters;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_report_sections;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_reports;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_report_filters;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_scheduled_reports;", "", Nothing, Nothing, 0)
            ExecuteNonQuery("delete from xpr_scheduled_reports_filters;", "", Nothing, Nothing, 0)
        End If
    End Sub

    Private Sub btnChangeDatabase_Click(sender As Object, e As EventArgs) Handles btnChangeDatabase.Click
        ' After the database tool reports a change, the location is reloaded from the global INI.
        ' If that fails, the application exits, with the main form's exit prompt suppressed
        ' through m_bOverrideExitMsgBox.
        If LaunchDatabaseTool(True, False, False) Then
            Dim databaseName As String = ""
            If Not TryLoadDatabaseLocationFromGlobalINI(databaseName) Then
                g_frmMainReference.m_bOverrideExitMsgBox = True
                Application.Exit()

            End If
        End If
    End Sub

#Region "Solution Features Needed For Subsettings Form"
    ''' <summary>
    ''' Raised with True whenever a field changes outside of LoadData.
    ''' </summary>
    Public Event SetRecordDirty(recordDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty
#End Region

End Class
