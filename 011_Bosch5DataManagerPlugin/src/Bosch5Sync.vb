' Wraps one accepted TcpClient with a background thread that reads its stream and reports through
' events: ClientConnect when reading starts, ProcessTcpData for each chunk received, ClientError
' with formatted exception text, and ClientClose at the end. The constructor only builds and names
' the thread, so its owner must start ClientThread, after attaching handlers so none of the events
' are missed. SendData writes UTF-8 text only while Connected is true.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Net
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Ralvaria.DataManagerBase
Imports Ralvaria.Utilities
Imports System.Security.Cryptography

Partial Public Class Bosch5SyncClass

#Region "Event Definitions"
    ''' <summary>
    ''' Handler shape for passing a log message together with its log level.
    ''' </summary>
    Public Delegate Sub RaiseloggedEventEventEventHandler(ByVal sMsg As String, ByVal lvl As Ralvaria.Utilities.Logging.LOG_TYPE)

#End Region
End Class

Public Class Bosch5ThreadedTCPClient
    Public Connected As Boolean
    Public IsReaderStream As Boolean
    Public TcpClient As TcpClient
    Public ClientThread As Thread
    Public ClientNumber As Integer
    Public PreviousEventMessage As String = "" 'Used to collect this client's messages that are prepended to.

#Region " Threading Events "

    Public Event ClientConnect(ByVal sender As Object)
    Public Event ProcessTcpData(ByVal sender As Object, ByVal baRecvBytes() As Byte, ByVal iReadLen As Integer)
    Public Event ClientClose(ByVal sender As Object)
    Public Event ClientError(ByVal sender As Object, ByVal sErr As String)

#End Region
    Public Sub New(ByVal MyTCPClient As TcpClient, ByVal iClientNumber As Integer)

        Me.TcpClient = MyTCPClient
        Me.ClientNumber = iClientNumber

        ' The thread is created here but not started.
        ClientThread = New Thread(AddressOf DoClientListen)

        ClientThread.Priority = ThreadPriority.Normal
        ClientThread.IsBackground = True

        Dim iep As IPEndPoint = CType(MyTCPClient.Client.RemoteEndPoint, IPEndPoint)

        ' Time parts are joined without separators, so 9:05:07 gives "Bosch Client Thread 957"
        ' followed by the remote address.
        ClientThread.Name = "Bosch Client Thread " & Hour(Now()) & Minute(Now()) & Second(Now()) & " " & iep.Address.ToString

    End Sub
    Private Sub DoClientListen()
        Try

            Dim iReturn As Integer
            Dim baClientBuffer(TcpClient.ReceiveBufferSize) As Byte
            Dim nsClientStream As NetworkStream = TcpClient.GetStream()

            RaiseEvent ClientConnect(Me)

            ' This is set only after ClientConnect handlers return, so a SendData call made inside
            ' such a handler writes nothing.
            Connected = True
            ' If a read waits longer than 40 seconds, it throws and the loop ends through
            ' ClientError.
            TcpClient.ReceiveTimeout = 40000

            Do While Connected AndAlso TcpClient.Client.Connected
                iReturn = nsClientStream.Read(baClientBuffer, 0, CInt(TcpClient.ReceiveBufferSize))
                If iReturn > 0 Then
                    ' Handlers get an array exactly iReturn long, because the shared buffer is
                    ' overwritten by the next read.
                    Dim baRecvBytes((iReturn - 1)) As Byte
                    Array.Copy(baClientBuffer, baRecvBytes, iReturn)

                    RaiseEvent ProcessTcpData(Me, baRecvBytes, iReturn)
                Else
                    ' A zero-length read means the remote side closed the stream.
                    Exit Do
                End If
            Loop

        Catch ex As Exception
            RaiseEvent ClientError(Me, GetExceptionText(ex, 25))
        Finally

            If Connected OrElse ((Not TcpClient Is Nothing) AndAlso Not TcpClient.Client Is Nothing AndAlso TcpClient.Client.Connected = True) Then RaiseEvent ClientClose(Me)
        End Try

    End Sub
    Public Sub CloseClienHttpConn()

        ' Errors are skipped so that Connected is still cleared and ClientClose still raised if
        ' the flush or close fails.
        On Error Resume Next

        Me.TcpClient.GetStream.Flush()

        Me.TcpClient.Close()
        Connected = False
        RaiseEvent ClientClose(Me)

    End Sub
    Public Sub SendData(ByVal Data As String)

        If Not Me.Connected Then Exit Sub

        ' With leaveOpen set to True, closing the writer leaves the network stream open, and
        ' UTF8Encoding(False) writes no byte-order mark.
        Dim writer As New StreamWriter(Me.TcpClient.GetStream, New System.Text.UTF8Encoding(False), 1024, True)
        writer.Write(Data)
        writer.Flush()
        writer.Close()
        writer.Dispose()

    End Sub

End Class
