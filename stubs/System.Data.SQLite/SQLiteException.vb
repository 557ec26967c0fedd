' Stands in for System.Data.SQLite's SQLiteException: Microsoft.Data.Sqlite's SqliteException.
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.SQLite

    Public Class SQLiteException
        Inherits Microsoft.Data.Sqlite.SqliteException

        Public Sub New(sMessage As String)
            MyBase.New(sMessage, 1)
        End Sub
    End Class

End Namespace
