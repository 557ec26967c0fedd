Namespace Models

    ' Table and column names of the program's schema (modDatabaseXPE), for SQL that the data managers build.
    Public Class cXPE_DB
        Public Const TABLE_USERS As String = "users"
        Public Const TABLE_BADGES As String = "badges"
        Public Const TABLE_READERS As String = "readers"
        Public Const TABLE_GROUPS_USERS As String = "groups_users"
        Public Const FIELD_EXTERNAL_ID As String = "external_id"
        Public Const FIELD_EXTERNAL_DATA As String = "external_data"
    End Class

End Namespace
