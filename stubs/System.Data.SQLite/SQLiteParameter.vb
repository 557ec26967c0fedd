' Stands in for System.Data.SQLite's SQLiteParameter: a parameter that takes any direction (SQLite binds it as an input
' all the same), as the program's parameters made for its own database and then handed to another provider's
' stored procedure (an output id) need.
Namespace Global.System.Data.SQLite
    Public Class SQLiteParameter
        Inherits Microsoft.Data.Sqlite.SqliteParameter

        Private m_iDirection As ParameterDirection = ParameterDirection.Input

        Public Overrides Property Direction As ParameterDirection
            Get
                Return m_iDirection
            End Get
            Set(value As ParameterDirection)
                m_iDirection = value
            End Set
        End Property
    End Class
End Namespace
