' Stands in for the Bosch Access Engine (ACE) SDK that 009 BoschDataManager and 011 Bosch5DataManager call
' (W32_ACEInterface: AccessEngine, ACEQuery, ACEColumnValue, ACEColumnDescription, API_RETURN_CODES_CS,
' ACEReaderDirectionType). The ACE server is a SQLite file: the plug-in's "server" setting names it. Login checks
' ace_logins; ACEQuery runs its SELECTs on the file's tables (persons, cards, devices, ...); event distribution
' sends the rows of ace_events after the given number, UTF-16 text each ending in CR, to the listener's ip:port.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

''' <summary>
''' Login opens the SQLite file named as server, registers GETDATE, ACE_LEFT and FORMAT so that
''' ACEQuery's rewritten SQL runs, and keeps the connection only when ace_logins holds the user and
''' password. Event distribution runs on a background thread with its own read-only connection. It
''' polls ace_events every 200 ms and writes each message as UTF-16 ending in CR. Logout and a new
''' start stop that thread first. Codes set through SetError are kept for GetLastErrorCode.
''' </summary>
Public Enum API_RETURN_CODES_CS
    API_S_SUCCESS = 0
    API_E_NOT_LOGGED_IN = 1
    API_E_LOGIN_FAILED = 2
    API_E_SERVER_NOT_FOUND = 3
    API_E_QUERY_FAILED = 4
    API_E_COLUMN_NOT_FOUND = 5
End Enum

Public Enum ACEReaderDirectionType
    DIRECTION_IN = 1
    DIRECTION_OUT = 2
    DIRECTION_IO = 3
End Enum

Public Class ACEColumnValue
    Public value As String
End Class

Public Class ACEColumnDescription
    Public columnName As String
End Class

Public Class AccessEngine
    Implements IDisposable

    Friend m_Conn As SqliteConnection
    Private m_LastError As API_RETURN_CODES_CS = API_RETURN_CODES_CS.API_S_SUCCESS
    Private m_bDistributing As Boolean
    Private m_EventThread As Thread

    Public Function Login(sUser As String, sPassword As String, sServer As String) As API_RETURN_CODES_CS
        Logout()
        If String.IsNullOrEmpty(sServer) OrElse Not File.Exists(sServer) Then Return SetError(API_RETURN_CODES_CS.API_E_SERVER_NOT_FOUND)
        SQLitePCL.Batteries_V2.Init()
        Dim conn As New SqliteConnection("Data Source=" & sServer & ";Mode=ReadWrite")
        conn.Open()
        conn.CreateFunction("GETDATE", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        conn.CreateFunction("ACE_LEFT", Function(s As String, n As Integer) If(s Is Nothing OrElse s.Length <= n, s, s.Substring(0, n)))
        conn.CreateFunction("FORMAT", Function(s As String, sFmt As String) If(s Is Nothing, Nothing, CDate(s).ToString(sFmt)))
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM ace_logins WHERE username = $u AND password = $p"
            cmd.Parameters.AddWithValue("$u", If(sUser, ""))
            cmd.Parameters.AddWithValue("$p", If(sPassword, ""))
            If CLng(cmd.ExecuteScalar()) = 0 Then
                conn.Dispose()
                Return SetError(API_RETURN_CODES_CS.API_E_LOGIN_FAILED)
            End If
        End Using
        m_Conn = conn
        Return SetError(API_RETURN_CODES_CS.API_S_SUCCESS)
    End Function

    Public Function IsLogged() As Boolean
        Return m_Conn IsNot Nothing
    End Function

    Public Sub Logout()
        StopEventMessageDistribution()
        If m_Conn IsNot Nothing Then m_Conn.Dispose()
        m_Conn = Nothing
    End Sub

    Friend Function SetError(rc As API_RETURN_CODES_CS) As API_RETURN_CODES_CS
        m_LastError = rc
        Return rc
    End Function

    Public Function GetLastErrorCode() As API_RETURN_CODES_CS
        Return m_LastError
    End Function

    Public Function GetErrorString(rc As API_RETURN_CODES_CS) As String
        Return rc.ToString()
    End Function

    ' Sends the stored events numbered above lLastEvent, then each new one, until stopped.
    Public Function StartEventMessageDistribution(lLastEvent As Long, sIP As String, sPort As String, iMode As Integer) As Boolean
        If m_Conn Is Nothing Then
            SetError(API_RETURN_CODES_CS.API_E_NOT_LOGGED_IN)
            Return False
        End If
        StopEventMessageDistribution()
        Dim sFile As String = m_Conn.DataSource
        m_bDistributing = True
        m_EventThread = New Thread(Sub() SendEvents(sFile, lLastEvent, sIP, CInt(sPort))) With {.IsBackground = True}
        m_EventThread.Start()
        Return True
    End Function

    Public Sub StopEventMessageDistribution()
        m_bDistributing = False
        If m_EventThread IsNot Nothing Then m_EventThread.Join(3000)
        m_EventThread = Nothing
    End Sub

    ' Connects to the listener, again every 200 ms while it is not up yet (until stopped), then sends.
    Private Sub SendEvents(sFile As String, lLast As Long, sIP As String, iPort As Integer)
        Dim cli As TcpClient = Nothing
        Do While cli Is Nothing AndAlso m_bDistributing
            Try
                cli = New TcpClient(sIP, iPort)
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Loop
        If cli Is Nothing Then Return
        Try
            Using tcp = cli, conn As New SqliteConnection("Data Source=" & sFile & ";Mode=ReadOnly")
                conn.Open()
                Dim ns = tcp.GetStream()
                Do While m_bDistributing
                    Using cmd = conn.CreateCommand()
                        cmd.CommandText = "SELECT evtid, message FROM ace_events WHERE evtid > $l ORDER BY evtid"
                        cmd.Parameters.AddWithValue("$l", lLast)
                        Using rdr = cmd.ExecuteReader()
                            While rdr.Read()
                                Dim ba = Encoding.Unicode.GetBytes(rdr.GetString(1) & vbCr)
                                ns.Write(ba, 0, ba.Length)
                                lLast = rdr.GetInt64(0)
                            End While
                        End Using
                    End Using
                    Thread.Sleep(200)
                Loop
            End Using
        Catch ex As Exception
            m_bDistributing = False
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Logout()
    End Sub
End Class
