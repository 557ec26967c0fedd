' Configures the base key-list setup form with this dialog's title, size and setting keys, and
' checks a connection by loading the entered options into a fresh EvmeriaAPACSDataManager and
' returning its status.
Imports Ralvaria.Utilities

' The setup dialog of EvmeriaAPACSDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmEvmeriaAPACSDataManager
    Inherits Ralvaria.Forms.frmKeyListSetup

    Public Sub New()
        MyBase.New("APACS Data Manager", 420, 150, "_", {"server", "port", "user_name", "password"},
                   {"use_ssl", "validate_ssl", "download_pictures", "create_doors", "pull_companies", "only_active_badges",
                    "only_active_users", "pull_global_apb_zones", "verbose_api_data"}, {"use_ssl", "download_pictures"})
    End Sub

    Public Function ShowEvmeriaAPACSDataSetup(ByRef htOptions As Hashtable, db As cDb) As DialogResult
        Return ShowSetup(htOptions, db)
    End Function

    Protected Overrides Function TestStatus(ht As Hashtable, ByRef sErr As String) As Boolean
        ' A new manager is built on each test, so the result depends only on ht and m_dbConn
        ' rather than on an already-configured instance.
        Dim dm As New EvmeriaAPACSDataManager
        dm.SetSettings(ht, m_dbConn)
        Return dm.GetStatus(sErr)
    End Function
End Class
