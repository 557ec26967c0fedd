' Batches alert messages per user into emails, holding one queue entry per positive user ID in a
' shared concurrent dictionary. Each entry collects alerts and runs two timers: a one-shot timer
' sends the first email 500 ms after the entry is made, and a repeating timer sends whatever has
' built up. A successful or empty periodic send raises RemoveEmail, and the shared handler then
' removes the entry and disposes its timers. Each new alert restarts the repeating timer. An alert
' that arrives more than the hold time after the last send is emailed at once. Three lock objects
' separately guard the alert list, the last-send time and the timers.
Imports System.Threading
Imports Ralvaria.Utilities

Public Class cEmailAlertQueue

#Region "Private Class"
    Private Class EmailData
        Private olad As New Object
        Private lad As List(Of Ralvaria.Models.AlertData) = Nothing

        Public iUser As Integer = -1
        Public sEmail As String = ""


        ''' <summary>
        ''' Both limits are copied from the shared settings when the entry is built, so later
        ''' changes to those settings only affect entries created afterwards.
        ''' </summary>
        Private iMaxSecondsToHoldAlerts As Integer = 300
        Private iSendEmailIfNotSeenInSeconds As Integer = 20

        Private odtLastEmailSent As New Object
        ''' <summary>
        ''' This starts at DateTime.MinValue, so any alert added before the first send goes out at
        ''' once; a second alert arriving within the first 500 ms is an example.
        ''' </summary>
        Private dtLastEmailSent As DateTime

        Public Event RemoveEmail(ByVal iID As Integer)

        Private tFirstSend As System.Threading.Timer = Nothing
        Private t As System.Threading.Timer = Nothing
        Private oTimers As New Object
        ''' <summary>
        ''' Set under oTimers so that AddAlertData cannot recreate the repeating timer once disposal
        ''' has begun.
        ''' </summary>
        Private bTimersDisposed As Boolean = False
        Public Sub New(ByVal data As Ralvaria.Models.AlertData, ByVal i As Integer, ByVal s As String, ByVal iMax As Integer, ByVal iSend As Integer)
            SyncLock olad
                lad = New List(Of Ralvaria.Models.AlertData)
                lad.Add(data)
            End SyncLock

            iMaxSecondsToHoldAlerts = iMax
            iSendEmailIfNotSeenInSeconds = iSend

            iUser = i
            sEmail = s

            tFirstSend = New System.Threading.Timer(AddressOf SendFirstEmail, Nothing, 500, Timeout.Infinite)
            t = New System.Threading.Timer(AddressOf SendAllAlertsInEmail, Nothing, iSendEmailIfNotSeenInSeconds * 1000, iSendEmailIfNotSeenInSeconds * 1000)


        End Sub
        Public Sub AddAlertData(ByVal data As Ralvaria.Models.AlertData)
            SyncLock olad
                lad.Add(data)
            End SyncLock

            Dim bShouldSendEmailThroughAddProcess As Boolean = False

            SyncLock odtLastEmailSent
                ' Example: with a hold time of 300 s and a last send at 10:00:00, an alert at
                ' 10:05:01 is sent now, while one at 10:04:00 waits for the timer.
                If DateTime.Now > dtLastEmailSent.AddSeconds(iMaxSecondsToHoldAlerts) Then
                    bShouldSendEmailThroughAddProcess = True
                End If
            End SyncLock


            If bShouldSendEmailThroughAddProcess Then
                'Sends all alert data to email
                SendPendingAlerts()
            End If


            ' The repeating timer is replaced rather than left running, so its countdown restarts
            ' from each new alert. The entry therefore waits for a quiet gap of the configured
            ' seconds before it reports itself as sent.
            SyncLock oTimers
                If t IsNot Nothing Then
                    t.Dispose()
                    t = Nothing

                End If

                If Not bTimersDisposed Then
                    t = New System.Threading.Timer(AddressOf SendAllAlertsInEmail, Nothing, iSendEmailIfNotSeenInSeconds * 1000, iSendEmailIfNotSeenInSeconds * 1000)
                End If
            End SyncLock
        End Sub

        Public Function HasAlertList() As Boolean
            Dim bRet As Boolean = False

            SyncLock olad
                If lad IsNot Nothing Then
                    bRet = True
                End If
            End SyncLock
            Return bRet
        End Function

        Public Sub disposeInternalTimers()

            ' Stopping each timer before disposing it stops further callbacks from being
            ' scheduled. Each timer has its own Try, so a failure on the first still lets the
            ' second be released.
            SyncLock oTimers
            bTimersDisposed = True
            Try
                If t IsNot Nothing Then
                    'BULLETPROOF!
                    t.Change(Timeout.Infinite, Timeout.Infinite)
                    t.Dispose()
                    t = Nothing
                End If
            Catch ex As Exception

            End Try

            Try
                If tFirstSend IsNot Nothing Then
                    'BULLETPROOF!
                    tFirstSend.Change(Timeout.Infinite, Timeout.Infinite)
                    tFirstSend.Dispose()
                    tFirstSend = Nothing
                End If
            Catch ex As Exception

            End Try
            End SyncLock

        End Sub

        Private Sub SendFirstEmail(ByVal o As Object)

            SendPendingAlerts()
        End Sub

        Private Sub SendAllAlertsInEmail(ByVal o As Object)

            ' A failed send returns False, so the entry stays queued and the same timer retries on
            ' its next period.
            Dim bCanRemove As Boolean = SendPendingAlerts()

            If bCanRemove Then
                RaiseEvent RemoveEmail(iUser)
            End If
        End Sub

        ''' <summary>
        ''' Sends the pending alerts in one email. When the send fails they are put back ahead of
        ''' any that arrived meanwhile, so the next try sends them. Nothing pending counts as sent.
        ''' </summary>
        Private Function SendPendingAlerts() As Boolean
            Dim lSent As List(Of Ralvaria.Models.AlertData)
            Dim sToSend As String
            SyncLock olad
                ' The copy is taken under the same lock that ConcatAllAlertData clears, so an
                ' alert added after this point is not lost and is not sent twice.
                lSent = New List(Of Ralvaria.Models.AlertData)(lad)
                sToSend = ConcatAllAlertData()
            End SyncLock
            If sToSend = "" Then Return True
            If SendEmail(sToSend) Then Return True
            SyncLock olad
                ' Example: with A and B pending, the send fails while C arrives; the list becomes
                ' A, B, C.
                lad.InsertRange(0, lSent)
            End SyncLock
            Return False
        End Function

        Private Function SendEmail(ByVal sData As String) As Boolean
            Dim sError As String = ""

            Dim bOK As Boolean = False
            Try

                Dim MailServer As MailBee.SmtpMail.SmtpServer = Nothing

                Ralvaria.Email.SmtpDefaultInfo.SmtpBuildDefaultServer(MailServer, g_Settings.SmtpServer, g_Settings.SmtpPort, g_Settings.SmtpAccountName, g_Settings.SmtpPassword, g_Settings.SmtpAuthenticationMethod, g_Settings.SmtpAuthenticationOption, g_Settings.SmtpSslStartupMode, g_Settings.SmtpSecurityProtocol, "", 10000)

                ' The body goes out as HTML, so line breaks become <br/> tags. The subject carries
                ' the local date and time of sending.
                Dim sender As New Ralvaria.Email.cSendMailThreaded(MailServer, g_Settings.SmtpFrom, sEmail, "Alerts: " & Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString, sData.Replace(vbNewLine, "<br/>"), -1, Nothing, False, "")
                sender.SendMail(True)
                bOK = sender.Succeeded

                If Not bOK Then
                    sError = sender.ErrorString
                End If

                ' The send time is recorded whenever SendMail returns, whether it succeeded or
                ' not. Only an exception leaves it unchanged.
                SyncLock odtLastEmailSent
                    dtLastEmailSent = DateTime.Now
                End SyncLock
            Catch ex As Exception
                sError = "Failed To Send Email Alert. " & vbNewLine & "Message: " & sData & vbNewLine & "Error: " & GetExceptionText(ex, 25)
            End Try

            If Not bOK Then
                AddToAppSpecificDatabaseLog(sError, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.UNKNOWN)
            End If
            Return bOK
        End Function

        Private Function ConcatAllAlertData() As String
            Dim sData As String = ""

            SyncLock olad
                For i As Integer = 0 To lad.Count - 1
                    Dim data As Ralvaria.Models.AlertData = lad(i)
                    ' Each alert becomes three lines (name with its local timestamp, source,
                    ' description) followed by a blank line.
                    sData &= data.name & " " & data.timestamp.ToLocalTime & vbNewLine
                    sData &= "SOURCE- " & data.alert_source & vbNewLine
                    sData &= data.description & vbNewLine & vbNewLine
                Next
                ' Clearing here makes the list hold only alerts not yet handed to a send.
                ' SendPendingAlerts relies on this.
                lad.Clear()
            End SyncLock

            Return sData
        End Function

    End Class
#End Region

#Region "Private Class"
    Private Shared emailQueue As New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, EmailData)
    Private Shared iMaxSecondsToHoldAlerts As Integer = 300
    Private Shared iSendEmailIfNotSeenSeconds As Integer = 20
#End Region

#Region "Public Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Public Methods"
    Public Shared Sub AddtoEmailQueue(ByVal liUserIDs As List(Of KeyValuePair(Of Integer, String)), ByVal ad As Ralvaria.Models.AlertData)
        For Each kvp As KeyValuePair(Of Integer, String) In liUserIDs
            Dim i As Integer = kvp.Key
            ' IDs below 1 are skipped and never get a queue entry.
            If i >= 1 Then
                If emailQueue.ContainsKey(i) Then

                    'Already exists, check if it has alert data
                    Dim ed As EmailData = Nothing
                    emailQueue.TryGetValue(i, ed)

                    If ed IsNot Nothing AndAlso ed.HasAlertList Then
                        ed.AddAlertData(ad)
                        emailQueue(i) = ed
                    Else
                        If ed IsNot Nothing Then
                            ed.disposeInternalTimers()
                            ed = Nothing
                        End If

                        ed = New EmailData(ad, i, kvp.Value, iMaxSecondsToHoldAlerts, iSendEmailIfNotSeenSeconds)
                        AddHandler ed.RemoveEmail, AddressOf EmailSent
                        emailQueue(i) = ed
                    End If


                Else
                    Dim ed As New EmailData(ad, i, kvp.Value, iMaxSecondsToHoldAlerts, iSendEmailIfNotSeenSeconds)
                    AddHandler ed.RemoveEmail, AddressOf EmailSent
                    emailQueue(i) = ed
                End If
            End If
        Next
    End Sub

    Public Shared Sub UpdateAlertsSettings(ByVal iMax As Integer, ByVal iSend As Integer)
        iMaxSecondsToHoldAlerts = iMax
        iSendEmailIfNotSeenSeconds = iSend
    End Sub

    ''' <summary>
    ''' This runs on an entry's timer thread. TryRemove makes sure only the caller that actually
    ''' removes the entry disposes it.
    ''' </summary>
    Private Shared Sub EmailSent(ByVal iId As Integer)
        If emailQueue.ContainsKey(iId) Then
            Dim ed As EmailData = Nothing
            If emailQueue.TryRemove(iId, ed) AndAlso ed IsNot Nothing Then
                ed.disposeInternalTimers()
                ed = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Although this is an instance method, it empties the shared dictionary and stops the timers
    ''' of every queued entry.
    ''' </summary>
    Public Sub Close()
        'Clear the list
        For Each iKey As Integer In emailQueue.Keys
            Dim ed As EmailData = Nothing
            If emailQueue.TryRemove(iKey, ed) AndAlso ed IsNot Nothing Then
                ed.disposeInternalTimers()
            End If
        Next
        emailQueue.Clear()
    End Sub


#End Region

End Class
