' Reports engine that keeps report definitions in one database and runs their queries against
' another, called in-process or through WCF. InitializeXPressReports must run first: it sets both
' databases, which the report operations check before working, and creates and seeds the xpr_*
' tables. ReadReports builds the ReportInformation lists for LoadReportByName and
' GetVisibleReports. GenerateReport runs a report's stored queries with the filter values as
' parameters and hands the rows to modPdfText. UpdateEmailSettings stores an SMTP client that
' SendEmailReport uses later. One instance serves every caller at once, so its fields are shared
' between concurrent calls.
Imports System.Data.Common
Imports System.IO
Imports System.IdentityModel.Selectors
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Text
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Namespace Global.XPressReports

    ''' <summary>
    ''' The reports engine, hosted as a WCF service (net.tcp, path xpress_reports) for remote XPressReports clients.
    ''' Reports live in the xpr_* tables: xpr_report_sections, xpr_reports (sql_query, sql_query_2, sql_query_3),
    ''' xpr_filters and xpr_report_filters (which filters a report takes, each passed to its queries as @name).
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class cXPressReportsServiceHost
        Implements IXPressReports

        Private ReadOnly m_wld As WriteLogDelegate
        ''' <summary>
        ''' Checks user names and passwords; applied only when the host runs with a certificate.
        ''' </summary>
        Private ReadOnly m_oAuth As UserNamePasswordValidator
        Private m_oHost As ServiceHost = Nothing
        ''' <summary>
        ''' The database that report queries run on; set by InitializeXPressReports.
        ''' </summary>
        Private m_dbData As cDb = Nothing
        ''' <summary>
        ''' The database holding the xpr_* tables; set by InitializeXPressReports.
        ''' </summary>
        Private m_dbReports As cDb = Nothing
        ''' <summary>
        ''' Made by UpdateEmailSettings. SendEmailReport refuses to send while it is still Nothing.
        ''' </summary>
        Private m_oSmtp As SmtpClient = Nothing
        Private m_sSmtpFrom As String = ""

        Public Property g_AllowReportsChanges As Boolean Implements IXPressReports.g_AllowReportsChanges

        Public Sub New(wld As WriteLogDelegate, oAuth As UserNamePasswordValidator)
            m_wld = wld
            m_oAuth = oAuth
        End Sub

        Private Sub WriteLog(sMsg As String, iType As LOG_TYPE)
            If m_wld IsNot Nothing Then m_wld(sMsg, iType, LOG_SOURCE.REPORTING_SERVICE)
        End Sub

        ''' <summary>
        ''' Serves this engine on localhost:iPort. With a certificate the transport is secured by it and callers
        ''' give a user name and password, checked by the validator given at construction; without one it is open.
        ''' bIncludeErrorDetails returns exception details to callers.
        ''' </summary>
        Public Function StartServiceHost(iPort As Integer, cert As X509Certificate2, bIncludeErrorDetails As Boolean) As ServiceHost
            ' Stopping first lets the host be restarted, for example on another port, without two
            ' hosts serving this one instance.
            StopServiceHost()
            Try
                ' Passing the instance itself rather than a type requires
                ' InstanceContextMode.Single, which the ServiceBehavior sets; every caller then
                ' shares this object.
                m_oHost = New ServiceHost(Me)
                Dim binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}
                ' Mono's WCF serves net.tcp without message security (as the service host's API endpoint there).
                If cert IsNot Nothing AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
                    binding.Security.Mode = SecurityMode.TransportWithMessageCredential
                    binding.Security.Message.ClientCredentialType = MessageCredentialType.UserName
                    m_oHost.Credentials.ServiceCertificate.Certificate = cert
                    If m_oAuth IsNot Nothing Then
                        ' Without a validator, the host keeps WCF's default user name checking.
                        m_oHost.Credentials.UserNameAuthentication.UserNamePasswordValidationMode = Security.UserNamePasswordValidationMode.Custom
                        m_oHost.Credentials.UserNameAuthentication.CustomUserNamePasswordValidator = m_oAuth
                    End If
                End If
                ' ServiceHost adds a ServiceDebugBehavior by default, so Find returns one to set.
                m_oHost.Description.Behaviors.Find(Of ServiceDebugBehavior)().IncludeExceptionDetailInFaults = bIncludeErrorDetails
                m_oHost.AddServiceEndpoint(GetType(IXPressReports), binding, GetServiceAddress("localhost", iPort))
                m_oHost.Open()
                WriteLog("The XPressReports service is listening on " & GetServiceAddress("localhost", iPort), LOG_TYPE.INFORMATION)
                Return m_oHost
            Catch ex As Exception
                ' On failure the host is dropped and Nothing is returned; the reason only goes to
                ' the log.
                WriteLog("Error starting the XPressReports service host: " & ex.Message, LOG_TYPE.ERROR)
                m_oHost = Nothing
                Return Nothing
            End Try
        End Function

        Public Shared Function GetServiceAddress(sMachine As String, iPort As Integer) As String
            ' The service host serves the API on the same port. Mono's net.tcp shares no port between two hosts
            ' of one process, so there the reports take the port below it (both the host and its clients come here).
            If Type.GetType("Mono.Runtime") IsNot Nothing Then iPort -= 1
            Return "net.tcp://" & sMachine & ":" & iPort & "/xpress_reports/"
        End Function

        Public Sub StopServiceHost()
            If m_oHost Is Nothing Then Exit Sub
            Try
                ' Close lets calls in progress finish; if it throws, Abort tears the host down at
                ' once.
                m_oHost.Close()
            Catch ex As Exception
                m_oHost.Abort()
            End Try
            m_oHost = Nothing
        End Sub

        ''' <summary>
        ''' Sets the data and reports databases (only that when bConnectOnly), makes the xpr_* tables where missing, and runs the default reports
        ''' script (statements ending with ";" at a line end) when asked to or when no report exists yet.
        ''' </summary>
        Public Function InitializeXPressReports(sConn As String, sProvider As String, sReportsConn As String, sReportsProvider As String, bConnectOnly As Boolean, bUpdateDefaultReports As Boolean,
                                                sDefaultReportsFile As String, sDefaultReportFilesFile As String, sCulture As String, ByRef sErr As String) As Boolean Implements IXPressReports.InitializeXPressReports
            ' Both databases are replaced on every call, even when the steps below then fail.
            m_dbData = New cDb(sConn, sProvider)
            m_dbReports = New cDb(sReportsConn, sReportsProvider)
            ' Connect-only callers skip table creation and seeding.
            If bConnectOnly Then Return True
            For Each sTable In {"xpr_report_sections (id INTEGER PRIMARY KEY, name VARCHAR(255), visible INTEGER DEFAULT 1)",
                                "xpr_reports (id INTEGER PRIMARY KEY, name VARCHAR(255), parent_section_id INTEGER, sql_query TEXT, sql_query_2 TEXT, sql_query_3 TEXT, is_default INTEGER DEFAULT 0, visible INTEGER DEFAULT 1)",
                                "xpr_filters (id INTEGER PRIMARY KEY, name VARCHAR(255), default_value TEXT)",
                                "xpr_report_filters (id INTEGER PRIMARY KEY, report_id INTEGER, filter_id INTEGER)"}
                ' The table name is the text before the first space, e.g. "xpr_reports" from
                ' "xpr_reports (id ...".
                Dim sName = sTable.Substring(0, sTable.IndexOf(" "c))
                ' A failing COUNT query is taken to mean a missing table. Its error goes into a
                ' throwaway string, so it never reaches sErr.
                If m_dbReports.GetDataTableBySQL("SELECT COUNT(*) FROM " & sName, Nothing, Nothing, "") Is Nothing Then
                    ' A result of -1 from ExecuteNonQuery counts as failure, and sErr then carries
                    ' the reason.
                    If m_dbReports.ExecuteNonQuery("CREATE TABLE " & sTable, sErr) = -1 Then Return False
                End If
            Next
            Dim dt = m_dbReports.GetDataTableBySQL("SELECT COUNT(*) FROM xpr_reports", Nothing, Nothing, sErr)
            If dt Is Nothing Then Return False
            ' Computed before the scripts run, so seeding depends on the state before this call.
            Dim bEmpty As Boolean = CInt(dt.Rows(0)(0)) = 0
            For Each sFile In {sDefaultReportsFile, sDefaultReportFilesFile}
                ' The files are run only when an update is asked for or xpr_reports had no rows. A
                ' missing or empty path is skipped rather than treated as an error.
                If (bUpdateDefaultReports OrElse bEmpty) AndAlso Not String.IsNullOrEmpty(sFile) AndAlso File.Exists(sFile) Then
                    ' Statements end where ";" meets a line break, so a ";" inside a line stays in
                    ' its statement; e.g. "A;\nB;\r\nC" gives "A", "B" and "C".
                    For Each sStmt In File.ReadAllText(sFile).Split({";" & vbCrLf, ";" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If sStmt.Trim() = "" Then Continue For
                        ' The first failing statement stops the run, and the statements already
                        ' executed stay applied.
                        If m_dbReports.ExecuteNonQuery(sStmt, sErr) = -1 Then Return False
                    Next
                End If
            Next
            Return True
        End Function

        Public Sub ShutdownXPressReports() Implements IXPressReports.ShutdownXPressReports
            ' Remote clients lose the service as well, and later report calls answer as
            ' uninitialized.
            StopServiceHost()
            m_dbData = Nothing
            m_dbReports = Nothing
        End Sub

        ''' <summary>
        ''' sWhere must be empty or start with a space, since it is appended directly after the
        ''' table name.
        ''' </summary>
        Private Function ReadReports(sWhere As String, lstParams As List(Of DbParameter), ByRef sErr As String) As List(Of ReportInformation)
            If m_dbReports Is Nothing Then sErr = "XPressReports is not initialized" : Return Nothing
            ' Only sql_query is read here; GenerateReport reads all three query columns itself.
            Dim dt = m_dbReports.GetDataTableBySQL("SELECT id, name, parent_section_id, sql_query FROM xpr_reports" & sWhere & " ORDER BY name", lstParams, Nothing, Nothing, sErr)
            If dt Is Nothing Then Return Nothing
            Dim lst As New List(Of ReportInformation)
            For Each dr As DataRow In dt.Rows
                Dim ri As New ReportInformation With {.id = CInt(dr("id")), .name = NullToString(dr("name"), ""),
                    .parent_section_id = NullToInteger(dr("parent_section_id"), -1), .query_string = NullToString(dr("sql_query"), "")}
                ' One extra query per report fetches its filters. If that query fails, the report
                ' is still listed without filters and sErr holds the error.
                Dim dtF = m_dbReports.GetDataTableBySQL("SELECT f.name, f.default_value FROM xpr_report_filters rf JOIN xpr_filters f ON f.id = rf.filter_id WHERE rf.report_id = " & ri.id, Nothing, Nothing, sErr)
                If dtF IsNot Nothing Then
                    For Each drF As DataRow In dtF.Rows
                        ri.lstFilters.Add(New XPRReportFilterValue With {.name = NullToString(drF("name"), ""), .sValue = NullToString(drF("default_value"), "")})
                    Next
                End If
                lst.Add(ri)
            Next
            Return lst
        End Function

        Public Function LoadReportByName(sName As String, Optional sCulture As String = "") As ReportInformation Implements IXPressReports.LoadReportByName
            Dim sErr As String = ""
            If m_dbReports Is Nothing Then Return Nothing
            ' With duplicate names, the first in name order is returned. A failure and no match
            ' both give Nothing, and the reason is dropped.
            Dim lst = ReadReports(" WHERE name = @name", New List(Of DbParameter) From {m_dbReports.NewDbParameter("name", DbType.String, sName)}, sErr)
            If lst Is Nothing OrElse lst.Count = 0 Then Return Nothing
            Return lst(0)
        End Function

        Public Function GetVisibleReports(bIncludeHidden As Boolean, sSectionName As String, ByRef sErr As String) As List(Of ReportInformation) Implements IXPressReports.GetVisibleReports
            Dim lstParams As New List(Of DbParameter)
            ' The "1=1" condition lets the section condition be appended with AND in both cases.
            Dim sWhere As String = If(bIncludeHidden, " WHERE 1=1", " WHERE visible <> 0")
            ' Without an initialized database the section condition is skipped, and ReadReports
            ' then reports the error.
            If Not String.IsNullOrEmpty(sSectionName) AndAlso m_dbReports IsNot Nothing Then
                sWhere &= " AND parent_section_id IN (SELECT id FROM xpr_report_sections WHERE name = @section)"
                lstParams.Add(m_dbReports.NewDbParameter("section", DbType.String, sSectionName))
            End If
            Return ReadReports(sWhere, lstParams, sErr)
        End Function

        Public Function GetVisibleSections(bIncludeEmpty As Boolean, ByRef sErr As String) As List(Of XPRReportSection) Implements IXPressReports.GetVisibleSections
            If m_dbReports Is Nothing Then sErr = "XPressReports is not initialized" : Return Nothing
            ' Hidden sections are never listed. Unless bIncludeEmpty is set, a section also needs
            ' at least one visible report.
            Dim sSQL = "SELECT id, name FROM xpr_report_sections WHERE visible <> 0" &
                If(bIncludeEmpty, "", " AND id IN (SELECT parent_section_id FROM xpr_reports WHERE visible <> 0)") & " ORDER BY name"
            Dim dt = m_dbReports.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
            If dt Is Nothing Then Return Nothing
            Return dt.Rows.Cast(Of DataRow)().Select(Function(dr) New XPRReportSection With {.id = CInt(dr("id")), .name = NullToString(dr("name"), "")}).ToList()
        End Function

        ''' <summary>A file-name-safe name: the title and the local time, e.g. "Finished Muster 2024-05-01 13-45-10".</summary>
        Public Function BuildDefaultReportName(sTitle As String) As String Implements IXPressReports.BuildDefaultReportName
            Return sTitle & " " & Now.ToString("yyyy-MM-dd HH-mm-ss")
        End Function

        ''' <summary>
        ''' Runs the report's queries with its filter values as @name parameters and lays the rows out as a PDF in bData;
        ''' writes it to sOutputFile when one is given and opens it when bOpenOutput.
        ''' </summary>
        Public Function GenerateReport(report As ReportInformation, values As XPRReportValues, mode As GenerationModes, ByRef bData As Byte(), sOutputFile As String, bOpenOutput As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.GenerateReport
            If m_dbData Is Nothing Then sErr = "XPressReports is not initialized" : Return False
            ' The queries are reread from xpr_reports by id so all three can be used;
            ' report.query_string is the fallback only when that row can't be read or is gone.
            Dim dtQ = m_dbReports.GetDataTableBySQL("SELECT sql_query, sql_query_2, sql_query_3 FROM xpr_reports WHERE id = " & report.id, Nothing, Nothing, sErr)
            Dim lstQueries As New List(Of String)
            If dtQ IsNot Nothing AndAlso dtQ.Rows.Count > 0 Then
                For i As Integer = 0 To 2
                    ' Blank query columns are skipped; e.g. setting only sql_query and sql_query_3
                    ' gives two queries, run in that order.
                    If Not String.IsNullOrWhiteSpace(NullToString(dtQ.Rows(0)(i), "")) Then lstQueries.Add(dtQ.Rows(0)(i).ToString())
                Next
            ElseIf Not String.IsNullOrWhiteSpace(report.query_string) Then
                lstQueries.Add(report.query_string)
            End If
            If lstQueries.Count = 0 Then sErr = "Report '" & report.name & "' has no query" : Return False
            ' The header is the report name, the generation time and a blank line, placed before
            ' the tables.
            Dim lstLines As New List(Of String) From {report.name, "Generated " & Now.ToString("g"), ""}
            For Each sQuery In lstQueries
                Dim lstParams As New List(Of DbParameter)
                If values IsNot Nothing Then
                    ' Only filters whose "@name" appears in this query's text become parameters,
                    ' all typed as strings; e.g. filters from and to with a query that uses only
                    ' @from pass just from.
                    For Each f In values.lstFilterDatas.Where(Function(x) sQuery.Contains("@" & x.name))
                        lstParams.Add(m_dbData.NewDbParameter(f.name, DbType.String, f.sValue))
                    Next
                End If
                Dim dt = m_dbData.GetDataTableBySQL(sQuery, lstParams, Nothing, Nothing, sErr)
                ' A failing query ends the run with no PDF, and sErr holds the database error.
                If dt Is Nothing Then Return False
                lstLines.AddRange(modPdfText.TableToLines(dt))
                lstLines.Add("")
            Next
            bData = modPdfText.LinesToPdf(lstLines)
            If Not String.IsNullOrEmpty(sOutputFile) Then
                ' The file is written on the machine running this engine; remote clients pass no
                ' path and write the file themselves.
                File.WriteAllBytes(sOutputFile, bData)
                If bOpenOutput Then Process.Start(sOutputFile)
            End If
            Return True
        End Function

        Public Sub UpdateEmailSettings(sServer As String, sAccount As String, sPassword As String, sPort As String, sFrom As String, sTestRecipient As String,
                                       iAuthMethod As Integer, iAuthOption As Integer, iSslStartupMode As Integer, iSecurityProtocol As Integer) Implements IXPressReports.UpdateEmailSettings
            Dim iPort As Integer = 25
            Integer.TryParse(sPort, iPort)
            ' SSL is on for any nonzero iSslStartupMode. The new client replaces the earlier one
            ' for every caller, since this instance is shared.
            m_oSmtp = New SmtpClient(sServer, iPort) With {.EnableSsl = iSslStartupMode <> 0}
            ' Without an account, no credentials are set.
            If Not String.IsNullOrEmpty(sAccount) Then m_oSmtp.Credentials = New Net.NetworkCredential(sAccount, sPassword)
            ' The sender falls back to the account name when sFrom is empty.
            m_sSmtpFrom = If(String.IsNullOrEmpty(sFrom), sAccount, sFrom)
        End Sub

        ''' <summary>Mails sAttachmentFile to the comma or semicolon separated recipients with the settings of UpdateEmailSettings.</summary>
        Public Function SendEmailReport(sRecipients As String, sSubject As String, sBody As String, sAttachmentFile As String, bBodyIsHtml As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.SendEmailReport
            If m_oSmtp Is Nothing Then sErr = "No e-mail settings" : Return False
            Try
                Using msg As New MailMessage() With {.From = New MailAddress(m_sSmtpFrom), .Subject = sSubject, .Body = sBody, .IsBodyHtml = bBodyIsHtml}
                    ' Both "," and ";" split the list and empty entries are dropped, e.g. "a,
                    ' b;;c" gives three trimmed recipients.
                    For Each sTo In sRecipients.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                        msg.To.Add(sTo.Trim())
                    Next
                    If Not String.IsNullOrEmpty(sAttachmentFile) Then msg.Attachments.Add(New Attachment(sAttachmentFile))
                    ' Any failure, from a bad sender or recipient to the send itself, lands in the
                    ' Catch with its message in sErr. Leaving the Using disposes the message and
                    ' so releases the attachment file.
                    m_oSmtp.Send(msg)
                End Using
                Return True
            Catch ex As Exception
                sErr = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace
