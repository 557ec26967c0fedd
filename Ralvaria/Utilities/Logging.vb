Imports System.IO
Imports System.Data.Common
Imports Ralvaria.DatabaseSync

Namespace Utilities.Logging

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

    ''' <summary>Writes log rows to the server_logs table of the global database; failures go to the file log.</summary>
    Public Class DatabaseLogger
        Public Shared Sub AddToDatabaseLog(sMsg As String, iType As LOG_TYPE, Optional iSource As LOG_SOURCE = LOG_SOURCE.UNKNOWN)
            Dim sErr As String = ""
            If String.IsNullOrEmpty(modDatabase.g_sConn) OrElse Not WriteLogEntry(New LogEntry(iType, sMsg, iSource), Nothing, Nothing, sErr) Then
                FileLogger.WriteToFile(iType.ToString & " : " & iSource.ToString & " : " & sMsg & If(sErr = "", "", " (" & sErr & ")"))
            End If
        End Sub

        Public Shared Function WriteLogEntry(le As LogEntry, conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            Dim lstParams As New List(Of DbParameter) From {
                modDatabase.NewDbParameter("source", DbType.Int32, CInt(le.source)),
                modDatabase.NewDbParameter("type", DbType.Int32, CInt(le.type)),
                modDatabase.NewDbParameter("created_at", DbType.DateTime, le.created_at),
                modDatabase.NewDbParameter("updated_at", DbType.DateTime, le.created_at),
                modDatabase.NewDbParameter("data", DbType.String, If(le.data, ""))}
            Return modDatabase.ExecuteNonQuery("INSERT INTO server_logs (source,type,created_at,updated_at,data) VALUES (@source,@type,@created_at,@updated_at,@data)", lstParams, sErr, conn, trans) > 0
        End Function
    End Class

    ''' <summary>Appends lines to a dated log file in the application data folder.</summary>
    Public Class FileLogger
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

End Namespace
