' Stands in for the ACE server's database setup: makes the stand-in ACE server file (see AccessEngine.vb) and runs
' a seed script into it. Start: BoschACEStandIn.exe <server.db3> [seed.sql] (default BoschACESeed.sql beside it).
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Module modMain
    Public Sub CreateServer(sFile As String, sSeedFile As String)
        SQLitePCL.Batteries_V2.Init()
        Using conn As New SqliteConnection("Data Source=" & sFile), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = File.ReadAllText(sSeedFile)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Main(args As String())
        CreateServer(args(0), If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BoschACESeed.sql")))
        Console.WriteLine("ACE server file ready: " & args(0))
    End Sub
End Module
