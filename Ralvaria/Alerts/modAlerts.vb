' Records alerts as rows of the alerts table, then polls that table for new unacknowledged rows
' and hands each batch to subscribers through an event. AddNewAlert writes a row, and an
' AlertQueueHandler's timer later picks up rows whose id is above the highest id it has already
' delivered. The shared g_alertQueueHandler starts as Nothing. A handler starts polling as soon as
' it is built and stops only when Close disposes its timer.
Imports System.Data.Common
Imports System.Threading
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Namespace Alerts

    ''' <summary>Alerts are rows of the alerts table; the queue handler hands the unacknowledged ones to the program.</summary>
    Public Module modAlerts

        ' Stored in alerts.alert_source_type.
        Public Enum ALERT_SOURCE_TYPES
            NONE = 0
            DATAMANAGER_ERROR = 1
            MUSTER_ABANDONMENT = 2
            RFID_ERROR = 3
            PANIC_ALERT = 4
            SYSTEM = 5
        End Enum

        Public g_alertQueueHandler As AlertQueueHandler = Nothing

        ''' <summary>Adds an alert row, on the caller's connection and transaction when given; an acknowledged one is only recorded, not sent. iUserID, when set, goes to external_id.</summary>
        Public Function AddNewAlert(sName As String, sDescription As String, sSource As String, iSourceType As ALERT_SOURCE_TYPES, Optional bAcknowledged As Boolean = False, Optional iUserID As Integer = -1,
                                    Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As Boolean
            ' The time is read once so that timestamp, created_at and updated_at all hold the same
            ' value.
            Dim dtNow As DateTime = modDatabase.UtcNowForDBInsert()
            Dim lstCols As New List(Of String) From {"name", "description", "alert_source", "alert_source_type", "acknowledged_flags", "timestamp", "created_at", "updated_at"}
            Dim lstVals As New List(Of Object) From {sName, sDescription, sSource, CInt(iSourceType), If(bAcknowledged, 1, 0), dtNow, dtNow, dtNow}
            ' The default of -1, or any other negative value, leaves external_id out; an ID of 0
            ' is stored as "0".
            If iUserID >= 0 Then
                lstCols.Add("external_id")
                lstVals.Add(iUserID.ToString())
            End If
            Dim sErr As String = ""
            Dim bRes As Boolean = modDatabase.InsertRecord(lstCols, lstVals, "alerts", modDatabase.g_sConn, 0, conn, trans, sErr, False)
            ' A failed insert is logged and reported as False, not thrown.
            If Not bRes Then modDatabase.AddToAppSpecificDatabaseLog("Failed to add alert " & sName & ": " & sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
            Return bRes
        End Function

        ''' <summary>Polls the alerts table every few seconds and raises AlertIsAvailable with each new batch of unacknowledged alerts.</summary>
        Public Class AlertQueueHandler
            Private ReadOnly m_db As cDb
            Private ReadOnly m_tmr As Timer
            ''' <summary>
            ''' Starts at 0, so the first poll returns every pending row with a positive id. A row
            ''' whose id is at or below this value is never delivered again.
            ''' </summary>
            Private m_iLastID As Integer = 0
            Private m_bBusy As Boolean = False

            Public Const POLL_MS As Integer = 5000

            Public Event AlertIsAvailable(lstAlerts As List(Of AlertData), iQueueCount As Integer)

            Public Sub New(db As cDb)
                m_db = db
                ' A due time of 0 runs the first poll at once on a thread-pool thread, then every
                ' 5000 ms.
                m_tmr = New Timer(AddressOf Poll, Nothing, 0, POLL_MS)
            End Sub

            Private Sub Poll(state As Object)
                ' A tick that arrives while a poll is still running returns at once, so polls do
                ' not overlap.
                If m_bBusy Then Return
                m_bBusy = True
                Try
                    Dim sErr As String = ""
                    Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT * FROM alerts WHERE acknowledged_flags = 0 AND deleted_at IS NULL AND id > @id ORDER BY id",
                                                                 {m_db.NewDbParameter("id", DbType.Int32, m_iLastID)}, Nothing, Nothing, sErr)
                    ' Returning inside Try still runs Finally, so the busy flag is cleared.
                    If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
                    Dim lst As New List(Of AlertData)
                    For Each dr As DataRow In dt.Rows
                        Dim a As New AlertData()
                        a.Fill(dr)
                        lst.Add(a)
                    Next
                    ' The mark moves before the event is raised. For ids 4, 9 and 12 the next
                    ' query asks for id > 12, even if a handler throws.
                    m_iLastID = lst.Max(Function(a) a.id)
                    RaiseEvent AlertIsAvailable(lst, lst.Count)
                Catch ex As Exception
                    modDatabase.AddToAppSpecificDatabaseLog("Alert queue: " & GetExceptionText(ex), Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.SYSTEM)
                Finally
                    m_bBusy = False
                End Try
            End Sub

            Public Sub Close()
                m_tmr.Dispose()
            End Sub
        End Class

    End Module

End Namespace
