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
            UseConnectionTransaction()
            Return New SQLiteDataReader(MyBase.ExecuteDbDataReader(behavior))
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            UseConnectionTransaction()
            Return MyBase.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            UseConnectionTransaction()
            Return MyBase.ExecuteScalar()
        End Function

        ' As in System.Data.SQLite, a command runs in its connection's open transaction, not in one it kept from before.
        Private Sub UseConnectionTransaction()
            Dim conn = TryCast(Connection, SQLiteConnection)
            If conn IsNot Nothing Then Transaction = conn.ActiveTransaction
        End Sub
    End Class

End Namespace
