' Keeps a single periodic timer that calls the given data manager's GetHeartBeat every 15 seconds,
' and each later InitializeTimer call replaces that timer.
Imports System.Threading
Public Class ZkTecoHeartbeatManager
    Shared tmr_maintainHeartbeat As Threading.Timer

    Private Shared m_lock As Object = New Object()

    Private Shared isInitialized As Boolean = False

    Private Shared m_dm As ZkTecoDataManager = Nothing

    ''' <summary>
    ''' Milliseconds, used as both the first delay and the repeat interval.
    ''' </summary>
    Private Shared ReadOnly period As Integer = 15000

    Public Shared Sub InitializeTimer(ByVal dm As ZkTecoDataManager)
        SyncLock m_lock
            m_dm = dm

            ' Without disposing first, the earlier timer would keep firing alongside the new one.
            If (isInitialized) Then
                'dispose of the old timer
                tmr_maintainHeartbeat.Dispose()
            End If

            tmr_maintainHeartbeat = New Threading.Timer(New TimerCallback(AddressOf m_dm.GetHeartBeat), Nothing, ZkTecoHeartbeatManager.period, ZkTecoHeartbeatManager.period)

            isInitialized = True
        End SyncLock
    End Sub
End Class
