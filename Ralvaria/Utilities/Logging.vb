Imports System.IO
Imports System.Data.Common
Imports Ralvaria.DatabaseSync

Namespace Utilities

    ''' <summary>The program's log: levels, sources, entries and where they are written.</summary>
    Public Module Logging

        ' Levels are compared as numbers: a message is kept when its type is at or below the configured level.
        Public Enum LOG_TYPE
            CRITICAL = 0
            [ERROR] = 1
            WARNING = 2
            ACTIONS = 4
            INFORMATION = 8
            DEBUG = 16
            VERBOSE = 32
            DATABASE = 64
        End Enum

        ' Stored in server_logs.source.
        Public Enum LOG_SOURCE
            UNKNOWN = -1
            DESKTOP = 0
            SERVICE = 1
            DATA_MANAGER = 2
            HANDHELD = 3
            RFID = 4
            REPORTING_SERVICE = 5
            API = 6
            SYSTEM = 7
        End Enum

        Public Delegate Sub WriteLogDelegate(sMsg As String, iType As LOG_TYPE, iSource As LOG_SOURCE)

        <Serializable>
        Public Class LogEntry
            Public Property type As LOG_TYPE
            Public Property data As String
            Public Property source As LOG_SOURCE
            Public Property created_at As DateTime = DateTime.UtcNow

            Public Sub New()
            End Sub

            Public Sub New(iType As LOG_TYPE, sData As String, iSource As LOG_SOURCE)
                type = iType
                data = sData
                source = iSource
            End Sub
        End Class

        ''' <summary>Writes log rows to the server_logs table (through LogQueueHandler once the program set it up); failures go to the file log.</summary>
        Public Class DatabaseLogger
            Public Shared Sub AddToDatabaseLog(sMsg As String, Optional iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional iSource As LOG_SOURCE = LOG_SOURCE.UNKNOWN)
                Dim le As New LogEntry(iType, sMsg, iSource)
                If LogQueueHandler.Enqueue(le) Then Return
                Dim sErr As String = ""
                ' Written at once on its own connection; while the database is locked by another writer (e.g. a migration's
            ' transaction) it waits at most LOCKED_WAIT_SECONDS and then goes to the file log instead.
            If String.IsNullOrEmpty(modDatabase.g_sConn) OrElse Not WriteLogEntry(modDatabase.GlobalDb(), le, Nothing, Nothing, sErr, LOCKED_WAIT_SECONDS) Then
                    FileLogger.WriteToFile(iType.ToString & " : " & iSource.ToString & " : " & sMsg & If(sErr = "", "", " (" & sErr & ")"))
                End If
            End Sub

            Private Const LOCKED_WAIT_SECONDS As Integer = 2

            Public Shared Function WriteLogEntry(db As cDb, le As LogEntry, conn As DbConnection, trans As DbTransaction, ByRef sErr As String, Optional iTimeout As Integer = 0) As Boolean
                Dim lstParams As New List(Of DbParameter) From {
                    db.NewDbParameter("source", DbType.Int32, CInt(le.source)),
                    db.NewDbParameter("type", DbType.Int32, CInt(le.type)),
                    db.NewDbParameter("created_at", DbType.DateTime, le.created_at),
                    db.NewDbParameter("updated_at", DbType.DateTime, le.created_at),
                    db.NewDbParameter("data", DbType.String, If(le.data, ""))}
                Return db.ExecuteNonQuery("INSERT INTO server_logs (source,type,created_at,updated_at,data) VALUES (@source,@type,@created_at,@updated_at,@data)", lstParams, sErr, conn, trans, iTimeout) > 0
            End Function
        End Class

        ''' <summary>
        ''' Once set up by the program, log entries are queued and written to its database once a second in one
        ''' transaction; each written batch is then handed to the program's handler (to show and forward it).
        ''' </summary>
        Public Class LogQueueHandler
            Private Shared ReadOnly m_queue As New Concurrent.ConcurrentQueue(Of LogEntry)
            Private Shared m_handler As Action(Of List(Of LogEntry))
            Private Shared m_db As cDb
            Private Shared m_tmr As Threading.Timer
            Private Shared ReadOnly m_oLock As New Object

            Public Shared Sub SetLogProcessedHandler(handler As Action(Of List(Of LogEntry)), db As cDb, sPathData As String)
                m_handler = handler
                m_db = db
                If Not String.IsNullOrEmpty(sPathData) Then FileLogger.LogFolder = sPathData
                If m_tmr Is Nothing Then m_tmr = New Threading.Timer(AddressOf Flush, Nothing, 1000, 1000)
            End Sub

            Public Shared Function Enqueue(le As LogEntry) As Boolean
                If m_db Is Nothing Then Return False
                m_queue.Enqueue(le)
                Return True
            End Function

            Public Shared Sub Flush(state As Object)
                If m_queue.IsEmpty OrElse Not Threading.Monitor.TryEnter(m_oLock) Then Return
                Try
                    Dim lst As New List(Of LogEntry)
                    Dim le As LogEntry = Nothing
                    While m_queue.TryDequeue(le)
                        lst.Add(le)
                    End While
                    Dim sErr As String = ""
                    Try
                        Using conn As DbConnection = m_db.CreateDbConnection(sErr)
                            conn.Open()
                            Using trans As DbTransaction = conn.BeginTransaction()
                                For Each le In lst
                                    If Not DatabaseLogger.WriteLogEntry(m_db, le, conn, trans, sErr) Then Throw New InvalidOperationException(sErr)
                                Next
                                trans.Commit()
                            End Using
                        End Using
                    Catch ex As Exception
                        lst.ForEach(Sub(l) FileLogger.WriteToFile(l.type.ToString & " : " & l.source.ToString & " : " & l.data & " (" & ex.Message & ")"))
                    End Try
                    If m_handler IsNot Nothing Then m_handler(lst)
                Finally
                    Threading.Monitor.Exit(m_oLock)
                End Try
            End Sub
        End Class

        ''' <summary>Appends lines to a dated log file in the application data folder.</summary>
        Friend Class FileLogger
            Private Shared ReadOnly m_oLock As New Object

            Public Shared Property LogFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ralvaria", "Logs")

            Public Shared Sub WriteToFile(sMsg As String)
                Try
                    SyncLock m_oLock
                        Directory.CreateDirectory(LogFolder)
                        File.AppendAllText(Path.Combine(LogFolder, "Log_" & Now.ToString("yyyyMMdd") & ".txt"), Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & sMsg & Environment.NewLine)
                    End SyncLock
                Catch ex As Exception
                    Console.Error.WriteLine(sMsg)
                End Try
            End Sub
        End Class

    End Module

End Namespace
