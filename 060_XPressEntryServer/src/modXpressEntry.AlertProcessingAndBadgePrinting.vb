' Turns queued alert records into email, SMS and UI pop-up deliveries, then marks the handled rows
' as acknowledged; it also sends badges to door printers and holds small helpers for culture
' lists, badge lookups, header strings, XML round-tripping of print settings and level-filtered
' logging. ProcessAlert sorts alerts by the delivery type that g_Settings configures for each
' source. It fetches recipients only for the sources present in the batch, delivers on each
' channel, and updates the alerts table in one transaction. DispatchVisitorBadgePrinting reads a
' door's printer settings stored as XML, restores them with DeSerializePrinterSettings (the
' counterpart of SerializePrintObject), picks the badge layout and print query, and hands the job
' to a cached XPEBadgePrinter under a shared lock. The alert and printing routines catch their own
' exceptions and report them through AddToAppSpecificDatabaseLog.
Imports System.Data.Common
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Ralvaria.Alerts.modAlerts
Imports Ralvaria.DatabaseSync
Imports Ralvaria.DatabaseSync.modDatabase
Imports Ralvaria.Email
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Ralvaria.Utilities.Logging.DatabaseLogger
Imports Ralvaria.Utilities.modGeneral
Imports XPressReports.HelperFunctions

Partial Public Module modXpressEntry

    ''' <summary>
    ''' Each alert goes to zero or more channels by the delivery type configured for its source. For
    ''' example, a PANIC_ALERT whose AlertTypeOnPanic is EMAIL_PHONE_POPUP_EVENT lands in the email,
    ''' SMS and pop-up lists at once, while EVENT_ONLY goes straight to the acknowledgement list.
    ''' Alerts handed to a channel are flagged acknowledged at the end; an alert delivered on
    ''' several channels appears in that list once per channel. Alerts whose delivery fails are only
    ''' logged, so their rows stay unacknowledged.
    ''' </summary>
    Public Sub ProcessAlert(ByVal lstAlert As System.Collections.Generic.List(Of Ralvaria.Models.AlertData), ByVal iQueueCount As Integer)
        Try
            ' Nothing or an empty list returns at once, before any settings lookup or database
            ' connection.
            If lstAlert Is Nothing OrElse lstAlert.Count < 1 Then
                Exit Sub
            End If

            Dim sError As String = ""

            'Sort Manual Acknowledge alerts
            Dim lstEmailAlertData = New List(Of AlertData)
            Dim lstSMSAlertData = New List(Of AlertData)
            Dim lstPopUpAlertData = New List(Of AlertData)
            'Insert Notifications into Database
            Dim lstNotificationsToInsert = New List(Of AlertData)


            ' These flags record which source types occur in the batch, so the recipient lists
            ' below are fetched once per source present rather than once per alert.
            Dim bDatamanagerAlert As Boolean = False
            Dim bMusterAlert As Boolean = False
            Dim bRFIDAlert As Boolean = False
            Dim bPanicAlert As Boolean = False
            'Ensure that TYPES loaded form the database align to the CONSTs in the sofware

            Dim iAlertType As Integer = -1

            For Each oAlert As AlertData In lstAlert
                Select Case oAlert.alert_source_type
                    Case ALERT_SOURCE_TYPES.RFID_ERROR
                        iAlertType = g_Settings.AlertTypeOnRFIDError

                        bRFIDAlert = True

                    Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                        iAlertType = g_Settings.AlertTypeOnMuster

                        bMusterAlert = True

                    Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                        iAlertType = g_Settings.AlertTypeOnDataManagerError

                        bDatamanagerAlert = True

                    Case ALERT_SOURCE_TYPES.PANIC_ALERT
                        iAlertType = g_Settings.AlertTypeOnPanic

                        bPanicAlert = True


                End Select

                ' The three channel checks are independent, so one delivery type can select
                ' several channels: the four types containing EMAIL select email, those with PHONE
                ' select SMS, and those with POPUP select the pop-up list.
                If iAlertType = AlertData.Alert_Types.EMAIL_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_POPUP_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_PHONE_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_PHONE_POPUP_EVENT Then

                    lstEmailAlertData.Add(oAlert)
                End If

                If iAlertType = AlertData.Alert_Types.PHONE_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.POPUP_PHONE_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_PHONE_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_PHONE_POPUP_EVENT Then

                    lstSMSAlertData.Add(oAlert)
                End If

                If iAlertType = AlertData.Alert_Types.POPUP_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.POPUP_PHONE_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_POPUP_EVENT_ONLY Or
                    iAlertType = AlertData.Alert_Types.EMAIL_PHONE_POPUP_EVENT Then

                    lstPopUpAlertData.Add(oAlert)
                End If

                ' EVENT_ONLY alerts are delivered nowhere; they are only marked acknowledged in
                ' the database step.
                If iAlertType = AlertData.Alert_Types.EVENT_ONLY Then
                    'Just add to the table then (Done at end of sub)
                    lstNotificationsToInsert.Add(oAlert)
                End If

            Next

            'Process Alerts for the following  cases:
            '1. Send emails to select people
            '2. Send SMS to select people
            '3. Send to UI Popup
            '4. Remaining alerts insert into Notifications Table

            'Keep track of the number of alerts sent successfully for each alert type ie EMAIL, SMS, UI, Database.
            'Remove Emails that are sent successfully and insert the rest into Database
            Dim bSent As Boolean = False

            ' GetAdminEmails fills an (integer, address) list for each source type flagged in the
            ' classification loop; lists for sources not in the batch stay empty.
            If lstEmailAlertData.Count > 0 Then

                Dim lstDatamanagerEmail As New List(Of KeyValuePair(Of Integer, String))
                Dim lstMusterEmail As New List(Of KeyValuePair(Of Integer, String))
                Dim lstRFIDEmail As New List(Of KeyValuePair(Of Integer, String))
                Dim lstPanicEmail As New List(Of KeyValuePair(Of Integer, String))

                If bDatamanagerAlert Then

                    'GetAdmindEmails 
                    GetAdminEmails(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.DATAMANAGER_ERROR, lstDatamanagerEmail)

                End If

                If bMusterAlert Then

                    'GetAdmindEmails 
                    GetAdminEmails(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT, lstMusterEmail)
                End If

                If bRFIDAlert Then

                    'GetAdmindEmails 
                    GetAdminEmails(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.RFID_ERROR, lstRFIDEmail)
                End If

                If bPanicAlert Then

                    'GetAdmindEmails 
                    GetAdminEmails(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.PANIC_ALERT, lstPanicEmail)
                End If

                ' Emails are only queued on cEmailAlertQueue, not sent here, so each alert placed
                ' on the queue joins the acknowledgement list.
                For Each oAlert As AlertData In lstEmailAlertData

                    Select Case oAlert.alert_source_type
                        Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                            cEmailAlertQueue.AddtoEmailQueue(lstDatamanagerEmail, oAlert)
                            bSent = True

                        Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                            cEmailAlertQueue.AddtoEmailQueue(lstMusterEmail, oAlert)
                            bSent = True

                        Case ALERT_SOURCE_TYPES.RFID_ERROR
                            cEmailAlertQueue.AddtoEmailQueue(lstRFIDEmail, oAlert)
                            bSent = True

                        Case ALERT_SOURCE_TYPES.PANIC_ALERT
                            cEmailAlertQueue.AddtoEmailQueue(lstPanicEmail, oAlert)
                            bSent = True
                    End Select

                    If bSent Then
                        lstNotificationsToInsert.Add(oAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to email alert: " & sError, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                    End If

                Next

            End If

            ' Phone number lists come from GetAdminPhoneNumbers for each source present; lists for
            ' sources not in the batch stay Nothing.
            If lstSMSAlertData.Count > 0 Then

                Dim lstDatamanagerSMS As List(Of String) = Nothing
                Dim lstMusterSMS As List(Of String) = Nothing
                Dim lstRFIDSMS As List(Of String) = Nothing
                Dim lstPanicSMS As List(Of String) = Nothing

                If bDatamanagerAlert Then

                    'GetAdmindPhoneNumbers
                    lstDatamanagerSMS = GetAdminPhoneNumbers(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.DATAMANAGER_ERROR)
                End If
                If bMusterAlert Then

                    'GetAdmindPhoneNumbers
                    lstMusterSMS = GetAdminPhoneNumbers(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT)
                End If

                If bRFIDAlert Then

                    'GetAdmindPhoneNumbers
                    lstRFIDSMS = GetAdminPhoneNumbers(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.RFID_ERROR)
                End If

                If bPanicAlert Then

                    'GetAdmindPhoneNumbers
                    lstPanicSMS = GetAdminPhoneNumbers(Ralvaria.Alerts.modAlerts.ALERT_SOURCE_TYPES.PANIC_ALERT)
                End If

                ' Unlike email, SMS goes out directly through SendSMSAlertToGroup, whose Boolean
                ' result decides whether the alert is acknowledged; on failure sError carries the
                ' reason into the log.
                For Each oAlert As AlertData In lstSMSAlertData
                    Select Case oAlert.alert_source_type
                        Case ALERT_SOURCE_TYPES.DATAMANAGER_ERROR
                            bSent = SendSMSAlertToGroup(lstDatamanagerSMS, oAlert, sError)

                        Case ALERT_SOURCE_TYPES.MUSTER_ABANDONMENT
                            bSent = SendSMSAlertToGroup(lstMusterSMS, oAlert, sError)

                        Case ALERT_SOURCE_TYPES.RFID_ERROR
                            bSent = SendSMSAlertToGroup(lstRFIDSMS, oAlert, sError)

                        Case ALERT_SOURCE_TYPES.PANIC_ALERT
                            bSent = SendSMSAlertToGroup(lstPanicSMS, oAlert, sError)
                    End Select

                    If bSent Then
                        lstNotificationsToInsert.Add(oAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to send SMS alert: " & sError, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                    End If

                Next

            End If

            ' Pop-ups go to the UI one alert at a time with no recipient lookup; the result again
            ' decides acknowledgement.
            If lstPopUpAlertData.Count > 0 Then
                For Each oAlert As AlertData In lstPopUpAlertData

                    bSent = SendPopUpAlertsToUI(oAlert, sError)


                    If bSent Then
                        lstNotificationsToInsert.Add(oAlert)
                    Else
                        AddToAppSpecificDatabaseLog("Failed to send pop up alert: " & sError, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                    End If
                Next
            End If

            ' Despite the list name, no rows are inserted: each alert's existing row in alerts is
            ' updated by id to set acknowledged_flags and updated_at, all on one connection and
            ' one transaction.
            If lstNotificationsToInsert.Count > 0 Then
                'Insert into DB
                Dim oConn As DbConnection = Nothing
                Dim oTrans As DbTransaction = Nothing
                Dim iRecordsInserted As Integer = 0
                Try
                    oConn = modDatabase.NewDBConnection(modDatabase.g_sConn, CType(-1, modDatabase.DB_TYPES))
                    oConn.Open()
                    oTrans = oConn.BeginTransaction


                    ' The same column and value lists serve every alert and only the WHERE clause
                    ' changes, so all rows in a batch get the same updated_at value.
                    Dim lstColumnNames As New List(Of String)
                    Dim lstValues As New List(Of Object)

                    lstColumnNames.Add("acknowledged_flags")
                    lstValues.Add(True)
                    ''API 21629
                    lstColumnNames.Add("updated_at")
                    lstValues.Add(UtcNowForDBInsert())

                    For Each oAlert As AlertData In lstNotificationsToInsert


                        Dim iRecordsUpdated As Integer = -1
                        ' UpdateRecord reports success through its return value and the number of
                        ' affected rows through iRecordsUpdated, which is summed for the commit
                        ' decision.
                        bSent = modDatabase.UpdateRecord(lstColumnNames, lstValues, "alerts", g_sConn, "WHERE id = " & oAlert.id, iRecordsUpdated, oConn, oTrans, sError, False)
                        iRecordsInserted += iRecordsUpdated

                        If Not bSent Then
                            AddToAppSpecificDatabaseLog("Alert was not acknowledged.  Alert id = " & oAlert.id & " Error: " & sError, LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                        End If

                    Next

                    ' Commit happens only when the summed count is positive; for example, three
                    ' alerts that each update one row give 3 and commit. Otherwise the transaction
                    ' is disposed in Finally without a commit.
                    If iRecordsInserted > 0 Then
                        oTrans.Commit()
                    End If



                Catch ex As Exception
                    sError = ex.Message
                    AddToAppSpecificDatabaseLog("Error acknowledging alerts: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
                    ' An exception rolls back the whole batch, so no alert in it stays
                    ' acknowledged even if earlier updates succeeded.
                    If oTrans IsNot Nothing Then oTrans.Rollback()
                Finally
                    ' Cleanup runs on both success and failure: the transaction is disposed first,
                    ' then the connection is closed if open and disposed.
                    If oTrans IsNot Nothing Then
                        oTrans.Dispose()
                        oTrans = Nothing
                    End If

                    If oConn IsNot Nothing Then
                        If oConn.State = ConnectionState.Open Then
                            oConn.Close()
                        End If

                        oConn.Dispose()
                        oConn = Nothing
                    End If
                End Try
            End If

        Catch ex As Exception
            AddToAppSpecificDatabaseLog("Error in Alert Processing: " & GetExceptionText(ex, 25), LOG_TYPE.ERROR, LOG_SOURCE.UNKNOWN)
        End Try
    End Sub



    ''' <summary>
    ''' Returns pairs of culture name and display label in a fixed order with en-US first; the keys
    ''' are .NET culture names, some neutral such as fr and es, some specific such as it-IT.
    ''' </summary>
    Public Function GetSupportedCultureNamesAndInfo() As List(Of KeyValuePair(Of String, String))
        Dim lstCultureNames As New List(Of KeyValuePair(Of String, String))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("en-US", "English (الإنكليزيةؑ)"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("ar-SA", "Arabic (العربية)"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("fr", "French"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("es", "Spanish"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("it-IT", "Italian(Italy)"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("ja", "Japanese"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("pt", "Portuguese"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("de", "German"))
        lstCultureNames.Add(New KeyValuePair(Of String, String)("zh", "Chinese"))

        Return lstCultureNames
    End Function

    ''' <summary>
    ''' Looks up the active user holding a badge number and returns the first matching row, or
    ''' Nothing when there is no match or GetDataRowsBySQL returns Nothing. sInput must not be
    ''' Nothing, since Contains is called on it directly.
    ''' </summary>
    Public Function FindUserRowFromBadgeNumber(ByVal sInput As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As DataRow
        'Remove empty space before using API
        If sInput.Contains(" ") Then
            ' All spaces are removed, so "12 34" and "1234" find the same badge.
            sInput = sInput.Replace(" ", "")
        End If


        ' The badge number is embedded as a quoted literal with each single quote doubled, so O'1
        ' becomes 'O''1'. Only badges and users without deleted_at, and badges linked to an
        ' existing user, qualify. The picture thumbnail is returned cast to BLOB as picture.
        Dim sSQL As String = "SELECT users.id as id, users.*, CAST(pictures.thumbnail as BLOB) as picture, " &
            "users.id as user_id, badges.id as badge_id, badges.invalid first_name, last_name, badges.invalid FROM badges LEFT JOIN users on " &
            "badges.user_id = users.id LEFT JOIN pictures on pictures.id = users.picture_id WHERE users.deleted_at IS NULL and " &
            "badges.deleted_at IS NULL AND (users.id is not null) AND (badges.badge_no = '" & sInput.Replace("'", "''") & "')"
        Dim oRows As Data.DataRowCollection
        Dim sError As String = ""
        oRows = GetDataRowsBySQL(sSQL, conn, trans, sError, -1)
        If oRows Is Nothing Then Return Nothing
        ' Several rows can match; only the first is returned, and the query applies no ordering.
        If oRows.Count >= 1 Then Return oRows(0)
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds one string of comma-separated pairs in column order, each a quoted caption, a colon,
    ''' and a quoted value made of the caption, the column index and a fixed marker character. For
    ''' example, columns Name and Id give two pairs whose values carry 0 and 1. At least one column
    ''' is required: with none, the final Substring gets length -1 and throws.
    ''' </summary>
    Public Function BuildHeaderString(ByVal dt As DataTable) As String
        Dim sHeaders() As String = New String(dt.Columns.Count - 1) {}

        Dim res As String = String.Empty


        For i As Integer = 0 To dt.Columns.Count - 1
            sHeaders(i) = dt.Columns(i).Caption
            res &= """" & sHeaders(i) & """ : """ & sHeaders(i) & i.ToString & "¾"","
        Next
        ' Drops the trailing comma left by the last pair.
        res = res.Substring(0, res.Length - 1)

        Return res
    End Function


    'function to serialize pagesettings and printer settings objects to a string
    Public Function SerializePrintObject(Of T)(ps As T) As String
        ' Serializes any object that XmlSerializer accepts to XML text; DeSerializePrinterSettings
        ' reads it back with the same T. Any exception is discarded, and whatever text was written
        ' before it, possibly empty, is returned.
        Dim sSerializedPS As New StringBuilder()
        Try
            Dim xmlSerializer As New XmlSerializer(GetType(T))
            Using writer As StringWriter = New StringWriter(sSerializedPS)
                xmlSerializer.Serialize(writer, ps)
            End Using
        Catch ex As Exception

        End Try

        Return sSerializedPS.ToString
    End Function

    'function to deserialize pagesettings and printer settings objects from a string
    Public Function DeSerializePrinterSettings(Of T)(psSerialized As String) As T
        ' Returns Nothing, the default of T, for a null or empty string and whenever
        ' deserialization throws, so callers test the result instead of catching.
        Dim ps As T = Nothing
        Dim sserialized As String = psSerialized
        Try
            If Not String.IsNullOrEmpty(sserialized) Then
                Dim xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))
                Using reader As StringReader = New StringReader(sserialized)
                    ' Deserialize returns Object; the assignment relies on implicit conversion to
                    ' T.
                    ps = xmlSerializer.Deserialize(reader)
                End Using
            End If
        Catch ex As Exception

        End Try

        Return ps
    End Function

    ''' <summary>
    ''' Prints a badge on the printer assigned to a door; -1 for either id means there is nothing to
    ''' print. Printer settings come from the door's badge_printers row, and the layout and print
    ''' query come from the badge holder's user profile. The job runs on a cached XPEBadgePrinter,
    ''' and every failure is logged and ends the call without throwing.
    ''' </summary>
    Public Sub DispatchVisitorBadgePrinting(iBadgeID As Integer, iDoorID As Integer, conn As DbConnection, trans As DbTransaction)

        If iBadgeID = -1 Or iDoorID = -1 Then Exit Sub

        Try
            Dim sSql As String = ""
            Dim sSerializedPrinterinfo As String = ""
            Dim sError As String = ""
            Dim printerinfoDataRows As DataTable = Nothing

            'Get the Print Settings first
            Try
                ' Door and printer are joined through doors.printer_id, so a door without a
                ' printer yields no rows and the call exits.
                sSql = "SELECT badge_printers.* from doors inner join badge_printers on badge_printers.id = " &
                "doors.printer_id WHERE doors.id=" & iDoorID

                ' This query runs with Nothing for connection and transaction, unlike the badge
                ' query below, which uses the caller's conn and trans.
                printerinfoDataRows = GetDataTableBySQL(sSql, Nothing, Nothing, sError)
                If printerinfoDataRows Is Nothing OrElse printerinfoDataRows.Rows.Count = 0 Then
                    AddToAppSpecificDatabaseLog("Error getting badge printer settings for door: " & iDoorID, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                    Exit Sub
                Else
                    AddToAppSpecificDatabaseLog("Printing to " & NullToString(printerinfoDataRows.Rows(0)!name, ""), Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                End If

                ' Only the first printer row is used; its serialized_printerinfo holds the
                ' PageSettings XML restored below.
                sSerializedPrinterinfo = NullToString(printerinfoDataRows.Rows(0)!serialized_printerinfo, "")

            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Error Getting Printer Settings: " & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                Exit Sub
            End Try

            If String.IsNullOrWhiteSpace(sSerializedPrinterinfo) Then
                AddToAppSpecificDatabaseLog("Error Deserializing Printer Settings for Door ID: " & iDoorID, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                Exit Sub
            End If

            Dim printerSettings As PageSettings = Nothing

            'Deserialize Printer settings and launch printing
            Try
                ' A null result is turned into an exception so the same Catch logs and exits for
                ' both unreadable XML and an empty result, with the stored XML included in the
                ' message.
                printerSettings = DeSerializePrinterSettings(Of PageSettings)(sSerializedPrinterinfo)
                If printerSettings Is Nothing Then
                    Throw New Exception("Is this a valid printer?  Please configure the printer again." & vbCrLf & "Print Settings- " & sSerializedPrinterinfo)
                End If
            Catch ex As Exception
                AddToAppSpecificDatabaseLog("Exception Deserializing Printer Settings for Door ID: " & iDoorID & vbCrLf & GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                Exit Sub
            End Try

            Dim badgeInfoDT As DataTable = Nothing
            Dim sBadgeSQL As String = ""


            'Build SQL to get the badge layout
            'Only access badge information from this point
            sBadgeSQL = "SELECT bl.id as layout_id, bl.badge_data,bl.query_string FROM badges b LEFT JOIN users u on u.id = b.user_id LEFT JOIN user_profiles up on up.id = u.user_profile_id " &
                "LEFT JOIN badge_layouts bl ON bl.id = up.badge_layout_id " &
                "WHERE b.id = " & iBadgeID


            ' Badge, user, profile and layout are joined with LEFT JOINs, so a badge whose holder
            ' has no profile or layout still returns a row with null layout fields. That gives an
            ' empty layout and the default query.
            badgeInfoDT = GetDataTableBySQL(sBadgeSQL, conn, trans, sError)
            Dim sBadgeLayout = ""
            If badgeInfoDT Is Nothing OrElse badgeInfoDT.Rows.Count = 0 Then
                AddToAppSpecificDatabaseLog("Error Getting Badge Layout for Badge ID: " & iBadgeID & vbCrLf & sError, Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                Exit Sub
            End If
            Dim iBadgeLayoutID As Integer = NullToInteger(badgeInfoDT.Rows(0)!layout_id, -1)
            sBadgeLayout = NullToString(badgeInfoDT.Rows(0)!badge_data, "")

            Dim sSqlForPrinting As String = NullToString(badgeInfoDT.Rows(0)!query_string, "")
            If sSqlForPrinting = "" Then
                sSqlForPrinting = SQL_DefaultBadgePrintingQuery()
            End If
            ' The placeholder is replaced as text; for example, iBadgeID 42 turns "WHERE b.id =
            ' @badge_id" into "WHERE b.id = 42".
            sSqlForPrinting = sSqlForPrinting.Replace("@badge_id", iBadgeID)

            ' The lock serializes lookup, creation and RunPrint, so concurrent calls cannot both
            ' miss the lookup and add two printers for the same layout and printer name.
            SyncLock oRunPrintingLockObject
                'if there is a printer for the badge layout, use it, otherwise create a new one
                Dim oBadgePrinter As XPEBadgePrinter = Nothing

                For Each od As XPEBadgePrinter In lstBadgePrinters
                    ' A cached printer must match both the full layout text and the printer name,
                    ' so a different layout on the same printer gets a separate entry.
                    If od.BadgeLayout = sBadgeLayout And od.sPrintSettings.PrinterSettings.PrinterName = printerSettings.PrinterSettings.PrinterName Then

                        oBadgePrinter = od

                        'If printer is not running, update the print setttings (in case the door(badge layout) was modified)
                        If oBadgePrinter IsNot Nothing AndAlso oBadgePrinter.bRunning = False Then
                            ' An idle printer is rebuilt from the current settings so edits to the
                            ' door's printer take effect; a running one keeps the settings it was
                            ' created with.
                            oBadgePrinter.Close()
                            oBadgePrinter = Nothing
                            oBadgePrinter = New XPEBadgePrinter(g_sConn, cDb.GetDbConnNameType(g_iConnType), AddressOf AddToAppSpecificDatabaseLog, sBadgeLayout, printerSettings)
                            ' The new instance takes the old one's slot in lstBadgePrinters, and
                            ' Exit For follows at once, so the loop never advances over the
                            ' changed list.
                            lstBadgePrinters(lstBadgePrinters.IndexOf(od)) = oBadgePrinter
                        End If

                        AddToAppSpecificDatabaseLog("Exiting XPEBadgePrinter Found for " & printerSettings.PrinterSettings.PrinterName, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                        Exit For
                    End If
                Next

                If oBadgePrinter Is Nothing Then
                    oBadgePrinter = New XPEBadgePrinter(g_sConn, cDb.GetDbConnNameType(g_iConnType), AddressOf AddToAppSpecificDatabaseLog, sBadgeLayout, printerSettings)
                    lstBadgePrinters.Add(oBadgePrinter)
                    AddToAppSpecificDatabaseLog("New XPEBadgePrinter Added for " & printerSettings.PrinterSettings.PrinterName, Ralvaria.Utilities.Logging.LOG_TYPE.INFORMATION, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
                End If

                ' RunPrint receives the finished SQL with the badge id already in place.
                oBadgePrinter.RunPrint(sSqlForPrinting)

            End SyncLock

        Catch ex As Exception
            AddToAppSpecificDatabaseLog(GetExceptionText(ex, 25), Ralvaria.Utilities.Logging.LOG_TYPE.ERROR, Ralvaria.Utilities.Logging.LOG_SOURCE.SERVICE)
        End Try


    End Sub

    Public Function SQL_DefaultBadgePrintingQuery() As String
        Dim sColumns As String = ""


        If g_iConnType = modDatabase.DB_TYPES.SQLSERVER Then
            'ms sql version
            sColumns = "u.id, u.first_name, u.last_name, u.mi, u.employee_no, u.email, u.telephone, u.telephone_cell, u.address_line_1, u.address_line_2, u.address_city, u.state, u.address_zip, u.address_country, u.title, (CONVERT(VARCHAR(11), u.start_date, 106) + ' ' + CONVERT(VARCHAR(10), u.start_date, 108)) as start_date, " &
" (CONVERT(VARCHAR(11), u.end_date, 106) + ' ' + CONVERT(VARCHAR(10), u.end_date, 108)) as end_date, " &
" b.badge_no, bt.name as 'badge_type_name', b.activation_date, b.expiration_date, c.name as 'company_name', c.address as 'company_address_line_1', c.address_2 as 'company_address_line_2', c.city as 'company_city', c.state as 'company_state', c.zip as 'company_zip', c.country as 'company_country', up.name as 'user_profile_name', p.picture, " &
 "ISNULL((select h.first_name + ' ' + h.last_name from users h where h.id = u.host_id),'') as host_name "
        Else
            ' Both column lists end with a space because FROM is appended directly after them.
            sColumns = "u.id, u.first_name, u.last_name, u.mi, u.employee_no, u.email, u.telephone, u.telephone_cell, u.address_line_1, u.address_line_2, u.address_city, u.state, u.address_zip, u.address_country, u.title, u.start_date, u.end_date, " &
        "b.badge_no, bt.name as 'badge_type_name', b.activation_date, b.expiration_date, c.name as 'company_name', c.address as 'company_address_line_1', c.address_2 as 'company_address_line_2', c.city as 'company_city', c.state as 'company_state', c.zip as 'company_zip', c.country as 'company_country', up.name as 'user_profile_name', p.picture, " &
        "IFNULL((select h.first_name || ' ' || h.last_name from users h where h.id = u.host_id),'') as host_name "
        End If

        ' The same g_iConnType test picks either TOP 1 before the columns or LIMIT 1 at the end,
        ' never both.
        Return "SELECT " & IIf(g_iConnType = modDatabase.DB_TYPES.SQLSERVER, "TOP 1 ", "") & sColumns & "FROM users u " _
            & "LEFT JOIN badges b On b.user_id = u.id " _
            & "LEFT JOIN badge_types bt On bt.id = b.badge_type_id " _
            & "LEFT JOIN companies c On c.id = u.company_id " _
            & "LEFT JOIN user_profiles up on up.id = u.user_profile_id " _
            & "LEFT JOIN pictures p On p.id = u.picture_id " _
            & "WHERE b.id = @badge_id " _
            & "And u.deleted_at Is NULL And b.deleted_at Is NULL " _
            & IIf(g_iConnType <> modDatabase.DB_TYPES.SQLSERVER, "LIMIT 1 ", "")

    End Function


    ''' <summary>
    ''' Writes through AddToDatabaseLog unless the message type's value is above the level
    ''' configured for its source. For example, with LogLevelService at 2, a SERVICE message of type
    ''' value 3 is dropped and one of value 2 or lower is kept. Before g_Settings is loaded, every
    ''' message is written unfiltered.
    ''' </summary>
    Public Sub AddToAppSpecificDatabaseLog(ByVal sMsg As String, Optional ByVal iType As LOG_TYPE = LOG_TYPE.INFORMATION, Optional ByVal iSource As LOG_SOURCE = LOG_SOURCE.DESKTOP)

        If g_Settings Is Nothing Then
            AddToDatabaseLog(sMsg, iType, iSource)
            Exit Sub
        End If

        ' REPORTING_SERVICE and any unlisted source have no level setting and are always written.
        Select Case iSource
            Case LOG_SOURCE.DATA_MANAGER
                If CInt(iType) > g_Settings.LogLevelDataManager Then Exit Sub
                AddToDatabaseLog(sMsg, iType, iSource)
            Case LOG_SOURCE.DESKTOP
                If CInt(iType) > g_Settings.LogLevelDesktop Then Exit Sub
                AddToDatabaseLog(sMsg, iType, iSource)
            Case LOG_SOURCE.HANDHELD
                If CInt(iType) > g_Settings.LogLevelHandheld Then Exit Sub
                AddToDatabaseLog(sMsg, iType, iSource)
            Case LOG_SOURCE.RFID
                If CInt(iType) > g_Settings.LogLevelRFID Then Exit Sub
                AddToDatabaseLog(sMsg, iType, iSource)
            Case LOG_SOURCE.SERVICE
                If CInt(iType) > g_Settings.LogLevelService Then Exit Sub
                AddToDatabaseLog(sMsg, iType, iSource)
            Case LOG_SOURCE.REPORTING_SERVICE
                AddToDatabaseLog(sMsg, iType, iSource)
            Case Else
                AddToDatabaseLog(sMsg, iType, iSource)
        End Select

    End Sub

End Module
