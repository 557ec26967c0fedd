Imports Ralvaria.Utilities

' The setup dialog of VelocityDataManager: one field per setting its SetSettings reads, a connection test and OK.
Public Class frmVelocityDataManager
    Inherits Ralvaria.Forms.frmKeyListSetup

    Public Sub New()
        MyBase.New("Velocity Data Manager", 460, 190, "", {"SQLServerInstance", "DatabaseName", "Password", "WriteLogPath", "NumTrailing0s", "Zone1", "Zone2"},
                   {"EnableLogging", "UseWindowsAuthOnDataAdapter", "TrimLeading0s", "TrimTrailing0s", "CreateDoorForEachReader"})
    End Sub

    Public Function ShowVelocitySetup(htOptions As Hashtable, db As cDb) As DialogResult
        Return ShowSetup(htOptions, db)
    End Function

    Protected Overrides Function BuildOptions() As Hashtable
        Dim ht = MyBase.BuildOptions()
        ' The UDF caption to field map; none until one is made.
        If Not TypeOf ht("CustomFields") Is Hashtable Then ht("CustomFields") = New Hashtable
        ' A count SetSettings reads as a number; an empty box is none.
        ht("NumTrailing0s") = NullToInteger(ht("NumTrailing0s"), 0)
        Return ht
    End Function

    Protected Overrides Function TestStatus(ht As Hashtable, ByRef sErr As String) As Boolean
        Dim dm As New VelocityDataManager
        dm.SetSettings(ht, m_dbConn)
        Return dm.GetStatus(sErr)
    End Function
End Class
