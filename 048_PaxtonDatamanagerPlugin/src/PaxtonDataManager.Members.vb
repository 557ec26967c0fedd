' Holds the per-instance state shared by the class's partial files. This covers the connection and
' mode settings loaded by SetSettings, the two sync cursors written back into settings, and the
' watcher thread's control flags.
Imports Paxton.Net2.OemClientLibrary

Partial Public Class PaxtonDataManager
    Inherits DataManagerBase.cBaseDataManager
    'Class Level Members
    Dim m_client As OemClient = Nothing
    Dim m_WatcherClient As OemClient = Nothing
    Dim m_Address As String = ""
    Dim m_iPort As Integer = 8025
    Dim m_UserName As String = ""
    Dim m_Password As String = ""
    Dim m_bMusterOnly As Boolean = False
    Dim m_bMapZonesToDoor As Boolean = True
    Dim m_bLookupActivitiesAsQuery As Boolean = False

    Dim m_lsDoorsToMonitor As Generic.List(Of String) = New Generic.List(Of String)
    Dim m_iLastActivityID As Integer = 0
    Dim m_dtLastUserUpdatedTime As DateTime = DateTime.MinValue

#Region "Watch Implementation"
    Dim m_th As Threading.Thread = Nothing
    Dim m_bWatcherThreadRunning As Boolean = False

    ''' <summary>
    ''' StopWatchingTables sets this flag. The watcher loop checks it once a second and ends when it
    ''' is set.
    ''' </summary>
    Dim m_bExit As Boolean = False
    Dim m_bReconnectServer As Boolean = False
#End Region

End Class
