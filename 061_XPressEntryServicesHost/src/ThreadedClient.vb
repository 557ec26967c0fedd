' Serves one accepted TcpClient on a background thread, which the caller must start through
' ClientThread because the constructor only creates it. The thread raises ClientConnect and makes
' a single read. It passes the bytes to ProcessHttpData and then raises ClientClose, with any
' exception, including the one-second read timeout, going to ClientError first. SendData writes
' only while Connected is true.
Imports System.IO
Imports System.Net.Sockets

Public Class ThreadedClient
    Public Connected As Boolean
    Public IsReaderStream As Boolean
    Public TcpClient As TcpClient
    Public ClientThread As Threading.Thread
    Public sExtraData As String
    Public sExtraValues As System.ValueType

    Public Event ClientConnect(ByVal tc As ThreadedClient)
    Public Event ProcessHttpData(ByVal tc As ThreadedClient, ByVal baRecvBytes() As Byte)
    Public Event ClientClose(ByVal tc As ThreadedClient)
    Public Event ClientError(ByVal tc As ThreadedClient, ByVal sErr As String)

    Public Sub New(ByVal MyTCPClient As TcpClient)
        TcpClient = MyTCPClient
        ClientThread = New Threading.Thread(AddressOf DoClientListen)
        ClientThread.Priority = System.Threading.ThreadPriority.Normal
        ClientThread.IsBackground = True

        Dim ipeLocal As System.Net.IPEndPoint
        ipeLocal = MyTCPClient.Client.RemoteEndPoint
        ' The time parts are not padded, so different times can give the same name: 1:23:4 and
        ' 12:3:4 both give 1234.
        ClientThread.Name = "Client Thread " & Hour(Now) & Minute(Now) & Second(Now) & " " & ipeLocal.Address.ToString()
    End Sub

    Private Sub DoClientListen()
        Dim baRecvBuffer() As Byte
        Dim bytesRead As Integer
        Try
            ' VB array bounds are inclusive, so this allocates ReceiveBufferSize plus one bytes;
            ' the read fills at most ReceiveBufferSize of them.
            ReDim baRecvBuffer(TcpClient.ReceiveBufferSize)
            Dim ns As NetworkStream = TcpClient.GetStream
            RaiseEvent ClientConnect(Me)
            ' This is set after ClientConnect returns, so a SendData call made from a
            ' ClientConnect handler writes nothing.
            Connected = True
            TcpClient.ReceiveTimeout = 1000
            If (Connected AndAlso TcpClient.Client.Connected) Then
                bytesRead = ns.Read(baRecvBuffer, 0, TcpClient.ReceiveBufferSize)
                If (bytesRead > 0) Then ' read the bytes and throw them at the event for the server
                    ' An upper bound of bytesRead - 1 sizes the copy exactly: 300 bytes read gives
                    ' indices 0 to 299.
                    Dim baData(bytesRead - 1) As Byte
                    Array.Copy(baRecvBuffer, baData, bytesRead)
                    RaiseEvent ProcessHttpData(Me, baData)
                End If
            End If
        Catch ex As Exception ' my read timed out
            RaiseEvent ClientError(Me, ex.Message)
        Finally
            If Connected OrElse (TcpClient IsNot Nothing AndAlso TcpClient.Client IsNot Nothing AndAlso TcpClient.Client.Connected) Then
                RaiseEvent ClientClose(Me)
            End If
        End Try
    End Sub

    Public Sub CloseClienHttpConn()
        ' Any failing step is skipped, so Connected is still cleared and ClientClose is still
        ' raised.
        On Error Resume Next
        TcpClient.GetStream.Flush()
        TcpClient.Close()
        Connected = False

        RaiseEvent ClientClose(Me)
    End Sub

    Public Sub SendData(ByVal Data As String)
        If Connected Then
            Dim oSw As New StreamWriter(TcpClient.GetStream())
            oSw.Write(Data)
            oSw.Flush()
            oSw.Close()
            oSw.Dispose()
        End If
    End Sub

End Class ' CLIENT
