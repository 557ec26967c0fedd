Namespace EventSubscriber

' callback handler for business data events or connection status changes
	Public Interface IBusinessEventSubscriberHandler
		''' <summary>
		''' Events arrive as property name to value pairs, and no fixed key set is defined here.
		''' </summary>
		Sub OnBusinessEventReceived(ByVal eventProperties As IDictionary(Of String, Object))
		Sub OnConnectionLost()
		Sub OnConnectionEstablished()
		Sub OnExceptionRaised(ByVal exception As Exception)
		Sub OnManagementEvent(ByVal message As String)
	End Interface

End Namespace
