' Backs one settings page and its maintenance buttons. The page edits the shared g_Settings
' object: LoadData copies the values into the controls, the change handlers raise SetRecordDirty,
' and SaveData writes the values back. The m_bFillingFields flag keeps the loading step from
' counting as a user edit. When the activity limit changes, SaveData also writes the new size into
' every reader profile that has not been deleted. The buttons bind an SSL certificate to a port,
' touch updated_at so handhelds sync again, build a zipped default handheld SQLite database, clear
' reader credentials, drive the HTTP cache debug calls, and soft-delete or restore random rows for
' testing.
Imports System.Security.Cryptography.X509Certificates
Imports Ionic.Zip
Imports System.Data.Common
Imports Ralvaria.Alerts
Imports Ralvaria.Certificates
Imports Ralvaria.Controls
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Forms
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports XPressEntryAPIServiceInterface

''' <summary>
''' The host settings window gets the controls through GetForm and calls LoadData and SaveData. The
''' form keeps no copy of the settings of its own: it reads and writes g_Settings directly.
''' </summary>
Public Class frmServiceSettings
    Implements ISubSettingsForm
    ''' <summary>
    ''' Only nudActivityLimit_ValueChanged sets this flag, and only outside LoadData. LoadData
    ''' clears it, and SaveData clears it before rewriting the profiles, so each edit of the limit
    ''' is pushed to the profiles once.
    ''' </summary>
    Private m_bActivityLimitChanged As Boolean = False
    ''' <summary>
    ''' Starts as True so that change events raised while the designer builds the controls, before
    ''' the first LoadData, neither mark the record dirty nor relabel the debug buttons.
    ''' </summary>
    Private m_bFillingFields As Boolean = True
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' This form only ever raises the event with True, from SettingsChanged.
    ''' </summary>
    Public Event SetRecordDirty(ByVal bDirty As Boolean) Implements ISubSettingsForm.SetRecordDirty
    ''' <summary>
    ''' The default store location, store name and find type are handed to
    ''' SetupSSLFunctionsFromCommandLine together with the port text. The certificate dialog then
    ''' starts from them and fills objCertificate when the user confirms. A cancelled dialog changes
    ''' nothing.
    ''' </summary>
    Private Sub btnSimpleVisitorSSLCert_Click(sender As Object, e As EventArgs) Handles btnSimpleVisitorSSLCert.Click
        Dim storeLocation As StoreLocation = StoreLocation.LocalMachine
        Dim storeName As StoreName = StoreName.My
        Dim findType As X509FindType = X509FindType.FindByCertificatePolicy
        Dim findValue As String = ""
        Dim objCertificate As X509Certificate2 = Nothing
        Dim strErrorMessage As String = ""

        modSSLCommandLineHelpers.SetupSSLFunctionsFromCommandLine(txtSimpleVisitorSSL.Text, storeLocation, storeName, findType, findValue)
        Dim frmSSL As New frmSetupSSLCertificate
        If frmSSL.ShowSetupSSLCertificateDialog(storeLocation, storeName, findType, findValue, objCertificate) = DialogResult.OK Then
            ' On success the button shows a lock and gets a tooltip built from the certificate's
            ' thumbprint. On failure it shows an open lock and the error text. The new binding is
            ' used only after the service restarts.
            If modSSLCommandLineHelpers.SetupSSLForPortWithCert(txtSimpleVisitorSSL.Text, objCertificate, storeName, True, strErrorMessage) = True Then
                btnSimpleVisitorSSLCert.Image = My.Resources.lock
                MsgBox("You need to restart the XPressEntryService for this to take effect")
                frmSettings1.ToolTip1.SetToolTip(btnSimpleVisitorSSLCert, modSSLCommandLineHelpers.GetToolTipTextForCertificate(storeName, objCertificate.Thumbprint))
            Else
                btnSimpleVisitorSSLCert.Image = My.Resources.unlock_dark
                MsgBox(strErrorMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses two confirmations. The first pass counts, per table, the rows whose updated_at is at or
    ''' after the chosen moment. After the second confirmation, the same rows get updated_at set to
    ''' NOW(), so the handheld sync treats them as changed.
    ''' </summary>
    Private Sub btnResetSynchronizedData_Click(sender As Object, e As EventArgs) Handles btnResetSynchronizedData.Click
        Dim YesNo As Integer = MsgBox("This will force updates to your handhelds for all records modified after " & dtpSynchronizedResetDate.Value.ToShortDateString & " " & dtpSynchronizedResetTime.Value.ToShortTimeString & vbCrLf &
                                      "This can take a long time to run.", MsgBoxStyle.YesNo, "ARE YOU SURE?")
        If YesNo = MsgBoxResult.Yes Then
            ' The counting pass and the update pass both walk this list, so a table added here is
            ' counted and reset together.
            Dim aTables As New List(Of String)
            aTables.Add("readers")
            aTables.Add("reader_profiles")
            aTables.Add("roles")
            aTables.Add("watch_lists")
            aTables.Add("doors")
            aTables.Add("companies")
            aTables.Add("groups")
            aTables.Add("groups_users")
            aTables.Add("groups_readers")
            aTables.Add("groups_zones")
            aTables.Add("users_zones")
            aTables.Add("badges")
            aTables.Add("muster_activities")
            aTables.Add("zones")
            aTables.Add("fingerprints")
            aTables.Add("users")
            aTables.Add("messages")

            'be sure somethign has changes
            Dim sResult As String = ""
            ' Tables with no matching rows are left out of the summary. A negative count means the
            ' query failed: the error is shown, the summary is emptied and the loop is left. The
            ' user then also sees the "No Records will be changed" message and nothing is updated.
            For Each sTable In aTables
                ' The threshold joins the date from one picker with the time of day from the
                ' other. For example, a time of 14:05:00.1234567 is formatted as
                ' '14:05:00.1234567'.
                Dim dateForDatabase As String = Format(dtpSynchronizedResetDate.Value, "yyyy-MM-dd")
                Dim timeForDatabase As String = Format(dtpSynchronizedResetTime.Value, "HH:mm:ss.FFFFFFF")   'put in the microseconds so the last record is found and updated
                ' The threshold string goes through the database's datetime function with a 'utc'
                ' argument before it is compared with updated_at.
                Dim sSql As String = "SELECT COUNT(id) from " & sTable & " WHERE updated_at >= datetime('" & dateForDatabase & " " & timeForDatabase & "'" & ", 'utc')"
                Dim msg As String = ""
                Dim iCount As Integer = ExecuteScalarQuery(sSql, "", Nothing, Nothing, msg)
                If iCount > 0 Then
                    sResult &= sTable & ": " & CStr(iCount) & vbCrLf
                ElseIf iCount < 0 Then
                    MsgBox("ERROR GETTING COUNT FOR : " & sTable & vbCrLf & msg)
                    sResult = ""
                    GoTo done
                End If
            Next
' Reached either after every table has been counted, or after a count error with sResult already
' emptied.
done:
            If sResult = "" Then
                MsgBox("No Records will be changed by the selected value", MsgBoxStyle.OkOnly)
            Else
                ' The summary lists one "table: count" line per affected table, for example
                ' "users: 12", so the user sees what will change before agreeing.
                Dim iResult As Integer = MsgBox("This will change the following records:" & vbCrLf & sResult & vbCrLf & "This can not be undone", MsgBoxStyle.YesNo, "ARE YOU REALLY SURE?")
                If MsgBoxResult.Yes = iResult Then
                    ' sResult is reused to collect the row counts actually updated, not the counts
                    ' found earlier.
                    sResult = ""
                    For Each sTable In aTables
                        Dim dateForDatabase As String = Format(dtpSynchronizedResetDate.Value, "yyyy-MM-dd")
                        Dim timeForDatabase As String = Format(dtpSynchronizedResetTime.Value, "HH:mm:ss.FFFFFFF")   'put in the microseconds so the last record is found and updated
                        Dim msg As String = ""
                        Dim sSql As String = "UPDATE " & sTable & " set updated_at=NOW() where updated_at >= datetime('" & dateForDatabase & " " & timeForDatabase & "'" & ", 'utc')"
                        ' The return value is the affected row count. A negative value stops the
                        ' loop. Tables handled before the failure stay updated and still appear in
                        ' the final message.
                        Dim iCount As Integer = ExecuteNonQuery(sSql, msg, Nothing, Nothing, 0)
                        If iCount < 0 Then
                            MsgBox("ERROR SETTING TABLE: " & sTable & vbCrLf & sSql & vbCrLf & msg)
                            GoTo done2
                        ElseIf iCount > 0 Then
                            sResult &= sTable & ": " & CStr(iCount) & vbCrLf
                        End If
                    Next
done2:
                    If sResult <> "" Then
                        MsgBox("The following # of records were changed: " & vbCrLf & sResult)
                    Else
                        MsgBox("No Records Changed")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets both pickers to the current moment, so only rows updated after this click would be
    ''' counted.
    ''' </summary>
    Private Sub btnNow_Click(sender As Object, e As EventArgs) Handles btnNow.Click
        dtpSynchronizedResetDate.Value = DateAndTime.Now
        dtpSynchronizedResetTime.Value = DateAndTime.Now
    End Sub

    ''' <summary>
    ''' Runs the whole build on the UI thread. The Update calls force the label and the loading
    ''' picture to repaint before the long call blocks the message loop. XPE_XPESettingsUpdated is
    ''' called whether or not the build succeeded.
    ''' </summary>
    Private Sub btnBuildReaderDefaultData_Click(sender As Object, e As EventArgs) Handles btnBuildReaderDefaultData.Click
        lblReaderDefaultDataStatus.Text = "Building Data - Started at " & DateAndTime.Now.ToLongTimeString
        picLoadBuildingDefaultData.Visible = True
        picLoadBuildingDefaultData.Update()
        BuildNewReaderDefaultData()
        picLoadBuildingDefaultData.Visible = False
        modXPEFormHelpers.XPE_XPESettingsUpdated()
    End Sub

    ''' <summary>
    ''' Merges the handheld and catalog table definitions and fetches the default data zip. It then
    ''' creates a fresh SQLite file, loads each csv entry into it with its version from headers.txt,
    ''' and adds the indexes. Finally it rewrites the zip so that it holds the database, a new
    ''' headers.txt and install_settings.txt instead of the loaded files, and stores the zip path in
    ''' g_Settings.
    ''' </summary>
    Sub BuildNewReaderDefaultData()
        Dim HHTables As Hashtable = modGenericXPEHandheldDBCreation.GenerateXPEHandheldDatabaseTablesSQL()
        Dim HHIndexes As List(Of String) = modGenericXPEHandheldDBCreation.GetHandheldIndexes()

        Dim CatalogTables As Hashtable = modEntryFreedomSharedSQLStatements.GetCreateUsersBadgesStatements
        Dim CatalogIndexes As List(Of String) = modEntryFreedomSharedSQLStatements.GetCreateUsersBadgesIndexes

        ' Assigning by key means a catalog definition replaces a handheld definition that has the
        ' same table name.
        For Each sTable As String In CatalogTables.Keys
            HHTables(sTable) = CatalogTables(sTable)
        Next
        For Each sindex As String In CatalogIndexes
            HHIndexes.Add(sindex)
        Next ' add the catalog indexes

        Dim sZipName As String = ""
        Dim sDBName As String = ""
        Dim sHeaderFilename As String = ""

        ' The zip name carries a timestamp to the second, so each build writes a new archive. The
        ' database and header paths are fixed and reused by every build.
        sZipName = GetAndCreateAppDataPath(True) & "SyncDownload_" & DateAndTime.Now.ToString("yyyy_MM_dd_HH_mm_ss") & ".zip"
        sDBName = GetAndCreateAppDataPath(True) & "xpdb_hh.db3"
        sHeaderFilename = GetAndCreateAppDataPath(True) & "headers.txt"
        Dim sqlConnection = New Data.SQLite.SQLiteConnection("Data Source=" & sDBName & ";")
        Dim zip As ZipFile = Nothing
        Dim bSuccess As Boolean = False
        Dim sError As String = ""
        Dim aZipFilesCompleted As New List(Of String)
        Try
            ' Any earlier database file is removed first. Otherwise CREATE TABLE would meet tables
            ' that already exist and the build would stop.
            If System.IO.File.Exists(sDBName) Then
                System.IO.File.Delete(sDBName)
            End If
            If System.IO.File.Exists(sZipName) Then
                System.IO.File.Delete(sZipName)
            End If

            lblReaderDefaultDataStatus.Text = "Generating ZIP from HTTP Server.  This can take a while."
            lblReaderDefaultDataStatus.Update()
            zip = modGenericXPEHandheldDBCreation.GetDefaultDataZip()
            ' The downloaded archive is saved at once. The same path is saved again at the end,
            ' after its entries have been replaced.
            zip.Save(sZipName)

            ' Each later step can set this back to False. Once it is False, the remaining steps
            ' are skipped.
            bSuccess = True
            'move the csv files to the db after the structure is build
            Dim sVersionsPageContents As String = ""
            ' headers.txt is extracted before any csv because its contents give each table's
            ' version through ParseURL. Its name is recorded so the entry is removed from the
            ' archive later.
            For Each zEntry As ZipEntry In zip.Entries
                If zEntry.FileName = "headers.txt" Then
                    zEntry.Extract(GetAndCreateAppDataPath(True), ExtractExistingFileAction.OverwriteSilently)
                    aZipFilesCompleted.Add(zEntry.FileName)
                End If
            Next
            ' If the archive has no headers.txt, ReadAllText throws and the Catch below reports
            ' the message.
            sVersionsPageContents = System.IO.File.ReadAllText(GetAndCreateAppDataPath(True) & "headers.txt")
            sqlConnection.Open()
            ' Every table is created before any data is loaded. Hashtable order is not defined, so
            ' tables are created in no fixed order. The first failed CREATE stops both the data
            ' step and the index step.
            For Each sTable As String In HHTables.Keys 'create the databases
                Dim sKey As String = sTable     'name
                Dim sSQL As String = CStr(HHTables(sKey))
                Dim sCreateSQL As String = "CREATE TABLE " & sKey & " " & sSQL
                If ExecuteNonQuery(sCreateSQL, sError, sqlConnection, Nothing, 0) < 0 Then
                    bSuccess = False
                    Exit For
                End If
            Next
            'now put the data into the tables
            If bSuccess = True Then
                For Each zEntry As Ionic.Zip.ZipEntry In zip.Entries   'now put the data in for each table
                    ' The entry name without ".csv" is both the target table and the key looked up
                    ' in headers.txt. For example, "badges.csv" gives "badges". The items and
                    ' catalog_items entries are never extracted or loaded, and are not added to
                    ' aZipFilesCompleted, so they stay in the final archive unchanged.
                    If zEntry.FileName.EndsWith(".csv") Then
                        Dim sURL As String = zEntry.FileName.Replace(".csv", "")
                        If sURL <> "items" And sURL <> "catalog_items" Then
                            Dim sNewVersion As String = modXpressEntry.ParseURL(sVersionsPageContents, sURL)
                            zEntry.Extract(GetAndCreateAppDataPath(True), ExtractExistingFileAction.OverwriteSilently)
                            aZipFilesCompleted.Add(zEntry.FileName)
                            Dim sFilePath As String = GetAndCreateAppDataPath(True) & zEntry.FileName
                            'this can take a while

                            Dim bDoTransaction As Boolean = True
                            Dim listLines As New List(Of Integer)

                            ' Loads the csv into the table of the same name through the open
                            ' SQLite connection, reporting progress on the label. On success the
                            ' table's version row is written and the extracted csv is deleted. On
                            ' failure the error names the table and the loop stops.
                            Dim bResult = UpdateDatabaseFromCSVFile(sFilePath, sURL, True, lblReaderDefaultDataStatus, Me, Nothing, -1, sqlConnection, Nothing, "", bDoTransaction, Nothing, Nothing, Nothing, False)
                            If bResult = True Then
                                SetHandheldTableVersion(sURL, sNewVersion, sqlConnection)
                                System.IO.File.Delete(sFilePath)

                            Else
                                sError = "error with table: " & sURL
                                bSuccess = False
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' Called once after the load loop, whether it finished or stopped early.
                DisposeAllHHCommands()
            End If
            ' Indexes are created only after every table is loaded. The first failing statement
            ' leaves the rest uncreated.
            If bSuccess = True Then
                For Each sIndexCreate As String In HHIndexes
                    lblReaderDefaultDataStatus.Text = "Adding Table Indexes: '" & sIndexCreate & "'"
                    lblReaderDefaultDataStatus.Update()
                    Dim iCreate As Integer = ExecuteNonQuery(sIndexCreate, sError, sqlConnection, Nothing, 0)
                    If iCreate < 0 Then
                        bSuccess = False
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception from the download, the zip, a file or SQL becomes the error text. The
            ' Finally block closes the connection in every case, so the database file can be
            ' zipped and deleted below.
            sError = ex.Message
            bSuccess = False
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlConnection = Nothing
        End Try
        ' On failure g_Settings keeps its earlier file name. The archive saved after the download
        ' is left on disk.
        If bSuccess = False Then
            lblReaderDefaultDataStatus.Text &= vbCrLf & "Error: " & sError
        Else
            ' Takes images_storage_location from the Default reader profile that has not been
            ' deleted, through the main connection g_sConn. The value is stored as
            ' "&images_storage_location=<value>" in install_settings.txt at the root of the
            ' archive.
            Dim sInstallSettings As String = "&images_storage_location=" & GetFieldFromDB("reader_profiles", "deleted_at IS NULL and name='Default'", g_sConn, "images_storage_location", Nothing, Nothing, Nothing)
            If sInstallSettings IsNot Nothing Then
                Dim sSettingsFilePath As String = GetAndCreateAppDataPath(True) & "install_settings.txt"
                SaveTextToFile(sInstallSettings, sSettingsFilePath, "", False)
                zip.AddFile(sSettingsFilePath, "")
            End If

            ' Overwrites the extracted headers.txt with the REPLACE DATABASE marker. The old
            ' headers entry and the loaded csv entries are then removed, and the new header and
            ' the database file are added at the archive root.
            SaveTextToFile("REPLACE DATABASE", GetAndCreateAppDataPath(True) & "headers.txt", "", False)
            zip.RemoveEntries(aZipFilesCompleted)

            zip.AddFile(sHeaderFilename, "")
            lblReaderDefaultDataStatus.Text = "Saving the Database to Zip"
            lblReaderDefaultDataStatus.Update()
            zip.AddFile(sDBName, "")    'add it back in but change it up so it can be in the zip.

            ' Saving to the same path rewrites the archive that was written after the download.
            zip.Save(sZipName)
            zip.Dispose()
            zip = Nothing

            'we saved the db file in as sDBName.  Now save that file with the name sZipName to the DB
            g_Settings.ReaderDefaultDataFilename = sZipName
            g_Settings.ReaderDefaultDataTimestamp = DateAndTime.Now
            UpdateReaderDefaultDataStatus()
            ' The pauses and the forced collection let finalizers release handles still open on
            ' the temporary files before they are deleted. The database delete is wrapped so that
            ' a locked file does not end the build; the next build deletes that file again before
            ' it starts.
            System.Threading.Thread.Sleep(500)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            System.IO.File.Delete(sHeaderFilename)
            Try
                System.Threading.Thread.Sleep(500)
                System.IO.File.Delete(sDBName)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes a table's downloaded version into the versions table of the given connection,
    ''' updating the row when the name exists and inserting it otherwise. Single quotes are doubled,
    ''' so a value of a'b becomes 'a''b' in the SQL. Errors are collected in msg but not reported.
    ''' </summary>
    Sub SetHandheldTableVersion(ByVal sList As String, ByVal sDownloadedVersion As String, ByVal conn As DbConnection)
        Dim msg As String = ""
        Dim sSafeList As String = Replace(sList, "'", "''")
        Dim sSafeVersion As String = Replace(sDownloadedVersion, "'", "''")
        If CInt(ExecuteScalarQuery("SELECT Count(*) from versions where name = '" & sSafeList & "'", "", conn, Nothing, "")) > 0 Then
            Dim sSql As String = "UPDATE versions set version = '" & sSafeVersion & "' WHERE name='" & sSafeList & "'"
            ExecuteNonQuery(sSql, msg, conn, Nothing, 0)
        Else
            Dim sSQL As String = "Insert into versions (name, version) values('" & sSafeList & "','" & sSafeVersion & "')"
            ExecuteNonQuery(sSQL, msg, conn, Nothing, 0)
        End If
    End Sub
    ''' <summary>
    ''' Shows one of three states: no file set, the file exists with its build time and path, or the
    ''' file was set but is no longer on disk.
    ''' </summary>
    Sub UpdateReaderDefaultDataStatus()
        If String.IsNullOrWhiteSpace(g_Settings.ReaderDefaultDataFilename) Then
            lblReaderDefaultDataStatus.Text = "Default Handheld File Not Set"
        Else
            If System.IO.File.Exists(g_Settings.ReaderDefaultDataFilename) Then
                lblReaderDefaultDataStatus.Text = "Default Handheld File Exists from " & g_Settings.ReaderDefaultDataTimestamp & vbCrLf & "File: " & g_Settings.ReaderDefaultDataFilename
            Else
                lblReaderDefaultDataStatus.Text = "Default Handheld File Created but does not exist anymore" & vbCrLf & "BAD FILE: " & g_Settings.ReaderDefaultDataFilename
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the host settings window embed this form's controls.
    ''' </summary>
    Public Function GetForm() As Form Implements ISubSettingsForm.GetForm
        Return Me
    End Function

    Public Sub LoadData() Implements ISubSettingsForm.LoadData
        ' Both flags are reset before the assignments, so the change events these raise neither
        ' mark the record dirty nor flag an activity limit change. The guard is lifted at the end.
        ' A stored value outside a spinner's Minimum or Maximum makes its assignment throw.
        m_bFillingFields = True
        m_bActivityLimitChanged = False

        nudUsersLimit.Value = g_Settings.Limit
        txtUserFieldsNotToSync.Text = g_Settings.UserFieldsNotToSync
        chkSendUsersWithoutBadgesToHandhelds.Checked = g_Settings.SyncUsersWithoutBadges
        chkReaderUseCredential.Checked = g_Settings.RequireReaderCredentials
        chkDisableLessSecureRegistration.Checked = g_Settings.DisableLessSecureRegistration
        chkEnableServerVersionCache.Checked = g_Settings.EnableServerVersionCache
        chkFillInBadBadgeScans.Checked = g_Settings.FillInBadBadgeScans
        nudActivityLimit.Value = g_Settings.MaxActivitySize
        chkAES256ZipPassword.Checked = g_Settings.AES256ZipPassword
        nudCacheAgeLimit.Value = g_Settings.HTTPCacheAgeLimit
        chkPairBadgeActivities.Checked = g_Settings.ProcessBadgeActivityPairing
        chkSHA256Only.Checked = g_Settings.RequireSHA256Credentials
        chkValidateBadgeData.Checked = g_Settings.ValidateData
        chkQueueHandheldLastUpdates.Checked = g_Settings.QueueReaderUpdatesForHandheldStatus
        ' The debug group is hidden on every load.
        grbDebugData.Hide()
        m_bFillingFields = False
    End Sub
    Public Sub SaveData() Implements ISubSettingsForm.SaveData
        ' Compared before g_Settings is overwritten, because the old value is needed. frmSettings1
        ' is told to touch every reader profile only when the credential requirement actually
        ' changes.
        If g_Settings.RequireReaderCredentials <> chkReaderUseCredential.Checked Then
            frmSettings1.bTouchAllReaderProfiles = True
        End If

        g_Settings.SyncUsersWithoutBadges = chkSendUsersWithoutBadgesToHandhelds.Checked
        g_Settings.RequireReaderCredentials = chkReaderUseCredential.Checked
        g_Settings.Limit = nudUsersLimit.Value
        g_Settings.UserFieldsNotToSync = txtUserFieldsNotToSync.Text
        g_Settings.DisableLessSecureRegistration = chkDisableLessSecureRegistration.Checked
        g_Settings.EnableServerVersionCache = chkEnableServerVersionCache.Checked
        g_Settings.FillInBadBadgeScans = chkFillInBadBadgeScans.Checked
        g_Settings.MaxActivitySize = nudActivityLimit.Value
        g_Settings.AES256ZipPassword = chkAES256ZipPassword.Checked
        g_Settings.HTTPCacheAgeLimit = nudCacheAgeLimit.Value
        g_Settings.ProcessBadgeActivityPairing = chkPairBadgeActivities.Checked
        g_Settings.RequireSHA256Credentials = chkSHA256Only.Checked
        g_Settings.ValidateData = chkValidateBadgeData.Checked
        g_Settings.QueueReaderUpdatesForHandheldStatus = chkQueueHandheldLastUpdates.Checked

        'The user entered a new max activity size
        'Update this value for all profiles
        'This might matter to some profiles and not others but dont want to add 1000 settings for the user to select 
        'And we dont want to have many many different size selections
        If m_bActivityLimitChanged Then
            ' Cleared before the loop, so a profile that fails to update is not retried on a later
            ' save unless the limit is edited again.
            m_bActivityLimitChanged = False
            Dim msg As String = ""
            ' Every reader profile that has not been deleted gets the new size, and its serialized
            ' settings are copied into json_settings before it is sent through the API client. If
            ' the query returns nothing or no rows, nothing is sent and no message is shown.
            Dim sSQL As String = "SELECT * FROM reader_profiles WHERE deleted_at IS NULL"
            Dim dt As DataTable = GetDataTableBySQL(sSQL, Nothing, Nothing, msg)
            Dim sFailures As String = ""
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim p2 As New ReaderProfileData(dr)
                        p2.max_activity_size = g_Settings.MaxActivitySize
                        Dim json As String = p2.SerializedJsonSettings
                        p2.json_settings = json
                        If g_cXPEAPIServiceClient.UpdateOrCreateDataObject(p2, msg) = False Then
                            sFailures &= p2.name & ","
                        End If
                    Next
                    ' Failed profile names are joined with commas and the trailing comma is
                    ' trimmed, for example "Lobby,Dock".
                    If sFailures.Length > 0 Then
                        sFailures = sFailures.TrimEnd(","c)
                        MsgBox("Failed to update reader profiles: " & sFailures)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub btnClearHandheldDefaultData_Click(sender As Object, e As EventArgs) Handles btnClearHandheldDefaultData.Click
        ClearReaderDefaultData()
    End Sub

    ''' <summary>
    ''' Only the stored file name is emptied, so the status label shows "Not Set". The archive on
    ''' disk is not deleted, and the timestamp is set to now.
    ''' </summary>
    Private Sub ClearReaderDefaultData()
        g_Settings.ReaderDefaultDataFilename = ""
        g_Settings.ReaderDefaultDataTimestamp = DateAndTime.Now
        modXPEFormHelpers.XPE_XPESettingsUpdated()
        UpdateReaderDefaultDataStatus()
    End Sub

    ''' <summary>
    ''' One handler serves every editable setting and raises the dirty event only outside LoadData.
    ''' nudActivityLimit is also handled by nudActivityLimit_ValueChanged.
    ''' </summary>
    Private Sub SettingsChanged(sender As Object, e As EventArgs) Handles nudUsersLimit.ValueChanged,
                                                                          chkSendUsersWithoutBadgesToHandhelds.CheckedChanged,
                                                                          txtUserFieldsNotToSync.TextChanged,
                                                                          chkDisableLessSecureRegistration.CheckedChanged,
                                                                          chkFillInBadBadgeScans.CheckedChanged,
                                                                          chkReaderUseCredential.CheckedChanged,
                                                                          chkEnableServerVersionCache.CheckedChanged, chkSHA256Only.CheckedChanged,
                                                                          chkSimpleVisitorEnableHelp.CheckedChanged,
                                                                          txtSimpleVisitorSSL.TextChanged, chkAES256ZipPassword.CheckedChanged,
                                                                          chkValidateBadgeData.CheckedChanged,
                                                                          nudActivityLimit.ValueChanged,
                                                                          nudCacheAgeLimit.ValueChanged,
                                                                          chkPairBadgeActivities.CheckedChanged, chkPairBadgeActivities.CheckedChanged,
                                                                          chkQueueHandheldLastUpdates.CheckedChanged
        If Not m_bFillingFields Then
            RaiseEvent SetRecordDirty(True)
        End If
    End Sub
    ''' <summary>
    ''' Records an activity limit edit, which SaveData later applies to all reader profiles.
    ''' </summary>
    Private Sub nudActivityLimit_ValueChanged(sender As Object, e As EventArgs) Handles nudActivityLimit.ValueChanged
        If Not m_bFillingFields Then
            m_bActivityLimitChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation with a localized prompt. ClearAllReaderCredentials returns success and
    ''' puts its error text in sError.
    ''' </summary>
    Private Sub btnClearCredentialsFromAllReaders_Click(sender As Object, e As EventArgs) Handles btnClearCredentialsFromAllReaders.Click
        If MsgBoxResult.Yes = MsgBox(GetLocalizedResource("frmMain_6027_This_will_clear_ALL_Readers_Credentials__This_can_not_be_undone__Are_you_sure"), MsgBoxStyle.YesNo, GetLocalizedResource("frmMain_6013_1_Please_Confirm")) Then
            Dim sError As String = ""
            If modXpressEntry.ClearAllReaderCredentials(sError) Then
                MsgBox("Success")
            Else
                MsgBox(sError)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The three cache buttons each check that the API client exists. Their exceptions go to the
    ''' database log rather than to the user. The dump sends whatever text is in the table combo,
    ''' even if it is empty.
    ''' </summary>
    Private Sub btnDumpHTTPCache_Click(sender As Object, e As EventArgs) Handles btnDumpHTTPCache.Click
        If g_cXPEAPIServiceClient IsNot Nothing Then
            Try
                g_cXPEAPIServiceClient.DumpHTTPServiceCache(cboDebugHTTPCacheTable.Text)
            Catch ex As Exception
                Ralvaria.Utilities.Logging.DatabaseLogger.AddToDatabaseLog("Dumping HTTP Service Cache Error:" & modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.Error, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
            End Try
        Else
            MsgBox("API Not Connected")
        End If
    End Sub

    Private Sub btnClearHTTPCache_Click(sender As Object, e As EventArgs) Handles btnClearHTTPCache.Click
        If g_cXPEAPIServiceClient IsNot Nothing Then
            Try
                g_cXPEAPIServiceClient.ClearHTTPServiceCache()
            Catch ex As Exception
                Ralvaria.Utilities.Logging.DatabaseLogger.AddToDatabaseLog("Clearing HTTP Service Cache Error:" & modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.Error, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
            End Try
        Else
            MsgBox("API Not Connected")
        End If
    End Sub
    ''' <summary>
    ''' An empty table selection stops before the call. The call passes the version cache checkbox
    ''' as it is now on screen, which may not yet be saved.
    ''' </summary>
    Private Sub btnAddDebugForCache_Click(sender As Object, e As EventArgs) Handles btnAddDebugForCache.Click
        If g_cXPEAPIServiceClient IsNot Nothing Then
            Try
                Dim sTableName As String = cboDebugHTTPCacheTable.Text
                If String.IsNullOrEmpty(sTableName) = True Then
                    MsgBox("Select table to debug")
                    Exit Sub
                End If
                g_cXPEAPIServiceClient.SetDebugHTTPCacheForTable(sTableName, 1, chkEnableServerVersionCache.Checked)
            Catch ex As Exception
                Ralvaria.Utilities.Logging.DatabaseLogger.AddToDatabaseLog("Clearing HTTP Service Cache Error:" & modGeneral.GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.Error, Ralvaria.Utilities.Logging.LOG_SOURCE.DESKTOP)
            End Try
        Else
            MsgBox("API Not Connected")
        End If
    End Sub
    '
    ' delete records - these are for debugging only.  Since we dont support undelete, this resets the database and sync back to the handheld.
    '
    Private Sub btnDEBUGRestoreUsers_Click(sender As Object, e As EventArgs) Handles btnDEBUGRestoreXUsers.Click, btnDEBUGDeleteXUsers.Click
        ' One handler serves both debug buttons, and the sender decides between delete and
        ' restore. The table name is limited to letters, digits and underscores because it is
        ' concatenated into the SQL text.
        Dim sTableName As String = txtDEBUGTableName.Text
        If Not System.Text.RegularExpressions.Regex.IsMatch(sTableName, "^[A-Za-z0-9_]+$") Then
            MsgBox("Invalid table name")
            Exit Sub
        End If
        Dim temp As String = " "
        ' For users, only rows joined to a login whose role_id is not 1, or has no role, are
        ' picked.
        Dim innersql As String = " INNER JOIN logins l on l.user_id = u.id AND (l.role_id <> 1 OR l.role_id IS NULL) "
        Dim msg As String = ""
        Dim iCount As Integer = 0
        ' Other tables get no join. For users the name is normalised, so "Users" becomes "users".
        If Not sTableName.ToLower.Equals("users") Then
            temp = ""
            innersql = ""
        Else
            ' The subqueries below give the table the alias u, because they refer to u.id.
            sTableName = "users"
        End If
        If sender Is btnDEBUGDeleteXUsers Then
            ' Soft-deletes up to the spinner's number of randomly ordered rows that are not yet
            ' deleted, and also sets updated_at so the change syncs. With 5, the subquery selects
            ' "top 5"; fewer matching rows means fewer are changed.
            Dim sSQL As String = "UPDATE " & sTableName & " set updated_at=NOW(),deleted_at=NOW() " & temp & " WHERE id in (select top " & CStr(nudDebugNumRecords.Value) & " u.id from " & sTableName & " u " & innersql & " WHERE u.deleted_at IS NULL order by NEWID() )"
            iCount = ExecuteNonQuery(sSQL, msg, Nothing, Nothing, 0)
        Else
            ' Restore does the reverse: it clears deleted_at on up to that number of randomly
            ' chosen deleted rows.
            Dim sSQL As String = "UPDATE " & sTableName & " set updated_at=NOW(),deleted_at=NULL " & temp & " WHERE id in (select top " & CStr(nudDebugNumRecords.Value) & " u.id from " & sTableName & " u " & innersql & " WHERE u.deleted_at IS NOT NULL order by NEWID())"
            iCount = ExecuteNonQuery(sSQL, msg, Nothing, Nothing, 0)
        End If
        ' The cached versions response is refreshed only when the update did not fail.
        If iCount < 0 Then
            MsgBox("ERROR SETTING TABLE: " & sTableName & vbCrLf & msg)
            Exit Sub
        End If
        modXPEFormHelpers.XPE_UpdateCachedVersionsResponse()
    End Sub
    ''' <summary>
    ''' Fills each button's caption from its Tag template. For example, a Tag of "Delete NUM_RECORDS
    ''' TABLE_NAME" with 10 and users gives "Delete 10 users". This is skipped while fields are
    ''' being filled, and both buttons need a non-null Tag.
    ''' </summary>
    Private Sub nudDebugNumRecords_ValueChanged(sender As Object, e As EventArgs) Handles nudDebugNumRecords.ValueChanged, txtDEBUGTableName.TextChanged
        If Not m_bFillingFields Then
            Dim sTableName As String = txtDEBUGTableName.Text
            btnDEBUGRestoreXUsers.Text = btnDEBUGRestoreXUsers.Tag.ToString.Replace("NUM_RECORDS", CStr(nudDebugNumRecords.Value)).Replace("TABLE_NAME", sTableName)
            btnDEBUGDeleteXUsers.Text = btnDEBUGDeleteXUsers.Tag.ToString.Replace("NUM_RECORDS", CStr(nudDebugNumRecords.Value)).Replace("TABLE_NAME", sTableName)
        End If
    End Sub
End Class
