' Stands in for the RS2 access-control SQL Server database that 029 RS2DataManager imports from (through 057's
' startup imports) and its setup form lists sites and companies from: SITES, Companies, Cardholders, Cards, SCPs,
' AREAS and Readers, as a SQLite file. 021's SQL imports read it as their outside database too.
' Start(file) makes the tables when missing (a stopped database is brought back); AddRow keeps what it is given
' (Main seeds it from RS2Seed.csv: "Table,value,value,..."); Stop takes the database offline (the file moves aside).
Imports System.Data.SQLite
Imports System.IO

Public Class cRS2Database

    Private Shared ReadOnly S_TABLES As String() = {
        "SITES (SiteID INTEGER PRIMARY KEY, SiteName TEXT)",
        "Companies (CompanyID INTEGER PRIMARY KEY, CompanyName TEXT)",
        "Cardholders (CardholderID INTEGER PRIMARY KEY, FirstName TEXT, LastName TEXT, CompanyID INTEGER)",
        "Cards (CardNumber TEXT, CardholderID INTEGER)",
        "SCPs (SCPID INTEGER PRIMARY KEY, SiteID INTEGER)",
        "AREAS (AreaID INTEGER PRIMARY KEY, AreaName TEXT, SCPID INTEGER)",
        "Readers (ReaderID INTEGER PRIMARY KEY, ReaderName TEXT, SiteID INTEGER)"}

    Public ReadOnly Property FileName As String

    Public Sub Start(sFile As String)
        _FileName = sFile
        If Not File.Exists(sFile) AndAlso File.Exists(sFile & ".offline") Then File.Move(sFile & ".offline", sFile)
        For Each sTable In S_TABLES
            Execute("CREATE TABLE IF NOT EXISTS " & sTable)
        Next
    End Sub

    Public Sub [Stop]()
        File.Move(FileName, FileName & ".offline")
    End Sub

    ' One row of sTable, its values in the table's column order.
    Public Sub AddRow(sTable As String, ParamArray aValues As Object())
        Execute("INSERT INTO " & sTable & " VALUES (" & String.Join(",", aValues.Select(Function(o, i) "@p" & i)) & ")", aValues)
    End Sub

    Private Sub Execute(sSQL As String, Optional aValues As Object() = Nothing)
        Using conn As New SQLiteConnection("Data Source=" & FileName), cmd As New SQLiteCommand(sSQL, conn)
            conn.Open()
            For i As Integer = 0 To If(aValues, {}).Length - 1
                cmd.Parameters.AddWithValue("@p" & i, aValues(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("RS2DatabaseStandIn <database file> [seed.csv]")
            Return
        End If
        Dim db As New cRS2Database
        Dim bNew As Boolean = Not File.Exists(args(0))
        db.Start(args(0))
        Dim sSeed = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RS2Seed.csv"))
        If bNew Then
            For Each sLine In File.ReadAllLines(sSeed).Where(Function(s) s.Trim() <> "")
                Dim a = sLine.Split(","c)
                db.AddRow(a(0), a.Skip(1).Cast(Of Object).ToArray())
            Next
        End If
        Console.WriteLine("RS2 database stand-in at " & Path.GetFullPath(args(0)) & " (connection string: Data Source=" & Path.GetFullPath(args(0)) & "). Enter stops it.")
        Console.ReadLine()
    End Sub

End Class
