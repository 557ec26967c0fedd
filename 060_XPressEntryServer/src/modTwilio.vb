' Sends outbound SMS through TwilioRestClient, downloads message history in pages and normalizes
' phone numbers into a "+1" prefixed form. SendTextMessage formats one destination and sends to
' it. The two background-worker routines loop over user rows and call it with one shared client.
' They log each failure, add an alert for each success and report progress. DownloadTwilioMessages
' fetches messages after a given date for the listener. TryFormatPhoneForDbInsert rewrites its
' argument in place and puts the original text back when it fails.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Twilio
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Alerts


Public Module modTwilio

    ''' <summary>
    ''' If twil is Nothing, a client is built from g_Settings; callers that send to many recipients
    ''' pass one client so it is reused.
    ''' </summary>
    Public Function SendTextMessage(sPhone As String, sMessage As String, sTwilioPhone As String, twil As TwilioRestClient, ByRef sErr As String) As Boolean

        Dim fReturn As Boolean = False
        If twil Is Nothing Then
            twil = New TwilioRestClient(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, g_Settings.TwilioUrl)
        End If

        ' An empty or whitespace-only number skips the service call and returns False.
        If sPhone <> "" AndAlso sPhone.Trim <> "" Then
            ' sPhone is passed ByRef, so the send uses the normalized number when formatting
            ' succeeds and the original text when it fails; the send result below then decides the
            ' return value.
            fReturn = TryFormatPhoneForDbInsert(sPhone, sErr)
            If Not fReturn Then
                sErr = "Phone number has invalid format"
            End If

            Dim result As SMSMessage = twil.SendSmsMessage(sTwilioPhone, sPhone, sMessage)

            ' A service-side error comes back through RestException on the result, not as a thrown
            ' exception.
            If result.RestException IsNot Nothing Then 'Error
                fReturn = False
                sErr = "Text Failed to Send. " & sPhone & ": " & result.RestException.Message
            Else
                fReturn = True
            End If
        Else
            sErr = "Text Failed to Send. Selected employee does not have a cell phone number on file."
        End If
        Return fReturn
    End Function

    ''' <summary>
    ''' Each entry must be a DataRow with telephone_cell and user_id columns, because the For Each
    ''' casts each Object to DataRow.
    ''' </summary>
    Public Sub SendCancelTextMessageFromBackgroundWorker(lsUsers As List(Of Object), ByRef bw As System.ComponentModel.BackgroundWorker)
        'ASSUME LIST ALL HAVE A phoneCell
        Dim sErr As String = ""
        If lsUsers IsNot Nothing Then
            Dim dUpdater As Double = 0
            Dim twil As TwilioRestClient = New TwilioRestClient(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, g_Settings.TwilioUrl)

            Dim i As Integer = 0
            For Each drUser As DataRow In lsUsers
                Dim sPhoneCell As String = NullToString(drUser("telephone_cell"), "")
                Dim userId As Integer = NullToInteger(drUser("user_id"), -1)
                ' sErr is shared across iterations, so the logged text is whatever the current
                ' call set; a null user_id becomes -1 for the alert.
                If SendTextMessage(sPhoneCell, g_Settings.NotifyCancelBody, g_Settings.TwilioPhoneNumber, twil, sErr) = False Then
                    AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                Else
                    modAlerts.AddNewAlert("SMS Sent", "Successfully sent cancel text message to " & sPhoneCell, "Muster Message", modAlerts.ALERT_SOURCE_TYPES.SYSTEM, True, userId)
                End If

                i += 1

                If bw IsNot Nothing Then
                    If bw.CancellationPending Then
                        Exit For
                    Else
                        Dim dProgress As Double = 0

                        ' Progress is reported only after it moves more than 5 points past the
                        ' last report: with 20 users each adds 5, so user 2 reports 10, user 4
                        ' reports 20, and so on.
                        dProgress = (Convert.ToDouble(i) / Convert.ToDouble(lsUsers.Count)) * 100
                        If dProgress - dUpdater > 5 Then
                            bw.ReportProgress(CInt(dProgress))
                            dUpdater = dProgress
                        End If
                    End If
                End If
            Next
        End If

        If bw IsNot Nothing Then
            ' Sent even after a cancellation, so the caller always ends at 100.
            bw.ReportProgress(100)
        End If
    End Sub

    Public Sub SendMusterTextMessageFromBackgroundWorker(ldrUsers As List(Of Object), ByRef bw As System.ComponentModel.BackgroundWorker)
        'ASSUME LIST ALL HAVE A phoneCell ALSO CHECK FOR USERS THAT HAVE ALREADY REPONDED
        Dim sErr As String = ""

        ' Users with an open muster alert (no muster activity, not deleted) are loaded once before
        ' the loop and skipped below.
        Dim sSql As String = "SELECT user_id FROM alerts_muster_activities WHERE muster_activity_id IS NULL AND deleted_at IS NULL"
        Dim dtAlerted As DataTable
        Dim sSqlErr As String = ""
        dtAlerted = GetDataTableBySQL(sSql, Nothing, Nothing, sSqlErr)
        If ldrUsers IsNot Nothing Then
            Dim dUpdater As Double = 0
            Dim twil As TwilioRestClient = New TwilioRestClient(g_Settings.TwilioAccountID, g_Settings.TwilioAuthentication, g_Settings.TwilioUrl)

            Dim i As Integer = 0
            For Each drUser As DataRow In ldrUsers
                Dim sPhoneCell As String = NullToString(drUser("telephone_cell"), "")
                Dim userId As Integer = NullToInteger(drUser("user_id"), -1)
                Dim contains As Boolean = False

                ' If no table comes back, nobody is skipped; otherwise each user takes a linear
                ' scan of the alerted rows.
                If dtAlerted IsNot Nothing AndAlso dtAlerted.Rows.Count > 0 Then
                    For Each dr As DataRow In dtAlerted.Rows
                        If NullToInteger(dr("user_id"), -1) = userId Then
                            contains = True
                            Exit For
                        End If
                    Next
                End If

                ' A skipped user gets no text, no log entry and no alert; through the ElseIf, an
                ' alert is added only when the send succeeded.
                If Not contains AndAlso SendTextMessage(sPhoneCell, g_Settings.NotifyMusterBody, g_Settings.TwilioPhoneNumber, twil, sErr) = False Then
                    AddToAppSpecificDatabaseLog(sErr, Logging.LOG_TYPE.ERROR, Logging.LOG_SOURCE.DESKTOP)
                ElseIf Not contains Then
                    modAlerts.AddNewAlert("SMS Sent", "Successfully sent text message to " & sPhoneCell, "Muster Message", modAlerts.ALERT_SOURCE_TYPES.SYSTEM, True, userId)
                End If

                i += 1

                If bw IsNot Nothing Then
                    If bw.CancellationPending Then
                        Exit For
                    Else
                        Dim dProgress As Double = 0

                        dProgress = (Convert.ToDouble(i) / Convert.ToDouble(ldrUsers.Count)) * 100
                        If dProgress - dUpdater > 5 Then
                            bw.ReportProgress(CInt(dProgress))
                            dUpdater = dProgress
                        End If
                    End If
                End If
            Next
        End If

        If bw IsNot Nothing Then
            bw.ReportProgress(100)
        End If
    End Sub

    ''' <summary>
    ''' dtlast defaults to DateTime.MinValue, which asks for messages from the earliest date.
    ''' </summary>
    Public Function DownloadTwilioMessages(sAccountId As String, sAuthentication As String, Optional ByRef sErr As String = "", Optional dtlast As DateTime = Nothing) As List(Of SMSMessage)
        Dim twil As TwilioRestClient = Nothing
        Dim lst As List(Of SMSMessage) = New List(Of SMSMessage)
        Try
            twil = New TwilioRestClient(sAccountId, sAuthentication, g_Settings.TwilioUrl)
            ' Page size; requests continue while each page comes back full.
            Dim i As Integer = 1000
            Dim iSkip As Integer = 0
            Dim result As SmsMessageResult = Nothing

            Do
                result = twil.ListSmsMessages("", "", dtlast, iSkip, i)
                lst.AddRange(result.SMSMessages)

                ' Example: 2,500 messages come as pages of 1000, 1000 and 500, and the short third
                ' page ends the loop; exactly 2,000 need a third, empty page to stop.
                iSkip += i
            Loop Until i > result.SMSMessages.Count

        Catch ex As Exception
            ' On failure the pages gathered so far are still returned, with sErr holding the
            ' exception message.
            sErr = ex.Message
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Empty input is left unchanged and returns True.
    ''' </summary>
    Public Function TryFormatPhoneForDbInsert(ByRef sPhone As String, ByRef sErr As String) As Boolean
        Dim fReturn As Boolean = True

        Dim sOriginalPhone As String = sPhone

        'UPDATE PHONE NUMBER
        If sPhone.Length > 0 Then
            'LOOK FOR INVALID CHARACTERS
            sPhone = sPhone.Replace("-", "").Replace("/", "").Replace("\", "").Replace(" ", "").Replace(")", "").Replace("(", "").Replace("_", "")
            ' True when the stripped number has no leading "+"; the target becomes 11 digits, or
            ' 12 characters when the plus is present.
            Dim fIntPhoneNumb As Boolean = False
            If sPhone.Length = 0 OrElse CStr(sPhone(0)) <> "+" Then
                fIntPhoneNumb = True
            End If
            Dim iEndLength As Integer = 11
            If Not fIntPhoneNumb Then
                iEndLength = 12
            End If

            'CHECK ALL CHARACTERS TO SEE IF THEY ARE NUMBERS  (REMEMBER INTL CODES LIKE +1)
            Try
                ' Any character other than a digit or "+" makes CInt throw, which restores the
                ' original and returns False; a "+" is accepted at any position.
                For i As Integer = 0 To sPhone.Length - 1
                    If CStr(sPhone(i)) <> "+" Then
                        Dim iNumbTest As Integer = CInt(sPhone(i).ToString)
                    End If
                Next
            Catch ex As Exception
                sErr = "Phone number must be made up of 10 numbers including the area code.  No letters are allowed."
                sPhone = sOriginalPhone
                Return False
            End Try

            'At this point we should have a valid number.  Now test the length
            If sPhone.Length < 9 Then    'Give us some leeway 
                ' Fewer than 9 characters fails; input made only of separators strips to empty and
                ' fails here.
                sErr = "Phone number " & sPhone & " is not long enough.  Please include area code."
                sPhone = sOriginalPhone
                Return False
            End If

            'Assume up to this point if not valid we exited the function
            'If needed change phone to regular length
            If fReturn Then
                ' At most one "1" is added, right after a leading plus if there is one. Example:
                ' "(555) 123-4567" strips to "5551234567" (10 characters), becomes "15551234567",
                ' then "+15551234567"; "+15551234567" is already 12 long and stays unchanged.
                If iEndLength > sPhone.Length Then    'If the characters we want are not present then add the lady bird to first, after any plus
                    sPhone = If(fIntPhoneNumb, "1" & sPhone, sPhone.Insert(1, "1"))
                End If

                If fIntPhoneNumb Then
                    sPhone = "+" & sPhone
                End If
            End If

        End If

        Return fReturn
    End Function

End Module
