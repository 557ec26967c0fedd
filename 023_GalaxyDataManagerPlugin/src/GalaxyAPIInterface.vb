' Presents the remote Galaxy API service to the rest of the plugin through the same
' IGalaxyAPIService contract, so callers hold one object while the WCF channel behind it is
' created, opened and replaced as needed. Each public operation first calls GalaxyInstance, which
' reuses the cached GalaxyClient, drops it if it has faulted, or builds a new NetTcpBinding client
' to the stored endpoint, applies Windows credentials and opens it before the call is forwarded.
' The endpoint and credential fields are state shared by all calls: SetServiceConnectionDetails
' replaces them and discards the current client only when something changed, so the next operation
' reconnects with the new details. CloseChannel ends the cached client on demand.
Imports System.ServiceModel

Public Class GalaxyAPIInterface
    Implements IGalaxyAPIService

    ''' <summary>
    ''' Single cached client used by every operation; Nothing means the next GalaxyInstance call
    ''' builds a fresh one from the stored endpoint and credentials.
    ''' </summary>
    Private _GalaxyClient As GalaxyClient = Nothing
    ''' <summary>
    ''' Passed to EndpointAddress only when a client is created, so a malformed address surfaces as
    ''' an exception from the first operation, not from the constructor or setter.
    ''' </summary>
    Private m_sServiceEndpoint As String = ""
    Private _username As String = ""
    ''' <summary>
    ''' The username and password are applied to the channel only when both are non-empty, and the
    ''' domain only together with them.
    ''' </summary>
    Private _password As String = ""
    Private _domain As String = ""

    Private Enum ChannelTransport As Int16
        Pipe = 0
        Tcp
        Http
        Https
    End Enum

    ''' <summary>
    ''' Only stores the connection details; no channel is built or opened until the first operation
    ''' is called.
    ''' </summary>
    Public Sub New(ByVal sEndpoint As String, sUsername As String, sPassword As String, ByVal sDomain As String)
        m_sServiceEndpoint = sEndpoint
        _username = sUsername
        _password = sPassword
        _domain = sDomain
    End Sub

    Public Sub SetServiceConnectionDetails(ByVal sEndpoint As String, sUsername As String, sPassword As String, sDomain As String)
        ' Comparing all four values means passing identical details keeps the open channel, while
        ' any single difference, such as a new password for the same endpoint, forces a reconnect
        ' on the next call.
        If (m_sServiceEndpoint <> sEndpoint OrElse _username <> sUsername OrElse _password <> sPassword OrElse _domain <> sDomain) Then
            m_sServiceEndpoint = sEndpoint
            _username = sUsername
            _password = sPassword
            _domain = sDomain
            If (_GalaxyClient IsNot Nothing) Then
                Try
                    ' An open client is closed gracefully; any other state (created, faulted,
                    ' closing) is aborted, because Close on a faulted WCF channel throws.
                    If _GalaxyClient.State = ServiceModel.CommunicationState.Opened Then
                        _GalaxyClient.Close()
                    Else
                        _GalaxyClient.Abort()
                    End If
                Finally
                    ' The reference is cleared even if Close throws, so the next operation builds
                    ' a new client; the exception itself still reaches the caller.
                    _GalaxyClient = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns an opened client ready for a call, creating and opening it when there is none; every
    ''' public operation goes through here, so connection errors are thrown from whichever operation
    ''' happens to run first.
    ''' </summary>
    Private Function GalaxyInstance() As IGalaxyAPIService
        ' A faulted WCF client cannot carry further calls, so it is discarded here and the
        ' creation block below replaces it in the same call.
        If (_GalaxyClient IsNot Nothing AndAlso _GalaxyClient.State = ServiceModel.CommunicationState.Faulted) Then
            _GalaxyClient.Abort()
            _GalaxyClient.Close()
            _GalaxyClient = Nothing
        End If
        Try
            If _GalaxyClient Is Nothing Then
                Dim netBinding As NetTcpBinding = New NetTcpBinding()
                ' Raising the received-message limit from the NetTcpBinding default of 65,536
                ' bytes to Int32.MaxValue lets large DataTable replies, such as image batches, be
                ' accepted instead of failing.
                netBinding.MaxReceivedMessageSize = Int32.MaxValue
                Dim endpointAddress As EndpointAddress = New EndpointAddress(m_sServiceEndpoint)
                _GalaxyClient = New GalaxyClient(netBinding, endpointAddress)
            End If

            ' A newly created client is in the Created state, so credentials are applied here,
            ' before Open, since the channel uses them when it opens.
            If _GalaxyClient.State <> ServiceModel.CommunicationState.Opened Then

                SetupCredentials(_GalaxyClient.ClientCredentials)
                _GalaxyClient.Open()
            End If

        Catch ex As Exception
            ' Clearing the cache on any failure means the next call starts over with a new client
            ' rather than retrying a half-built one; the exception is rethrown to the caller.
            _GalaxyClient = Nothing
            Throw ex
        End Try

        Return _GalaxyClient
    End Function

    ''' <summary>
    ''' Lets the owner end the connection explicitly; afterwards the next operation transparently
    ''' reconnects through GalaxyInstance.
    ''' </summary>
    Public Sub CloseChannel()
        If _GalaxyClient IsNot Nothing Then
            If _GalaxyClient.State = ServiceModel.CommunicationState.Opened Then
                _GalaxyClient.Close()
            Else
                _GalaxyClient.Abort()
            End If
            _GalaxyClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills in the Windows credential the channel presents to the service when it opens.
    ''' </summary>
    Private Sub SetupCredentials(ByRef clientCredentials As ServiceModel.Description.ClientCredentials)
        ' If either value is empty the credential is left untouched, so the client's default
        ' Windows credential applies.
        If Not String.IsNullOrEmpty(_username) AndAlso Not String.IsNullOrEmpty(_password) Then
            clientCredentials.Windows.ClientCredential.Domain = _domain
            clientCredentials.Windows.ClientCredential.UserName = _username
            clientCredentials.Windows.ClientCredential.Password = _password
        End If
    End Sub

    ''' <summary>
    ''' Like every forwarding method below, this goes through GalaxyInstance, so a call may open a
    ''' channel first; sErrorInfo is ByRef and receives whatever the service returns in the reply.
    ''' </summary>
    Public Function GetActivities(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetActivities
        Return GalaxyInstance.GetActivities(MODIFIED_DATE, iLimit, sErrorInfo)
    End Function

    ''' <summary>
    ''' iStartRow and iLimit are passed through unchanged; how rows are windowed is decided by the
    ''' service.
    ''' </summary>
    Public Function GetCardholderImages(WHEN_SAVED As String, iLimit As Integer, iStartRow As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderImages
        Return GalaxyInstance.GetCardholderImages(WHEN_SAVED, iLimit, iStartRow, sErrorInfo)
    End Function

    Public Function GetCardholders(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholders
        Return GalaxyInstance.GetCardholders(MODIFIED_DATE, iLimit, sErrorInfo)
    End Function

    Public Function GetCards(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCards
        Return GalaxyInstance.GetCards(MODIFIED_DATE, iLimit, sErrorInfo)
    End Function

    Public Function GetDBConnString() As String Implements IGalaxyAPIService.GetDBConnString
        Return GalaxyInstance.GetDBConnString
    End Function

    Public Function GetAccessGroups(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroups
        Return GalaxyInstance.GetAccessGroups(sErrorInfo)
    End Function

    Public Function GetCardholderAccessGroups(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderAccessGroups
        Return GalaxyInstance.GetCardholderAccessGroups(sLastModified, iLimit, sErrorInfo)
    End Function

    Public Function GetTimeZones(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetTimeZones
        Return GalaxyInstance.GetTimeZones(sErrorInfo)
    End Function

    Public Function GetCardholderLastAccess(ByVal sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderLastAccess
        Return GalaxyInstance.GetCardholderLastAccess(sLastModified, iLimit, sErrorInfo)
    End Function

    Public Function GetAccessGroupsAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsAreas
        Return GalaxyInstance.GetAccessGroupsAreas(sErrorInfo)
    End Function

    Public Function GetAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAreas
        Return GalaxyInstance.GetAreas(sErrorInfo)
    End Function

    Public Function GetAccessGroupsReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsReaders
        Return GalaxyInstance.GetAccessGroupsReaders(sReaderTypeIDs, sErrorInfo)
    End Function

    Public Function GetLoops(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetLoops
        Return GalaxyInstance.GetLoops(sErrorInfo)
    End Function

    Public Function GetReaders(ByVal sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaders
        Return GalaxyInstance.GetReaders(sReaderTypeIDs, sErrorInfo)
    End Function

    Public Function GetReaderTypes(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaderTypes
        Return GalaxyInstance.GetReaderTypes(sErrorInfo)
    End Function

    ''' <summary>
    ''' Forwards a new setup string to the service; the Boolean result and sErrorInfo come back from
    ''' the remote call.
    ''' </summary>
    Public Function SetDBConnString(ByVal SETUP_STRING As String, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SetDBConnString
        Return GalaxyInstance.SetDBConnString(SETUP_STRING, sErrorInfo)
    End Function

    Public Function SendActivity(EMPLOYEE_ID As Integer, CARD_ID As Integer, READER_ID As Integer, TIMESTAMP As DateTime, TRANSACTION_CODE As Integer, SEQUENCE_NUMBER As Integer, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SendActivity
        Return GalaxyInstance.SendActivity(EMPLOYEE_ID, CARD_ID, READER_ID, TIMESTAMP, TRANSACTION_CODE, SEQUENCE_NUMBER, sErrorInfo)
    End Function

    ''' <summary>
    ''' paramColl is ByRef, and WCF returns ByRef parameters in the reply, so after the call the
    ''' caller's list may be the one the service sent back.
    ''' </summary>
    Public Function ExecuteStoredProcedure(sProcName As String, ByRef paramColl As Generic.List(Of GalaxyAPIDBParameter), ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.ExecuteStoredProcedure
       Return GalaxyInstance.ExecuteStoredProcedure(sProcName, paramColl, sErrorInfo)
    End Function

    Public Function GetTotalPictures(WHEN_SAVED As String, ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.GetTotalPictures
        Return GalaxyInstance.GetTotalPictures(WHEN_SAVED, sErrorInfo)
    End Function

    ''' <summary>
    ''' The actual WCF proxy: ClientBase supplies the channel, state and credentials, and each
    ''' method simply relays the call through Channel with its arguments unchanged.
    ''' </summary>
    Private Class GalaxyClient
        Inherits ServiceModel.ClientBase(Of IGalaxyAPIService)
        Implements IGalaxyAPIService

        ''' <summary>
        ''' Binding and address come from GalaxyInstance; the client is not opened here.
        ''' </summary>
        Public Sub New(binding As ServiceModel.Channels.Binding, remoteAddress As ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        ''' <summary>
        ''' Each relay below returns the service's result directly, and ByRef arguments such as
        ''' sErrorInfo are updated from the reply.
        ''' </summary>
        Public Function GetActivities(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetActivities
            Return Channel.GetActivities(MODIFIED_DATE, iLimit, sErrorInfo)
        End Function

        Public Function GetCardholders(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholders
            Return Channel.GetCardholders(MODIFIED_DATE, iLimit, sErrorInfo)
        End Function

        Public Function GetCards(MODIFIED_DATE As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCards
            Return Channel.GetCards(MODIFIED_DATE, iLimit, sErrorInfo)
        End Function

        Public Function GetDBConnString() As String Implements IGalaxyAPIService.GetDBConnString
            Return Channel.GetDBConnString
        End Function

        Public Function SetDBConnString(ByVal SETUP_STRING As String, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SetDBConnString
            Return Channel.SetDBConnString(SETUP_STRING, sErrorInfo)
        End Function

        Public Function GetCardholderImages(WHEN_SAVED As String, iLimit As Integer, iStartRow As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderImages
            Return Channel.GetCardholderImages(WHEN_SAVED, iLimit, iStartRow, sErrorInfo)
        End Function

        Public Function GetAccessGroups(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroups
            Return Channel.GetAccessGroups(sErrorInfo)
        End Function

        Public Function GetTimeZones(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetTimeZones
            Return Channel.GetTimeZones(sErrorInfo)
        End Function

        Public Function GetAccessGroupsAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsAreas
            Return Channel.GetAccessGroupsAreas(sErrorInfo)
        End Function

        Public Function GetAreas(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAreas
            Return Channel.GetAreas(sErrorInfo)
        End Function

        Public Function GetAccessGroupsReaders(sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetAccessGroupsReaders
            Return Channel.GetAccessGroupsReaders(sReaderTypeIDs, sErrorInfo)
        End Function

        Public Function GetCardholderAccessGroups(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderAccessGroups
            Return Channel.GetCardholderAccessGroups(sLastModified, iLimit, sErrorInfo)
        End Function

        Public Function GetCardholderLastAccess(sLastModified As String, iLimit As Integer, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetCardholderLastAccess
            Return Channel.GetCardholderLastAccess(sLastModified, iLimit, sErrorInfo)
        End Function

        Public Function GetLoops(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetLoops
            Return Channel.GetLoops(sErrorInfo)
        End Function

        Public Function GetReaders(ByVal sReaderTypeIDs As String, ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaders
            Return Channel.GetReaders(sReaderTypeIDs, sErrorInfo)
        End Function

        Public Function GetReaderTypes(ByRef sErrorInfo As String) As DataTable Implements IGalaxyAPIService.GetReaderTypes
            Return Channel.GetReaderTypes(sErrorInfo)
        End Function

        Public Function SendActivity(EMPLOYEE_ID As Integer, CARD_ID As Integer, READER_ID As Integer, TIMESTAMP As DateTime, TRANSACTION_CODE As Integer, SEQUENCE_NUMBER As Integer, ByRef sErrorInfo As String) As Boolean Implements IGalaxyAPIService.SendActivity
            Return Channel.SendActivity(EMPLOYEE_ID, CARD_ID, READER_ID, TIMESTAMP, TRANSACTION_CODE, SEQUENCE_NUMBER, sErrorInfo)
        End Function

        Public Function ExecuteStoredProcedure(sProcName As String, ByRef paramColl As Generic.List(Of GalaxyAPIDBParameter), ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.ExecuteStoredProcedure
            Return Channel.ExecuteStoredProcedure(sProcName, paramColl, sErrorInfo)
        End Function

        Public Function GetTotalPictures(WHEN_SAVED As String, ByRef sErrorInfo As String) As Integer Implements IGalaxyAPIService.GetTotalPictures
            Return Channel.GetTotalPictures(WHEN_SAVED, sErrorInfo)
        End Function
    End Class
End Class
