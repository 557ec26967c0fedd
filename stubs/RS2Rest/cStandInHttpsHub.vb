' Stands in for an outside HTTPS REST host with a SignalR 2 hub (022 RS2, 055 SiPass, 056 Spica): the HTTPS front
' (cStandInHttps) hands the requests under /signalr to the hub (cStandInHub) on its own loopback port.
Public MustInherit Class cStandInHttpsHub
    Inherits cStandInHttps

    Protected ReadOnly m_hub As New cStandInHub

    Public Sub StartHub(iPort As Integer)
        m_hub.Start("http://127.0.0.1:" & iPort & "/signalr/")
        iHubPort = iPort
    End Sub

    Public Shadows Sub [Stop]()
        MyBase.Stop()
        m_hub.Stop()
    End Sub
End Class
