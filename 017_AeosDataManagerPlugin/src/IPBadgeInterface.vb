Imports System.Net.Sockets
Imports Ralvaria.Utilities.modByteFunctions
Imports Ralvaria.Utilities.modGeneral

Public Class IPBadgeHelper
    Dim m_sObjectName As String

    Sub New(sObjectName As String)
        m_sObjectName = sObjectName
    End Sub

    Public Shared Function BuildIPBadgeData(bASCII As Boolean, sBadgeNo As String) As Byte()
        ' We need a card length - depending on ASCII or Hex, it is different (as in, Hex counts in pairs...)
        Dim iCardLength As Integer = 0
        If bASCII Then
            iCardLength = sBadgeNo.Length
        Else
            ' Hex counts in pairs, so an odd digit count rounds up, e.g. "ABC" is 2 bytes and is
            ' padded to "ABC0", giving AB C0.
            iCardLength = (sBadgeNo.Length + 1) \ 2
            If sBadgeNo.Length Mod 2 > 0 Then
                sBadgeNo = sBadgeNo & "0"
            End If
        End If
        ' Check the card's not too long
        If iCardLength <= 0 Or iCardLength > 28 Then
            ' Empty badges and anything over 28 bytes give Nothing, which SendDataToPort reports
            ' as a build failure.
            Return Nothing
        Else
            ' Start building the array
            Dim aData(iCardLength + 3) As Byte
            ' Need four additional bytes - STX, length, checksum and ETX.
            If bASCII Then
                ' ASCII - so just copy the string as ASCII. Best to check this works before deploying though!
                ' Source:
                ' https://www.alicepresence.com/index.php/HID_Proximity_RS232_Interface
                aData(0) = &H2  ' STX
                ' Lengths are capped at 28 (&H1C), so the mask never changes the value.
                aData(1) = (iCardLength And &H1F) ' To get a length, just AND with 11111
                ' The checksum is the XOR of the length byte and every data byte, with STX and ETX
                ' left out. For one byte &H41: 1 Xor &H41 = &H40.
                Dim xor_all As Byte = aData(1)
                For i As Integer = 0 To sBadgeNo.Length - 1
                    aData(2 + i) = Asc(sBadgeNo(i))
                    xor_all = xor_all Xor aData(2 + i)
                Next
                aData(sBadgeNo.Length + 2) = xor_all
                aData(sBadgeNo.Length + 3) = &H3 ' ETX
            Else
                ' HEX - convert the string to a byteArray first
                Dim aBadgeBytesHex As Byte() = HexStringToByteArray(sBadgeNo)
                aData(0) = &H2  ' STX
                aData(1) = (iCardLength And &H1F) ' Same as above.
                Dim xor_all As Byte = aData(1)
                For i As Integer = 0 To aBadgeBytesHex.Length - 1
                    aData(2 + i) = aBadgeBytesHex(i)
                    xor_all = xor_all Xor aData(2 + i)
                Next
                aData(aBadgeBytesHex.Length + 2) = xor_all
                aData(aBadgeBytesHex.Length + 3) = &H3  ' ETX
            End If
            Return aData
        End If
    End Function

    Public Shared Function SendDataToPort(sHostname As String, iPort As Integer, bASCII As Boolean, sBadgeNo As String,
                                          ByRef sRawData As String, ByRef sErr As String) As Boolean
        SendDataToPort = False
        ' Get the data to send
        Dim aiData As Byte() = BuildIPBadgeData(bASCII, sBadgeNo)
        If aiData IsNot Nothing Then
            Try
                ' This is set before connecting, so the caller gets the frame even when the send
                ' fails.
                sRawData = ByteArrayToHexString(aiData, True, -1L, -1L)
                ' Send the data
                Using client As New TcpClient
                    client.Connect(sHostname, iPort)
                    Using ns As NetworkStream = client.GetStream
                        ' No reply is read, so True only means the bytes were written without an
                        ' exception.
                        ns.Write(aiData, 0, aiData.Length)
                    End Using
                End Using
                ' No errors? Great.
                Return True
            Catch ex As Exception
                sErr = GetExceptionText(ex, 25)
            End Try
        Else
            ' This is the caller's text, so an odd hex badge shows without its padding "0".
            sErr = "Could not build badge data for '" & sBadgeNo & "'"
        End If
    End Function
End Class

<Serializable()> Public Class IPBadgeInterfaceModel
    Public Property IPBadgeType As String
    Public Property DoorOrReader As String
    Public Property ASCII As Boolean
    Public Property IPAddress As String
    ''' <summary>
    ''' The port is kept as text, but SendDataToPort needs an Integer.
    ''' </summary>
    Public Property Port As String
    Public Property CardType As String
    Public Property IdentifierTypePrefix As String = ""
    Public Property PadZeroesLength As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(IPBadgeType As String, DoorOrReader As String, ASCII As Boolean, IPAddress As String, Port As String, CardType As String, IdentifierTypePrefix As String, PadZeroesLength As Integer)
        Me.IPBadgeType = IPBadgeType
        Me.DoorOrReader = DoorOrReader
        Me.ASCII = ASCII
        Me.IPAddress = IPAddress
        Me.Port = Port
        Me.CardType = CardType
        Me.IdentifierTypePrefix = IdentifierTypePrefix
        Me.PadZeroesLength = PadZeroesLength
    End Sub
End Class
