Imports Ralvaria.DatabaseSync
Imports System.Security.Principal

''' <summary>
''' Splash window whose public methods can be called from any thread; each one re-dispatches itself
''' to the UI thread before touching controls.
''' </summary>
Public NotInheritable Class frmSplashScreen
    Inherits Ralvaria.Forms.frmRTLBase
    ''' <summary>
    ''' Connection summary shown under every status line; it stays empty until UpdateSplashStatic
    ''' finds a connection string.
    ''' </summary>
    Dim sStatic As String = ""

    Public Sub UpdateStatus(ByVal status As String)
        If Me.InvokeRequired Then
            Dim d As New UpdateStatusDelegate(AddressOf Me.UpdateStatus)
            ' Invoke blocks the calling thread until the UI thread has applied the status.
            Me.Invoke(d, New Object() {status})
        Else
            If sStatic <> "" Then
                lblProgress.Text = status & vbCrLf & sStatic
            Else
                lblProgress.Text = status
            End If

            ' The label only ever grows to fit the text and is never shrunk back for shorter
            ' statuses.
            Dim szText As System.Drawing.Size
            Using gLabel As System.Drawing.Graphics = lblProgress.CreateGraphics()
                szText = Ralvaria.Forms.cMeasureString.MeasureString(gLabel, lblProgress.Text, lblProgress.Bounds, False)
            End Using
            Dim iHeight = Me.Height
            Dim iWidth = Me.Width
            Dim bNeedsSizeUpdate As Boolean = False

            'Make sure we aren't cutting off statuses vertically
            If szText.Height > lblProgress.Height Then
                'We need to increase the size of the lblProgress to see the whole status -- we can do this dynamically
                lblProgress.Height = szText.Height

                'Now make sure this new lblProgress.height isn't going to run off the bottom of our form
                If lblProgress.Top + lblProgress.Height > Me.ClientRectangle.Height - 5 Then
                    bNeedsSizeUpdate = True
                    ' 37 covers the bottom border plus the title bar, so the form ends just below
                    ' the grown label.
                    iHeight = lblProgress.Bottom + 37 'Accounts for the borders of the form at bottom + the title bar
                End If
            End If

            'Make sure we aren't cutting off statuses horizontally
            If szText.Width > lblProgress.Width Then
                'We need to increase the size of the lblProgress to see the whole status -- we can do this dynamically
                lblProgress.Width = szText.Width

                'Now make sure this new lblProgress.width isn't going to run off the right side of our form
                If Me.Width < lblProgress.Width + 21 Then
                    bNeedsSizeUpdate = True
                    ' 21 covers the side borders and padding, e.g. a 400 px label needs a 421 px
                    ' wide form.
                    iWidth = lblProgress.Width + 21 'Accounts for the borders and padding of the form
                End If
            End If

            'Update our form in a way that doesn't cause icons to disappear
            If bNeedsSizeUpdate Then
                Me.SetBounds(Me.Location.X, Me.Location.Y, iWidth, iHeight)
                ' Puts the widened label back at the left margin so it stays inside the resized
                ' form.
                lblProgress.Left = 3
                Me.Update()
            End If
        End If
    End Sub

    Public Sub UpdateSplashStatic()
        ' With no connection string the previous summary, or none, is kept.
        If Not String.IsNullOrWhiteSpace(modDatabase.g_sConn) Then
            If modDatabase.g_iConnType = modDatabase.DB_TYPES.SQLServer Then
                'SQL Server
                Dim Server, Instance, Database As String
                Dim Domain, User, Password As String
                Server = ""
                Instance = ""
                Database = ""
                Domain = ""
                User = ""
                Password = ""

                ' Only server, instance and database are shown; the parsed user and password are
                ' discarded.
                Ralvaria.Utilities.modSQLServerHelpers.ParseSQLServerConnectionString(modDatabase.g_sConn, Server, Instance, Domain, Database, False, User, Password)

                sStatic = "SQL Server:" & Server
                sStatic &= CStr(IIf(String.IsNullOrWhiteSpace(Instance), "", "\" & Instance))
                sStatic &= vbCrLf & "Database:" & Database

            Else
                'MySQL or SQLITE, since .HideDBPassword() handles both
                sStatic = "Database: " & cStartupImportData.HideDBPassword(modDatabase.g_sConn.Replace("Data Source=", "").Replace(";", ""))
            End If
        End If
    End Sub

    Public Sub SplashVisible(bVisible As Boolean)
        If Me.InvokeRequired Then
            Dim d As New SplashVisibleDelegate(AddressOf Me.SplashVisible)
            Me.Invoke(d, New Object() {bVisible})
        Else
            Me.Visible = bVisible
        End If
    End Sub

    Public Delegate Sub SplashVisibleDelegate(bVisible As Boolean)

    Public Delegate Sub CloseSplashDelegate(lMilliSeconds As Long)

    Public Delegate Sub UpdateStatusDelegate(ByVal status As String)

    Public Sub CloseSplash(lMilliSeconds As Long)
        If Me.InvokeRequired Then
            Dim d As New CloseSplashDelegate(AddressOf Me.CloseSplash)
            Me.Invoke(d, New Object() {lMilliSeconds})
        Else
            Dim i, max As Integer

            ' One opacity step every 20 ms, e.g. 1000 ms gives 50 steps ending at opacity 0; 0 ms
            ' runs no steps, so the divisions below are never reached.
            max = CInt(lMilliSeconds / 20)

            For i = 1 To CInt(max)
                Me.Opacity = ((lMilliSeconds / 20) - i) / (lMilliSeconds / 20)

                ' This runs on the UI thread, so both the caller and the form are blocked for
                ' about lMilliSeconds.
                System.Threading.Thread.Sleep(20)
            Next
        End If
    End Sub

    Private Function RunningAsAdmin() As Boolean
        Dim _IsAdmin As Boolean = False
        Try
            ' Get the currently logged-in Windows user and
            ' use the WindowsPrincipal class to determine whether 
            ' that user belongs to the Administrator group.
            _IsAdmin = (New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator))
        Catch ex As Exception
            ' Any failure to query the current identity counts as not an administrator, which only
            ' drops the title hint.
            _IsAdmin = False
        End Try

        Return _IsAdmin
    End Function

    Private Sub frmSplashScreen_Load(sender As Object, e As EventArgs) Handles Me.Load
        MyBase.ApplyRTL()

        ' Revision is left out, e.g. 3.2.105.
        Dim sVer As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

        ' Must be set before the paths below, because both the data folder and the licence file
        ' location depend on it.
        bUseAppPathForData = My.Application.CommandLineArgs.Contains("-UseAppPathForData")

        If bUseAppPathForData Then
            modDatabase.g_sPathData = My.Application.Info.DirectoryPath & "\"
        Else
            modDatabase.g_sPathData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Ralvaria\XPressEntry\".Replace("\\", "\")
        End If

        ' Collapses any doubled backslash formed when the data folder and file name are joined.
        modXPressEntryLicense.g_sLicenseFile = (modDatabase.g_sPathData & "XPressEntry.lic").Replace("\\", "\")

        If LicenseCheck(modXPressEntryLicense.g_sLicenseFile) Then
            Version.Text = GetLocalizedResource("frmSplashScreen_Version_Registered_To_Licensed_To_") & g_sLicenseCompany & ", " & sVer
        Else
            Version.Text = GetLocalizedResource("frmSplashScreen_Version_UnRegistered_Unregistered_") & sVer
        End If

        If RunningAsAdmin() Then
            Me.Text &= " (Administrator)"
        End If
    End Sub

End Class
