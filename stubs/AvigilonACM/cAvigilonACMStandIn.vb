' Stands in for the Avigilon ACM appliance's XML REST API that 003 AvigilonACMDataManager calls (basic auth):
' GET of a document (/gateways.xml, /identities.xml, /readers.xml, ...) answers the XML kept under that path
' (seeded from the *.xml files of a folder, path = file path under it); POST /gateways/<cn>/generate_transaction.xml
' keeps the transaction's query (evdn, typ, cardno, transtime, address) in Transactions. Its transaction database is a
' PostgreSQL database "standin_avigilonacm" with the table rpt_trx that the plug-in reads activities and occupancy from.
Imports System.IO
Imports Npgsql
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class cAvigilonACMStandIn
    Private m_Listener As HttpListener
    Private ReadOnly m_Documents As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_sAuth As String
    Public ReadOnly Transactions As New List(Of Specialized.NameValueCollection)

    Public Sub New(sSeedFolder As String, sUser As String, sPassword As String)
        m_sAuth = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(sUser & ":" & sPassword))
        For Each sFile In Directory.GetFiles(sSeedFolder, "*.xml", SearchOption.AllDirectories)
            m_Documents("/" & sFile.Substring(sSeedFolder.Length).TrimStart("/"c, "\"c).Replace("\", "/")) = File.ReadAllText(sFile)
        Next
    End Sub

    Public Sub Start(iPort As Integer)
        m_Listener = New HttpListener()
        m_Listener.Prefixes.Add("http://localhost:" & iPort & "/")
        m_Listener.Start()
        Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
        th.Start(m_Listener)
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    ' Makes the transaction database anew with the rows of sSQL; sConn names a role that may create databases.
    Public Shared Sub CreateTransactionDatabase(sConn As String, sSQL As String)
        NpgsqlConnection.ClearAllPools()
        Using conn As New NpgsqlConnection(sConn & ";Pooling=false;Enlist=false;Database=postgres")
            conn.Open()
            Dim cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS standin_avigilonacm WITH (FORCE)", conn)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE DATABASE standin_avigilonacm" : cmd.ExecuteNonQuery()
        End Using
        Using conn As New NpgsqlConnection(sConn & ";Pooling=false;Enlist=false;Database=standin_avigilonacm")
            conn.Open()
            Dim cmd As New NpgsqlCommand("CREATE TABLE rpt_trx (id bigint PRIMARY KEY, evtypeaddress int, trxdateutc bigint, trxdate bigint, lastacc bigint, " &
                                         "loggeddateutc bigint, identitydn text, sourcedn text, cardno text, fullname text);" & sSQL, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Serve(oListener As Object)
        Dim listener = CType(oListener, HttpListener)
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim sBody As String = ""
            Dim sPath As String = ctx.Request.Url.AbsolutePath
            If ctx.Request.Headers("Authorization") <> m_sAuth Then
                ctx.Response.StatusCode = 401
            ElseIf ctx.Request.HttpMethod = "POST" AndAlso sPath.StartsWith("/gateways/") AndAlso sPath.EndsWith("/generate_transaction.xml") Then
                SyncLock Transactions
                    Transactions.Add(ctx.Request.QueryString)
                End SyncLock
                sBody = "<transaction/>"
            ElseIf ctx.Request.HttpMethod = "GET" AndAlso m_Documents.ContainsKey(sPath) Then
                sBody = m_Documents(sPath)
            Else
                ctx.Response.StatusCode = 404
            End If
            Dim ba = Encoding.UTF8.GetBytes(sBody)
            ctx.Response.ContentType = "application/xml"
            ctx.Response.OutputStream.Write(ba, 0, ba.Length)
            ctx.Response.Close()
        End While
    End Sub

    ' Start: AvigilonACMStandIn.exe <port> [seed folder] [user] [password] [PostgreSQL connection: makes an empty rpt_trx]
    Public Shared Sub Main(args As String())
        If args.Length > 4 Then CreateTransactionDatabase(args(4), "")
        Dim host As New cAvigilonACMStandIn(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AvigilonACMSeed")),
                                            If(args.Length > 2, args(2), "admin"), If(args.Length > 3, args(3), "admin"))
        host.Start(CInt(args(0)))
        Console.WriteLine("Avigilon ACM stand-in on http://localhost:" & args(0) & "/ (Enter stops)")
        Console.ReadLine()
        host.Stop()
    End Sub
End Class
