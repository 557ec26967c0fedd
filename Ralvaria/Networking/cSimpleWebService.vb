' Hosts an instance of a derived class as a WCF web service. StartHost replaces any running host,
' adds HTTP and/or HTTPS endpoints for the TInterface contract, and opens the host. StopHost
' closes or aborts it. FavIcon returns the entry assembly's icon as a stream.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web

Namespace Networking

    ''' <summary>
    ''' Base of a small web service: StartHost serves this object (one instance for all calls) under the contract
    ''' TInterface on http://localhost:port/route and/or https on the SSL port.
    ''' </summary>
    Public Class cSimpleWebService
        Private m_host As ServiceHost = Nothing

        Public Function StartHost(Of TInterface)(sBaseURL As String, iHTTPPort As Integer, Optional iSSLPort As Integer = -1) As ServiceHost
            StopHost()
            Dim sRoute As String = If(sBaseURL, "").TrimStart("/"c)
            m_host = New ServiceHost(Me)
            ' A ServiceHost built around an existing object requires single instance mode;
            ' otherwise Open fails.
            m_host.Description.Behaviors.Find(Of ServiceBehaviorAttribute)().InstanceContextMode = InstanceContextMode.Single
            If iHTTPPort > 0 Then AddEndpoint(Of TInterface)(New WebHttpBinding(WebHttpSecurityMode.None), "http://localhost:" & iHTTPPort & "/" & sRoute)
            If iSSLPort > 0 Then AddEndpoint(Of TInterface)(New WebHttpBinding(WebHttpSecurityMode.Transport), "https://localhost:" & iSSLPort & "/" & sRoute)
            m_host.Open()
            Return m_host
        End Function

        Private Sub AddEndpoint(Of TInterface)(binding As WebHttpBinding, sUrl As String)
            ' Raises the default 65536-byte limit so large request bodies are accepted.
            binding.MaxReceivedMessageSize = Integer.MaxValue
            m_host.AddServiceEndpoint(GetType(TInterface), binding, sUrl).Behaviors.Add(New WebHttpBehavior())
        End Sub

        Public Sub StopHost()
            If m_host Is Nothing Then Return
            ' A host that is faulted or not yet opened cannot be closed cleanly, so any state
            ' other than Opened is aborted.
            If m_host.State = CommunicationState.Opened Then m_host.Close() Else m_host.Abort()
            m_host = Nothing
        End Sub

        ''' <summary>The running program's icon, for browsers asking for /favicon.ico.</summary>
        Public Function FavIcon() As IO.Stream
            If WebOperationContext.Current IsNot Nothing Then WebOperationContext.Current.OutgoingResponse.ContentType = "image/x-icon"
            Dim ms As New IO.MemoryStream(Utilities.modByteFunctions.ConvertIconToByteArray(Icon.ExtractAssociatedIcon(Reflection.Assembly.GetEntryAssembly().Location)))
            Return ms
        End Function
    End Class

End Namespace
