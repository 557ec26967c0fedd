' Tests three parts of the program through their real forms and services: the certificate dialog's
' mirrored layout under an RTL culture, the server login box, and the reports service serving its
' default reports over loopback. The dialog helper switches the thread's UI culture and opens the
' dialog. A Shown handler reads the dialog's state and closes it, so the dialog call returns. The
' reports test points the global connection string at a fresh SQLite file, seeds it, and searches
' the generated PDF bytes as text.
Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Ralvaria.Certificates
Imports Ralvaria.Forms
Imports Xunit

Public Class FormsTests

    ''' <summary>Opens the certificate dialog (a frmRTLBase form) in sCulture; gives the find button's bounds, the client width and the info text.</summary>
    Private Shared Function OpenCertificateDialog(sCulture As String, ByRef bRTL As Boolean, ByRef iClientWidth As Integer, ByRef sInfo As String) As Rectangle
        ' The previous UI culture is kept so the Finally block can restore it; otherwise later
        ' tests on this thread would run in the last culture set here.
        Dim oldCulture = Thread.CurrentThread.CurrentUICulture
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(sCulture)
        Try
            Dim sl = StoreLocation.LocalMachine, sn = StoreName.My
            ' A thumbprint of "00" matches no certificate, so the info label shows the not-found
            ' text that the en-US run checks.
            Dim findType = X509FindType.FindByThumbprint, sValue = "00"
            Dim outCert As X509Certificate2 = Nothing
            Dim frm As New frmSetupSSLCertificate
            ' VB does not allow ByRef parameters inside a lambda, so the handler writes to these
            ' locals, which are copied out after the dialog returns.
            Dim rc As Rectangle, bIsRTL As Boolean, iWidth As Integer, sText As String = ""
            ' The values are read once the form is shown and laid out, and Close ends
            ' ShowSetupSSLCertificateDialog so the test does not hang.
            AddHandler frm.Shown, Sub()
                                      rc = frm.btnFindCertificate.Bounds
                                      bIsRTL = frm.RightToLeft = RightToLeft.Yes
                                      iWidth = frm.ClientSize.Width
                                      sText = frm.lblSelectedCertificateInfo.Text
                                      frm.Close()
                                  End Sub
            frm.ShowSetupSSLCertificateDialog(sl, sn, findType, sValue, outCert)
            bRTL = bIsRTL : iClientWidth = iWidth : sInfo = sText
            Return rc
        Finally
            Thread.CurrentThread.CurrentUICulture = oldCulture
        End Try
    End Function

    <Fact>
    Public Sub FormLaysItselfOutRightToLeftForAnRTLCulture()
        Dim bRTL As Boolean, iWidth As Integer, sInfo As String = ""
        Dim rcLTR = OpenCertificateDialog("en-US", bRTL, iWidth, sInfo)
        Assert.False(bRTL)
        Assert.Equal("No Certificates found for search parameters", sInfo)
        Dim rcRTL = OpenCertificateDialog("ar-SA", bRTL, iWidth, sInfo)
        Assert.True(bRTL)
        ' The RTL left edge must equal the client width less the LTR right edge: a width of 400
        ' and an LTR right edge of 380 give an RTL left edge of 20. The width comes from the RTL
        ' run, so both runs must have the same width.
        Assert.Equal(iWidth - rcLTR.Right, rcRTL.Left)
        Assert.Equal(rcLTR.Top, rcRTL.Top)
    End Sub

    <Fact>
    Public Sub ServerLoginBoxMasksThePassword()
        Using frm As New XPressEntryServer.frmLogin()
            Assert.Equal("*"c, frm.txtPassword.PasswordChar)
        End Using
    End Sub

    ' Enter in the user-name box moves on to the password box, with no error about the password not typed yet.
    <Fact>
    Public Sub ServerLoginEnterInTheUserNameGoesToThePassword()
        Using frm As New XPressEntryServer.frmLogin()
            ' Show creates the window handles; without them Focus has no effect and ActiveControl
            ' does not move.
            frm.Show()
            ' The error text is captured before the key press, so the check below shows only that
            ' Enter added no message.
            Dim sError = frm.txtErrorMessage.Text
            frm.txtUserName.Focus()
            frm.txtUserName.Text = "admin"
            ' OnKeyPress is protected on Control, so reflection calls it on the user-name box to
            ' raise KeyPress as if Enter were typed.
            GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm.txtUserName, {New KeyPressEventArgs(ChrW(Keys.Enter))})
            Assert.Equal(sError, frm.txtErrorMessage.Text)
            Assert.Same(frm.txtPassword, frm.ActiveControl)
        End Using
    End Sub

    ' The default reports on the program's schema: Past Muster names each muster's people from their user (the rows the
    ' program files hold no name), Current Occupancy lists who is in each zone (not outside).
    <Fact>
    Public Sub ReportsServiceServesTheDefaultReportsOnLoopback()
        Dim sDb = IO.Path.Combine(IO.Path.GetTempPath(), "xpr_test_" & Guid.NewGuid().ToString("N") & ".db")
        Dim sConn = "Data Source=" & sDb
        Dim sErr As String = ""
        Ralvaria.DatabaseSync.modDatabase.SetGlobalConnString(sConn, Ralvaria.DatabaseSync.modDatabase.DB_TYPES.SQLITE)
        XPressEntryServer.modXpressEntry.g_Settings = Nothing
        Assert.True(XPressEntryServer.modDatabaseXPE.CreateDatabaseTables(sErr, Nothing, False), sErr)
        ' Zone 7 is inside and zone 6 is outside. User 5 is in zone 7 and user 8 in zone 6. Muster
        ' 1 holds user 5 and muster 2 holds user 8. Each insert must affect at least one row.
        For Each sSQL In {"INSERT INTO zones (id, name) VALUES (7, 'Plant')", "INSERT INTO zones (id, name, zone_outside) VALUES (6, 'Street', 1)",
                          "INSERT INTO users (id, first_name, last_name) VALUES (5, 'Ann', 'Lee'), (8, 'Bob', 'Ray')",
                          "INSERT INTO user_occupancy (id, current_zone_id) VALUES (5, 7), (8, 6)", "INSERT INTO musters (id, name) VALUES (1, 'Fire drill'), (2, 'Evacuation')",
                          "INSERT INTO muster_activities (muster_id, user_id, badge_no, status) VALUES (1, 5, '100', 'VERIFIED'), (2, 8, '200', 'UNVERIFIED')"}
            Assert.True(Ralvaria.DatabaseSync.modDatabase.ExecuteNonQuery(sSQL, sErr) > 0, sErr)
        Next
        Dim host As New XPressReports.cXPressReportsServiceHost(Nothing, Nothing)
        Assert.NotNull(host.StartServiceHost(29999, Nothing, False))
        Try
            Dim client As New XPressReports.XPressReports("127.0.0.1", 29999, "", "", "test", False, "", Nothing, True)
            Dim sDefaults = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", "DefaultXPEReportsSQLite.sql")
            Assert.True(client.InitializeXPressReports(sConn, "System.Data.SQLite", sConn, "System.Data.SQLite", False, False, sDefaults, "", "en-US", sErr), sErr)

            ' Loads the named report with its default values and, when sMuster is not empty, sets
            ' the first filter whose name contains "muster"; First throws if there is none.
            Dim Generate = Function(sName As String, sMuster As String) As String
                               Dim report = client.LoadReportByName(sName)
                               Dim values = report.BuildDefaultReportValues()
                               If sMuster <> "" Then values.lstFilterDatas.First(Function(f) f.name.Contains("muster")).sValue = sMuster
                               Dim bData As Byte() = Nothing
                               Assert.True(client.GenerateReport(report, values, XPressReports.GenerationModes.PDF, bData, "", False, sErr), sErr)
                               ' Code page 28591 maps each byte to one character, so the PDF can
                               ' be searched as a string.
                               Return Text.Encoding.GetEncoding(28591).GetString(bData)
                           End Function
            ' Muster 2 holds only user 8, who is listed as last name, first name; user 5 must be
            ' absent.
            Dim sPdf = Generate("Past Muster", "2")
            Assert.StartsWith("%PDF", sPdf)
            Assert.Contains("Ray, Bob", sPdf)
            Assert.DoesNotContain("Lee, Ann", sPdf)
            ' User 8 is in the outside zone 6, so only user 5 in zone 7 is listed.
            sPdf = Generate("Current Occupancy", "")
            Assert.Contains("Plant", sPdf)
            Assert.Contains("Lee, Ann", sPdf)
            Assert.DoesNotContain("Ray, Bob", sPdf)
            Assert.Null(client.LoadReportByName("No such report"))
            client.ShutdownXPressReports()
        Finally
            ' The host is shut down and the database file removed even when an assertion fails.
            host.ShutdownXPressReports()
            IO.File.Delete(sDb)
        End Try
    End Sub

End Class
