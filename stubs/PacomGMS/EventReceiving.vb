' Stands in for the Pacom GMS event sender (Pacom.Gms.EventReceiving): an alarm/log message sent to a GMS server
' becomes a row of the server's LOGDATA table (see GmsApi.vb for the database).
Namespace Global.Pacom.Gms.EventReceiving

    Public Class GMS_ALMDATAMSG
        Public m_BC, m_FC, m_A1, m_A2, m_D1, m_D2, m_D3, m_D7, m_D8, m_D9, m_D10, m_D11 As Byte
        Public m_D12_17(5) As Byte
        Public m_dd, m_hh, m_mm, m_ss As Byte

        Public Sub SetTime(iDay As Integer, iHour As Integer, iMinute As Integer, iSecond As Integer)
            m_dd = CByte(iDay) : m_hh = CByte(iHour) : m_mm = CByte(iMinute) : m_ss = CByte(iSecond)
        End Sub
    End Class

    Public Class GMS_LOGALM
        Public ReadOnly Message As GMS_ALMDATAMSG
        Public Sub New(msg As GMS_ALMDATAMSG)
            Message = msg
        End Sub
    End Class

    Public Class GmsEventSender
        Private ReadOnly m_lstServers As New List(Of String)

        Public Sub AddServerLocation(sServer As String)
            m_lstServers.Add(sServer)
        End Sub

        ' The message carries the day of the month only: the log takes this month's date (the high bit of the hour
        ' marks local time).
        Public Sub SendGmsEvent(ev As GMS_LOGALM)
            If m_lstServers.Count = 0 Then Throw New InvalidOperationException("No GMS server location")
            Dim m = ev.Message
            Dim iYMD = CInt(DateTime.Now.ToString("yyyyMM")) * 100 + m.m_dd
            Dim iHMS = (m.m_hh And &H7F) * 10000 + m.m_mm * 100 + m.m_ss
            Using conn = Pacom.GMS_API.Database.SqlDataAccess.OpenConnection(), cmd = conn.CreateCommand()
                cmd.CommandText = "INSERT INTO LOGDATA (fc, A1A2, D1, D2, D3, D8, D9, D10, D11, D12_15, YMD, HMS) " &
                    "VALUES (@fc, @a, @d1, @d2, @d3, @d8, @d9, @d10, @d11, @d12, @ymd, @hms)"
                For Each p In {New KeyValuePair(Of String, Object)("@fc", m.m_FC), New KeyValuePair(Of String, Object)("@a", m.m_A1 * 50 + m.m_A2 + 1),
                               New KeyValuePair(Of String, Object)("@d1", m.m_D1), New KeyValuePair(Of String, Object)("@d2", m.m_D2),
                               New KeyValuePair(Of String, Object)("@d3", m.m_D3), New KeyValuePair(Of String, Object)("@d8", m.m_D8),
                               New KeyValuePair(Of String, Object)("@d9", m.m_D9), New KeyValuePair(Of String, Object)("@d10", m.m_D10),
                               New KeyValuePair(Of String, Object)("@d11", m.m_D11),
                               New KeyValuePair(Of String, Object)("@d12", m.m_D12_17(1) Or (CInt(m.m_D12_17(2)) << 8) Or (CInt(m.m_D12_17(3)) << 16)),
                               New KeyValuePair(Of String, Object)("@ymd", iYMD), New KeyValuePair(Of String, Object)("@hms", iHMS)}
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace
