' Shows product, version, database location, license status and the machine's IP addresses, and
' lets the user install a license or check for a newer build. A license is accepted from the
' clipboard each time the window is activated, or from a browsed file, and is written over
' g_sLicenseFile after it passes the license module's check. The display reads module globals
' (g_sLicenseInfo, g_sFullLicenseInfo, g_bLicenseValid, g_sConn) and is shown after the checks
' that precede it. The update check fetches release-job JSON over HTTP, compares its build number
' with the running assembly's build and can open the setup artifact in the browser. On close,
' DialogResult reports whether g_bLicenseValid is set.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Ralvaria.Utilities
Imports Ralvaria.DatabaseSync
Imports XPressEntryServer.modXPressEntryLicense

Imports Microsoft.Win32

Public NotInheritable Class frmAboutBox

    Private m_lCopyClipboard As Int64 = 0
    ''' <summary>
    ''' Localized registration instructions, appended to every unregistered, invalid or copy-failed
    ''' message below.
    ''' </summary>
    Private sToRegister As String = getLocalizedResource("frmAboutBox_5_To_register_either__1_Copy_the_license_key_to_the_clipboard_and_activate_this_windowor2_Browse_to_a_valid_license_file")

    ''' <summary>
    ''' Runs on every activation, so copying a key and then switching back to this window registers
    ''' it without pressing a button.
    ''' </summary>
    Private Sub frmAboutBox_Activated(sender As Object, e As EventArgs) Handles Me.Activated

        Dim sCurrentClip As String
        Dim sErr As String = ""

        ' Clipboard.GetText returns an empty string when the clipboard holds no text, so the
        ' Contains tests fail and nothing happens.
        sCurrentClip = Clipboard.GetText

        m_lCopyClipboard += 1

        If m_lCopyClipboard > 0 And sCurrentClip.Contains("License") And sCurrentClip.Contains("XPressEntry") Then

            Dim sKey As String

            'Check the clipboard
            sKey = sCurrentClip

            ' The whole clipboard text, not an extracted part, is validated and saved as the key.
            If modXPressEntryLicense.LicenseDataCheck(sKey) Then
                ' The file is written only after validation passes; if the write fails the text
                ' box is left unchanged.
                If SaveTextToFile(sKey, g_sLicenseFile, sErr) = True Then
                    TextBoxRegisteredInfo.Text = vbCrLf & getLocalizedResource("frmAboutBox_18_License_Successfully_Copied_from_Clipboard") & vbCrLf & vbCrLf & modXPressEntryLicense.g_sLicenseInfo
                    Beep()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also rerun directly by btnClearLicenseData_Click with Nothing arguments to refresh the
    ''' display.
    ''' </summary>
    Private Sub frmAboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        applyRTL()

        btnOpenDB3.Hide()

        Dim bLicenseValid As Boolean
        Dim sProgramTitle As String = "XPressEntry"

        Me.Text = String.Format("About {0}", sProgramTitle)
        Me.LabelProductName.Text = My.Application.Info.ProductName
        ' Revision is left out, so version 4.2.1300.0 shows as "4.2.1300".
        Me.LabelVersion.Text = My.Application.Info.Version.Major & "." & _
               My.Application.Info.Version.Minor & "." & _
               My.Application.Info.Version.Build
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        Me.LabelDescription.Text = My.Application.Info.Description

        ' "Data Source=C:\x.db3;Password=p" becomes "C:\x.db3 Password=p" before HideDBPassword
        ' masks it.
        txtDB.Text = "Database Location: " & Ralvaria.DatabaseSync.cStartupImportData.HideDBPassword(g_sConn.Replace("Data Source=", "").Replace(";", " ").Trim)

        If g_bLicenseValid = False Then
            bLicenseValid = True
        Else
            bLicenseValid = LicenseCheck(g_sLicenseFile)
        End If

        If bLicenseValid Then

            ' Reformats the full license text for display: "Feature = " is dropped, then "="
            ' becomes ":" and every "-" becomes " : ", so "Doors=5" shows as "Doors:5".
            modXPressEntryLicense.g_sFullLicenseInfo = modXPressEntryLicense.g_sFullLicenseInfo.Replace("Feature = ", "")
            modXPressEntryLicense.g_sFullLicenseInfo = modXPressEntryLicense.g_sFullLicenseInfo.Replace("=", ":")
            modXPressEntryLicense.g_sFullLicenseInfo = modXPressEntryLicense.g_sFullLicenseInfo.Replace("-", " : ")

            TextBoxRegisteredInfo.Text = modXPressEntryLicense.g_sLicenseInfo & GetIPs() & vbCrLf & vbCrLf & "Full License Data " & vbCrLf & modXPressEntryLicense.g_sFullLicenseInfo
        Else
            TextBoxRegisteredInfo.Text = getLocalizedResource("frmAboutBox_63_This_product_is_currently_unregistered") & vbCrLf & vbCrLf & sToRegister & GetIPs()
        End If

        'Dev Testing:
        btnClearLicenseData.Visible = False

        btnClearLicenseData.Visible = False

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        g_frmMainReference.SetMainTitle()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Relies on getStringListOfIPs setting iCount; returns "" for zero addresses, otherwise two
    ''' line breaks and a singular or plural label, e.g. 2 addresses give "IP Addresses: a, b".
    ''' </summary>
    Private Function GetIPs() As String
        Dim iCount As Integer = 0
        Dim sString As String = getStringListOfIPs(", ", iCount)

        If iCount = 0 Then
            sString = ""
        ElseIf iCount = 1 Then
            sString = vbCrLf & vbCrLf & "IP Address: " & sString
        Else
            sString = vbCrLf & vbCrLf & "IP Addresses: " & sString
        End If

        Return sString

    End Function

    Private Sub LabelCompanyName_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LabelCompanyName.LinkClicked
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub

    ''' <summary>
    ''' Validates the chosen file, copies it over the license file, flashes the text box and closes
    ''' the form only if the copy also succeeded.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        Try

            Dim bLicenseValid As Boolean

            fdlg.Title = My.Application.Info.ProductName & " : Open License"
            fdlg.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            fdlg.Filter = "License Files (*.lic)|*.lic|All files (*.*)|*.*"
            fdlg.FilterIndex = 0
            fdlg.RestoreDirectory = True
            If fdlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                bLicenseValid = LicenseCheck(fdlg.FileName)

                If bLicenseValid Then
                    TextBoxRegisteredInfo.Text = vbCrLf & modXPressEntryLicense.g_sLicenseInfo & GetIPs()

                    Try
                        ' Overwrite is true, so an existing license file is replaced.
                        System.IO.File.Copy(fdlg.FileName, g_sLicenseFile, True)
                    Catch ex As Exception
                        ' A failed copy marks the license invalid so the form stays open with the
                        ' error shown.
                        bLicenseValid = False
                        TextBoxRegisteredInfo.Text = ex.Message & vbCrLf & getLocalizedResource("frmAboutBox_119_Error_Copying_Valid_License_File_") & vbCrLf & vbCrLf & sToRegister & GetIPs()
                    End Try

                    TextBoxRegisteredInfo.BackColor = Color.Cyan
                    Beep()
                    ' Forces a repaint before Sleep blocks the UI thread; without it the cyan
                    ' flash would not appear.
                    TextBoxRegisteredInfo.Update()
                    Threading.Thread.Sleep(500)
                    TextBoxRegisteredInfo.BackColor = Color.White
                    If bLicenseValid Then Me.Close()
                Else
                    TextBoxRegisteredInfo.Text = vbCrLf & getLocalizedResource("frmAboutBox_128_License_File_is_Invalid_") & vbCrLf & fdlg.FileName & vbCrLf & vbCrLf & sToRegister & GetIPs()
                End If

            End If
        Catch ex As Exception
            MsgBox("Error In Browsing: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the write completes; StreamWriter(path) creates or overwrites the
    ''' file.
    ''' </summary>
    Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByVal ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Try
            Dim objReader As StreamWriter
            objReader = New StreamWriter(FullPath)
            objReader.Write(strData)
            objReader.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' Update checks are refused while unregistered; otherwise the message filled in by
    ''' CheckForNewProgramVersion is shown.
    ''' </summary>
    Private Sub btnCheckForUpdates_Click(sender As Object, e As EventArgs) Handles btnCheckForUpdates.Click
        Dim sMessage As String = ""
        If g_bLicenseValid = False Then
            MsgBox(getLocalizedResource("frmAboutBox_155_XPressEntry_Must_be_Registered_to_Get_Updates"))
            Exit Sub
        End If
        CheckForNewProgramVersion(sMessage)
        MsgBox(sMessage)
    End Sub

    ''' <summary>
    ''' Maps the hive to its root key, with LocalMachine for any value not listed. Returns "" when
    ''' the key or value is missing; ErrInfo gets the exception message, or a localized not-found
    ''' message when nothing was read.
    ''' </summary>
    Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String


        Dim Reg As RegistryKey = Nothing
        Dim RegKey As RegistryKey = Nothing
        Dim RetVal As String = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot : Reg = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig : Reg = Registry.CurrentConfig
            Case RegistryHive.CurrentUser : Reg = Registry.CurrentUser
            Case RegistryHive.PerformanceData : Reg = Registry.PerformanceData
            Case RegistryHive.Users : Reg = Registry.Users
            Case Else : Reg = Registry.LocalMachine
        End Select

        Try
            RegKey = Reg.OpenSubKey(Key)

            If RegKey IsNot Nothing Then
                ' GetValue returns Object, converted to String; a missing value gives Nothing,
                ' which VB compares equal to "" in the Finally test.
                RetVal = RegKey.GetValue(ValueName)

            End If

        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' The subkey is closed in Finally so it is released on both success and exception.
            If RegKey IsNot Nothing Then RegKey.Close()
            If ErrInfo = "" And RetVal = "" Then ErrInfo = getLocalizedResource("frmAboutBox_205_No_value_found_for_requested_registry_key")
        End Try


        Return RetVal

    End Function

    ''' <summary>
    ''' Reads the Windows MachineGuid; the error text is discarded, so callers see "" on failure.
    ''' </summary>
    Function GetGUID() As String
        Dim ErrInfo As String = ""
        Dim sGuid As String

        sGuid = RegValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Cryptography", "MachineGuid", ErrInfo)

        Return sGuid

    End Function

    ''' <summary>
    ''' Returns True when up to date or after the user is prompted, and False on an unparseable
    ''' response or a failed Process.Start; sReturn carries the message.
    ''' </summary>
    Public Function CheckForNewProgramVersion(ByRef sReturn As String) As Boolean
        Dim og_ver As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version

        Dim Build As Integer = og_ver.Build
        Dim Release As String = og_ver.ToString
        Dim UseThisVersionCheck As String
        Dim UseThisHttpGet As String
        UseThisVersionCheck = "https://home.vendor.example/jenkins/job/XPressEntry/Release/api/json"
        ' HttpGet returns error text instead of throwing, so a network failure arrives here as
        ' non-JSON and ends in the logging branch below.
        UseThisHttpGet = HttpGet(UseThisVersionCheck, 15000)

        Dim json As JObject = Nothing
        Try
            ' TryCast yields Nothing when the top-level JSON is not an object, e.g. an array.
            json = TryCast(Newtonsoft.Json.JsonConvert.DeserializeObject(UseThisHttpGet), JObject)
        Catch ex As Newtonsoft.Json.JsonException
            json = Nothing
        End Try

        If json IsNot Nothing Then
            Dim projJobURL As String = CType(json("url"), String)
            Dim iLastSuccessfullBuild = (CType(json("number"), Integer))
            Dim artifacts = (CType(json("artifacts"), JArray))

            ' Running build 1300 with server number 1305 prompts for download; number 1300 reports
            ' up to date.
            If iLastSuccessfullBuild > Build Then

                Dim relativePath As String = ""

                ' relativePath keeps the last "xpressentrysetup" artifact whose path does not end
                ' in ".x86.msi"; with no match it stays "".
                For Each artifact As JObject In artifacts
                    If artifact("relativePath").ToString().ToLower().Contains("xpressentrysetup") _
                    AndAlso artifact("relativePath").ToString().ToLower().EndsWith(".x86.msi") Then
                        Dim relativePath2 As String = artifact("relativePath").ToString()
                    ElseIf artifact("relativePath").ToString().ToLower().Contains("xpressentrysetup") Then
                        relativePath = artifact("relativePath").ToString()
                    End If
                Next

                Dim userans = MsgBox("Would you like to download the new version?", vbYesNo, "New Version Available!")

                Try

                    ' The job URL's scheme is switched from http to https before "artifact/" and
                    ' the relative path are appended.
                    Dim fullUrl As String = (projJobURL.Replace("http://", "https://")) + "artifact/" + relativePath

                    If userans = vbYes Then
                        Process.Start(fullUrl)
                        sReturn = "Download Started in browser..."
                    End If
                    ' Reached whichever answer is given; on No, sReturn keeps the value the caller
                    ' passed.
                    Return True
                Catch ex As Exception
                    sReturn = "Failed to start download: " & vbNewLine & ex.Message
                    Return False
                End Try
            Else
                sReturn = "Application is up to date at build " & Build
                Return True
            End If
        Else
            sReturn = "Response from server in unknown format. Check logs for details"
            Logging.DatabaseLogger.AddToDatabaseLog("Error downloading update: " & UseThisHttpGet, Logging.LOG_TYPE.Error, Logging.LOG_SOURCE.DESKTOP)
            Return False
        End If

    End Function

    ''' <summary>
    ''' A timeout of -1 keeps the request's default. The body is read in 4096-byte chunks into
    ''' memory and decoded as ASCII. Any exception, including a WebException that GetResponse raises
    ''' for an error status, yields text starting "HttpGet Error" with the URL and message.
    ''' </summary>
    Function HttpGet(ByVal sURL As String, Optional ByVal iTimeout As Integer = -1) As String

        Dim sAns As String
        Dim objResponseStream As System.IO.Stream = Nothing
        Dim objWebResponse As HttpWebResponse = Nothing
        Try
            Dim objWebRequest As HttpWebRequest
            objWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            objWebRequest.Method = "GET"
            If iTimeout <> -1 Then
                objWebRequest.Timeout = iTimeout
            End If
            objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)
            objResponseStream = objWebResponse.GetResponseStream()
            Dim bytes(4096) As Byte
            Dim iCount As Integer
            Dim oms As MemoryStream = New MemoryStream()
            Do
                iCount = objResponseStream.Read(bytes, 0, 4096)
                If iCount > 0 Then
                    oms.Write(bytes, 0, iCount)
                End If
            Loop While iCount > 0
            sAns = System.Text.Encoding.ASCII.GetString(oms.ToArray(), 0, oms.Length)
            objResponseStream.Close()
            objWebResponse.Close()
        Catch ex As Exception
            sAns = "HttpGet Error" & vbCrLf & sURL & vbCrLf & ex.Message
        Finally
            If objResponseStream IsNot Nothing Then objResponseStream.Close()
            If objWebResponse IsNot Nothing Then objWebResponse.Close()
        End Try

        Return sAns

    End Function

    ''' <summary>
    ''' Deletes the license file, resets the license globals and reruns Load to redisplay the
    ''' unregistered text.
    ''' </summary>
    Private Sub btnClearLicenseData_Click(sender As Object, e As EventArgs) Handles btnClearLicenseData.Click

        If File.Exists(g_sLicenseFile) Then
            File.Delete(g_sLicenseFile)
        End If

        g_bLicenseValid = False
        g_sLicenseInfo = ""
        g_sLicenseCompany = ""

        frmAboutBox_Load(Nothing, Nothing)

    End Sub

    Private Sub btnOpenDB3_Click(sender As Object, e As EventArgs) Handles btnOpenDB3.Click
        ' Semicolons are removed here rather than turned into spaces, so a path-only connection
        ' string becomes a usable file path.
        Dim sDB = g_sConn.Replace("Data Source=", "").Replace(";", "").Trim
        If sDB.Contains(".db3") Then
            ' Opens the database file with whatever program Windows associates with it.
            Process.Start(sDB)
        Else
            MsgBox("Can't find DB3 in database connection string" & vbNewLine & g_sConn)
        End If
    End Sub

    Private Sub frmAboutBox_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        ' Lets the caller of ShowDialog tell from the result whether a valid license is in place.
        Me.DialogResult = If(g_bLicenseValid = True, DialogResult.OK, DialogResult.Abort)
    End Sub
End Class
