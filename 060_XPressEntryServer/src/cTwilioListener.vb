' Polls the SMS service on a timer, stores messages not seen before in the local
' twilio_messages_recieved table, and passes only those new messages to a handler supplied by the
' caller. The constructor stores the schedule and the handler, then starts the timer. Each
' scheduled job calls ProcessTwilioResponse, which downloads through DownloadTwilioMessages,
' normalizes numbers with TryFormatPhoneForDbInsert and inserts everything in one transaction. A
' flag guarded by a lock keeps runs from overlapping. m_Lastdt keeps the last polled UTC date, so
' a change of date also triggers a catch-up download.
Imports Twilio
Imports Ralvaria.Utilities
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.DatabaseSync
Imports System.Data.SqlClient

Imports System.String
Imports Ralvaria.Models
Imports XPressEntry
Imports System.Data.Common
Imports Schedule
Imports Ralvaria.DatabaseSync.modDatabase
Imports DataManagerBase

Public Class cTwilioListener

    Public Event MessagesReceived(sms As List(Of SMSMessage))

    Public Delegate Sub MessageHandlerDelegate(lst As List(Of SMSMessage))
    Public Delegate Sub ProcessTwilioResponseDelegate()
    Dim m_smsHandler As MessageHandlerDelegate = Nothing
    ''' <summary>
    ''' Schedule string given to BuildIntervalFromString; each ScheduledTime it returns becomes one
    ''' timer job.
    ''' </summary>
    Private m_sTimerSchedule As String = "BySecond;15"
    Private tmr As Schedule.ScheduleTimer = Nothing
    Private Sub StartTimer()
        tmr = New Schedule.ScheduleTimer
        ' If this returns Nothing, the timer is created but never started, so nothing polls until
        ' the schedule changes or DownloadNow is called.
        Dim sMyInterval As List(Of Schedule.ScheduledTime) = BuildIntervalFromString(m_sTimerSchedule)
        If sMyInterval IsNot Nothing Then
            For Each sched In sMyInterval : tmr.AddJob(sched, New cTwilioListener.ProcessTwilioResponseDelegate(AddressOf ProcessTwilioResponse)) : Next
            tmr.Start()
        End If
    End Sub

    Public Property TimerSchedule As String
        Get
            Return m_sTimerSchedule
        End Get
        Set(value As String)
            m_sTimerSchedule = value
            ' The old timer is stopped and its jobs cleared before StartTimer replaces it, so the
            ' old jobs cannot keep firing next to the new ones.
            If tmr IsNot Nothing Then
                tmr.Stop()
                tmr.ClearJobs()
            End If
            StartTimer()
        End Set
    End Property

    Public Sub New(sSchedule As String, handler As MessageHandlerDelegate)
        m_sTimerSchedule = sSchedule
        m_smsHandler = handler
        StartTimer()
    End Sub

    ''' <summary>
    ''' MinValue means no poll has run yet, so the first backwards check downloads from the earliest
    ''' date.
    ''' </summary>
    Private m_Lastdt As DateTime = DateTime.MinValue
    Private m_CurrentlyDownloading As Boolean = False
    Private ReadOnly m_DownloadLock As New Object
    Private Sub ProcessTwilioResponse()

        ' Only the caller that changes the flag from False to True does the work; a tick that
        ' arrives during a run returns at once instead of waiting.
        Dim bStart As Boolean = False
        SyncLock m_DownloadLock
            If Not m_CurrentlyDownloading Then
                m_CurrentlyDownloading = True
                bStart = True
            End If
        End SyncLock
        If bStart Then

            Dim sErr As String = ""
            Dim lst As List(Of SMSMessage) = Nothing

            'Backwards check
            Dim dt As DateTime = DateTime.UtcNow.Date
            ' True when the day, month or year part of today is greater than that of the last
            ' poll, for example on the first run against MinValue or on the first tick after
            ' midnight UTC; the download then starts from the previous poll date.
            If dt.Day > m_Lastdt.Day Or dt.Month > m_Lastdt.Month Or dt.Year > m_Lastdt.Year Then
                lst = DownloadTwilioMessages(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, sErr, m_Lastdt)
            End If

            'Current messages
            If lst Is Nothing Then lst = New List(Of SMSMessage)
            ' The current-day download always runs and is appended, so the two lists can overlap;
            ' the Sid lookup below stops a repeated message from being inserted twice.
            lst.AddRange(DownloadTwilioMessages(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, sErr, dt))
            m_Lastdt = dt

            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Dim lstToReturn As List(Of SMSMessage) = New List(Of SMSMessage)
            Try
                conn = NewDBConnection(g_sConn, DB_TYPES.UNSPECIFIED)
                conn.Open()
                trans = conn.BeginTransaction()
                Dim iCount As Integer = 0

                'We don't want to stock our local db with our usage so exclude it
                Dim sToCheck As String = g_Settings.TwilioPhoneNumber
                ' Both numbers go through the same formatter, so the service number matches a
                ' sender written in another layout.
                TryFormatPhoneForDbInsert(sToCheck, sErr)

                For Each sms As SMSMessage In lst
                    'We don't want to stock our local db with our usage so exclude it
                    Dim sFromCheck As String = sms.From
                    TryFormatPhoneForDbInsert(sFromCheck, sErr)
                    If sToCheck = sFromCheck Then Continue For

                    Dim dbParams As New List(Of DbParameter)
                    dbParams.Add(NewDbParameter("Sid", DbType.String, sms.Sid, -1))
                    ' Runs on the same connection and transaction, so a Sid inserted earlier in
                    ' this loop is counted as existing.
                    Dim iHasTransaction As Integer = ExecuteScalarQuery("SELECT COUNT(id) FROM twilio_messages_recieved WHERE Sid = @Sid", dbParams, g_sConn, conn, trans, sErr)
                    If iHasTransaction <= 0 Then
                        Dim sColumns As New List(Of String)
                        Dim vValues As New List(Of Object)
                        sColumns.Add("Sid") : vValues.Add(sms.Sid)
                        sColumns.Add("AccountSid") : vValues.Add(sms.AccountSid)
                        sColumns.Add("Body") : vValues.Add(sms.Body)
                        sColumns.Add("DateCreated") : vValues.Add(sms.DateCreated.ToUniversalTime())
                        sColumns.Add("DateSent") : vValues.Add(sms.DateSent.ToUniversalTime())
                        sColumns.Add("DateUpdated") : vValues.Add(sms.DateUpdated.ToUniversalTime())
                        sColumns.Add("Direction") : vValues.Add(sms.Direction)
                        sColumns.Add("FromPhone") : vValues.Add(sFromCheck)
                        sColumns.Add("Price") : vValues.Add(sms.Price)
                        sColumns.Add("Status") : vValues.Add(sms.Status)
                        Dim sTo As String = sms.To
                        TryFormatPhoneForDbInsert(sTo, sErr)
                        sColumns.Add("ToPhone") : vValues.Add(sTo)
                        sColumns.Add("created_at") : vValues.Add(UtcNowForDBInsert())
                        sColumns.Add("updated_at") : vValues.Add(UtcNowForDBInsert())
                        Dim iRecords As Integer = -1
                        If InsertRecord(sColumns, vValues, "twilio_messages_recieved", g_sConn, iRecords, conn, trans, sErr, False, -1) Then
                            iCount += iRecords
                            lstToReturn.Add(sms)
                        End If
                    End If
                Next
                ' Commits only when at least one row was inserted; otherwise the transaction is
                ' disposed without a commit.
                If iCount > 0 Then trans.Commit()
            Catch ex As Exception
                sErr = ex.Message
                If trans IsNot Nothing Then trans.Rollback()
            Finally
                If Not trans Is Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If
                If conn IsNot Nothing Then
                    ' ConnectionState.Closed is zero, so any other state converts to True and the
                    ' connection is closed.
                    If conn.State Then conn.Close()
                    conn = Nothing
                End If
            End Try
            ' The handler gets only the messages inserted in this run, and it is called after the
            ' connection is released.
            If lstToReturn.Count > 0 AndAlso m_smsHandler IsNot Nothing Then m_smsHandler.Invoke(lstToReturn)
            m_CurrentlyDownloading = False
        End If
    End Sub

    Public Sub DownloadNow()
        ProcessTwilioResponse()
    End Sub

End Class
