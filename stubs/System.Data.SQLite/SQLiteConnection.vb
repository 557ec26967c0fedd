' Stands in for System.Data.SQLite's SQLiteConnection (the native System.Data.SQLite has no Linux/Arm interop):
' Microsoft.Data.Sqlite over the machine's libsqlite3 (SQLitePCLRaw bundle_sqlite3).
Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.SQLite

    Public Class SQLiteConnection
        Inherits Microsoft.Data.Sqlite.SqliteConnection

        Shared Sub New()
            SQLitePCL.Batteries_V2.Init()
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(sConnString As String)
            MyBase.New(Translate(sConnString))
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return MyBase.ConnectionString
            End Get
            Set(value As String)
                MyBase.ConnectionString = Translate(value)
            End Set
        End Property

        ' The transaction now open on this connection (Nothing when none).
        Friend ReadOnly Property ActiveTransaction As SqliteTransaction
            Get
                Return Transaction
            End Get
        End Property

        ' Commands made by the connection are SQLiteCommands.
        Public Shadows Function CreateCommand() As SQLiteCommand
            Return New SQLiteCommand() With {.Connection = Me}
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        ' Keeps the keywords Microsoft.Data.Sqlite knows and turns "Read Only=True" into Mode=ReadOnly;
        ' System.Data.SQLite-only keywords (Version, Journal Mode, Connection Timeout, ...) are dropped.
        Private Shared Function Translate(sConnString As String) As String
            If String.IsNullOrEmpty(sConnString) Then Return sConnString
            Dim src As New DbConnectionStringBuilder() With {.ConnectionString = sConnString}
            ' System.Data.SQLite keeps no pool unless asked, so a closed connection releases its file.
            Dim dst As New SqliteConnectionStringBuilder() With {.Pooling = False}
            For Each sKey As String In src.Keys
                Dim sVal As String = CStr(src(sKey))
                Select Case sKey.ToLowerInvariant().Replace(" ", "")
                    Case "datasource", "filename", "uri"
                        dst.DataSource = If(sVal.StartsWith("file:", StringComparison.OrdinalIgnoreCase), sVal.Substring(5), sVal)
                    Case "readonly"
                        If Boolean.Parse(sVal) Then dst.Mode = SqliteOpenMode.ReadOnly
                    Case "password"
                        dst.Password = sVal
                    Case "foreignkeys"
                        dst.ForeignKeys = Boolean.Parse(sVal)
                    Case "pooling"
                        dst.Pooling = Boolean.Parse(sVal)
                    Case "defaulttimeout", "busytimeout"
                        dst.DefaultTimeout = CInt(sVal)
                End Select
            Next
            Return dst.ToString()
        End Function
    End Class

End Namespace
