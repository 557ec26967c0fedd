' Stands in for System.Data.SQLite's SQLiteDataAdapter (Microsoft.Data.Sqlite has no adapter):
' a DbDataAdapter over the command given.
Imports System.Data.Common

Namespace Global.System.Data.SQLite

    Public Class SQLiteDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(cmd As DbCommand)
            MyBase.New()
            SelectCommand = cmd
        End Sub
    End Class

End Namespace
