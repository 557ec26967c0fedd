Imports Ralvaria.Utilities

' The setup dialog of iProtectDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmiProtectDataManager
    Inherits Ralvaria.Forms.frmKeyListSetup

    Public Sub New()
        MyBase.New("iProtect Data Manager", 460, 120, "", {"ip_address", "username", "password", "pagesize"}, {})
    End Sub

    Public Function ShowiProtectDataSetup(htOptions As Hashtable, db As cDb) As DialogResult
        Return ShowSetup(htOptions, db)
    End Function

    Protected Overrides Function TestStatus(ht As Hashtable, ByRef sErr As String) As Boolean
        Dim dm As New iProtectDataManager
        dm.SetSettings(ht, m_dbConn)
        Return dm.GetStatus(sErr)
    End Function
End Class
