' Splits a SQL Server connection string into separate server, instance, port, database and login
' values for editing, reading each part through SqlConnectionStringBuilder.
Imports System.Data.SqlClient

Namespace Utilities

    Public Module modSQLServerHelpers
        ''' <summary>Splits a SQL Server connection string into the fields of the connection dialogs.</summary>
        Public Sub ParseSQLServerConnectionString(sConn As String, ByRef sServer As String, ByRef sInstance As String, ByRef sPort As String, ByRef sDatabase As String, ByRef bWindowsAuth As Boolean, ByRef sUser As String, ByRef sPassword As String)
            Dim sb As New SqlConnectionStringBuilder(sConn)
            Dim sSource As String = sb.DataSource
            sPort = ""
            ' The port is split off first so the instance never carries it: a data source of
            ' "host\INST,1433" gives port "1433", server "host" and instance "INST"; with no comma
            ' the port stays empty.
            If sSource.Contains(",") Then
                sPort = sSource.Substring(sSource.IndexOf(","c) + 1)
                sSource = sSource.Substring(0, sSource.IndexOf(","c))
            End If
            sServer = sSource.Split("\"c)(0)
            sInstance = If(sSource.Contains("\"), sSource.Substring(sSource.IndexOf("\"c) + 1), "")
            sDatabase = sb.InitialCatalog
            bWindowsAuth = sb.IntegratedSecurity
            sUser = sb.UserID
            sPassword = sb.Password
        End Sub
    End Module

End Namespace
