' Exercises the program's utility code on throwaway resources. The two database tests each open a
' new SQLite file from NewSQLiteDatabase. The mail test sends to ServeSmtp, a small SMTP responder
' that runs on a task over a loopback listener. The log test depends on shared state:
' SetGlobalConnString sets the connection that GlobalDb, the module-level GetDataTableBySQL and
' the database logger then use. The Wiegand test likewise fills the shared g_aWF list before
' building badges from it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Utilities
Imports Xunit

Public Class UtilitiesTests

    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits with no dashes, so each call names a different file
    ''' in the temp folder and no two tests share a database.
    ''' </summary>
    Private Shared Function NewSQLiteDatabase() As String
        Return "Data Source=" & Path.Combine(Path.GetTempPath(), "util" & Guid.NewGuid().ToString("N") & ".db3")
    End Function

    <Fact>
    Public Sub SQLiteDatabaseIsCreatedWrittenReadAndItsTableRebuiltThroughCDb()
        Dim db As New cDb(NewSQLiteDatabase(), cDb.GetDbConnNameType(DB_TYPES.SQLITE))
        Dim sErr As String = ""
        Assert.True(db.CreateTableIfNecessary("badges", "(id INTEGER PRIMARY KEY, badge_no VARCHAR(255), active BOOLEAN DEFAULT 1 NOT NULL, created_at TICKS, deleted_at TICKS)", 1, sErr), sErr)
        Dim iNewID As Integer = -1
        ' Names and values are paired by position: badge_no gets "1001" and created_at the current
        ' UTC time. The new row's id comes back through iNewID, which the next line compares with
        ' the id looked up by badge number.
        Assert.True(db.InsertRecord(New List(Of String) From {"badge_no", "created_at"}, New List(Of Object) From {"1001", DateTime.UtcNow}, "badges", db.ConnectionString, 0, Nothing, Nothing, sErr, True, iNewID), sErr)
        Assert.Equal(iNewID, db.GetIDFromField("1001", "badges", "badge_no"))
        ' UpdateRecord returns the number of rows changed, and the WHERE on the primary key
        ' matches only the one inserted row, so 1 is expected.
        Assert.Equal(1, db.UpdateRecord(New List(Of String) From {"badge_no"}, New List(Of Object) From {"1002"}, "badges", db.ConnectionString, "WHERE id = " & iNewID))
        ' A newer version of the layout rebuilds the table and keeps its rows.
        Assert.True(db.CreateTableIfNecessary("badges", "(id INTEGER PRIMARY KEY, badge_no VARCHAR(255), active BOOLEAN DEFAULT 1 NOT NULL, pin VARCHAR(40), created_at TICKS, deleted_at TICKS)", 2, sErr), sErr)
        Dim dr As DataRow = db.GetDataTableBySQL("SELECT * FROM badges").Rows(0)
        Assert.Equal("1002", dr("badge_no"))
        ' active was never set on insert, so True here is the DEFAULT 1 carried through the
        ' rebuild.
        Assert.Equal(True, dr("active"))
        ' pin exists only in the version 2 layout, so finding it shows the table really was
        ' rebuilt.
        Assert.Contains("pin", db.GetTableFieldsList("badges", Nothing))
    End Sub

    <Fact>
    Public Sub LogEntryIsWrittenToTheDatabaseLogAndReadBack()
        ' Every later call in this test goes through this global connection: GlobalDb,
        ' AddToDatabaseLog and the unqualified GetDataTableBySQL imported from modDatabase.
        SetGlobalConnString(NewSQLiteDatabase(), DB_TYPES.SQLITE)
        Dim sErr As String = ""
        Assert.True(GlobalDb().CreateTableIfNecessary("server_logs", "(id INTEGER PRIMARY KEY, source INTEGER,type INTEGER,created_at TICKS,updated_at TICKS,deleted_at TICKS,acknowledged BOOLEAN DEFAULT 1 NOT NULL,data TEXT)", 3, sErr), sErr)
        Logging.DatabaseLogger.AddToDatabaseLog("Reader 3 offline", Logging.LOG_TYPE.WARNING, Logging.LOG_SOURCE.RFID)
        Dim dr As DataRow = GetDataTableBySQL("SELECT source, type, data FROM server_logs").Rows(0)
        ' Both sides are compared as Long, so the check holds whatever integer type SQLite hands
        ' back.
        Assert.Equal({CLng(Logging.LOG_SOURCE.RFID), CLng(Logging.LOG_TYPE.WARNING)}, {CLng(dr("source")), CLng(dr("type"))})
        Assert.Equal("Reader 3 offline", dr("data"))
    End Sub

    <Fact>
    Public Sub EncryptionRoundTrips()
        Dim aes As New Encryption.cAES256
        Dim sCipher As String = aes.Encrypt("mifare key A0A1A2A3A4A5", "reader guid")
        Assert.NotEqual("mifare key A0A1A2A3A4A5", sCipher)
        Assert.Equal("mifare key A0A1A2A3A4A5", aes.Decrypt(sCipher, "reader guid"))
        Dim xtea As New Encryption.XTeaCrypto.XTea
        Assert.Equal("497DF3D072612CB5", xtea.encrypt("ABCDEFGH", "000102030405060708090A0B0C0D0E0F", 8, True))
        ' Round trip of a 7-character text, shorter than one 8-byte block: decrypt must give back
        ' exactly those seven characters.
        Assert.Equal("freedom", xtea.decrypt(xtea.encrypt("freedom", "0F1E2D3C4B5A69788796A5B4C3D2E1F0", 8, True), "0F1E2D3C4B5A69788796A5B4C3D2E1F0", True))
    End Sub

    ' A mail server on the listener for the mail tests: it refuses the first iRefused connections with 554, then
    ' takes one message on the next and keeps every line it is sent in lstLines.
    Friend Shared Function ServeSmtp(listener As TcpListener, lstLines As List(Of String), Optional iRefused As Integer = 0) As Threading.Tasks.Task
        Return Threading.Tasks.Task.Run(
            Sub()
                ' Runs iRefused + 1 times: connections 0 to iRefused - 1 only get 554 and are
                ' closed, and the last one is served. With the default of 0 there is one pass,
                ' which serves the first connection.
                For i = 0 To iRefused
                    ' AutoFlush sends each reply at once, before the client sends its next
                    ' command; CRLF is the SMTP line ending.
                    Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream(), rdr As New StreamReader(stream), wr As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        If i < iRefused Then
                            wr.WriteLine("554 not now")
                            Continue For
                        End If
                        wr.WriteLine("220 test")
                        Dim bData As Boolean = False
                        Do
                            Dim sLine As String = rdr.ReadLine()
                            If sLine Is Nothing Then Exit Do
                            lstLines.Add(sLine)
                            ' Inside DATA every line, headers included, is kept with no reply
                            ' until a lone "." arrives; that is how "Subject: Alerts" reaches
                            ' lstLines.
                            If bData Then
                                If sLine = "." Then bData = False : wr.WriteLine("250 queued")
                            ElseIf sLine.StartsWith("DATA") Then
                                bData = True : wr.WriteLine("354 go on")
                            ElseIf sLine.StartsWith("QUIT") Then
                                wr.WriteLine("221 bye") : Exit Do
                            Else
                                wr.WriteLine("250 ok")
                            End If
                        Loop
                    End Using
                Next
            End Sub)
    End Function

    <Fact>
    Public Sub EmailIsSentToTheConfiguredSmtpServer()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint below.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim lstLines As New List(Of String)
        Dim server As Threading.Tasks.Task = ServeSmtp(listener, lstLines)
        Dim smtp As MailBee.SmtpMail.SmtpServer = Nothing
        Email.SmtpDefaultInfo.SmtpBuildDefaultServer(smtp, "127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, "", "", MailBee.AuthenticationMethods.None, MailBee.AuthenticationOptions.None, MailBee.Security.SslStartupMode.Manual, MailBee.Security.SecurityProtocol.Auto, "", 10000)
        Dim mail As New Email.cSendMailThreaded(smtp, "xpe@example.com", "guard@example.com;admin@example.com", "Alerts", "Panic at door 4", -1, Nothing, False, "")
        mail.SendMail(True)
        ' Waits up to 10 seconds for the session to end with QUIT or a closed connection before
        ' the listener stops and lstLines is read.
        server.Wait(10000)
        listener.Stop()
        Assert.True(mail.Succeeded, mail.ErrorString)
        Assert.Contains("RCPT TO:<admin@example.com>", lstLines)
        Assert.Contains("Subject: Alerts", lstLines)
    End Sub

    <Fact>
    Public Sub ScheduleTimerRunsItsJobAtTheScheduledTimes()
        Dim lst As List(Of Schedule.ScheduledTime) = ScheduleTimer.modSchedule.BuildIntervalFromString("BySecond;1")
        Assert.Equal("Every 1 seconds", ScheduleTimer.modSchedule.BuildReadableIntervalString("BySecond;1"))
        Dim iRuns As Integer = 0
        Using tmr As New Schedule.ScheduleTimer
            tmr.AddJob(lst(0), New Action(Sub() Threading.Interlocked.Increment(iRuns)))
            tmr.Start()
            ' About 3.5 seconds at one run per second gives roughly three runs; the range 2 to 4
            ' leaves room for timing.
            Threading.Thread.Sleep(3500)
        End Using
        Assert.InRange(iRuns, 2, 4)
        ' Worked example: a Daily time at 05:00, asked for its next run at 06:00 on some day, is
        ' already past that day's 05:00, so the answer is 05:00 on the following day.
        Assert.Equal(New DateTime(2024, 1, 2, 5, 0, 0), New Schedule.ScheduledTime(Schedule.EventTimeBase.Daily, TimeSpan.FromHours(5)).NextRunTime(New DateTime(2024, 1, 1, 6, 0, 0), False))
    End Sub

    <Fact>
    Public Sub WiegandReadIsDecodedByItsFormat()
        modWiegandFormats.ReadWiegandFormats("[H10301]" & vbCrLf & "Bits=26" & vbCrLf & "Field=Facility Code,1,8" & vbCrLf & "Field=Employee No,9,16" & vbCrLf & "Parity=E,0,1,12" & vbCrLf & "Parity=O,25,13,12")
        Dim wb As New cWiegandBadgeInput(cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, 26, 1, modWiegandFormats.g_aWF)
        ' Builds the bit string for 12345 and 42 from the first format; the checks below show
        ' 12345 as the badge's text and 42 in Facility Code.
        Dim sBin As String = wb.CreateBinaryFromFormat(12345, 42, modWiegandFormats.g_aWF(0))
        Dim read As New cWiegandBadgeInput(cWiegandBadgeInput.DATA_SOURCE.DATA_SOURCE_HID_RFID_READER, "0x1A" & modBaseConversions.Conversions.BinToHex(sBin), 26, 1, modWiegandFormats.g_aWF)
        Assert.Equal("12345", read.ToString())
        Assert.Equal("42", read.GetParsedFieldValue("Facility Code"))
    End Sub

End Class
