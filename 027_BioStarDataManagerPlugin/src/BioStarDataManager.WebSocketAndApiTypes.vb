Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports SuperSocket.ClientEngine
Imports Ralvaria.Models
Imports Ralvaria.Forms
#Disable Warning IDE0051
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.CommonMethods
Imports Ralvaria.Utilities.RegistryEncryption
Imports WebSocket4Net
Imports Ralvaria.Utilities.Logging

Partial Public Class BioStarDataManager
    Inherits DataManagerBase.cBaseDataManager

    Public Overrides Sub StartWatchingTables()
        Try

            If Not (m_bActivitiesFromDM Or m_bPullOccupancy) Then Me.RaiseLoggedEvent("BioStar DM Needs to Pull Occupancy or Activites to Watch Tables", LOG_TYPE.ERROR) : Exit Sub

            GetBioStarAPILogin("/login", True)

            MyBase.StartWatchingTables()

            'If using Cloud mode, plugin should work just fine if M_BUseCloud is utilized
            Dim sURL = "ws://"
            If m_bWebSocketSSL Then sURL = "wss://"
            sURL &= m_sServer & IIf(m_bUseCloud, "", ":" & m_sServerPort) & "/wsapi"

            'SSL.

            If String.IsNullOrEmpty(m_sSSLCertPath) Then Me.RaiseLoggedEvent("Save SSL Cert path from BioStar DM settings to be able to listen for events!", LOG_TYPE.ERROR) : Exit Sub
            Dim cert As New X509Certificate(m_sSSLCertPath)

            'use for remote http access:
            wsWatcher = New WebSocket(sURL, Nothing, WebSocketVersion.Rfc6455)

            AddHandler wsWatcher.MessageReceived, AddressOf WebSocketClientMessage
            AddHandler wsWatcher.Closed, AddressOf WebsocketConnectionClosed
            AddHandler wsWatcher.Error, AddressOf WebsocketConnectionError
            AddHandler wsWatcher.Opened, AddressOf WebsocketConnectionOpened

            wsWatcher.Security.AllowCertificateChainErrors = False
            wsWatcher.Security.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12

            Dim coll As New X509CertificateCollection
            coll.Add(cert)
            wsWatcher.Security.Certificates = coll

            wsWatcher.EnableAutoSendPing = True
            wsWatcher.NoDelay = True
            wsWatcher.Open()

            Thread.Sleep(5000)

            If wsWatcher.State = WebSocketState.Open Then
                Me.RaiseLoggedEvent("Websocket Opened.", LOG_TYPE.DEBUG)

            Else
                Me.RaiseLoggedEvent("Not opened?!", LOG_TYPE.DEBUG)

            End If

        Catch ex As Exception
            Me.RaiseLoggedEvent(ex.Message, LOG_TYPE.ERROR)
        End Try
    End Sub

    Private Sub WebsocketConnectionError(sender As Object, e As ErrorEventArgs)
        Me.RaiseLoggedEvent(e.ToString, LOG_TYPE.ERROR)
    End Sub

    Private Sub WebsocketConnectionOpened(sender As Object, e As EventArgs)
        wsWatcher.Send("bs-session-id=" & m_sBsSessionID)
        Dim sData = GetBioStarAPIStringData("/events/start", True)
        Me.RaiseLoggedEvent("RESPONSE :" & sData, LOG_TYPE.DEBUG)
    End Sub

    Private Sub WebsocketConnectionClosed(sender As Object, e As EventArgs)
        Me.RaiseLoggedEvent("Connection Closed" & e.ToString, LOG_TYPE.ERROR)
    End Sub

    Private Sub WebSocketClientMessage(sender As Object, e As MessageReceivedEventArgs)
        If m_bOverlyVerboseAPIData Then Me.RaiseLoggedEvent("MESSAGE FROM BIOSTAR : " & e.Message, LOG_TYPE.DEBUG)

        Dim sRawData = ""
        Dim bProcess = True

        Dim obj = JObject.Parse(e.Message)

        If obj.ContainsKey("Event") Then
            If obj("Event") IsNot Nothing Then
                Dim evdata As JObject = obj("Event")
                If evdata IsNot Nothing Then


                    If m_bEnableMSMQ Then
                        InsertSoftwareEventObjectIntoMessageQueue(evdata, "", False)
                    Else

                        Dim aData As New List(Of BaseData)

                        ProcessEventObj(evdata, aData, bProcess, sRawData)

                        If aData.Count > 0 Then RaiseMessageQueueDataChanged(aData)
                    End If
                End If
            End If


        End If

    End Sub



    Public Overrides Sub StopWatchingTables()
        If wsWatcher IsNot Nothing Then
            wsWatcher.Close()
            wsWatcher.Dispose()
            wsWatcher = Nothing
        End If
    End Sub



    Public Function GetHandheldList(ByRef sErr As String) As List(Of ReaderData)
        Dim cData As List(Of ReaderData) = Nothing

        If m_cXPEClient Is Nothing Then
            sErr = "Error getting handheld list. Please add XPE Client Login in Data Manager Settings"
            Return cData
        End If

        cData = m_cXPEClient.GetAllHandhelds(sErr)
        Return cData
    End Function

    Public Class BioStarLogin
        Public user_id As String = ""
        Public password As String = ""

        Public Sub New(userid As String, pwd As String)
            Me.user_id = userid
            Me.password = pwd
        End Sub
    End Class


    Public Class BioStarSSLLogin
        Public User As User
        Public Sub New(userid As String, pwd As String)
            Me.User = New User()
            Me.User.login_id = userid
            Me.User.password = pwd
        End Sub
    End Class

    Public Class User
        Public login_id As String = ""
        Public password As String = ""
    End Class

    Public Class EventSearch
        Public datetime As String()
        Public device_id As Long()
        Public event_type_code As String()
        Public limit As Integer
        Public offset As Integer
        Public user_id As String()

        Public Sub New(datesToSearch As String())
            datetime = datesToSearch
        End Sub
    End Class


    Enum EventTypesAccessDenied
        VERIFY_FAIL = &H1100

        ' Regarded as an access Denied. 0x1101
        VERIFY_FAIL_ID = 4353

        ' Regarded as an access Denied. 0x1102
        VERIFY_FAIL_CARD = 4354

        ' Regarded as an access Denied. 0x1103
        VERIFY_FAIL_PIN = 4355

        ' Regarded as an access Denied. 0x1403
        IDENTIFY_FAIL_PIN = 5123

        ' Regarded as an access Denied. 0x1404
        IDENTIFY_FAIL_FINGERPRINT = 5124

        ' Regarded as an access Denied. 0x1405
        IDENTIFY_FAIL_FACE = 5125

        ' Regarded as an access Denied. 0x1701 Authentication Timeout
        DUAL_AUTH_FAIL_TIMEOUT = 5889

        ' Regarded as an access Denied. 0x1702 Rejected by Access Group
        DUAL_AUTH_FAIL_ACCESS_GROUP = 5890

        ' Access Denied
        ACCESS_DENIED = 6400

        ' Access Denied due to Access Group. 0x1901
        ' BioStar 2.5.4 Patch 1 and later, BioStar 2.6.2 and later according to new access control
        ACCESS_DENIED_ACCESS_GROUP = 6401

        ' Access Denied due to Disabled Card 0x1902
        ACCESS_DENIED_DISABLED = 6402

        ' Access Denied due to Expired 0x1903
        ACCESS_DENIED_EXPIRED = 6403

        'Access Denied due to blacklist 0x1904
        ACCESS_DENIED_ON_BLACKLIST = 6404

        ' Access Denied due to APB 0x1905
        ACCESS_DENIED_APB = 6405

        ' Regarded as an access Denied 0x1908
        ACCESS_EXCUSED_SOFT_APB = 6408
        ' Not an access attempt: no score.
        TA_NOT_USED_TA_NOT_MATCH_AUTH_MODE = &H1B00

    End Enum
    Enum EventTypesAccessGranted
        ' Verification Success
        VERIFY_SUCCESS = 4096   ' 0x1000

        ' Verification Success by ID+PIN
        VERIFY_SUCCESS_ID_PIN = 4097

        ' Verification Success by ID+Fingerprint
        VERIFY_SUCCESS_ID_FINGERPRINT = 4098

        ' Verification Success by ID+Fingerprint+PIN
        VERIFY_SUCCESS_ID_FINGERPRINT_PIN = 4099

        ' Verification Success by ID+Face 0x1004
        VERIFY_SUCCESS_ID_FACE = 4100

        ' Verification Success by ID+Face+PIN 0x1005
        VERIFY_SUCCESS_ID_FACE_PIN = 4101

        ' Verification Success by CSN Card 0x1006
        VERIFY_SUCCESS_CARD = 4102

        ' Verification Success by CSN Card+PIN 0x1007
        VERIFY_SUCCESS_CARD_PIN = 4103

        ' Verification Success by CSN Card+Fingerprint 0x1008
        VERIFY_SUCCESS_CARD_FINGERPRINT = 4104

        ' Verification Success by CSN Card+Fingerprint+PIN 0x1009
        VERIFY_SUCCESS_CARD_FINGERPRINT_PIN = 4105

        ' Verification Success by CSN Card+Face 0x100A
        VERIFY_SUCCESS_CARD_FACE = 4106

        ' Verification Success by CSN Card+Face+PIN 0x100B
        VERIFY_SUCCESS_CARD_FACE_PIN = 4107

        VERIFY_SUCCESS_CARD_FACE_FINGER = &H1010  ' 0x1010
        VERIFY_SUCCESS_CARD_FINGER_FACE = &H1011    ' 0x1011
        VERIFY_SUCCESS_ID_FACE_FINGER = &H1012  ' 0x1012
        VERIFY_SUCCESS_ID_FINGER_FACE = &H1013  ' 0x1013

        ' Verification Success by Mobile CSN Card 0x1016
        VERIFY_SUCCESS_MOBILE_CARD = &H1016 '0x1016
        VERIFY_SUCCESS_MOBILE_CARD_PIN = &H1017 ' 0x1017
        VERIFY_SUCCESS_MOBILE_CARD_FINGER = &H1018  ' 0x1018
        VERIFY_SUCCESS_MOBILE_CARD_FINGER_PIN = &H1019  ' 0x1019
        VERIFY_SUCCESS_MOBILE_CARD_FACE = &H101A    ' 0x101A
        VERIFY_SUCCESS_MOBiLE_CARD_FACE_PIN = &H101B    ' 0x101B
        VERIFY_SUCCESS_MOBILE_CARD_FACE_FINGER = &H1020 ' 0x1020
        VERIFY_SUCCESS_MOBILE_CARD_FINGER_FACE = &H1021 ' 0x1021

        ' Verification Duress by ID+fingerprint 0x1202
        VERIFY_DURESS_ID_FINGERPRINT = &H1202   ' 0x1202

        ' Verification Duress by ID+fingerprint+PIN 0x1203
        VERIFY_DURESS_ID_FINGERPRINT_PIN = &H1203   ' 0x1203

        ' Verification Duress by Card+fingerprint 0x1208
        VERIFY_DURESS_CARD_FINGERPRINT = &H1208 ' 0x1208

        ' Verification Duress by Card+fingerprint+PIN 0x1209
        VERIFY_DURESS_CARD_FINGERPRINT_PIN = &H1209 ' 0x1209

        VERIFY_DURESS_CARD_FACE_FINGER = &H1210 ' 0x1210

        VERIFY_DURESS_CARD_FINGER_FACE = &H1211 ' 0x1211

        VERIFY_DURESS_ID_FACE_FINGER = &H1212   ' 0x1212
        VERIFY_DURESS_ID_FINGER_FACE = &H1213   ' 0x1213

        VERIFY_DURESS_MOBILE_CARD_FINGER = &H1218  ' 0x1218
        VERIFY_DURESS_MOBILE_CARD_FINGER_PIN = &H1219   ' 0x1219

        VERIFY_DURESS_MOBILE_CARD_FACE_FINGER = &H1220  ' 0x1220
        VERIFY_DURESS_MOBILE_CARD_FINGER_FACE = &H1221  ' 0x1221

        IDENTIFY_SUCCESS = &H1300   ' 0x1300
        ' Identification Success by fingerprint
        IDENTIFY_SUCCESS_FINGERPRINT = &H1301   ' 0x1301

        ' Identification Success by fingerprint+PIN 0x1302
        IDENTIFY_SUCCESS_FINGERPRINT_PIN = &H1302   ' 0x1302

        'Identification Success by Face 0x1303
        IDENTIFY_SUCCESS_FACE = &H1303 ' 0x1303

        'Identification Success by Face+PIN 0x1304
        IDENTIFY_SUCCESS_FACE_PIN = &H1304 ' 0x1304

        IDENTIFY_SUCCESS_FACE_FINGER = &H1305   ' 0x1305
        IDENTIFY_SUCCESS_FACE_FINGER_PIN = &H1306   ' 0x1306
        IDENTIFY_SUCCESS_FINGER_FACE = &H1307   ' 0x1307
        IDENTIFY_SUCCESS_FINGER_FACE_PIN = &H1308   ' 0x1308


        IDENTIFY_DURESS_FINGERPRINT = &H1501    ' 0x1501
        IDENTIFY_DURESS_FINGERPRINT_PIN = &H1502    ' 0x1502

        IDENTIFY_DURESS_FACE_FINGER = &H1505    ' 0x1505
        IDENTIFY_DURESS_FACE_FINGER_PIN = &H1506    ' 0x1506

        IDENTIFY_DURESS_FINGER_FACE = &H1507    ' 0x1507
        IDENTIFY_DURESS_FINGER_FACE_PIN = &H1508    ' 0x1508

        UPDATE_SUCCESS = &H2200
        DELETE_SUCCESS = &H1301
        ' Door opened by its exit button: no score.
        TA_DOOR_OPEN_BY_EXIT_BUTTON = &H5900

    End Enum
End Class

    Public Class QueryRequest
        Public Property Query As QueryData
    End Class

    Public Class QueryData
        Public Property limit As Integer
        Public Property offset As Integer
        Public Property conditions As List(Of Condition)
        Public Property orders As List(Of Order)
    End Class

    Public Class Condition
        Public Property column As String
        <Newtonsoft.Json.JsonProperty("operator")>
        Public Property operatorCode As Integer
        Public Property values As List(Of Object)
    End Class

    Public Class Order

        ''' <summary>
        ''' Which column to sort
        ''' </summary>
        Public Property column As String

        ''' <summary>
        ''' True to sort in descending order, False to sort in ascending order
        ''' </summary>
        Public Property descending As Boolean

    End Class
