' Forwards access-control activity records to an external system by one of two transports. One
' sends a badge number alone to a mapped IP address and port; the other sends a pipe-delimited
' createEvent message over a threaded TCP client. AddActivity finds the badge type in the
' database, picks a transport, and can fall back from the IP badge path to the socket path. Both
' transports look up their settings in tables keyed by badge type: m_htSocketInterfaceSettings,
' and m_htIPBadgeSettings, which is also keyed by direction and door or reader.
' SocketInterfaceModel holds one socket mapping and its live sending client, which XML
' serialization skips.
Imports DataManagerBase.modDataManagerEnums
Imports DataManagerBase
Imports System.Data.Common
Imports Ralvaria.Models.modXPEModelDataTypes
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Forms
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Net.Mail
Imports System.Xml

Partial Public Class AeosDataManager
    Inherits cBaseDataManager

    Public Enum AuthSubject As Integer
        Template = 0
        EntranceGroup = 1
        Entrance = 2
    End Enum

    Public Enum EventType As Integer
        BadgeAccessEvent = 5
        BadgeNoAccessEvent = 40
    End Enum

    Public Enum UnitOfAuthType As Integer
        OnLine = 0
    End Enum

    ''' <summary>
    ''' Returns RESULT_DBFAILURE when the badge query fails. Returns RESULT_BADACTIVITY when no
    ''' badge row is found and no default identifier type is set. Otherwise it returns the result of
    ''' whichever transport sends the activity.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim eResult As ACTIVITY_RESULT = ACTIVITY_RESULT.RESULT_FAILURE

        ' Alarm activities are turned down before any database work is done.
        If TypeOf obj Is AlarmActivityData Then
            ' Alarms not currently supported so ignore these
            Return ACTIVITY_RESULT.RESULT_FAILURE
        End If

        Dim lBadgeInfo As DataRowCollection = Nothing
        Dim sBadgeTypeID As String

        ' With no badge id (zero or negative), the badge is matched by number and owning user
        ' through parameters, and soft-deleted badges are skipped. With an id, the badge is read
        ' directly by that id.
        If obj.badge_id <= 0 Then
            Dim lParams As New List(Of DbParameter)() From {
                g_dbConn.NewDbParameter("badge_no", DbType.String, obj.badge_no),
                g_dbConn.NewDbParameter("user_id", DbType.Int32, obj.user_id)
            }
            Dim dt = g_dbConn.GetDataTableBySQL("SELECT badge_types.id as badge_type_id, badge_types.name as badge_type_name FROM badges LEFT JOIN badge_types on badge_types.id = badges.badge_type_id where badges.deleted_at IS NULL and badges.badge_no = @badge_no AND badges.user_id = @user_id ", lParams, conn, trans, sErr)
            ' If the query returns Nothing, lBadgeInfo stays Nothing, and the check below reports
            ' a database failure.
            If (dt IsNot Nothing) Then lBadgeInfo = dt.Rows
        Else
            lBadgeInfo = g_dbConn.GetDataRowsBySQL("SELECT badge_types.id as badge_type_id, badge_types.name as badge_type_name FROM badges LEFT JOIN badge_types on badge_types.id = badges.badge_type_id where badges.id = " & obj.badge_id, conn, trans, sErr)
        End If

        If lBadgeInfo Is Nothing Then
            ' Database failure. Let activity push handle
            Return ACTIVITY_RESULT.RESULT_DBFAILURE
        ElseIf (lBadgeInfo.Count = 0) AndAlso (m_iDefaultIdentifierType <= 0) Then
            ' Send bad activity
            sErr = "Badge not found for activity"
            Return ACTIVITY_RESULT.RESULT_BADACTIVITY
        End If

        Dim sBadgeTypeName As String
        sBadgeTypeName = ""

        ' Reached with no rows only when m_iDefaultIdentifierType is above zero. The default then
        ' serves as the type id and the type name stays empty.
        If lBadgeInfo.Count = 0 Then
            ' The integer is turned into a string, for example 3 becomes "3", because that string
            ' is the key the mapping lookups use.
            sBadgeTypeID = m_iDefaultIdentifierType
        Else
            ' A badge with no type yields NULL through the LEFT JOIN, which becomes "-1". Whether
            ' that succeeds then depends on a mapping existing for key "-1".
            sBadgeTypeID = NullToInteger(lBadgeInfo(0)("badge_type_id"), -1)
            sBadgeTypeName = NullToString(lBadgeInfo(0)("badge_type_name"), "")
        End If

        If sBadgeTypeID IsNot Nothing Then

            If m_bUseIPBadge Then

                ' The caller's connection and transaction are not passed on, so the IP badge door
                ' lookup runs outside any open transaction.
                eResult = AddActivityViaIPBadge(sBadgeTypeID, obj, sErr, Nothing, Nothing)

                ' Only a retryable error or a plain failure falls back to sockets. That plain
                ' failure includes an activity rejected as too old. RESULT_BADACTIVITY, such as a
                ' missing ipBadge mapping, is returned without trying the socket path.
                If (m_bFallbackToSocketInterface) AndAlso ((eResult = ACTIVITY_RESULT.RESULT_DATABASEERROR) OrElse (eResult = ACTIVITY_RESULT.RESULT_FAILURE)) Then
                    eResult = AddActivityViaSockets(sBadgeTypeID, sBadgeTypeName, obj, sErr, conn, trans)
                End If
            Else
                eResult = AddActivityViaSockets(sBadgeTypeID, sBadgeTypeName, obj, sErr, conn, trans)
            End If
        Else
            eResult = ACTIVITY_RESULT.RESULT_BADACTIVITY
            sErr = "No Badge Type found "
        End If

        Return eResult
    End Function

    ''' <summary>
    ''' Succeeds only when the reply from the external system contains "response:true;".
    ''' Configuration problems return RESULT_BADACTIVITY. Connection and login problems return
    ''' RESULT_DATABASEERROR so the activity can be tried again.
    ''' </summary>
    Public Function AddActivityViaSockets(sBadgeTypeID As String, sBadgeTypeName As String, obj As ActivityData, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim eResult As ACTIVITY_RESULT = ACTIVITY_RESULT.RESULT_FAILURE

        ' An empty table and a missing badge type key are both treated as bad activities rather
        ' than retryable errors.
        If (m_htSocketInterfaceSettings.Count < 1) Then
            'We don't have any Socket interface settings, so don't attempt to send socket messages
            sErr = "No Socket interface mapping added."
            Return ACTIVITY_RESULT.RESULT_BADACTIVITY
        ElseIf (Not (m_htSocketInterfaceSettings.ContainsKey(sBadgeTypeID))) Then
            sErr = "Socket interface mapping not found for " & sBadgeTypeName
            Return ACTIVITY_RESULT.RESULT_BADACTIVITY
        Else
            Dim sbSocketInterfaceSettings As SocketInterfaceModel = m_htSocketInterfaceSettings(sBadgeTypeID)

            'Check that we have the Socket interface details correct
            If (sbSocketInterfaceSettings Is Nothing) Then
                sErr = "Socket Interface Value Not Correct"
                Return ACTIVITY_RESULT.RESULT_BADACTIVITY
            End If

            'Make sure that we have a DataSendingthread
            If (sbSocketInterfaceSettings.SendingEventsClient Is Nothing) Then
                ' If SendingEventsClient is still Nothing after this call, the connection checks
                ' below are skipped. The send attempt inside the Try then raises, which gives
                ' RESULT_FAILURE.
                Me.StartActivitySendingObject()
            End If

            If (sbSocketInterfaceSettings.SendingEventsClient IsNot Nothing) Then
                If Not sbSocketInterfaceSettings.SendingEventsClient.Connected Then
                    'We are not connected, so don't try to send the Activity
                    sErr = "Socket Connection for Sending Events is not Connected"
                    Return ACTIVITY_RESULT.RESULT_DATABASEERROR
                ElseIf Not sbSocketInterfaceSettings.SendingEventsClient.LoggedIn Then
                    'We are connected, but not Logged In, so hopefully the attempt to Login handles this and this activity should still be valiid
                    'So return Database error to try again later
                    sErr = "Socket Connection for Sending Events is not Logged In"
                    Return ACTIVITY_RESULT.RESULT_DATABASEERROR
                End If
            End If

            Dim sResponse As String = ""

            ' Granted activities keep this reason code, and denied ones replace it further down.
            Dim sReason As String = "1015"

            Dim sBadgeNo As String = obj.badge_no

            Dim sRawBadgeData As String = ParseURL(obj.full_text, "raw_badge_data")

            ' The badge is read again by badge_id and exactly one row is required. So this path
            ' needs a badge id that matches an existing row.
            Dim BadgeInfo As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT badges.id, badges.badge_no, badge_types.name as badge_type_name 
                                                        FROM badges LEFT JOIN badge_types on badge_types.id = badges.badge_type_id where badges.id=" & obj.badge_id, conn, trans, sErr)

            If BadgeInfo Is Nothing Then
                'This is a database error, so let the Push Activities handle this
                Return ACTIVITY_RESULT.RESULT_DBFAILURE
            ElseIf BadgeInfo.Count <> 1 Then
                sErr = "Activity invalid badge data"
                Return ACTIVITY_RESULT.RESULT_BADACTIVITY
            End If

            ' The badge number stored in the database replaces the one carried on the activity.
            sBadgeNo = NullToString(BadgeInfo(0)("badge_no"), "")
            Dim sBadgeType As String = NullToString(BadgeInfo(0)("badge_type_name"), "")

            Dim sDoorName As String = ""
            Dim bEntryDoor As Boolean = False
            Dim sReaderUsedDescription As String = ""
            Dim sReaderAepuName As String = sbSocketInterfaceSettings.AEPUName

            Dim sZoneChangeReaderAepuName = ""

            ' Muster activities have no door. The muster reader's name serves as both the door
            ' name and the reader description, and the direction is later forced to out.
            If TypeOf obj Is MusterActivityData Then
                Dim m_reader As ReaderData = getExternalMusterReaderId(obj, conn, trans, sErr)
                If m_reader IsNot Nothing Then
                    sReaderUsedDescription = m_reader.name
                    sDoorName = m_reader.name
                Else
                    sErr = "No Muster Reader Selected for Activity Push"
                    Return ACTIVITY_RESULT.RESULT_BADACTIVITY
                End If
            Else
                ' The door is joined to its external entry and exit readers. Each reader's
                ' external_data_3 column supplies the AEPU name used when messages go to
                ' individual access points.
                Dim lDoorInfo As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT *,entry_reader.name as entry_reader_name, exit_reader.name as exit_reader_name, entry_reader.external_data_3 as entry_reader_aepu, exit_reader.external_data_3 as exit_reader_aepu FROM doors LEFT JOIN readers as entry_reader on entry_reader.id = doors.external_entry_reader_id LEFT JOIN readers as exit_reader on exit_reader.id = doors.external_exit_reader_id  where doors.id=" & obj.door_id, conn, trans, sErr)
                If lDoorInfo Is Nothing Then
                    'This is a database error, so let the Push Activities handle this
                    Return ACTIVITY_RESULT.RESULT_DBFAILURE
                ElseIf lDoorInfo.Count > 0 Then
                    sDoorName = NullToString(lDoorInfo(0)("name"), "")
                    ' An activity counts as an entry when it ends in the door's zone_2. For
                    ' example, zone_2_id 7 with zone_end_id 7 picks the entry reader. A NULL
                    ' zone_2_id becomes -1, which matches no positive zone, so the exit reader is
                    ' picked.
                    bEntryDoor = NullToInteger(lDoorInfo(0)("zone_2_id"), -1) = obj.zone_end_id
                    ' Zone and Readers are reversed due to user screen zone definitons
                    If bEntryDoor Then
                        sReaderUsedDescription = NullToString(lDoorInfo(0)("entry_reader_name"), "")
                        sZoneChangeReaderAepuName = NullToString(lDoorInfo(0)("entry_reader_aepu"), "")
                    Else
                        sReaderUsedDescription = NullToString(lDoorInfo(0)("exit_reader_name"), "")
                        sZoneChangeReaderAepuName = NullToString(lDoorInfo(0)("exit_reader_aepu"), "")
                    End If
                ElseIf lDoorInfo.Count <> 1 Then
                    sErr = "Activity invalid door data"
                    Return ACTIVITY_RESULT.RESULT_BADACTIVITY
                End If
            End If

            Dim sDirectionType As String = sDirectionUnknown

            If TypeOf obj Is MusterActivityData Then
                sDirectionType = sDirectionOut
            Else
                If bEntryDoor Then
                    sDirectionType = sDirectionIn
                Else
                    sDirectionType = sDirectionOut
                End If

                ' When set, the message names the specific reader: its name and AEPU replace the
                ' door name and the mapping's AEPU. Muster activities never reach this step.
                If m_bSendSocketsToAccessPoints Then
                    sDoorName = sReaderUsedDescription
                    sReaderAepuName = sZoneChangeReaderAepuName
                End If
            End If

            If Not (obj.entry_granted) Then
                If String.IsNullOrEmpty(sResponse) Then
                    sReason = "1121"
                Else
                    sReason = "1131"
                End If
            End If

            Dim sMsg As String = ""

            ' Fields in order are: AEOS, 210, aepu:door, reason, local date, local time, prefix
            ' plus badge number, two empty fields, direction, and a final empty field. For
            ' example, AEPU "AP1", door "Lobby", prefix "X" and badge "123" give
            ' "AEOS|210|AP1:Lobby|1015|date|time|X123|||direction||".
            sMsg &= "AEOS|"
            sMsg &= "210|"
            sMsg &= sReaderAepuName & ":" & sDoorName & "|"
            sMsg &= sReason & "|"
            ' Date and time go as separate local-time fields, formatted as yyyyMMdd and HHmmss.
            sMsg &= obj.timestamp.ToLocalTime.ToString("yyyyMMdd") & "|"
            sMsg &= obj.timestamp.ToLocalTime.ToString("HHmmss") & "|" 'HHmmss
            sMsg &= sbSocketInterfaceSettings.IdentifierTypePrefix & sBadgeNo & "|"
            sMsg &= "|"
            sMsg &= "|"
            sMsg &= sDirectionType & "|"
            sMsg &= "|"

            Dim sResult As String = ""
            ' The payload is wrapped as createEvent(...); and ends with a carriage return only,
            ' not CR LF.
            Dim sMessage As String = "createEvent(" & sMsg & ");" & vbCr

            Try

                sResult = sbSocketInterfaceSettings.SendingEventsClient.SendActivity(sMessage)
                ' The reply is lowercased before matching, so any casing of "response:true;"
                ' anywhere in it counts. Any other reply returns RESULT_FAILURE, with both the
                ' reply and the message placed in sErr.
                If sResult.ToLower.Contains("response:true;") Then

                    eResult = ACTIVITY_RESULT.RESULT_SUCCESS

                    Dim sLogMsg As String = "Socket Activity Sent for '" & sbSocketInterfaceSettings.IdentifierTypePrefix & sBadgeNo & "' to " & sbSocketInterfaceSettings.AEPUIp & ":" & sbSocketInterfaceSettings.AEPUPort
                    If m_bVerboseTCP Then
                        sLogMsg &= vbCrLf & "Activity Sent: " & sMessage & vbCrLf & "Response:" & sResult
                    End If
                    RaiseLoggedEvent(sLogMsg, LOG_TYPE.INFORMATION)

                Else
                    eResult = ACTIVITY_RESULT.RESULT_FAILURE
                    sErr = "Socket Activity Sent Error '" & sResult & "' for " & sMessage
                End If
            Catch ex As Exception
                eResult = ACTIVITY_RESULT.RESULT_FAILURE
                sErr = "ERROR SENDING ACTIVITY:" & GetExceptionText(ex, 25)
            End Try

            Return eResult
        End If
    End Function

    ''' <summary>
    ''' Sends only the formatted badge number, not an event message, to an IP and port chosen by
    ''' direction, badge type and door or reader. A failed send returns RESULT_DATABASEERROR, which
    ''' lets AddActivity try sockets.
    ''' </summary>
    Public Function AddActivityViaIPBadge(sBadgeTypeID As String, obj As ActivityData, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim eResult As ACTIVITY_RESULT = ACTIVITY_RESULT.RESULT_FAILURE

        ' A timeout of zero or less turns this check off. For example, with a 60 second timeout,
        ' an activity 90 seconds old returns RESULT_FAILURE. The age is measured from UTC now.
        If m_iActivityTimeout > 0 Then
            Dim ts As TimeSpan = Now.ToUniversalTime() - obj.timestamp
            If ts > TimeSpan.FromSeconds(m_iActivityTimeout) Then
                sErr = "Activity was too old to send."
                Return ACTIVITY_RESULT.RESULT_FAILURE
            End If
        End If

        If String.IsNullOrEmpty(obj.badge_no) Then
            sErr = "Badge empty for activity."
            Return ACTIVITY_RESULT.RESULT_BADACTIVITY
        End If

        Dim sLookup As String = ""

        ' Lookup keys look like "MUSTER;3;12", using the reader id, or "ENTRY;3;5" and "EXIT;3;5",
        ' using the door id. Here 3 stands for the badge type id.
        If TypeOf obj Is MusterActivityData Then
            sLookup = "MUSTER;" & sBadgeTypeID & ";" & obj.reader_id
        Else
            Dim iZone2Id As Integer = -1
            ' A failed or empty door lookup does not stop the send. iZone2Id stays -1, so the key
            ' becomes EXIT unless zone_end_id is also -1.
            Dim lDoorInfo As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * FROM doors where id=" & obj.door_id, conn, trans, sErr)
            If lDoorInfo IsNot Nothing AndAlso lDoorInfo.Count > 0 Then
                iZone2Id = NullToInteger(lDoorInfo(0)("zone_2_id"), -1)
            End If

            Dim sCheck As String = "ENTRY"
            If iZone2Id <> obj.zone_end_id Then
                sCheck = "EXIT"
            End If
            sLookup = sCheck & ";" & sBadgeTypeID & ";" & obj.door_id
        End If


        ' A missing mapping is a bad activity. AddActivity does not retry it through sockets.
        If Not m_htIPBadgeSettings.ContainsKey(sLookup) Then
            sErr = "ipBadge mapping not found for " & sLookup & vbCrLf
            Return ACTIVITY_RESULT.RESULT_BADACTIVITY
        Else
            Dim oIpBadge As IPBadgeInterfaceModel = CType(m_htIPBadgeSettings(sLookup), IPBadgeInterfaceModel)

            If (oIpBadge Is Nothing) Then
                sErr = "ipBadge IP/Port Value Not Correct"
                Return ACTIVITY_RESULT.RESULT_BADACTIVITY
            End If

            Dim bIsAscii As Boolean = oIpBadge.ASCII
            Dim sAddress As String = oIpBadge.IPAddress
            Dim sPort As String = oIpBadge.Port
            Dim sMessage As String = ""

            ' SendDataToPort returns its message text through sMessage and its error text through
            ' sErr. Verbose logging adds sMessage to the log line.
            If IPBadgeHelper.SendDataToPort(sAddress, sPort, bIsAscii, BuildBadgeNoToSend(oIpBadge.IdentifierTypePrefix, oIpBadge.PadZeroesLength, obj.badge_no), sMessage, sErr) Then

                eResult = ACTIVITY_RESULT.RESULT_SUCCESS

                Dim sLogMsg As String = "ipBadge Activity Sent for '" & obj.badge_no & "' to " & sAddress & ":" & sPort
                If m_bVerboseTCP Then
                    sLogMsg &= " " & sMessage
                End If
                RaiseLoggedEvent(sLogMsg, LOG_TYPE.INFORMATION)
            Else
                eResult = ACTIVITY_RESULT.RESULT_DATABASEERROR
            End If

            Return eResult
        End If

    End Function

    ''' <summary>
    ''' Left-pads the badge number with zeros up to the given length, then adds the prefix, which
    ''' does not count toward that length. For example, prefix "X", length 6 and "123" give
    ''' "X000123". Longer numbers are left unchanged, and a length of zero or less skips padding.
    ''' </summary>
    Private Function BuildBadgeNoToSend(sPrefix As String, iPadZeroesLength As Integer, sBadgeNo As String) As String
        If iPadZeroesLength <= 0 Then
            Return sPrefix & sBadgeNo
        End If

        Dim sPadBadge As String = sBadgeNo

        Do While sPadBadge.Length < iPadZeroesLength
            sPadBadge = "0" & sPadBadge
        Loop
        Return sPrefix & sPadBadge
    End Function

    ''' <summary>
    ''' Returns the value of a named query-style parameter, or "" when it is absent. The name is
    ''' matched case-insensitively after "&amp;", then "?", then "/", and the value runs up to the
    ''' next "&amp;" or the end. For example, "a?x=1&amp;raw_badge_data=AB&amp;y=2" gives "AB".
    ''' </summary>
    Private Shared Function ParseURL(ByVal sURL As String, ByVal sSection As String) As String
        Dim iStart As Integer = 0
        Dim iFinish As Integer = 0
        Dim sReturn As String = ""

        iStart = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If iStart <= 0 Then
            iStart = InStr(sURL, "?" & sSection & "=", CompareMethod.Text)
            If iStart <= 0 Then
                iStart = InStr(sURL, "/" & sSection & "=", CompareMethod.Text)
            End If
        End If
        If iStart > 0 Then
            ' InStr is 1-based and points at the leading delimiter. Adding the name length plus 2
            ' skips the delimiter and "=" to land on the first value character.
            iStart = iStart + (Len(sSection) + 2)
            iFinish = InStr(iStart, sURL, "&", CompareMethod.Text)
            If iFinish <= 0 Then
                iFinish = Len(sURL) + 1
            End If
            sReturn = Mid(sURL, iStart, iFinish - iStart)
        End If

        ParseURL = sReturn
    End Function

    ''' <summary>
    ''' Every LISTS value gets an empty list, both the named cases and the default.
    ''' </summary>
    Public Overrides Function GetTableDataFields(ByVal iList As LISTS) As List(Of String)
        Dim out As New List(Of String)

        Select Case iList
            Case LISTS.GROUPS_USERS, LISTS.ZONES, LISTS.DOORS
                Return out
            Case Else
                Return New List(Of String)
        End Select

    End Function


End Class

#Region "Socket Interface Settings"

''' <summary>
''' Holds one badge type's socket target: AEPU address, name, port, login credentials, the prefix
''' added to badge numbers, and the card type. The port is kept as text.
''' </summary>
<Serializable()>
Public Class SocketInterfaceModel
    Private _AEPUIp As String
    Private _AEPUName As String
    Private _AEPUPort As String
    Private _AEPUUsername As String
    Private _AEPUPassword As String
    ''' <summary>
    ''' Starts as "" so the prefix adds nothing to a badge number when it is never set.
    ''' </summary>
    Private _IdentifierTypePrefix As String = ""
    Private _CardType As String
    ''' <summary>
    ''' Skipped by XML serialization so a live connection is never written out.
    ''' AddActivityViaSockets checks its Connected and LoggedIn state before each send.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public SendingEventsClient As AEOSNedapThreadedTCPClient = Nothing

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor, and it fills the fields through the
    ''' properties afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(AEPUIp As String, AEPUName As String, AEPUPort As String, AEPUUsername As String, AEPUPassword As String, IdentifierTypePrefix As String, CardType As String)
        _AEPUIp = AEPUIp
        _AEPUName = AEPUName
        _AEPUPort = AEPUPort
        _AEPUUsername = AEPUUsername
        _AEPUPassword = AEPUPassword
        _IdentifierTypePrefix = IdentifierTypePrefix
        _CardType = CardType
    End Sub

    Property AEPUIp() As String
        Get
            Return Me._AEPUIp
        End Get
        Set(ByVal value As String)
            Me._AEPUIp = value
        End Set
    End Property

    Property AEPUName() As String
        Get
            Return Me._AEPUName
        End Get
        Set(ByVal value As String)
            Me._AEPUName = value
        End Set
    End Property

    Property AEPUPort() As String
        Get
            Return Me._AEPUPort
        End Get
        Set(ByVal value As String)
            Me._AEPUPort = value
        End Set
    End Property

    Property AEPUUsername() As String
        Get
            Return Me._AEPUUsername
        End Get
        Set(ByVal value As String)
            Me._AEPUUsername = value
        End Set
    End Property

    Property AEPUPassword() As String
        Get
            Return Me._AEPUPassword
        End Get
        Set(ByVal value As String)
            Me._AEPUPassword = value
        End Set
    End Property

    Property IdentifierTypePrefix() As String
        Get
            Return Me._IdentifierTypePrefix
        End Get
        Set(ByVal value As String)
            Me._IdentifierTypePrefix = value
        End Set
    End Property

    Property CardType() As String
        Get
            Return Me._CardType
        End Get
        Set(ByVal value As String)
            Me._CardType = value
        End Set
    End Property


End Class
#End Region
