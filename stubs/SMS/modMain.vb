' Stands in for the SMS server's database setup: makes the stand-in SMS database file (see SMS_API.vb) and runs a
' seed script into it. Start: SMSStandIn.exe <data_directory>/<db_name>.db3 [seed.sql] (default SMSSeed.sql beside it).
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Module modMain
    Public Sub CreateDatabase(sFile As String, sSeedFile As String)
        SQLitePCL.Batteries_V2.Init()
        Using conn As New SqliteConnection("Data Source=" & sFile), cmd = conn.CreateCommand()
            conn.Open()
            cmd.CommandText = File.ReadAllText(sSeedFile)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Main(args As String())
        CreateDatabase(args(0), If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SMSSeed.sql")))
        Console.WriteLine("SMS database ready: " & args(0))
    End Sub
End Module
