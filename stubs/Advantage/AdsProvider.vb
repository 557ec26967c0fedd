' Stands in for the Advantage Database Server .NET provider (Advantage.Data.Provider: AdsConnection, AdsCommand,
' AdsDataAdapter) that 019 Kantech reads the EntraPass archive through: the same calls over a SQLite file
' (connection string "Data Source=<file>").
Imports System.Data.SQLite

Namespace Global.Advantage.Data.Provider

    Public Class AdsConnection
        Inherits SQLiteConnection
        Public Sub New(sConnString As String)
            MyBase.New(sConnString)
        End Sub
    End Class

    Public Class AdsCommand
        Inherits SQLiteCommand
        Public Sub New(sSQL As String, conn As AdsConnection)
            MyBase.New(sSQL, conn)
        End Sub
    End Class

    Public Class AdsDataAdapter
        Inherits SQLiteDataAdapter
        Public Sub New(cmd As AdsCommand)
            MyBase.New(cmd)
        End Sub
    End Class

End Namespace
