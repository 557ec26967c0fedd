' Client side of the reports service: each IXPressReports operation is forwarded over net.tcp to a
' cXPressReportsServiceHost, whose GetServiceAddress builds the same address the host listens on.
' The constructor prepares one ChannelFactory. Channel lazily opens a channel from it and replaces
' that channel whenever it has faulted or closed, so a dropped connection is retried on the next
' call. GenerateReport does more than forward: the service only returns the bytes, and the file is
' written and opened here. ShutdownXPressReports aborts both the channel and the factory.
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities.Logging

Namespace Global.XPressReports

    ''' <summary>A client of the reports service that a cXPressReportsServiceHost serves on sMachine:iPort.</summary>
    Public Class XPressReports
        Implements IXPressReports

        ''' <summary>
        ''' Made once per instance with the binding, address and credentials fixed by the
        ''' constructor; each new channel comes from it.
        ''' </summary>
        Private ReadOnly m_oFactory As ChannelFactory(Of IXPressReports)
        Private ReadOnly m_wld As WriteLogDelegate
        ''' <summary>
        ''' The current channel; Nothing until the first Channel call and again after
        ''' ShutdownXPressReports.
        ''' </summary>
        Private m_oChannel As IXPressReports = Nothing

        ''' <summary>
        ''' Kept on this client only; it is never sent to the service.
        ''' </summary>
        Public Property g_AllowReportsChanges As Boolean Implements IXPressReports.g_AllowReportsChanges

        ''' <summary>
        ''' With a certificate identity the connection is secured by the service's certificate (checked only when
        ''' bValidateCert) and signs in with sLogin/sPassword; without one it is open. bConnectNow opens it at once.
        ''' </summary>
        Public Sub New(sMachine As String, iPort As Integer, sLogin As String, sPassword As String, sAppName As String, bValidateCert As Boolean,
                       sCertIdentity As String, wld As WriteLogDelegate, bConnectNow As Boolean)
            m_wld = wld
            ' Message size is raised to Integer.MaxValue so large report PDFs returned in bData
            ' are not rejected. The security mode is replaced below when a certificate identity is
            ' given.
            Dim binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}
            Dim address As EndpointAddress
            ' Under Mono the reports service is served open (its net.tcp has no message security).
            If String.IsNullOrEmpty(sCertIdentity) OrElse Type.GetType("Mono.Runtime") IsNot Nothing Then
                address = New EndpointAddress(cXPressReportsServiceHost.GetServiceAddress(sMachine, iPort))
            Else
                binding.Security.Mode = SecurityMode.TransportWithMessageCredential
                binding.Security.Message.ClientCredentialType = MessageCredentialType.UserName
                ' The DNS identity is the name the client expects the service certificate to
                ' carry.
                address = New EndpointAddress(New Uri(cXPressReportsServiceHost.GetServiceAddress(sMachine, iPort)), EndpointIdentity.CreateDnsIdentity(sCertIdentity))
            End If
            m_oFactory = New ChannelFactory(Of IXPressReports)(binding, address)
            m_oFactory.Credentials.UserName.UserName = sLogin
            m_oFactory.Credentials.UserName.Password = sPassword
            ' With validation off, the service certificate is accepted without checking its chain,
            ' for example a self-issued one.
            If Not bValidateCert Then m_oFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = Security.X509CertificateValidationMode.None
            ' Connecting here raises connection errors from the constructor instead of from the
            ' first operation.
            If bConnectNow Then Channel()
        End Sub

        ''' <summary>The open channel, made again when the last one faulted or closed.</summary>
        Private Function Channel() As IXPressReports
            Dim comm = TryCast(m_oChannel, ICommunicationObject)
            ' A faulted WCF channel can't be used again, so it is aborted and replaced; channels
            ' in any other state except Closed are reused.
            If comm Is Nothing OrElse comm.State = CommunicationState.Faulted OrElse comm.State = CommunicationState.Closed Then
                If comm IsNot Nothing Then comm.Abort()
                m_oChannel = m_oFactory.CreateChannel()
                Try
                    ' An Open failure is logged and then rethrown to whoever called the operation.
                    DirectCast(m_oChannel, ICommunicationObject).Open()
                Catch ex As Exception
                    If m_wld IsNot Nothing Then m_wld("Error connecting to XPressReports: " & ex.Message, LOG_TYPE.ERROR, LOG_SOURCE.REPORTING_SERVICE)
                    Throw
                End Try
            End If
            Return m_oChannel
        End Function

        Public Function InitializeXPressReports(sConn As String, sProvider As String, sReportsConn As String, sReportsProvider As String, bConnectOnly As Boolean, bUpdateDefaultReports As Boolean,
                                                sDefaultReportsFile As String, sDefaultReportFilesFile As String, sCulture As String, ByRef sErr As String) As Boolean Implements IXPressReports.InitializeXPressReports
            Return Channel().InitializeXPressReports(sConn, sProvider, sReportsConn, sReportsProvider, bConnectOnly, bUpdateDefaultReports, sDefaultReportsFile, sDefaultReportFilesFile, sCulture, sErr)
        End Function

        ''' <summary>Closes this client's connection; the service goes on.</summary>
        Public Sub ShutdownXPressReports() Implements IXPressReports.ShutdownXPressReports
            Dim comm = TryCast(m_oChannel, ICommunicationObject)
            ' Abort is used rather than Close, so shutdown neither waits for nor fails on an
            ' unfinished call.
            If comm IsNot Nothing Then comm.Abort()
            m_oChannel = Nothing
            m_oFactory.Abort()
        End Sub

        Public Function LoadReportByName(sName As String, Optional sCulture As String = "") As ReportInformation Implements IXPressReports.LoadReportByName
            Return Channel().LoadReportByName(sName, sCulture)
        End Function

        Public Function BuildDefaultReportName(sTitle As String) As String Implements IXPressReports.BuildDefaultReportName
            Return Channel().BuildDefaultReportName(sTitle)
        End Function

        ''' <summary>The service makes the bytes; writing and opening sOutputFile happen here, on this machine.</summary>
        Public Function GenerateReport(report As ReportInformation, values As XPRReportValues, mode As GenerationModes, ByRef bData As Byte(), sOutputFile As String, bOpenOutput As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.GenerateReport
            ' An empty output path and False stop the service from writing or opening a file on
            ' its own machine; bData still comes back filled.
            If Not Channel().GenerateReport(report, values, mode, bData, "", False, sErr) Then Return False
            If Not String.IsNullOrEmpty(sOutputFile) Then
                ' This is only reached after the service call succeeded. A write or open failure
                ' throws to the caller instead of setting sErr.
                IO.File.WriteAllBytes(sOutputFile, bData)
                If bOpenOutput Then Process.Start(sOutputFile)
            End If
            Return True
        End Function

        Public Function SendEmailReport(sRecipients As String, sSubject As String, sBody As String, sAttachmentFile As String, bBodyIsHtml As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.SendEmailReport
            Return Channel().SendEmailReport(sRecipients, sSubject, sBody, sAttachmentFile, bBodyIsHtml, sErr)
        End Function

        Public Sub UpdateEmailSettings(sServer As String, sAccount As String, sPassword As String, sPort As String, sFrom As String, sTestRecipient As String,
                                       iAuthMethod As Integer, iAuthOption As Integer, iSslStartupMode As Integer, iSecurityProtocol As Integer) Implements IXPressReports.UpdateEmailSettings
            Channel().UpdateEmailSettings(sServer, sAccount, sPassword, sPort, sFrom, sTestRecipient, iAuthMethod, iAuthOption, iSslStartupMode, iSecurityProtocol)
        End Sub

        Public Function GetVisibleReports(bIncludeHidden As Boolean, sSectionName As String, ByRef sErr As String) As List(Of ReportInformation) Implements IXPressReports.GetVisibleReports
            Return Channel().GetVisibleReports(bIncludeHidden, sSectionName, sErr)
        End Function

        Public Function GetVisibleSections(bIncludeEmpty As Boolean, ByRef sErr As String) As List(Of XPRReportSection) Implements IXPressReports.GetVisibleSections
            Return Channel().GetVisibleSections(bIncludeEmpty, sErr)
        End Function
    End Class
End Namespace
