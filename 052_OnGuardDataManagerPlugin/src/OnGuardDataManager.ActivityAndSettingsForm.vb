' Exports activities to an external access-control system and opens the plugin's settings dialog.
' AddActivity validates each activity and looks up its door and reader rows to find a panel name
' and a reader name. Panic alarms go to the m_cOpenAccess client as logical source and device
' alarms. All other activities go through SendIncomingEventSafely, which uses the m_cOpenAccess
' client when m_bUseOpenAccess is set. Otherwise it impersonates the current Windows identity and
' invokes SendIncomingEvent on the Lnl_IncomingEvent WMI class. Outcomes return as ACTIVITY_RESULT
' values, with the reason written to sErr.
Imports System.Management
Imports System.Security.Principal
Imports System.Data.SqlClient
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Models
Imports DataManagerBase
Imports Ralvaria.Models.modXPEModelDataTypes
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class OnGuardDataManager
    Inherits cBaseDataManager

#Region "Activity"

    ''' <summary>
    ''' Validation failures return ACT_NO_EXPORT, a query that yields Nothing returns ACT_DB_ERR,
    ''' and any exception becomes ACT_ERR. The conn and trans arguments go to every query, so
    ''' lookups run inside the caller's transaction.
    ''' </summary>
    Public Overrides Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional ByVal conn As Common.DbConnection = Nothing, Optional ByVal trans As Common.DbTransaction = Nothing) As ACTIVITY_RESULT
        Dim sOnGuardPanelName As String = ""
        Dim sOnguardReaderName As String = ""
        Dim sOnguardLogicalDeviceName = ""
        Dim sOnguardLogicalSourceName = ""
        Try

            ' Visitor creation runs before any validation, so it also runs for activities that are
            ' then not exported.
            If m_bSendXPEVisitors Then
                CreateOnGuardVisitorFromActivity(obj)
            End If


            'screen out obviously wrong activities.
            If TypeOf obj IsNot AlarmActivityData Then

                ' Only non-alarm activities need a badge number. Alarm activities skip both badge
                ' checks.
                If String.IsNullOrEmpty(obj.badge_no) Then
                    RaiseLoggedEvent("Error sending activity to OnGuard. Empty badge number from activity", LOG_TYPE.ERROR)
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If

                Dim l As Long = 0L
                ' The badge must parse as a Long. For example, "001234" passes, while "12A4" is
                ' rejected and logged only at DEBUG level.
                If Not Long.TryParse(obj.badge_no, l) Then
                    RaiseLoggedEvent("Error sending activity to OnGuard. Badly formatted badge number from activity:" & obj.badge_no, LOG_TYPE.DEBUG)
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If

            End If

            Dim bIsAnEntry As Boolean = False
            Dim sReaderNameKey As String = obj.reader_id
            Dim rowssDoors As DataRowCollection = Nothing

            If TypeOf obj Is BadgeActivityData OrElse TypeOf obj Is AlarmActivityData Then

                'get the zone to the reader id so that we can see if this is an entry exit and zone
                Dim lDoorId As Long = 0L
                ' door_id is turned into an invariant-culture string and parsed back. Only the
                ' parsed Long reaches the SQL text below, so no other characters can enter the
                ' query.
                If Not Long.TryParse(Convert.ToString(obj.door_id, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lDoorId) Then
                    sErr = "Invalid door id"
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If
                rowssDoors = g_dbConn.GetDataRowsBySQL("SELECT * from doors where id=" & lDoorId.ToString(Globalization.CultureInfo.InvariantCulture), conn, trans)

                ' Nothing from the query means a database failure. Any row count other than
                ' exactly one is treated as bad data.
                If rowssDoors Is Nothing Then
                    Return ACTIVITY_RESULT.ACT_DB_ERR
                ElseIf rowssDoors.Count <> 1 Then
                    sErr = "Invalid doors count"
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                Else
                    ' lets decide if this is an entry event or an exit event
                    If TypeOf obj Is AlarmActivityData Then
                        ' Alarms carry their direction explicitly: an enter_exit value of 1 means
                        ' entry.
                        bIsAnEntry = (CType(obj, AlarmActivityData).enter_exit = 1)
                    Else
                        ' A badge activity is an entry when the door's zone_2_id equals the
                        ' activity's zone_end_id. A null zone_2_id is read as -1. For example,
                        ' zone_2_id 7 and zone_end_id 7 select external_entry_reader_id.
                        bIsAnEntry = (NullToInteger(rowssDoors(0).Item("zone_2_id"), -1) = obj.zone_end_id)
                    End If
                    If bIsAnEntry Then
                        ' The chosen column holds a readers.id value. An empty column fails the
                        ' parse below and gives ACT_NO_EXPORT.
                        sReaderNameKey = NullToString(rowssDoors(0).Item("external_entry_reader_id"), "")
                    Else
                        sReaderNameKey = NullToString(rowssDoors(0).Item("external_exit_reader_id"), "")
                    End If
                End If
            Else
                'get muster reader to xpe
                Dim oReader As ReaderData = getExternalMusterReaderId(obj, conn, trans, sErr)
                ' Any sErr set by the lookup is replaced by this message.
                If oReader Is Nothing Then
                    sErr = "Muster Activity did not send. Please map External Muster reader to Handheld"
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If
                ' Muster activities use the id of the mapped external muster reader instead of a
                ' door reader.
                sReaderNameKey = oReader.id
            End If


            ' we do not care if we updated a reader
            Dim lReaderId As Long = 0L
            ' Every path reaches this point with the key from the door row or the muster reader,
            ' never with the original reader_id.
            If Not Long.TryParse(sReaderNameKey, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lReaderId) Then
                sErr = "Activity invalid readers data."
                Return ACTIVITY_RESULT.ACT_NO_EXPORT
            End If
            Dim rows As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from readers where id=" & lReaderId.ToString(Globalization.CultureInfo.InvariantCulture), conn, trans)
            If rows Is Nothing Then
                Return ACTIVITY_RESULT.ACT_DB_ERR
            ElseIf rows.Count <> 1 Then
                sErr = "Activity invalid readers data."
                Return ACTIVITY_RESULT.ACT_NO_EXPORT
            Else
                ' external_data holds the panel (source) name and name holds the reader (device)
                ' name. Both must be non-empty for an export.
                sOnGuardPanelName = NullToString(rows(0).Item("external_data"), "")
                sOnguardReaderName = NullToString(rows(0).Item("name"), "")
            End If

            If sOnGuardPanelName = "" Then
                sErr = "No Panel Associated with reader"
                Return ACTIVITY_RESULT.ACT_NO_EXPORT
            ElseIf sOnguardReaderName = "" Then
                sErr = "Empty Reader name during activity send"
                Return ACTIVITY_RESULT.ACT_NO_EXPORT
            End If

            ' Add check of Panic Alert Alarm Activity
            If TypeOf obj Is AlarmActivityData Then
                ' Panic alarms are posted to a logical source and device pair instead of the panel
                ' and reader, and they return before the access-event path.
                Dim sDesc = "Panic Alert Received from " & NullToString(rows(0).Item("name"), "")
                ' The timestamp is converted to local time and formatted as year-month-day, "T",
                ' hour:minute:second, then the UTC offset such as +02:00.
                Dim sActivityTime = Convert.ToDateTime(obj.timestamp.ToLocalTime()).ToString("yyyy-MM-ddTHH:mm:sszzz")
                sOnguardLogicalDeviceName = NullToString(rows(0).Item("external_data_2"), "")
                ' The logical source comes from a single setting, so it is the same for every
                ' alarm.
                sOnguardLogicalSourceName = m_sAlarmLogicalSourceName
                If sOnguardLogicalSourceName = "" Then
                    sErr = "Empty Logical Source name during activity send"
                    RaiseLoggedEvent("Error sending Panic Alert Alarm Activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If

                If sOnguardLogicalDeviceName = "" Then
                    sErr = "No Logical Device Associated with reader"
                    RaiseLoggedEvent("Error sending  Panic Alert Alarm Activity to OnGuard: " & sErr, LOG_TYPE.ERROR)
                    Return ACTIVITY_RESULT.ACT_NO_EXPORT
                End If

                Dim AlarmRet As Integer = m_cOpenAccess.PostOpenAccessAlarmActivityToOnguard(sOnguardLogicalSourceName, sOnguardLogicalDeviceName, sActivityTime, sDesc, sErr)
                ' The client's result is returned unchanged. A failure is logged but not retried.
                If AlarmRet <> ACTIVITY_RESULT.ACT_SENT Then
                    RaiseLoggedEvent("Error Posting OpenAccess Panic Alert:" & sErr, LOG_TYPE.ERROR)
                End If
                Return AlarmRet
            End If

            ' bEntry is never changed, so the block below runs whenever m_bEnableSJPass is set.
            Dim bEntry As Boolean = True
            ' This description uses the current time, not the activity timestamp. It reaches the
            ' device only on the WMI path, because the m_cOpenAccess path passes an empty
            ' description.
            Dim sDesc1 = "Event sent from XPressEntry at " & Now.ToLongDateString & " " & Now.ToLongTimeString

            ' try to get the OnGuard parameters from the reader info.
            Dim xReply As ACTIVITY_RESULT = SendIncomingEventSafely(sOnGuardPanelName, sOnguardReaderName, obj.timestamp, sDesc1, obj.badge_no, True, obj.entry_granted, False, sErr)

            If m_bEnableSJPass Then
                If bEntry = True Then ' only add entries not exists for now
                    ' ParseURL reads the sjpass_is_restricted value from full_text. A non-empty
                    ' value triggers PostTalneToActivity for the activity's user.
                    Dim sRestrictedChk = ParseURL(obj.full_text, "sjpass_is_restricted")
                    If m_bEnableOccupancyDebug Then
                        ' These debug messages are logged at ERROR level, and only when
                        ' m_bEnableOccupancyDebug is set.
                        RaiseLoggedEvent("bRET Value: " & bEntry, LOG_TYPE.ERROR)

                    End If
                    If sRestrictedChk <> "" Then
                        'check if we need to Add a subActivity
                        If m_bEnableOccupancyDebug Then
                            RaiseLoggedEvent("badge: " & obj.badge_no & " is restricted=" & sRestrictedChk, LOG_TYPE.ERROR)
                        End If
                        PostTalneToActivity(sRestrictedChk, obj.user_id)
                    End If
                End If
            End If
            ' The send result is returned whatever happens in the restricted-badge step.
            Return xReply

        Catch ex As Exception
            ' GetExceptionText is called with 25, and its text goes into sErr.
            sErr = "Error adding activity: " & GetExceptionText(ex, 25)
            Return ACTIVITY_RESULT.ACT_ERR
        End Try

    End Function

    ''' <summary>
    ''' Follows the same steps as SendIncomingEventSafely but reduces the outcome to a Boolean. True
    ''' means the m_cOpenAccess client returned ACT_SENT, or the WMI call completed without
    ''' throwing.
    ''' </summary>
    Private Function SendIncomingEvent(sPanelName As String, sReaderName As String, ts As Date, sDesc As String, sBadgeNo As String, accessMessage As Boolean, granted As Boolean, bIsLoginMessage As Boolean, ByRef sErr As String) As Boolean
        Dim dt As Date = ts.ToLocalTime()


        'check what connection 
        If m_bUseOpenAccess Then

            ' When m_bUseOpenAccess is set but no client exists, the method returns False rather
            ' than falling back to WMI.
            If m_cOpenAccess Is Nothing Then
                sErr = "Open Access Connection no Established"
                Return False
            End If

            Dim sActivityTime = Convert.ToDateTime(dt).ToString("yyyy-MM-ddTHH:mm:sszzz")

            If m_bEnableOccupancyDebug Then
                RaiseLoggedEvent("Onguard DEBUG " & sActivityTime, LOG_TYPE.DEBUG)
            End If

            Return m_cOpenAccess.PostOpenAccessActivityToOnguard(sBadgeNo, sReaderName, granted, sPanelName, sActivityTime, "", sErr) = ACTIVITY_RESULT.ACT_SENT


        End If

        ' changing name to imp
        Dim oSensor As ManagementObject = Nothing
        Dim oParams As ManagementBaseObject = Nothing
        ' The current identity is impersonated for the WMI call, and the Undo in the Finally block
        ' reverts it on every path.
        Dim oContext As WindowsImpersonationContext = WindowsIdentity.GetCurrent.Impersonate()
        Try

            Try
                ' TestScopeConnect returns Nothing on failure and is expected to fill sErr.
                Dim scope As ManagementScope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                    Return False
                End If

                Dim options As ObjectGetOptions = New ObjectGetOptions()

                ' The object is built on the scope's path, and its path is then set to the
                ' Lnl_IncomingEvent class name, so the method is invoked on the class itself.
                oSensor = New ManagementObject(scope, scope.Path, options)
                oSensor.Path.Path = "Lnl_IncomingEvent"

                ' Only this setup is inside the inner Try. Exceptions from setting parameters or
                ' from InvokeMethod reach the caller, while the Finally still undoes the
                ' impersonation.
                oParams = oSensor.GetMethodParameters("SendIncomingEvent")

            Catch ex As Exception
                RaiseLoggedEvent("Onguard SendIncomingEvent Exception: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                sErr = ex.Message
                Return False
            End Try

            oParams("Source") = sPanelName

            ' An empty reader name is sent as a null Device.
            If sReaderName <> "" Then
                oParams("Device") = sReaderName
            Else
                oParams("Device") = Nothing
            End If

            oParams("Description") = sDesc
            If accessMessage = True Then
                ' When m_bDontSendAccessGrantOrDeny is set, neither grant nor deny is flagged, but
                ' the badge ID is still sent.
                If m_bDontSendAccessGrantOrDeny = False Then
                    If granted Then
                        oParams("IsAccessGrant") = True
                    Else
                        oParams("IsAccessDeny") = True
                    End If
                End If
                oParams("BadgeID") = sBadgeNo
            End If

            dt = ts.ToLocalTime()
            ' WMI datetime parameters must be DMTF strings, so the local time is converted with
            ' ManagementDateTimeConverter.
            Dim sDateString As String = ManagementDateTimeConverter.ToDmtfDateTime(dt)
            oParams("Time") = sDateString

            RaiseLoggedEvent("SendIncomingEvent Data Going to send: " & PrintManagementObject(oParams), LOG_TYPE.DEBUG)
            oSensor.InvokeMethod("SendIncomingEvent", oParams, Nothing)

            Return True
        Finally
            oContext.Undo()
        End Try

    End Function

    ''' <summary>
    ''' Maps each outcome to an ACTIVITY_RESULT. A missing client or a failed WMI scope gives
    ''' ACT_NOT_CONNECTED, and a WMI setup exception gives ACT_ERR. A completed WMI call gives
    ''' ACT_SENT, and the m_cOpenAccess client's result is passed through. Exceptions thrown by
    ''' InvokeMethod reach AddActivity's Catch, which returns ACT_ERR.
    ''' </summary>
    Private Function SendIncomingEventSafely(sPanelName As String, sReaderName As String, ts As Date, sDesc As String, sBadgeNo As String, accessMessage As Boolean, granted As Boolean, bIsLoginMessage As Boolean, ByRef sErr As String) As ACTIVITY_RESULT
        Dim dt As Date = ts.ToLocalTime()

        'check what connection 
        If m_bUseOpenAccess Then

            If m_cOpenAccess Is Nothing Then
                sErr = "Open Access Connection not Established"
                Return ACTIVITY_RESULT.ACT_NOT_CONNECTED
            End If

            Dim sActivityTime = Convert.ToDateTime(dt).ToString("yyyy-MM-ddTHH:mm:sszzz")

            ' The client's result is returned as is, including any failure code.
            Return m_cOpenAccess.PostOpenAccessActivityToOnguard(sBadgeNo, sReaderName, granted, sPanelName, sActivityTime, "", sErr)

        End If

        ' changing name to imp
        Dim oSensor As ManagementObject = Nothing
        Dim oParams As ManagementBaseObject = Nothing
        ' Impersonation starts before the scope connects, and the Finally below undoes it on every
        ' path out of the Try.
        Dim oContext As WindowsImpersonationContext = WindowsIdentity.GetCurrent.Impersonate()
        Try

            Try
                Dim scope As ManagementScope = TestScopeConnect(sErr)
                If scope Is Nothing Then
                    RaiseLoggedEvent("Failed to create WMI Connection Scope: " & sErr, LOG_TYPE.ERROR)
                    Return ACTIVITY_RESULT.ACT_NOT_CONNECTED
                End If

                Dim options As ObjectGetOptions = New ObjectGetOptions()

                oSensor = New ManagementObject(scope, scope.Path, options)
                oSensor.Path.Path = "Lnl_IncomingEvent"

                oParams = oSensor.GetMethodParameters("SendIncomingEvent")

            Catch ex As Exception
                RaiseLoggedEvent("Onguard SendIncomingEvent Exception: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR)
                sErr = ex.Message
                Return ACTIVITY_RESULT.ACT_ERR
            End Try

            oParams("Source") = sPanelName

            If sReaderName <> "" Then
                oParams("Device") = sReaderName
            Else
                oParams("Device") = Nothing
            End If

            oParams("Description") = sDesc
            If accessMessage = True Then
                If m_bDontSendAccessGrantOrDeny = False Then
                    If granted Then
                        oParams("IsAccessGrant") = True
                    Else
                        oParams("IsAccessDeny") = True
                    End If
                End If
                oParams("BadgeID") = sBadgeNo
            End If

            dt = ts.ToLocalTime()
            Dim sDateString As String = ManagementDateTimeConverter.ToDmtfDateTime(dt)
            oParams("Time") = sDateString

            RaiseLoggedEvent("SendIncomingEvent Data Going to send: " & PrintManagementObject(oParams), LOG_TYPE.DEBUG)
            oSensor.InvokeMethod("SendIncomingEvent", oParams, Nothing)

            ' ACT_SENT only means InvokeMethod returned without throwing. The method's output
            ' object is not read.
            Return ACTIVITY_RESULT.ACT_SENT
        Finally
            oContext.Undo()
        End Try
    End Function

    ''' <summary>
    ''' Shows the setup dialog with the database connection, this manager and m_htSettings, and
    ''' returns the dialog's result.
    ''' </summary>
    Public Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult

        Dim myForm As New frmOnGuardDataSetup
        Return myForm.ShowOnGuardDataSetup(g_dbConn, Me, m_htSettings)
    End Function

#End Region


End Class
