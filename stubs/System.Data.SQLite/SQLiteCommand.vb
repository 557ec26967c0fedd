' Stands in for System.Data.SQLite's SQLiteCommand: Microsoft.Data.Sqlite's SqliteCommand, returning SQLiteDataReader.
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.SQLite

    Public Class SQLiteCommand
        Inherits Microsoft.Data.Sqlite.SqliteCommand

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(sSQL As String, conn As Microsoft.Data.Sqlite.SqliteConnection)
            MyBase.New(sSQL, conn)
        End Sub

        Public Sub New(sSQL As String, conn As Microsoft.Data.Sqlite.SqliteConnection, trans As Microsoft.Data.Sqlite.SqliteTransaction)
            MyBase.New(sSQL, conn, trans)
        End Sub

        ' Readers type declared BOOLEAN and DATETIME columns as System.Data.SQLite does.
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As Common.DbDataReader
            Return New SQLiteDataReader(MyBase.ExecuteDbDataReader(behavior))
        End Function
    End Class

End Namespace
