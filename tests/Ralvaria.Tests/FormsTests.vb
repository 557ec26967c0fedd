Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Ralvaria.Certificates
Imports Ralvaria.Forms
Imports Xunit

Public Class FormsTests

    ''' <summary>Opens the certificate dialog (a frmRTLBase form) in sCulture; gives the find button's bounds, the client width and the info text.</summary>
    Private Shared Function OpenCertificateDialog(sCulture As String, ByRef bRTL As Boolean, ByRef iClientWidth As Integer, ByRef sInfo As String) As Rectangle
        Dim oldCulture = Thread.CurrentThread.CurrentUICulture
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(sCulture)
        Try
            Dim sl = StoreLocation.LocalMachine, sn = StoreName.My
            Dim findType = X509FindType.FindByThumbprint, sValue = "00"
            Dim outCert As X509Certificate2 = Nothing
            Dim frm As New frmSetupSSLCertificate
            Dim rc As Rectangle, bIsRTL As Boolean, iWidth As Integer, sText As String = ""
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
        Assert.Equal(iWidth - rcLTR.Right, rcRTL.Left)
        Assert.Equal(rcLTR.Top, rcRTL.Top)
    End Sub

    <Fact>
    Public Sub ServerLoginBoxMasksThePassword()
        Using frm As New XPressEntryServer.frmLogin()
            Assert.Equal("*"c, frm.txtPassword.PasswordChar)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsServiceServesTheDefaultMusterReportOnLoopback()
        Dim sDb = IO.Path.Combine(IO.Path.GetTempPath(), "xpr_test_" & Guid.NewGuid().ToString("N") & ".db")
        Dim sConn = "Data Source=" & sDb
        Dim db As New Ralvaria.Utilities.cDb(sConn, "System.Data.SQLite")
        db.ExecuteNonQuery("CREATE TABLE musters (id INTEGER PRIMARY KEY, name TEXT)")
        db.ExecuteNonQuery("CREATE TABLE muster_activities (id INTEGER PRIMARY KEY, muster_id INTEGER, user_name TEXT, badge_no TEXT, status TEXT, timestamp TEXT, deleted_at TEXT)")
        db.ExecuteNonQuery("INSERT INTO musters VALUES (1, 'Fire drill'), (2, 'Evacuation')")
        db.ExecuteNonQuery("INSERT INTO muster_activities (muster_id, user_name, badge_no, status) VALUES (1, 'Ann Lee', '100', 'SAFE'), (2, 'Bob Ray', '200', 'MISSING')")
        Dim host As New XPressReports.cXPressReportsServiceHost(Nothing, Nothing)
        Assert.NotNull(host.StartServiceHost(29999, Nothing, False))
        Try
            Dim client As New XPressReports.XPressReports("127.0.0.1", 29999, "", "", "test", False, "", Nothing, True)
            Dim sErr As String = ""
            Dim sDefaults = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Reports", "DefaultXPEReportsSQLite.sql")
            Assert.True(client.InitializeXPressReports(sConn, "System.Data.SQLite", sConn, "System.Data.SQLite", False, False, sDefaults, "", "en-US", sErr), sErr)

            Dim report = client.LoadReportByName("Past Muster")
            Dim values = report.BuildDefaultReportValues()
            values.lstFilterDatas.First(Function(f) f.name.Contains("muster")).sValue = "2"
            Dim bData As Byte() = Nothing
            Assert.True(client.GenerateReport(report, values, XPressReports.GenerationModes.PDF, bData, "", False, sErr), sErr)
            Dim sPdf = Text.Encoding.GetEncoding(28591).GetString(bData)
            Assert.StartsWith("%PDF", sPdf)
            Assert.Contains("Bob Ray", sPdf)
            Assert.DoesNotContain("Ann Lee", sPdf)
            Assert.Null(client.LoadReportByName("No such report"))
            client.ShutdownXPressReports()
        Finally
            host.ShutdownXPressReports()
            IO.File.Delete(sDb)
        End Try
    End Sub

End Class
